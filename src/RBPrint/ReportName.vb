Namespace RBPrint
    ''' <summary>
    ''' Names of the document reports. Each name ends in a PrintType name, which gives the type token
    ''' sent to the report, and is matched, ignoring case, against UNCPath.UNCDescription of a
    ''' print relation's report entry.
    ''' </summary>
    Public Enum ReportName
        OfferPrint
        OfferPDF
        OfferFax
        MandatePrint
        MandatePDF
        MandateFax
        InvoicePrint
        InvoicePrintCopy
        InvoiceFax
        InvoicePDF
        PrescriptionInvoicePrint
        PrescriptionInvoiceFax
        PrescriptionInvoicePDF
        InvoiceJournalPrint
        InvoiceJournalPDF
        OrdersPrint
        OrdersFax
        OrdersPDF
        OrdersDunPrint
        OrdersDunPDF
        OrdersDunFax
        StockNotePrint
        StockNotePDF
        DeliveryNotePrint
        DeliveryNotePDF
        AdditionalDeliveryNotePrint
        AdditionalDeliveryNotePDF
        CreditNotePrint
        CreditNotePDF
        CancellationPrint
        CancellationPDF
        RepairReportPrint
        RepairReportPDF
        ChecksReportPrint
        ChecksReportPDF
        TransportPrint
        TransportPDF
    End Enum
End Namespace
