' Sends business objects derived from BaseClassData to Crystal Reports for printing, on-screen
' preview, or PDF export that may then become a mail. The current user's print relations are
' loaded once into shared fields by InitializeData and matched by comparing each relation's
' reportPath.UNCDescription with a report name; when nothing matches, SystemOptionsManager
' supplies a default report path. Every output path then follows the same order: load the report
' file, repoint its database connections with setDataBase, fill the parameters (joined object IDs,
' then a one-letter type token), pick a printer and its default paper source, and finally print,
' show or export. After a successful PrintDocument, SetPrintedDateByCommand writes the current
' time into the database field named for that report. All state is Shared, so the cached user and
' relations persist for the process until reloadPrintRelationsFromDB clears them.
Imports System.IO
Imports GalveTo.Configs
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Drawing.Printing
Imports System.Reflection
Imports System.Windows
Imports CrystalDecisions.ReportAppServer.Controllers
Imports CrystalDecisions.Shared
Imports GalveTo.ACLs
Imports GalveTo.DBs
Imports GalveTo.HelperClasses

Namespace RBPrint
Partial Public Class PrintManager

    ''' <summary>
    ''' Joins object IDs into the first report parameter, so objects with IDs 12 and 15 become
    ''' "12|15".
    ''' </summary>
    Private Const arraySeparationChar As Char = "|"c
    ''' <summary>
    ''' gibt an ob die Liste der druckrelationen initialisiert ist.
    ''' </summary>
    Private Shared isDataInitialized As Boolean = False

    ''' <summary>
    ''' gibt an welcher FieldName in der Table pro DocumentName gesetzt werden muss
    ''' </summary>
    Private Shared printedFieldName As Dictionary(Of ReportName, String) = New Dictionary(Of ReportName, String)() From {
        {ReportName.OfferPrint, "documentPrinted"},
        {ReportName.OfferPDF, "documentPrinted"},
        {ReportName.OfferFax, "documentPrinted"},
        {ReportName.MandatePrint, "documentPrinted"},
        {ReportName.MandatePDF, "documentPrinted"},
        {ReportName.MandateFax, "documentPrinted"},
        {ReportName.InvoicePrint, "documentPrinted"},
        {ReportName.InvoiceFax, "documentPrinted"},
        {ReportName.InvoicePDF, "documentPrinted"},
        {ReportName.PrescriptionInvoicePrint, "documentPrinted"},
        {ReportName.PrescriptionInvoiceFax, "documentPrinted"},
        {ReportName.PrescriptionInvoicePDF, "documentPrinted"},
        {ReportName.InvoiceJournalPrint, "documentPrinted"},
        {ReportName.InvoiceJournalPDF, "documentPrinted"},
        {ReportName.OrdersPrint, "documentPrinted"},
        {ReportName.OrdersFax, "faxPrinted"},
        {ReportName.OrdersPDF, "documentPrinted"},
        {ReportName.OrdersDunPrint, "dunPrinted"},
        {ReportName.OrdersDunPDF, "dunPrinted"},
        {ReportName.OrdersDunFax, "dunPrinted"},
        {ReportName.StockNotePrint, "stockNotePrinted"},
        {ReportName.StockNotePDF, "stockNotePrinted"},
        {ReportName.DeliveryNotePrint, "deliveryNotePrinted"},
        {ReportName.DeliveryNotePDF, "deliveryNotePrinted"},
        {ReportName.AdditionalDeliveryNotePrint, "deliveryNotePrinted"},
        {ReportName.AdditionalDeliveryNotePDF, "deliveryNotePrinted"},
        {ReportName.CreditNotePrint, "documentPrinted"},
        {ReportName.CreditNotePDF, "documentPrinted"},
        {ReportName.CancellationPrint, "documentPrinted"},
        {ReportName.CancellationPDF, "documentPrinted"}
        }

    ''' <summary>
    ''' gibt an welcher FieldName in der Table pro DocumentName als Dokumentdatum gedruckt wird.
    ''' </summary>
    Private Shared documentDateFieldName As Dictionary(Of ReportName, String) = New Dictionary(Of ReportName, String)() From {
    {ReportName.OfferPrint, "documentDate"},
    {ReportName.OfferPDF, "documentDate"},
    {ReportName.OfferFax, "documentDate"},
    {ReportName.MandatePrint, "documentDate"},
    {ReportName.MandatePDF, "documentDate"},
    {ReportName.MandateFax, "documentDate"},
    {ReportName.InvoicePrint, "documentDate"},
    {ReportName.InvoiceFax, "documentDate"},
    {ReportName.InvoicePDF, "documentDate"},
    {ReportName.PrescriptionInvoicePrint, "documentDate"},
    {ReportName.PrescriptionInvoiceFax, "documentDate"},
    {ReportName.PrescriptionInvoicePDF, "documentDate"},
    {ReportName.OrdersPrint, "documentDate"},
    {ReportName.OrdersPDF, "documentDate"},
    {ReportName.OrdersFax, "documentDate"},
    {ReportName.RepairReportPrint, "documentPrinted"},
    {ReportName.RepairReportPDF, "documentPrinted"},
    {ReportName.ChecksReportPrint, "documentPrinted"},
    {ReportName.ChecksReportPDF, "documentPrinted"}
    }


    ''' <summary>
    ''' Token handed to the report as its type parameter. findReportType picks the entry whose key
    ''' name ends the report name. EMail and PDF both map to "P".
    ''' </summary>
    Private Shared ReportTypeToken As Dictionary(Of PrintType, String) = New Dictionary(Of PrintType, String) From {
        {PrintType.EMail, "P"},
        {PrintType.Print, "O"},
        {PrintType.PDF, "P"},
        {PrintType.Copy, "C"},
        {PrintType.Fax, "F"},
        {PrintType.Special, "S"}
    }

    ''' <summary>
    ''' The user whose print relations are used; read through currentUser.
    ''' </summary>
    Private Shared _currentUser As Users

    ''' <summary>
    ''' The current user's print relations, loaded once by InitializeData.
    ''' </summary>
    Private Shared _printRelationList As List(Of PrintRelation)

    ''' <summary>
    ''' Fetched lazily on first use. If ACLManager returns Nothing, the field stays empty and the
    ''' lookup runs again on the next access.
    ''' </summary>
    Private Shared ReadOnly Property currentUser As Users
        Get
            ' Only a Nothing field triggers the lookup, so a user found once stays cached for the
            ' whole process.
            If IsNothing(_currentUser) Then
                _currentUser = ACLManager.getCurrentUser(GalveToConfig.RootNameSpace)
            End If

            Return _currentUser
        End Get
    End Property

    ''' <summary>
    ''' reloads the list of PrintRelations from DataBase.
    ''' </summary>
    Public Shared Sub reloadPrintRelationsFromDB()
        ' The object manager is asked for the PrintRelation list before the local cache is
        ' dropped. The list it returns is not kept here.
        ObjectCreationManager.getObjectList(GetType(PrintRelation), GalveToConfig.RootNameSpace, False, False, True)
        ' Clearing both the flag and the list is what makes InitializeData query the database
        ' again. With only the flag cleared, the old non-empty list would be reused.
        isDataInitialized = False
        _printRelationList = Nothing
        InitializeData()
    End Sub


    ''' <summary>
    ''' Fills _printRelationList once per process for the current user. Callers call it before every
    ''' lookup, so it must return at once when the data is already loaded.
    ''' </summary>
    Private Shared Sub InitializeData()
        Try
            ' The flag is set only at the end of a successful run. A run that finds no user or
            ' throws is therefore retried on the next call.
            If isDataInitialized Then Return

            ' Without a user the list stays Nothing. FindAll in the lookup functions then throws,
            ' and their Catch blocks return an empty list or Nothing.
            If IsNothing(currentUser) Then
                Return
            End If


            ' Relations are filtered by the user's ID in the UsersID column, so each user sees
            ' only their own printer and report assignments.
            If IsNothing(_printRelationList) OrElse _printRelationList.Count = 0 Then
                _printRelationList = ObjectCreationManager.getListByFilter(currentUser.usersID, "UsersID", GetType(PrintRelation), String.Empty, False).Cast(Of PrintRelation).ToList()
            End If

            ' An empty result is replaced by an empty list, so later FindAll calls have a list to
            ' work on and the load is not repeated.
            If IsNothing(_printRelationList) OrElse _printRelationList.Count = 0 Then
                _printRelationList = New List(Of PrintRelation)()
            End If

            ' Reached only when a user exists, so the cached list always belongs to that user.
            isDataInitialized = True
        Catch ex As Exception
            ' Failures are only logged. The flag stays False, so the next lookup tries the load
            ' again.
            LogManager.logError(ex, "Could not initialize PrintRelationList. ", True, True)
        End Try
    End Sub

    ''' <summary>
    ''' Retrieves the printrelations for a specific document
    ''' </summary>
    Public Shared Function getPrintRelations(ByVal documentName As ReportName) As List(Of PrintRelation)
        ' Collects every relation whose description equals the report name or the name with "Copy"
        ' appended, compared without case. For OfferPrint this finds both "offerprint" and
        ' "OfferPrintCopy". Any exception yields an empty list, never Nothing.
        Try
            InitializeData()
            Dim document As New List(Of PrintRelation)
            ' Relations without a reportPath are skipped, because their description cannot be
            ' read.
            document = _printRelationList.FindAll(Function(x) Not IsNothing(x.reportPath) AndAlso (String.Equals(x.reportPath.UNCDescription, documentName.ToString(), StringComparison.CurrentCultureIgnoreCase) OrElse
                                                                                String.Equals(x.reportPath.UNCDescription, documentName.ToString() & "Copy", StringComparison.CurrentCultureIgnoreCase)))
            Return document
        Catch ex As Exception
            Return New List(Of PrintRelation)
        End Try

    End Function

    ''' <summary>
    ''' Returns the one relation whose description exactly equals the report name. Copy relations
    ''' are not matched here. With no match the result is Nothing.
    ''' </summary>
    Private Shared Function getPrintRelation(ByVal documentName As ReportName) As PrintRelation
        Try
            InitializeData()
            Dim document As PrintRelation = Nothing
            LogManager.logDebug("Searching printrelations for report: " & documentName.ToString(), True, Nothing)
            ' The comparison ignores case, so a relation described as "offerpdf" serves
            ' ReportName.OfferPDF.
            Dim tempList As List(Of PrintRelation) = _printRelationList.FindAll(Function(x) (Not IsNothing(x.reportPath) AndAlso String.Equals(x.reportPath.UNCDescription, documentName.ToString(), StringComparison.CurrentCultureIgnoreCase))).ToList()
            ' Duplicate relations can exist for one report. A single hit is returned as it is.
            If tempList.Count = 1 Then
                document = tempList.First()
            ElseIf tempList.Count > 1 Then
                ' With several hits, the highest ID is taken as the newest: relations with IDs 4
                ' and 9 give 9.
                document = tempList.OrderByDescending(Function(x) x.ID).First()
                LogManager.logDebug(tempList.Count & " printRelations found for " & documentName.ToString() & " returning the newest, PrintRelationID " & document.ID, True, Nothing)
            End If

            Return document
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same rule as the ReportName overload, but keyed by a free string so that statistics reports,
    ''' which have no ReportName member, can be looked up.
    ''' </summary>
    Private Shared Function getPrintRelation(ByVal documentName As String) As PrintRelation
        Try
            InitializeData()
            Dim document As PrintRelation = Nothing
            ' Matching is case-insensitive and needs a non-null reportPath, as in the enum
            ' overload.
            Dim tempList As List(Of PrintRelation) = _printRelationList.FindAll(Function(x) (Not IsNothing(x.reportPath) AndAlso String.Equals(x.reportPath.UNCDescription, documentName.ToString(), StringComparison.CurrentCultureIgnoreCase))).ToList()
            If tempList.Count = 1 Then
                document = tempList.First()
            ElseIf tempList.Count > 1 Then
                document = tempList.OrderByDescending(Function(x) x.ID).First()
                LogManager.logDebug(tempList.Count & " printRelations found for " & documentName.ToString() & " returning the newest, PrintRelationID " & document.ID, True, Nothing)
            End If

            Return document
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Druckt ein Objekt oder eine Liste von Objekten, die von BaseClassData abgeleitet sind, oder erstellt daraus eine PDF (auch per E-Mail oder Fax).
    ''' Print, Copy and Special go to every print relation of the current user for the document; a
    ''' relation named "...Copy" uses the copy report name when one exists. Without a relation the
    ''' system default report goes to the report's own printer. After a successful output the printed
    ''' date named in printedFieldName is stamped on the objects.
    ''' </summary>
    ''' <param name="documentName">Name des Dokuments für designation der PrintRelation</param>
    ''' <param name="printType">Ausgabe: Drucker, PDF, E-Mail oder Fax</param>
    ''' <param name="dataToPrint">Objekt oder Liste von Objekten</param>
    ''' <param name="printCopy">Nach dem Druck eine Kopie mit dem Kopie-Report drucken</param>
    ''' <param name="parArray">Weitere Parameter</param>
    ''' <param name="addParArrToBaseObjectParam">PDF: IDs und Typ vor die weiteren Parameter setzen</param>
    ''' <param name="showFile">PDF: Datei nach dem Speichern öffnen</param>
    ''' <returns>True, wenn das Dokument ausgegeben wurde</returns>
    Public Shared Function PrintDocument(ByVal documentName As ReportName, ByVal printType As PrintType, ByVal dataToPrint As Object, Optional ByVal printCopy As Boolean = False, Optional ByVal parArray() As Object = Nothing, Optional ByVal addParArrToBaseObjectParam As Boolean = False, Optional ByVal showFile As Boolean = False) As Boolean
        ' Returns False without logging when there is nothing to print.
        If IsNothing(dataToPrint) Then
            Return False
        End If

        Dim printed As Boolean = False
        Try
            ' A single object becomes a one-element list. The list is used both for the empty
            ' check and later for stamping the printed date.
            Dim lstObjectsToPrint As List(Of BaseClassData) = getObjectListFromParameter(dataToPrint)
            If lstObjectsToPrint.Count = 0 Then
                LogManager.logError(Nothing, "Cannot print object(s). Object type is neither derived from BaseClassData, not a list of BaseClassdata objects, or an empty list.", True, True)
                Return False
            End If

            ' PDF, EMail and Fax all go through CreatePDF. A returned file path counts as output,
            ' and Nothing counts as failure.
            Select Case printType
                Case PrintType.PDF
                    printed = Not IsNothing(CreatePDF(documentName, dataToPrint, PDFExportType.SaveOnly, parArray, showFile, addParArrToBaseObjectParam))
                Case PrintType.EMail
                    ' If the mail helper reports failure, CreatePDF returns Nothing, so printed
                    ' stays False and no date is stamped.
                    printed = Not IsNothing(CreatePDF(documentName, dataToPrint, PDFExportType.CreateMail, parArray, showFile, addParArrToBaseObjectParam))
                Case PrintType.Fax
                    ' CreatePDF has no branch of its own for CreateFaxMail. It saves the file like
                    ' SaveOnly and returns the path.
                    printed = Not IsNothing(CreatePDF(documentName, dataToPrint, PDFExportType.CreateFaxMail, parArray, showFile, addParArrToBaseObjectParam))
                Case Else
                    ' Print, Copy and Special all arrive here, and each output is decided by the
                    ' relations rather than by printType.
                    Dim printRelations As List(Of PrintRelation) = getPrintRelations(documentName)
                    If printRelations.Count = 0 Then
                        ' A relation without paths makes ActualPrintDocument use the system default
                        ' report, one copy, on the report's own printer.
                        LogManager.logDebug("No printrelation for " & documentName.ToString() & " found, using the default report.", True, Nothing)
                        ' The placeholder relation has no report or printer path and no ID. It
                        ' only exists so that the loop below runs once.
                        printRelations.Add(New PrintRelation())
                    End If
                    For Each printRel As PrintRelation In printRelations
                        Dim relationDocument As ReportName = documentName
                        ' A relation counts as a copy relation when its description is the report
                        ' name plus "Copy", for example "OfferPrintCopy" for OfferPrint.
                        Dim isCopyRelation As Boolean = Not IsNothing(printRel.reportPath) AndAlso String.Equals(printRel.reportPath.UNCDescription, documentName.ToString() & "Copy", StringComparison.CurrentCultureIgnoreCase)
                        Dim copyDocument As ReportName
                        ' If no ReportName member with the Copy suffix exists, the relation still
                        ' prints from its own report path. The original name then decides the type
                        ' token.
                        If isCopyRelation AndAlso [Enum].TryParse(Of ReportName)(documentName.ToString() & "Copy", copyDocument) Then
                            relationDocument = copyDocument
                        End If
                        ' A copy relation never triggers the extra copy print, so a document is
                        ' not copied twice. One successful relation is enough for printed to
                        ' become True.
                        If ActualPrintDocument(printRel, relationDocument, dataToPrint, parArray, printCopy AndAlso Not isCopyRelation) Then
                            printed = True
                        End If
                    Next
            End Select

            ' Only report names listed in printedFieldName are stamped. OrdersFax writes
            ' faxPrinted, OrdersDunPDF writes dunPrinted, and RepairReportPrint is not listed, so
            ' nothing is written for it.
            If printed AndAlso printedFieldName.ContainsKey(documentName) Then
                SetPrintedDateByCommand(lstObjectsToPrint, printedFieldName(documentName))
            End If
        Catch ex As Exception
            ' Exceptions are logged, and the value of printed reached so far is returned. Outputs
            ' that already succeeded still count.
            LogManager.logError(ex, "Could not print document " & documentName.ToString() & ".", True, True)
        End Try
        Return printed
    End Function

    ''' <summary>
    ''' druck den Report der gewünschten Statistik
    ''' </summary>
    ''' <param name="statisticName"></param>
    ''' <returns>True</returns>
    Public Shared Function PrintStatistics(ByVal statisticName As String, ByVal filterString As String, ByVal statisticDescription As String, ByVal previewOnly As Boolean) As Boolean
        ' Created before the Try so that the Catch block can close it after any failure.
        Dim printReport = New ReportDocument

        Try

            ' Statistics are found by their string name. With no matching relation there is no
            ' default-report fallback.
            Dim usedPrintRelation As PrintRelation = getPrintRelation(statisticName)

            If IsNothing(usedPrintRelation) Then
                LogManager.logDebug("No printrelation/Report for Statistic '" & statisticName & "' found. ", True, Nothing)
                Return False
            End If

            Dim PrintRelationPath As String = String.Empty
            Dim PrinterPath As String = String.Empty

            ' Both paths are needed. If either is missing, PrintRelationPath stays empty,
            ' File.Exists returns False for it, and the "not found" branch logs and returns False.
            If Not IsNothing(usedPrintRelation) AndAlso (Not IsNothing(usedPrintRelation.reportPath) And Not IsNothing(usedPrintRelation.printerPath)) Then
                PrintRelationPath = usedPrintRelation.reportPath.UNCPath
                PrinterPath = usedPrintRelation.printerPath.UNCPath
            End If

            If System.IO.File.Exists(PrintRelationPath) Then
                printReport.Load(PrintRelationPath)
                Dim reportTitle As String = IO.Path.GetFileNameWithoutExtension(PrintRelationPath)

                ' The caller's filter text becomes the Crystal record selection formula unchanged,
                ' so it must already be valid Crystal formula syntax.
                printReport.RecordSelectionFormula = filterString
                ' The yyyy-MM-dd_HHmm_ss_fff timestamp makes each title unique down to the
                ' millisecond.
                printReport.SummaryInfo.ReportTitle = statisticDescription & "_" & DateTime.Now.ToString("yyyy-MM-dd_HHmm_ss_fff")

                'set the printer where the report should be printed
                If Not String.IsNullOrEmpty(PrinterPath) Then
                    ' The PrintDocument only serves to read the chosen printer's default paper
                    ' source, which is then copied into the report's print options.
                    Using PrintDoc As New PrintDocument
                        Try
                            printReport.PrintOptions.PrinterName = PrinterPath
                            PrintDoc.PrinterSettings.PrinterName = PrinterPath
                            ' Setting the printer name on PrintDoc first makes DefaultPageSettings
                            ' describe that printer rather than the system default.
                            printReport.PrintOptions.CustomPaperSource = PrintDoc.DefaultPageSettings.PaperSource
                            LogManager.logDebug("Setting papersource of printer '" & PrinterPath & "' to defaultpagesettings.papersource: " & PrintDoc.DefaultPageSettings.PaperSource.SourceName, True, Nothing)
                        Catch ex As Exception
                            LogManager.logError(ex, "Could not set printer name to :" & PrinterPath, True, True)
                            Try
                                ' The installed printers are logged only the first time this
                                ' fallback runs in the process, through the shared
                                ' displayedPrinterNames flag.
                                If Not displayedPrinterNames Then
                                    LogManager.logDebug("The following printers should be available: ", True, Nothing)
                                    LogManager.logDebug(String.Join(", ", PrinterSettings.InstalledPrinters.Cast(Of String)()), True, Nothing)
                                    displayedPrinterNames = True
                                End If

                                ' Retries with the installed printer whose name matches the
                                ' relation's path without regard to case. When none matches, the
                                ' names stay as they were set.
                                For Each printername As String In PrinterSettings.InstalledPrinters
                                    If printername.ToUpper().Equals(PrinterPath.ToUpper()) Then
                                        LogManager.logDebug("Trying to set printer to " & printername, True, Nothing)
                                        PrintDoc.PrinterSettings.PrinterName = printername
                                        printReport.PrintOptions.PrinterName = printername
                                    End If
                                Next
                            Catch s As SystemException
                                LogManager.logError(s, "Failed to do printer exception handling", True, True)
                            End Try

                            ' If the printer name is still empty, this throws. The outer Catch
                            ' logs it, closes the report and the function returns False.
                            If String.IsNullOrEmpty(PrintDoc.PrinterSettings.PrinterName) Then
                                Throw New Exception("Could not set printer.")
                            End If
                        End Try
                    End Using
                End If

                ' A preview hands the open report to the window and does not close it here. Only
                ' the direct print closes it at once.
                If previewOnly Then
                    LogManager.logDebug("Calling Crystal Reports to open preview..", True, Nothing)
                    'opens the preview
                    Dim w = New windowReport
                    ' The window receives the loaded report, with its selection formula and
                    ' printer already set.
                    w.printReport = printReport
                    w.Title = statisticDescription
                    w.Show()
                Else
                    LogManager.logDebug("Sending print to printer..", True, Nothing)
                    ' Prints the relation's number of copies, uncollated. Start and end page 0
                    ' print the whole report.
                    printReport.PrintToPrinter(usedPrintRelation.numberOfCopies, False, 0, 0)
                    printReport.Close()
                End If
                LogManager.logInfo("Dokument" & If(Not IsNothing(reportTitle), "(" & reportTitle & ")", "") & " wurde an Drucker '" & PrinterPath & "' gesendet.", True, True)
                Return True
            Else
                ' Reached when the relation's report file does not exist. The function then falls
                ' through to Return False.
                LogManager.logError(Nothing, "Report " & statisticName & If(Not IsNothing(PrintRelationPath), " unter " & PrintRelationPath, "") & " nicht gefunden. Dokument kann nicht gedruckt werden.", True, True)
            End If
        Catch ex As Exception
            ' statisticName is checked before it goes into the message, so an empty name gives a
            ' shorter log text.
            LogManager.logError(ex, "Could not print document " & If(Not String.IsNullOrEmpty(statisticName), statisticName & ".", ""), True, True)
            If Not IsNothing(printReport) Then
                printReport.Close()
            End If
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Dass eigentliche Drucken
    ''' </summary>
    ''' <param name="printRel">TBPrintRelation</param>
    ''' <param name="documentName">REPORTNAME</param>
    ''' <param name="dataToPrint">Daten, welche ausgedruckt werden sollen.</param>
    ''' <param name="parArray">Weitere Parameter</param>
    ''' <returns>boolean</returns>
    Private Shared Function ActualPrintDocument(ByVal printRel As PrintRelation, ByVal documentName As ReportName, ByVal dataToPrint As Object, Optional ByVal parArray() As Object = Nothing, Optional ByVal printCopy As Boolean = False) As Boolean

        ' Created before the Try so that the Catch can close it whatever step fails.
        Dim printReport = New ReportDocument

        Try
            ' Both checks are evaluated. Either one being Nothing ends the call with False.
            If IsNothing(printRel) Or IsNothing(dataToPrint) Then
                Return False
            End If


            ' Rebuilt from dataToPrint so that the function also works when called directly with a
            ' single object or a list, as the copy print does below.
            Dim lstObjectsToPrint As List(Of BaseClassData) = getObjectListFromParameter(dataToPrint)

            If lstObjectsToPrint.Count = 0 Then
                LogManager.logError(Nothing, "Cannot print object(s). Object type is neither derived from BaseClassData nor a list of BaseClassdata objects.", True, True)
                Return False
            End If


            Dim PrintRelationPath As String = String.Empty
            Dim PrinterPath As String = String.Empty

            ' A relation is used only when it has both a report and a printer path. A relation
            ' with just one of them, like the placeholder from PrintDocument, falls back to the
            ' default report for documentName.
            If Not IsNothing(printRel) AndAlso (Not IsNothing(printRel.reportPath) And Not IsNothing(printRel.printerPath)) Then
                PrintRelationPath = printRel.reportPath.UNCPath
                PrinterPath = printRel.printerPath.UNCPath
            ElseIf Not IsNothing(SystemOptionsManager.GetDefaultReport(documentName)) Then
                PrintRelationPath = SystemOptionsManager.GetDefaultReport(documentName)
                PrinterPath = String.Empty
            End If


            ' An empty path also ends up here, because File.Exists returns False for it.
            If System.IO.File.Exists(PrintRelationPath) Then


                printReport.Load(PrintRelationPath)

                ' The connection comes from the first object's RootNameSpace only, so all objects
                ' in one call are expected to share the same database.
                setDataBase(printReport, DataBaseManager.DataBaseType.Standard, lstObjectsToPrint.First.RootNameSpace)

                ' Title built from the report file name, e.g. "Offer" for a file named Offer.rpt.
                ' The table name is used when the file name is empty.
                Dim reportTitle As String = IO.Path.GetFileNameWithoutExtension(PrintRelationPath)
                If String.IsNullOrEmpty(reportTitle) Then
                    reportTitle = lstObjectsToPrint.First.tableName
                End If

                Dim ReportType As String

                ' Without extra parameters, parameter 0 takes the joined IDs and parameter 1 the
                ' type token.
                If IsNothing(parArray) Then

                    ' For objects 12 and 15 the report receives "12|15".
                    printReport.SetParameterValue(0, String.Join(arraySeparationChar, lstObjectsToPrint.Select(Function(x) x.ID)))

                    ' OfferPrint ends with "Print" and gives "O", OfferPrintCopy ends with "Copy"
                    ' and gives "C". A name matching no key gives "" and falls back to "O".
                    ReportType = findReportType(documentName)
                    If ReportType <> "" Then
                        printReport.SetParameterValue(1, ReportType)
                    Else
                        printReport.SetParameterValue(1, ReportTypeToken(PrintType.Print)) 'when no copy is found then it is a print -> addresse O
                    End If

                    ' With the Offer.rpt file and OfferPrint for object 12, the title becomes
                    ' "OfferO_12".
                    printReport.SummaryInfo.ReportTitle = reportTitle & ReportType & "_" & lstObjectsToPrint.First.ID
                Else


                    ' The caller's values fill indices 0 to n-1, and the token goes to index n.
                    ' Two values give indices 0 and 1 with the token at 2. The object IDs are not
                    ' passed in this branch.
                    Dim par As Integer = 0
                    For i As Integer = 0 To parArray.Count - 1
                        printReport.SetParameterValue(i, parArray(i))
                        par += 1
                    Next

                    ' The type token always follows the last caller parameter, so the report must
                    ' declare one more parameter than the array holds.
                    ReportType = findReportType(documentName)
                    If ReportType <> "" Then
                        printReport.SetParameterValue(par, ReportType)
                    Else
                        printReport.SetParameterValue(par, ReportTypeToken(PrintType.Print)) 'when no copy is found then it is a print -> addresse O
                    End If


                    ' Two or more values go into the title as "first - second". A single value
                    ' gives "_RangePrint".
                    If (parArray.Count > 1) Then
                        printReport.SummaryInfo.ReportTitle = (reportTitle & ReportType & "_" & parArray(0) & " - " & parArray(1))
                    Else
                        printReport.SummaryInfo.ReportTitle = (reportTitle & ReportType & "_RangePrint")
                    End If
                End If


                ' Only a relation printer triggers this block. The default-report path keeps the
                ' report's saved printer.
                If Not String.IsNullOrEmpty(PrinterPath) Then
                    Using PrintDoc As New PrintDocument
                        ' The printer and its default paper source are applied as in
                        ' PrintStatistics.
                        Try

                            printReport.PrintOptions.PrinterName = PrinterPath
                            PrintDoc.PrinterSettings.PrinterName = PrinterPath
                            printReport.PrintOptions.CustomPaperSource = PrintDoc.DefaultPageSettings.PaperSource
                            LogManager.logDebug("Setting papersource of printer '" & PrinterPath & "' to defaultpagesettings.papersource: " & PrintDoc.DefaultPageSettings.PaperSource.SourceName, True, Nothing)

                        Catch ex As Exception
                            ' The fallback logs every installed printer on each failure, then
                            ' retries with the one whose name matches without regard to case.
                            LogManager.logError(ex, "Could not set printer  Name to :" & PrinterPath, True, True)

                            Try
                                LogManager.logDebug("The following printers should be available: ", True, Nothing)
                                For Each PrinterName As String In PrinterSettings.InstalledPrinters
                                    LogManager.logDebug("- " & PrinterName, True, Nothing)
                                    If PrinterName.ToUpper().Equals(PrinterPath.ToUpper()) Then
                                        LogManager.logDebug("Try setting printer to " & PrinterName, True, Nothing)
                                        PrintDoc.PrinterSettings.PrinterName = PrinterName
                                        printReport.PrintOptions.PrinterName = PrinterName
                                    End If
                                Next
                            Catch s As SystemException
                                LogManager.logError(s, "Failed to do printer exception handling", True, True)
                            End Try

                            ' When no usable name remains, this throws into the outer Catch, which
                            ' closes the report and returns False.
                            If String.IsNullOrEmpty(PrintDoc.PrinterSettings.PrinterName) Then
                                Throw New Exception("Could not set printer.")
                            End If
                        End Try
                    End Using
                End If

                ' The report is closed right after sending, before the optional copy is built from
                ' a fresh report.
                printReport.PrintToPrinter(printRel.numberOfCopies, False, 0, 0)
                printReport.Close()
                LogManager.logInfo("Dokument" & If(IsNothing(reportTitle), "", " (" & reportTitle & ")") & " wurde an Drucker '" & PrinterPath & "' gesendet.", True, True)

                ' An extra single copy of the same objects is printed with the system default copy
                ' report.
                If printCopy Then
                    Try
                        ' The copy works on a clone whose copy count is set to 1. Its printer path
                        ' stays that of the original relation.
                        Dim newPrintRelation = CType(printRel.Clone, PrintRelation)
                        newPrintRelation.numberOfCopies = 1
                        Dim newTargetDoc As ReportName
                        ' Maps the name by replacing "Print" with "PrintCopy", e.g. InvoicePrint
                        ' becomes InvoicePrintCopy. If no such member exists, no copy is printed.
                        If [Enum].TryParse(Of ReportName)(documentName.ToString().Replace("Print", "PrintCopy"), newTargetDoc) Then
                            newPrintRelation.reportPath = New UNCPath With {.UNCPath = SystemOptionsManager.GetDefaultReport(newTargetDoc)}
                            ' printCopy is False here so that the copy does not request another
                            ' copy.
                            ActualPrintDocument(newPrintRelation, newTargetDoc, lstObjectsToPrint, Nothing, False)
                        End If
                    Catch ex As Exception
                        ' A failed copy is only logged as info. The original print still returns
                        ' True.
                        LogManager.logInfo("Fehler beim Druck der Kopie. Eventuell sind nicht genügend Informationen vorhanden." & ex.Message, True, True)
                    End Try
                End If
                ' True means the print job was handed to the printer, not that it came out of it.
                Return True
            Else
                ' Logged when neither the relation path nor the default report leads to an
                ' existing file.
                LogManager.logError(Nothing, "Report " & documentName.ToString() & If(Not IsNothing(PrintRelationPath), " unter " & PrintRelationPath, "") & " nicht gefunden. Dokument kann nicht gedruckt werden.", True, True)
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Could not print document " & If(Not IsNothing(documentName), documentName.ToString() & ".", ""), True, True)
            If Not IsNothing(printReport) Then
                printReport.Close()
            End If
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Returns the token of the first PrintType whose name ends documentName, or "" when none does.
    ''' OfferFax gives "F", OfferPDF gives "P".
    ''' </summary>
    Private Shared Function findReportType(ByVal documentName As ReportName) As String
        ' Suffixes are tested in the order the keys are enumerated. Because "Print" and "Copy" are
        ' different endings, a name like OfferPrintCopy can only match Copy.
        For Each RT In ReportTypeToken.Keys
            If documentName.ToString().EndsWith(RT.ToString()) Then
                Return ReportTypeToken(RT)
            End If
        Next
        ' Callers treat "" as a plain print and pass "O" instead.
        Return ""
    End Function

    ''' <summary>
    ''' Zeigt die Vorschau für ein Objekt oder eine Liste von Objekten an, die von BaseClassData abgeleitet sind
    ''' </summary>
    ''' <param name="documentName">Name des Dokuments für designation der PrintRelation</param>
    ''' <param name="dataToPrint">Liste von Objekten</param>
    ''' <returns>bool</returns>
    Public Shared Function PreviewDocument(ByVal documentName As ReportName, ByVal dataToPrint As Object, Optional ByVal filterText As String = "") As Boolean
        ' Returns False without any message for a Nothing argument. Unlike printing, a preview
        ' needs every object to be saved.
        If IsNothing(dataToPrint) Then
            Return False
        End If

        Dim lstObjectsToPrint As List(Of BaseClassData) = Nothing
        Dim printReport As ReportDocument = Nothing
        Try
            lstObjectsToPrint = getObjectListFromParameter(dataToPrint)
            If lstObjectsToPrint.Count = 0 Then
                LogManager.logError(Nothing, "Cannot preview object(s). Object type is neither derived from BaseClassData, not a list of BaseClassdata objects, or an empty list.", True, True)
                Return False
            End If

            ' Each object is checked before any report is loaded, so a cancel or an unsaved object
            ' stops before Crystal is touched.
            For Each obj In lstObjectsToPrint
                Dim errorText As String = obj.Error
                ' A non-empty Error text lets the user choose. OK continues to the next object,
                ' and Cancel ends the preview with False.
                If errorText <> "" Then
                    LogManager.logDebug("[Prompt: Trotzdem anzeigen?] Druckvorschau kann nicht erstellt werden. Beseitigen Sie zuerst die Fehler im Dokument: " & obj.translatedDocumentName & Environment.NewLine & errorText, True, Nothing)
                    If MessageBoxResult.Cancel = MessageBox.Show(obj.translatedDocumentName & " enthält Fehler, Vorschau trotzdem anzeigen?" & Environment.NewLine & errorText, "Dokument enthält Fehler", MessageBoxButton.OKCancel) Then
                        Return False
                    End If
                End If


                ' Objects without an ID have not been saved yet. The report parameter needs real
                ' IDs, so the preview stops with an info box.
                Dim ID = obj.ID
                If Not ID.HasValue Then
                    LogManager.logInfoMessageBox("Druckvorschau kann nicht erstellt werden. " + obj.translatedDocumentName + " muss zuerst gespeichert werden.", "Info", True, True)
                    Return False
                End If
            Next

            'Get print relation path for specified document
            Dim usedPrintRelation As PrintRelation = getPrintRelation(documentName)

            ' Filled from the single newest relation, or from the default report with no printer,
            ' by the same rule as ActualPrintDocument.
            Dim PrintRelationPath As String = String.Empty
            Dim PrinterPath As String = String.Empty

            ' A relation counts only with both paths. Otherwise the default report is tried.
            If Not IsNothing(usedPrintRelation) AndAlso (Not IsNothing(usedPrintRelation.reportPath) And Not IsNothing(usedPrintRelation.printerPath)) Then
                PrintRelationPath = usedPrintRelation.reportPath.UNCPath
                PrinterPath = usedPrintRelation.printerPath.UNCPath
            ElseIf Not IsNothing(SystemOptionsManager.GetDefaultReport(documentName)) Then
                PrintRelationPath = SystemOptionsManager.GetDefaultReport(documentName)
                PrinterPath = String.Empty
            End If


            ' When neither a print relation nor a default report exists, the matching PDF report
            ' is offered as a substitute.
            If String.IsNullOrEmpty(PrintRelationPath) Then

                ' The initial value is only a placeholder, because TryParse overwrites it in every
                ' case.
                Dim documentPathname As ReportName = ReportName.TransportPrint
                ' "PrintCopy" is replaced before "Print", so OfferPrintCopy becomes OfferPDF and
                ' not OfferPDFCopy. OfferPrint also becomes OfferPDF.
                If [Enum].TryParse(Of ReportName)(documentName.ToString().Replace("PrintCopy", "PDF").Replace("Print", "PDF"), documentPathname) Then

                    ' Unlike the print path, a PDF relation only needs a reportPath here. Its
                    ' printer is taken when present.
                    Dim relationPDF = getPrintRelation(documentPathname)
                    If Not IsNothing(relationPDF) AndAlso Not IsNothing(relationPDF.reportPath) Then
                        PrintRelationPath = relationPDF.reportPath.UNCPath
                        If Not IsNothing(relationPDF.printerPath) Then
                            PrinterPath = relationPDF.printerPath.UNCPath
                        End If
                    ElseIf Not IsNothing(SystemOptionsManager.GetDefaultReport(documentPathname)) Then
                        PrintRelationPath = SystemOptionsManager.GetDefaultReport(documentPathname)
                        PrinterPath = String.Empty
                    End If
                    ' The user is asked only when a substitute was actually found. Cancel ends
                    ' with False, and with no substitute the code goes on to the "not found" log.
                    If Not String.IsNullOrEmpty(PrintRelationPath) Then
                        If MessageBoxResult.Cancel = MessageBox.Show("Es existiert kein Print Report für " + documentName.ToString + " soll stattdessen die Vorschau für den PDF Report erstellt werden?", "Report nicht gefunden", MessageBoxButton.OKCancel) Then
                            Return False
                        End If
                    End If
                End If

            End If

            ' The empty check comes first, then File.Exists. A configured path whose file is
            ' missing leads to the log below.
            If Not String.IsNullOrEmpty(PrintRelationPath) AndAlso System.IO.File.Exists(PrintRelationPath) Then

                printReport = New ReportDocument()
                printReport.Load(PrintRelationPath)
                setDataBase(printReport, DataBaseManager.DataBaseType.Standard, lstObjectsToPrint.First.RootNameSpace)

                ' The preview always passes the joined IDs as parameter 0. Caller parameters are
                ' not supported here.
                printReport.SetParameterValue(0, String.Join(arraySeparationChar, lstObjectsToPrint.Select(Function(x) x.ID)))

                Dim reportTitle As String = IO.Path.GetFileNameWithoutExtension(PrintRelationPath)
                If String.IsNullOrEmpty(reportTitle) Then
                    reportTitle = lstObjectsToPrint.First.tableName
                End If

                ' Parameter 1 gets the same token as in printing, so a preview of OfferPrintCopy
                ' shows the copy variant ("C").
                Dim ReportType As String = findReportType(documentName)
                If (ReportType <> "") Then
                    printReport.SetParameterValue(1, ReportType)
                Else
                    printReport.SetParameterValue(1, ReportTypeToken(PrintType.Print)) 'when no copy is found then it is a print -> addresse O.
                End If
                ' Unlike the print title, the token is left out, giving for example "Offer_12".
                printReport.SummaryInfo.ReportTitle = reportTitle & "_" & lstObjectsToPrint.First.ID

                ' Without a relation printer, the configured default PDF printer is used when one
                ' is set. Otherwise the report's saved printer stays.
                If String.IsNullOrEmpty(PrinterPath) Then
                    ' The default PDF printer's paper source is copied in, the same way a relation
                    ' printer's source is.
                    If Not String.IsNullOrEmpty(SystemOptionsManager.DefaultPDFPrinter) Then
                        printReport.PrintOptions.PrinterName = SystemOptionsManager.DefaultPDFPrinter
                        Using PrintDoc As New PrintDocument
                            PrintDoc.PrinterSettings.PrinterName = SystemOptionsManager.DefaultPDFPrinter
                            printReport.PrintOptions.CustomPaperSource = PrintDoc.DefaultPageSettings.PaperSource
                        End Using
                    End If
                Else
                    ' The installed printers are logged even when setting the printer works, which
                    ' helps when the preview shows the wrong printer.
                    Using PrintDoc As New PrintDocument
                        Try
                            printReport.PrintOptions.PrinterName = PrinterPath
                            PrintDoc.PrinterSettings.PrinterName = PrinterPath
                            printReport.PrintOptions.CustomPaperSource = PrintDoc.DefaultPageSettings.PaperSource
                            LogManager.logDebug("The following printers should be available: ", True, Nothing)
                            For Each printername As String In PrinterSettings.InstalledPrinters
                                LogManager.logDebug(" - " & printername, True, Nothing)
                            Next
                            If Not IsNothing(PrintDoc.DefaultPageSettings.PaperSource) Then LogManager.logDebug("PreviewDocument - Setting papersource to defaultpagesettings.papersource: " & PrintDoc.DefaultPageSettings.PaperSource.SourceName, True, Nothing)
                        Catch ex As Exception
                            LogManager.logError(ex, "Could not set printer Name to :" & PrinterPath, True, True)
                            Try
                                LogManager.logDebug("The following printers should be available: ", True, Nothing)
                                For Each printername As String In PrinterSettings.InstalledPrinters
                                    LogManager.logDebug(" - " & printername, True, Nothing)
                                    If printername.ToUpper().Equals(PrinterPath.ToUpper()) Then
                                        LogManager.logDebug("Try setting printer to " & printername, True, Nothing)
                                        PrintDoc.PrinterSettings.PrinterName = printername
                                        printReport.PrintOptions.PrinterName = printername
                                    End If
                                Next
                            Catch s As SystemException
                                LogManager.logError(s, "Failed to do printer exception handling", True, True)
                            End Try

                            ' Unlike printing, a printer that cannot be set does not abort the
                            ' preview. It falls back to the default PDF printer name.
                            If String.IsNullOrEmpty(PrintDoc.PrinterSettings.PrinterName) Then
                                printReport.PrintOptions.PrinterName = SystemOptionsManager.DefaultPDFPrinter
                                LogManager.logError(Nothing, "Could not set printer, showing to default printer instead.", True, True)
                            End If
                        End Try
                    End Using
                End If


                ' The window takes the open report. It is not closed here because the preview
                ' still reads from it.
                Dim wRep As New windowReport() With {.printReport = printReport}
                wRep.Title = reportTitle & " " & lstObjectsToPrint.First.ID

                wRep.Show()

                Return True
            End If

            ' Distinguishes a configured path whose file is missing from a report with no path at
            ' all.
            If Not String.IsNullOrEmpty(PrintRelationPath) Then
                LogManager.logInfo("Der Report für " & documentName.ToString() & " ist nicht vorhanden: " + PrintRelationPath + ".", True, True)
            Else
                LogManager.logInfo("Der Report '" & documentName.ToString() & "' wurde nicht gefunden (UNC-Path fehlt).", True, True)
            End If
        Catch e As Exception
            ' The message names how many objects of which type failed, when the list was built
            ' before the error.
            LogManager.logError(e, "Vorschaudruck " & If(Not IsNothing(lstObjectsToPrint) AndAlso lstObjectsToPrint.Count > 0, " für " + CStr(lstObjectsToPrint.Count) + " Dokumente vom Typ " + lstObjectsToPrint.First.GetType.Name, "") & " konnte nicht erstellt werden.", True, True)
            If Not IsNothing(printReport) Then printReport.Close()
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Stempel des DocumentDate-Feldes.
    ''' </summary>
    ''' <param name="objectsToPrint">Objekte, die gestempelt wurden und eine documentPrint-Property haben.</param>
    ''' <param name="fieldNameToSet">Propertyname des zu schreibenden Datums.</param>
    Private Shared Function SetPrintedDateByCommand(ByVal objectsToPrint As List(Of BaseClassData), fieldNameToSet As String) As Boolean
        ' Writes one timestamp into the given date field of each object, both in the database and
        ' in memory. PrintDocument ignores the result.
        Try
            ' Taken once, so all objects of one call get exactly the same printed date.
            Dim documentPrintDate As DateTime = DateTime.Now


            ' Nothing and an empty list both return False before any database access.
            If IsNothing(objectsToPrint) OrElse objectsToPrint.Count = 0 Then
                Return False
            End If

            ' The property is looked up on the first object's type only and reused for every
            ' object in the list.
            Dim pInfo As PropertyInfo = objectsToPrint(0).GetType.GetProperty(fieldNameToSet, BindingFlags.Instance Or BindingFlags.Public)

            For Each objToPrint In objectsToPrint

                ' Without a public property of that name, the function returns False before
                ' writing to any row.
                If Not IsNothing(pInfo) Then

                    ' The date is written as yyyy-MM-ddTHH:mm:ss.fff. The key column is the table
                    ' name plus "ID", so table Offer updates by OfferID.
                    DataBaseManager.ExecuteSQLCommand("UPDATE [dbo]." & objToPrint.tableName & " SET " & fieldNameToSet & " = '" & documentPrintDate.ToString("yyyy-MM-ddTHH:mm:ss.fff") & "' WHERE " & objToPrint.tableName & "ID = " & objToPrint.ID, objToPrint.RootNameSpace, True, IsolationLevel.ReadCommitted)
                    ' The in-memory value is set to the same timestamp that was just written to
                    ' the row.
                    pInfo.SetValue(objToPrint, documentPrintDate)
                    objToPrint.reloadMeFromDataBase(False)
                    ' Raises the object-changed notification after the reload, so listeners see
                    ' the object with the new date.
                    ObjectCreationManager.invokeObjectAddedOrChanged(objToPrint, objToPrint.RootNameSpace)

                Else
                    ' This branch is reached only on the first pass, because pInfo does not change
                    ' inside the loop.
                    Return False
                End If

            Next

            Return True
        Catch ex As Exception
            LogManager.logError(ex, "Could not set printedDate to field " + fieldNameToSet + " of objects in table " + objectsToPrint(0).tableName, True, True)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Liefert eine Liste von Objekten des Typs BaseClassData zurück. Je nach übergebenem Parametertyp.
    ''' </summary>
    ''' <param name="objParam">Liste von BaseClassData abgeleitete Objekte oder ein einzelnes Objekt</param>
    ''' <returns>Liste von BaseClassData abgeleiteten Objekten</returns>
    Private Shared Function getObjectListFromParameter(ByVal objParam As Object) As List(Of BaseClassData)
        ' Returns an empty list for any argument that is neither a BaseClassData nor a generic
        ' IList. Callers treat empty as an error. A Nothing argument throws, so public callers
        ' check for it first.
        Dim lstObjectsToPrint As New List(Of BaseClassData)
        ' A single object is wrapped as a one-element list. A generic IList is cast element by
        ' element, and a non-BaseClassData element throws InvalidCastException into the caller's
        ' Catch. Arrays are not generic types and give an empty list.
        If GetType(BaseClassData).IsAssignableFrom(objParam.GetType) Then
            'Einzelnes Element übergeben
            lstObjectsToPrint.Add(CType(objParam, BaseClassData))
        ElseIf objParam.GetType.IsGenericType AndAlso Not IsNothing(TryCast(objParam, IList)) Then

            'Liste übergeben
            lstObjectsToPrint = CType(objParam, IList).Cast(Of BaseClassData).ToList()
        End If


        If IsNothing(lstObjectsToPrint) Then
            lstObjectsToPrint = New List(Of BaseClassData)
        End If

        Return lstObjectsToPrint
    End Function

    ''' <summary>
    ''' Returns the PDF file path on success, or Nothing on any failure. PrintDocument uses exactly
    ''' this to decide whether output happened.
    ''' </summary>
    Private Shared Function CreatePDF(documentName As ReportName, dataToPrint As Object, exportType As PDFExportType, Optional ByVal parArray() As Object = Nothing, Optional showFile As Boolean = False, Optional addParArrToBaseObjectParam As Boolean = False) As String
        Dim printReport As ReportDocument = Nothing
        Try

            ' Only the exact report name is looked up. Copy relations play no part in PDF output.
            Dim usedPrintRelation As PrintRelation = getPrintRelation(documentName)
            Dim lstObjectsToPrint As List(Of BaseClassData) = getObjectListFromParameter(dataToPrint)

            If lstObjectsToPrint.Count = 0 Then
                LogManager.logError(Nothing, "Cannot print object(s). Object type is neither derived from BaseClassData, not a list of BaseClassdata objects, or an empty list.", True, True)
                Return Nothing
            End If


            Dim PrintRelationPath As String = String.Empty
            Dim PrinterPath As String = String.Empty

            ' The same rule as in printing: both paths from the relation, or otherwise the default
            ' report with no printer.
            If Not IsNothing(usedPrintRelation) AndAlso (Not IsNothing(usedPrintRelation.reportPath) And Not IsNothing(usedPrintRelation.printerPath)) Then
                PrintRelationPath = usedPrintRelation.reportPath.UNCPath
                PrinterPath = usedPrintRelation.printerPath.UNCPath
                LogManager.logDebug(documentName.ToString() & ": using printrelation " & usedPrintRelation.translatedDocumentName, True, Nothing)
            ElseIf Not IsNothing(SystemOptionsManager.GetDefaultReport(documentName)) Then
                PrintRelationPath = SystemOptionsManager.GetDefaultReport(documentName)
                PrinterPath = String.Empty
            End If

            ' An empty or missing report file skips to the log in the Else branch and returns
            ' Nothing.
            If Not String.IsNullOrEmpty(PrintRelationPath) AndAlso System.IO.File.Exists(PrintRelationPath) Then

                printReport = New ReportDocument()
                LogManager.logDebug("Loading report " & PrintRelationPath, True, Nothing)
                printReport.Load(PrintRelationPath)

                LogManager.logDebug("Report loaded. Setting database.", True, Nothing)
                setDataBase(printReport, DataBaseManager.DataBaseType.Standard, lstObjectsToPrint.First.RootNameSpace)

                Dim pdfFilepath As String = ""

                ' A single object passes its ID itself, while several objects pass the joined
                ' string: one object 12 gives 12, objects 12 and 15 give "12|15".
                Dim objectids = If(lstObjectsToPrint.Count = 1, CObj(lstObjectsToPrint.First.ID), CObj(String.Join(arraySeparationChar, lstObjectsToPrint.Select(Function(x) x.ID))))

                Dim objID = objectids
                Dim reportTitle As String = IO.Path.GetFileNameWithoutExtension(PrintRelationPath)
                If String.IsNullOrEmpty(reportTitle) Then
                    reportTitle = lstObjectsToPrint.First.tableName
                End If

                LogManager.logDebug("Database set. Setting Parameters.", True, Nothing)
                ' Without caller parameters, index 0 takes the IDs and index 1 the PDF token "P".
                If IsNothing(parArray) OrElse parArray.Count = 0 Then

                    printReport.SetParameterValue(0, objID)

                    printReport.SetParameterValue(1, ReportTypeToken(PrintType.PDF))

                    ' The folder is concatenated directly, so DefaultPDFFolder must end with a
                    ' path separator. An example result is Offer_12_ followed by the timestamp and
                    ' ".pdf".
                    pdfFilepath = SystemOptionsManager.DefaultPDFFolder & reportTitle & "_" & lstObjectsToPrint.First.ID & "_" & DateTime.Now().ToString("yyyy-MM-dd_HHmm_ss_fff") & ".pdf"

                Else

                    ' With caller parameters, they start at index 0, or at index 2 when the IDs
                    ' and token are placed in front of them.
                    Dim par As Integer = 0
                    ' The IDs go first only when requested and when the first object has been
                    ' saved. Otherwise the caller's values begin at index 0.
                    If addParArrToBaseObjectParam AndAlso lstObjectsToPrint.First.ID.HasValue Then
                        printReport.SetParameterValue(0, objID)
                        printReport.SetParameterValue(1, ReportTypeToken(PrintType.PDF))
                        pdfFilepath = SystemOptionsManager.DefaultPDFFolder & reportTitle & "_" & lstObjectsToPrint.First.ID & "_" & DateTime.Now().ToString("yyyy-MM-dd_HHmm_ss_fff") & ".pdf"
                        ' Two values and the flag give 0: IDs, 1: "P", 2 and 3: the values, and 4:
                        ' "P" again.
                        par = 2
                    End If
                    ' Each caller value takes the next index, in array order.
                    For i As Integer = 0 To parArray.Count - 1
                        printReport.SetParameterValue(par, parArray(i))
                        par += 1
                    Next
                    ' The token always follows the last caller value, even when it was already set
                    ' at index 1.
                    printReport.SetParameterValue(par, ReportTypeToken(PrintType.PDF))

                    ' With two or more values, the file name built in the ID branch is replaced by
                    ' one based on the first value.
                    If (parArray.Count > 1) Then
                        ' Colons are removed and slashes become spaces so that the value can be
                        ' used in a file name: "A/B:1" becomes "A B1".
                        pdfFilepath = SystemOptionsManager.DefaultPDFFolder & reportTitle & "_" & parArray(0).ToString().Replace(":", "").Replace("/", " ").Replace("\", " ") & "_" & DateTime.Now().ToString("yyyy-MM-dd_HHmm_ss_fff") & ".pdf"
                    Else
                        pdfFilepath = SystemOptionsManager.DefaultPDFFolder & reportTitle & "_RangePrint_" & DateTime.Now().ToString("yyyy-MM-dd_HHmm_ss_fff") & ".pdf"
                    End If
                End If

                ' Only when neither a default PDF printer nor a relation printer is configured
                ' does Crystal write the file itself. Otherwise a printer driver must produce it.
                If String.IsNullOrEmpty(SystemOptionsManager.DefaultPDFPrinter) And String.IsNullOrEmpty(PrinterPath) Then
                    LogManager.logDebug("Exporting PDF to " & pdfFilepath, True, Nothing)
                    printReport.ExportToDisk(ExportFormatType.PortableDocFormat, pdfFilepath)
                Else
                    LogManager.logDebug("Custom PDF printer will be used. It is important that the PDF printer is set up to save the file using the job name as file name in the default PDF folder automatically, otherwise it cannot be found ", True, Nothing)

                    ' The job title carries the intended file name, which is how the PDF printer
                    ' is told which file to create.
                    Dim PRO As PrintReportOptions = New PrintReportOptions()
                    Dim Rpt As PrintOutputController = New PrintOutputController
                    ' The report's own print controller sends the job with the options below.
                    Rpt = printReport.ReportClientDocument.PrintOutputController

                    PRO.JobTitle = IO.Path.GetFileName(pdfFilepath)


                    ' A relation printer takes precedence over the default PDF printer.
                    If String.IsNullOrEmpty(PrinterPath) Then
                        printReport.PrintOptions.PrinterName = SystemOptionsManager.DefaultPDFPrinter
                        Using PrintDoc As New PrintDocument
                            PRO.PrinterName = SystemOptionsManager.DefaultPDFPrinter
                            LogManager.logDebug("Creating PDF using custom PDF printer: " & SystemOptionsManager.DefaultPDFPrinter, True, Nothing)
                            printReport.PrintOptions.CustomPaperSource = PrintDoc.DefaultPageSettings.PaperSource
                        End Using
                    Else
                        ' Both the report options and the job options name the relation printer,
                        ' so the job goes there.
                        printReport.PrintOptions.PrinterName = PrinterPath
                        Using PrintDoc As New PrintDocument
                            PrintDoc.PrinterSettings.PrinterName = PrinterPath
                            PRO.PrinterName = PrinterPath
                            LogManager.logDebug("Creating PDF using custom PDF printer: " & PrinterPath, True, Nothing)
                            printReport.PrintOptions.CustomPaperSource = PrintDoc.DefaultPageSettings.PaperSource
                        End Using


                    End If
                    ' Without a controller nothing is sent, and the later file check fails.
                    If Not IsNothing(Rpt) Then
                        Rpt.PrintReport(PRO)
                    End If

                End If
                ' Closed before the file check, because the PDF already exists or is being written
                ' by the printer.
                printReport.Close()

                'create mail if necessary
                'otherwise show file if this is the desired PDFExportType
                If System.IO.File.Exists(pdfFilepath) Then
                    Select Case exportType
                        ' The two mail variants differ only in the last argument to CreateMail. A
                        ' False result from the helper leaves the Select, and the function returns
                        ' Nothing.
                        Case PDFExportType.CreateMail
                            If HelperClasses.MailAndFaxHelper.CreateMail(pdfFilepath, usedPrintRelation, lstObjectsToPrint.First, "", "", "", True, False) Then
                                Return pdfFilepath
                            End If
                        Case PDFExportType.CreateAndSendSMTPMail
                            If HelperClasses.MailAndFaxHelper.CreateMail(pdfFilepath, usedPrintRelation, lstObjectsToPrint.First, "", "", "", True, True) Then
                                Return pdfFilepath
                            End If

                        ' SaveOnly and CreateFaxMail both end here: they log, optionally open the
                        ' file, and return its path.
                        Case Else
                            LogManager.logInfo("Dokument wurde als PDF gespeichert.", True, True)

                            If showFile Then
                                System.Diagnostics.Process.Start(pdfFilepath, 3)
                            End If

                            Return pdfFilepath
                    End Select
                ElseIf exportType = PDFExportType.CreateMail Or exportType = PDFExportType.CreateFaxMail Then
                    LogManager.logDebug("Cannot create Mail, PDF file not found: " & pdfFilepath, True, Nothing)
                End If
            Else
                ' No usable report was found, so no file is written and Nothing is returned.
                LogManager.logError(Nothing, "Report " & documentName.ToString() & " nicht gefunden: " & PrintRelationPath & ". PDF kann nicht erstellt werden.", True, True)
            End If

        Catch reportExc As CrystalDecisions.Shared.CrystalReportsException
            ' Crystal errors are logged with the message, the stack trace and any inner message,
            ' and the report is closed if it was loaded.
            LogManager.logError(Nothing, "CrystalReports hat einen Fehler beim Erzeugen der PDF geworfen: " & reportExc.Message & Environment.NewLine & reportExc.StackTrace & Environment.NewLine & If(IsNothing(reportExc.InnerException), "", reportExc.InnerException.Message), True, True)
            If Not IsNothing(printReport) Then printReport.Close()
        Catch e As Exception
            LogManager.logError(e, "PDF konnte nicht erzeugt werden. ", True, True)
            If Not IsNothing(printReport) Then printReport.Close()
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Points the report and each of its subreports at the database configured for RootNameSpace.
    ''' Callers do this right after loading a report, so that it reads from the current database
    ''' rather than the one saved in the file.
    ''' </summary>
    Private Shared Function setDataBase(printReport As ReportDocument, database As DataBaseManager.DataBaseType, RootNameSpace As String)
        Try
            Dim csb As New SqlClient.SqlConnectionStringBuilder

            ' Standard uses the namespace's main connection string, falling back to its
            ' IWiWaConnectionString. WiWa uses that second string directly.
            Select Case database
                Case DataBaseManager.DataBaseType.Standard
                    csb.ConnectionString = ConfigManager.getConfig(RootNameSpace).IConnectionString
                    ' An empty main string falls back to the namespace's second connection string.
                    If csb.ConnectionString = "" Then
                        csb.ConnectionString = ConfigManager.getConfig(RootNameSpace).IWiWaConnectionString
                    End If
                Case DataBaseManager.DataBaseType.WiWa
                    csb.ConnectionString = ConfigManager.getConfig(RootNameSpace).IWiWaConnectionString
            End Select

            ' If the namespace config still gives nothing, the global connection string is used.
            If csb.ConnectionString = "" Then
                csb.ConnectionString = GalveToConfig.WiWaConnectionString
            End If

            ' With integrated security only the server and catalog are set and the trusted flag is
            ' passed. Otherwise the user ID and password from the string are applied.
            If csb.IntegratedSecurity Then
                For Each con As CrystalDecisions.Shared.IConnectionInfo In printReport.DataSourceConnections
                    con.SetConnection(csb.DataSource, csb.InitialCatalog, True)
                Next

                ' Subreports keep their own connections and have to be set one by one, or they
                ' would still query the database saved in the file.
                For Each sub_report As ReportDocument In printReport.Subreports
                    For Each con As CrystalDecisions.Shared.IConnectionInfo In sub_report.DataSourceConnections
                        con.SetConnection(csb.DataSource, csb.InitialCatalog, True)
                    Next
                Next
            Else
                ' The same server and catalog are applied, with SQL login credentials instead of
                ' the trusted flag.
                For Each con As CrystalDecisions.Shared.IConnectionInfo In printReport.DataSourceConnections
                    con.SetConnection(csb.DataSource, csb.InitialCatalog, csb.UserID, csb.Password)
                Next

                For Each sub_report As ReportDocument In printReport.Subreports
                    For Each con As CrystalDecisions.Shared.IConnectionInfo In sub_report.DataSourceConnections
                        con.SetConnection(csb.DataSource, csb.InitialCatalog, csb.UserID, csb.Password)
                    Next
                Next
            End If


        Catch ex As Exception
            ' Errors are logged and False is returned. The callers ignore the result and go on to
            ' fill parameters.
            LogManager.logError(ex, "Die Datenbankverbindung im Report konnte nicht gesetzt werden.", True, True)
            Return False
        End Try

        ' True means the connection info was applied, not that a connection was opened.
        Return True
    End Function


    ''' <summary>
    ''' Chooses what CreatePDF does with the finished file. Only CreateMail and
    ''' CreateAndSendSMTPMail have their own branches, and the other two save and return the path.
    ''' </summary>
    Private Enum PDFExportType
        SaveOnly
        CreateMail
        CreateAndSendSMTPMail
        CreateFaxMail
    End Enum


    ''' <summary>
    ''' Set once the installed printers have been listed, so that PrintStatistics logs that list
    ''' only once per process.
    ''' </summary>
    Private Shared displayedPrinterNames As Boolean = False
End Class
End Namespace
