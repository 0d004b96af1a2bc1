Namespace RBPrint
    ''' <summary>
    ''' Output of a document report: printer, PDF file, PDF by e-mail, copy, fax or special print.
    ''' </summary>
    Public Enum PrintType
        EMail
        Print
        PDF
        Copy
        Fax
        Special
    End Enum
End Namespace
