Imports System.Data.SqlClient
Imports GalveTo
Imports GalveTo.DBs

''' <summary>
''' The records as the screens use them: built from the data layer's rows and read back with
''' their references, the equality rule for editing several plates at once, the Error texts that stop
''' Save, Save going through the database class, and a copy for a new record losing its ID.
''' Rows use the IDs 200-299.
''' </summary>
Public Class RecordsTests

    Private Const RNS As String = "GalveTo"

    ''' <summary>A site, two stock locations, a material, an article and a plate that lies on location 201.</summary>
    Private Shared Sub addPlateRows()
        TestData.Prepare()
        If TestData.Table("Plate").Select("PlateID = 201").Length > 0 Then Return
        TestData.AddRow("Site", "SiteID", 201, "Name", "Straubing")
        TestData.AddRow("StockLocation", "StockLocationID", 201, "Name", "Regal 1", "Capacity", 3500D, "ProductionLocation", False, "SiteID", 201, "Archived", False)
        TestData.AddRow("StockLocation", "StockLocationID", 202, "Name", "Säge", "Capacity", 3500D, "ProductionLocation", True, "SiteID", 201, "Archived", False)
        TestData.AddRow("MaterialType", "MaterialTypeID", 201, "Name", "Aluminium", "Price", 4.5D, "Density", 2.7D, "Archived", False)
        TestData.AddRow("Article", "ArticleID", 201, "ArticleNo", "AL-5", "Description", "Alu 5mm", "MaterialTypeID", 201, "Archived", False)
        TestData.AddRow("Plate", "PlateID", 201, "ArticleID", 201, "StockLocationID", 201, "PreviousStockLocationID", 202, "SiteID", 201,
                        "Archived", False, "Transport", False, "SizeX", 3000, "SizeY", 1500.5D, "MeasuredZ", 5D, "ForeignMaterial", False,
                        "PalletNo", "P-9", "APZNo", "4711")
    End Sub

    Private Shared Function plate201() As Plate
        addPlateRows()
        Return CType(ObjectCreationManager.getObjectByID(201, GetType(Plate), RNS), Plate)
    End Function

    ''' <summary>The lines LogManager adds to today's log file while the action runs.</summary>
    Private Shared Function loggedDuring(action As Action) As String
        Dim logFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "GalveTo", "Log", "GalveTo_" & Date.Now.ToString("yyyy-MM-dd") & ".log")
        Dim before As Long = If(File.Exists(logFile), New FileInfo(logFile).Length, 0)
        action()
        If Not File.Exists(logFile) Then Return ""
        Using fs As New FileStream(logFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            fs.Seek(before, SeekOrigin.Begin)
            Return New StreamReader(fs).ReadToEnd
        End Using
    End Function

    Private Shared Function database() As BaseDB
        Return CType(DataBaseManager.DataBase(RNS), BaseDB)
    End Function

    <Fact>
    Public Sub PlateFromItsRowReadsArticleStockLocationAndSite()
        Dim p As Plate = plate201()
        Assert.Equal("Alu 5mm - AL-5", p.article.descriptionAndAPZ)
        Assert.Equal("Aluminium", p.article.materialType.name)
        Assert.Equal("Regal 1", p.stockLocation.name)
        Assert.False(p.stockLocation.productionLocation)
        Assert.Equal("Säge", p.previousStockLocation.name)
        Assert.Equal("Straubing", p.site.name)
        Assert.Equal("Straubing", p.stockLocation.site.name)
        Assert.Equal(1500.5D, p.sizeY)
        ' A default size reads its three sizes from its row.
        Dim size As New DefaultSize(TestData.AddRow("DefaultSize", "DefaultSizeID", 201, "Description", "Großformat", "SizeX", 3000, "SizeY", 1500, "SizeZ", 5, "IsInactive", False))
        Assert.Equal({3000, 1500, 5}, {size.sizeX, size.sizeY, size.sizeZ})
        ' NULL columns: the stock tab counts the reservation text; only a deleted plate has a deletedComment.
        Assert.Equal("", p.reservedComment)
        Assert.Null(p.deletedComment)

        ' A plate given another location (return from production) reads that location, not the one it had loaded.
        Dim moved As New Plate(TestData.Table("Plate").Select("PlateID = 201").First)
        Assert.Equal("Regal 1", moved.stockLocation.name)
        moved.stockLocationID = 202
        Assert.Equal("Säge", moved.stockLocation.name)
        moved.previousStockLocation = Nothing
        Assert.Null(moved.previousStockLocationID)
    End Sub

    <Fact>
    Public Sub ObjectTypesAreLookedUpByGroupAndNeverCreated()
        TestData.Prepare()
        ' The snapshot holds the types the schema script seeds: 1 Eingang, 6 Produktion zu Lager, 7 Umlagerung, 8 Drucker.
        Dim rotations As List(Of ObjectType) = ObjectType.getTypeListForTypeGroup("StockRotation")
        Assert.Contains(1, rotations.Select(Function(t) t.ID.Value))
        Assert.Contains(6, rotations.Select(Function(t) t.ID.Value))
        Assert.DoesNotContain(8, rotations.Select(Function(t) t.ID.Value))
        Assert.DoesNotContain(1, ObjectType.getTypeListForTypeGroup("UNCPath", RNS, False).Select(Function(t) t.ID.Value))

        ' By the enum member's description.
        Assert.Equal(1, ObjectType.getStockRotationType(ObjectType.StockRotationTypes.Incoming).ID.Value)
        Assert.Equal(6, ObjectType.getStockRotationType(ObjectType.StockRotationTypes.ProductionToStorage).ID.Value)
        Assert.Equal("D", ObjectType.getUNCType(ObjectType.UNCTypes.Printer).typeToken)

        ' A type the database does not hold is not made up.
        Dim table As DataTable = TestData.Table("ObjectType")
        Dim relocation As Object() = table.Rows.Find(7).ItemArray
        table.Rows.Remove(table.Rows.Find(7))
        Try
            Dim count As Integer = table.Rows.Count
            Assert.Null(ObjectType.getStockRotationType(ObjectType.StockRotationTypes.Relocation))
            Assert.Equal(count, table.Rows.Count)
        Finally
            table.Rows.Add(relocation).AcceptChanges()
        End Try
    End Sub

    <Fact>
    Public Sub PlatesAreEqualOnlyInEveryFieldTheEditDialogWritesBack()
        addPlateRows()
        Dim row As DataRow = TestData.Table("Plate").Select("PlateID = 201").First
        Dim a As New Plate(row)
        Dim b As New Plate(row)
        b.plateID = 299
        b.stockLocationID = 202
        Assert.True(Plate.arePlatesInListEqual(New List(Of Plate) From {a, b}))
        Assert.True(Plate.arePlatesInListEqual(New List(Of Plate)))
        Assert.False(Plate.arePlatesInListEqual(Nothing))

        b.reservedComment = "Kunde X"
        Assert.False(Plate.arePlatesInListEqual(New List(Of Plate) From {a, b}))
        b.reservedComment = ""
        b.apzNo = "4712"
        Assert.False(Plate.arePlatesInListEqual(New List(Of Plate) From {a, b}))
    End Sub

    <Fact>
    Public Sub ErrorTextsStopSaveBeforeTheDatabase()
        TestData.Prepare()
        Dim p As New Plate(True)
        Assert.Equal("Es wurde kein Artikel angegeben." & Environment.NewLine, p.Error)
        Dim result As Integer? = 0
        Dim log As String = loggedDuring(Sub() result = p.Save())
        Assert.Null(result)
        Assert.Contains("enthält Fehler, Speichern wird abgebrochen. Es wurde kein Artikel angegeben.", log)
        Assert.DoesNotContain("INSERT INTO", log)

        Dim loc As New StockLocation(True)
        Assert.Equal("Die Bezeichnung darf nicht leer sein." & Environment.NewLine & "Es wurde kein Standort angegeben." & Environment.NewLine, loc.Error)
        loc.name = "Regal 2"
        loc.siteID = 201
        Assert.Equal("", loc.Error)
        Dim move As New StockRotation(True) With {.plateID = 201}
        Assert.Equal("Es wurde keine Bewegungsart angegeben." & Environment.NewLine, move.Error)
    End Sub

    <Fact>
    Public Sub SaveSendsTheRecordThroughTheDatabaseClass()
        addPlateRows()
        Dim p As New Plate(True) With {.articleID = 201, .stockLocationID = 201, .siteID = 201, .sizeX = 2000, .sizeY = 1000D, .apzNo = "4711"}
        Dim result As Integer? = 0
        ' No server: the write is built and sent, and fails at the connection (given up after a second).
        Dim shipped As String = Configs.GalveToConfig.ConnectionString
        Configs.GalveToConfig.ConnectionString = shipped & ";Connect Timeout=1"
        Dim log As String
        Try
            log = loggedDuring(Sub() result = p.Save())
        Finally
            Configs.GalveToConfig.ConnectionString = shipped
        End Try
        Assert.Null(result)
        Assert.Null(p.ID)
        Assert.Contains("Fehler beim Schreiben von Plate: INSERT INTO [dbo].Plate (", log)

        ' What is sent: every column of the table except the key, each from the record's property.
        Dim cmd As SqlCommand = database().getWriteCommand(p)
        Dim sent = cmd.Parameters.Cast(Of SqlParameter).ToDictionary(Function(x) x.ParameterName, Function(x) x.Value)
        Dim columns = TestData.Table("Plate").Columns.Cast(Of DataColumn).Select(Function(c) "@" & c.ColumnName).Where(Function(c) c <> "@PlateID")
        Assert.Equal(columns.OrderBy(Function(c) c), sent.Keys.OrderBy(Function(c) c))
        Assert.Equal(201, sent("@ArticleID"))
        Assert.Equal(1000D, sent("@SizeY"))
        Assert.Equal("4711", sent("@APZNo"))
        Assert.Equal(DBNull.Value, sent("@PreviousStockLocationID"))
        Assert.Equal(DBNull.Value, sent("@DeletedComment"))

        ' A stored plate is updated in its own row; a movement is written with its type and the old location.
        Dim stored As Plate = plate201()
        Dim update As SqlCommand = database().getWriteCommand(stored)
        Assert.StartsWith("UPDATE [dbo].Plate SET ", update.CommandText)
        Assert.Equal(201, update.Parameters("@PlateID").Value)
        Dim move As New StockRotation(True) With {.plate = stored, .rotationTypeID = 201, .fromStockLocation = stored.previousStockLocation}
        Dim moveSent As SqlCommand = database().getWriteCommand(move)
        Assert.Equal(201, moveSent.Parameters("@PlateID").Value)
        Assert.Equal(202, moveSent.Parameters("@FromStockLocationID").Value)
    End Sub

    <Fact>
    Public Sub NewRecordFromAnExistingOneHasNoID()
        Dim original As Plate = plate201()
        Dim copy As Plate = CType(original.CloneForNewGUI(True, Nothing), Plate)
        Assert.Null(copy.ID)
        Assert.True(copy.isModified)
        Assert.Equal(201, copy.articleID.Value)
        Assert.Equal(201, original.ID.Value)
        Assert.StartsWith("INSERT INTO", database().getWriteCommand(copy).CommandText)

        ' Every record class: a record read from its row loses its key, so its Save inserts a new row.
        For Each t As Type In {GetType(Article), GetType(ArticleGroup), GetType(Site), GetType(Transport), GetType(PrintRelation),
                               GetType(UNCPath), GetType(DefaultSize), GetType(StockLocation), GetType(MaterialType), GetType(ObjectType),
                               GetType(State), GetType(StockRotation), GetType(Dictionary), GetType(ArticleTrackingNumber)}
            Dim tab As DataTable = TestData.Table(ObjectCreationManager.getTableName(t))
            Dim row As DataRow = tab.NewRow
            row(tab.TableName & "ID") = 299
            Dim record As BaseClassData = CType(Activator.CreateInstance(t, row), BaseClassData)
            Assert.Equal(299, record.ID.Value)
            record.CreateNewGUIObject(True)
            Assert.Null(record.ID)
        Next
    End Sub

End Class
