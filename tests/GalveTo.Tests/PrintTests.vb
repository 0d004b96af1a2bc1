Imports System.Reflection
Imports GalveTo
Imports GalveTo.ACLs
Imports GalveTo.DBs
Imports GalveTo.RBPrint

''' <summary>
''' The transport jobs without a printer or server: PrintManager writes the PDF through the Crystal Reports
''' stand-in, which lists the report file and the parameters it was given; the records of a completed or
''' redirected transport give the UPDATE the writer would send.
''' </summary>
Public Class PrintTests

    ''' <summary>PrintDocument to PDF into a folder of its own (option DefaultPDFFolder); returns the text of the PDF.</summary>
    Private Shared Function printToPdf(documentName As ReportName, dataToPrint As Object, folderName As String) As String
        ' The folder is deleted and created again, so the one .pdf found at the end can only come
        ' from this print; a file left from an earlier run would make Single throw.
        Dim folder As String = Path.Combine(TestData.SnapshotFolder, folderName)
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Directory.CreateDirectory(folder)
        ' A SysOpt row with ID 700 gives the folder, with a trailing directory separator, as the
        ' DefaultPDFFolder option while PrintDocument runs.
        Dim opt As DataRow = TestData.AddRow("SysOpt", "SysOptID", 700, "Name", "DefaultPDFFolder", "Value", folder & Path.DirectorySeparatorChar)
        Try
            Assert.True(PrintManager.PrintDocument(documentName, PrintType.PDF, dataToPrint))
        Finally
            ' Removing the row in Finally also runs when the print fails, so later calls can add
            ' their own row with ID 700 and read their own folder.
            opt.Table.Rows.Remove(opt)
        End Try
        ' Code page 1252 reads the PDF bytes as text, so the report path and the parameter lines
        ' can be searched with Contains.
        Return File.ReadAllText(Directory.GetFiles(folder, "*.pdf").Single, Text.Encoding.GetEncoding(1252))
    End Function

    ''' <summary>PrintManager keeps the user and its relations for the process; the tests set and reset them.</summary>
    Private Shared Sub setPrintUser(user As Users)
        ' PrintManager keeps these values in private Shared fields, so reflection is the only way
        ' the tests reach them.
        Dim t As Type = GetType(PrintManager)
        t.GetField("_currentUser", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, user)
        ' The relation list and its isDataInitialized flag are cleared together with the user, so
        ' no list read for an earlier user carries over into the next test.
        t.GetField("_printRelationList", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
        t.GetField("isDataInitialized", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, False)
    End Sub

    <Fact>
    Public Sub TransportPdfUsesTheShippedReportWithTheSiteAsParameter()
        TestData.Prepare()
        ' With no user, no print relation applies and the default Reports\Transport.rpt is
        ' printed.
        setPrintUser(Nothing)
        Dim site As Site = CType(ObjectCreationManager.getObjectByID(1, GetType(Site), "GalveTo"), Site)

        Dim pdf As String = printToPdf(ReportName.TransportPDF, site, "pdf700")

        ' Each check ends in a closing parenthesis because the PDF text writes the report file and
        ' each parameter inside parentheses; parameter 0 is site 1's ID.
        Assert.Contains(Path.Combine("Reports", "Transport.rpt") & ")", pdf)
        Assert.Contains("(Parameter 0: 1)", pdf)
        Assert.Contains("(Parameter 1: P)", pdf)
        Assert.Contains("(Transportliste)", pdf)
    End Sub

    <Fact>
    Public Sub UsersPrintRelationWinsOverTheDefaultReport()
        TestData.Prepare()
        Dim userReport As String = Path.Combine(TestData.SnapshotFolder, "UserTransport.rpt")
        Dim otherReport As String = Path.Combine(TestData.SnapshotFolder, "OtherTransport.rpt")
        File.WriteAllText(userReport, "Transportliste des Benutzers")
        File.WriteAllText(otherReport, "Transportliste eines anderen Benutzers")
        ' An empty printer entry exports the relation's report straight to disk.
        TestData.AddRow("UNCPath", "UNCPathID", 700, "UNCPath", userReport, "UNCDescription", "TransportPDF")
        ' Row 701 is the printer entry of every relation; row 702 is the lower-case "Copy" variant
        ' of the document name; row 703 holds the other user's report.
        TestData.AddRow("UNCPath", "UNCPathID", 701, "UNCPath", "", "UNCDescription", "PDF-Drucker")
        TestData.AddRow("UNCPath", "UNCPathID", 702, "UNCPath", otherReport, "UNCDescription", "transportpdfcopy")
        TestData.AddRow("UNCPath", "UNCPathID", 703, "UNCPath", otherReport, "UNCDescription", "TransportPDF")
        ' Relations 700 and 701 belong to user 700, while 702 belongs to user 701 and must not be
        ' returned.
        TestData.AddRow("PrintRelation", "PrintRelationID", 700, "UsersID", 700, "ReportPathID", 700, "PrinterPathID", 701, "NumberOfCopies", 1)
        TestData.AddRow("PrintRelation", "PrintRelationID", 701, "UsersID", 700, "ReportPathID", 702, "PrinterPathID", 701, "NumberOfCopies", 1)
        TestData.AddRow("PrintRelation", "PrintRelationID", 702, "UsersID", 701, "ReportPathID", 703, "PrinterPathID", 701, "NumberOfCopies", 1)
        setPrintUser(New Users() With {.usersID = 700})
        Try
            ' The document's relations of this user only, with its "Copy" variant.
            Assert.Equal({700, 701}, PrintManager.getPrintRelations(ReportName.TransportPDF).Select(Function(r) r.ID.Value).OrderBy(Function(i) i))
            Assert.Empty(PrintManager.getPrintRelations(ReportName.TransportPrint))

            Dim pdf As String = printToPdf(ReportName.TransportPDF, ObjectCreationManager.getObjectByID(2, GetType(Site), "GalveTo"), "pdf701")
            Assert.Contains("UserTransport.rpt)", pdf)
            Assert.Contains("(Parameter 0: 2)", pdf)
            ' "UserTransport.rpt)" itself contains "Transport.rpt)", so the user's report is cut
            ' out first; without the Replace this check would always fail.
            Assert.DoesNotContain("Transport.rpt)", pdf.Replace("UserTransport.rpt)", ""))

            ' A relation stored later counts once the relations are read again.
            TestData.AddRow("PrintRelation", "PrintRelationID", 703, "UsersID", 700, "ReportPathID", 700, "PrinterPathID", 701, "NumberOfCopies", 1)
            ' Relation 703 is added after the list was read, and it appears only after this
            ' reload.
            PrintManager.reloadPrintRelationsFromDB()
            Assert.Equal({700, 701, 703}, PrintManager.getPrintRelations(ReportName.TransportPDF).Select(Function(r) r.ID.Value).OrderBy(Function(i) i))
        Finally
            ' The user is reset in Finally, so a failed assertion leaves no user set for the other
            ' print tests.
            setPrintUser(Nothing)
        End Try
    End Sub

    Private Shared Function parameters(cmd As SqlClient.SqlCommand) As Dictionary(Of String, Object)
        Return cmd.Parameters.Cast(Of SqlClient.SqlParameter).ToDictionary(Function(p) p.ParameterName, Function(p) p.Value)
    End Function

    <Fact>
    Public Sub CompletingATransportAndChangingItsTargetChangeTheRecords()
        TestData.Prepare()
        ' Site 703 and location 704 on site 2 are the new targets; plate 705 is in transport;
        ' transports 706 and 707 both run from site 1 to site 2.
        TestData.AddRow("Site", "SiteID", 703, "Name", "Straubing")
        TestData.AddRow("StockLocation", "StockLocationID", 704, "Name", "Regal E1", "Capacity", 3500D, "ProductionLocation", False, "SiteID", 2, "Archived", False)
        TestData.AddRow("Plate", "PlateID", 705, "ArticleID", 7, "SiteID", 1, "Archived", False, "Transport", True)
        TestData.AddRow("Transport", "TransportID", 706, "PlateID", 705, "OriginSiteID", 1, "TargetSiteID", 2, "Complete", False)
        TestData.AddRow("Transport", "TransportID", 707, "PlateID", 705, "OriginSiteID", 1, "TargetSiteID", 2, "Complete", False)

        ' As UCTabTransport.finishTransportToTargetSite: the plate arrives at the chosen location of the target site.
        Dim t As Transport = CType(ObjectCreationManager.getObjectByID(706, GetType(Transport), "GalveTo"), Transport)
        t.plate.transport = False
        t.plate.stockLocation = CType(ObjectCreationManager.getObjectByID(704, GetType(StockLocation), "GalveTo"), StockLocation)
        ' The plate takes the target site of the transport, which is 2, and that value is expected
        ' in @SiteID below.
        t.plate.siteID = t.targetSiteID
        t.complete = True
        Dim plateUpdate = parameters(BaseDB.BuildUpdateCommand(t.plate, TestData.Table("Plate")))
        Assert.Equal(False, plateUpdate("@Transport"))
        Assert.Equal(704, plateUpdate("@StockLocationID"))
        Assert.Equal(2, plateUpdate("@SiteID"))
        ' The plate's own ID is sent as @PlateID, which picks the row the UPDATE changes.
        Assert.Equal(705, plateUpdate("@PlateID"))
        Assert.Equal(True, parameters(BaseDB.BuildUpdateCommand(t, TestData.Table("Transport")))("@Complete"))

        ' As changeTransportTargetSite: only the target changes.
        Dim other As Transport = CType(ObjectCreationManager.getObjectByID(707, GetType(Transport), "GalveTo"), Transport)
        ' Only the target is changed: the origin stays 1 and Complete stays False in the command.
        other.targetSiteID = 703
        Dim transportUpdate = parameters(BaseDB.BuildUpdateCommand(other, TestData.Table("Transport")))
        Assert.Equal(703, transportUpdate("@TargetSiteID"))
        Assert.Equal(1, transportUpdate("@OriginSiteID"))
        Assert.Equal(False, transportUpdate("@Complete"))
        ' targetSite is read from the new ID, so it returns site 703, Straubing.
        Assert.Equal("Straubing", other.targetSite.name)
    End Sub

End Class
