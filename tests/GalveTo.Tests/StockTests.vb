Imports System.Data.SqlClient
Imports GalveTo
Imports GalveTo.DBs

''' <summary>
''' The plate jobs of the stock, plate list and production pages, without WPF: the steps of
''' BaseTabGalveTo, windowReservePlate, windowChangeStockLocation and windowReturnPlate taken on the
''' records, and the write command the object writer sends for them (no server here, so the write
''' itself is not run). Rows: stock location 601 (site 1), production location 602 (site 1),
''' plates 601-607 of article 7 (one plate a test: offline, CancelEdit cannot
''' reload a record from the server, so a changed plate stays changed in the cache).
''' </summary>
Public Class StockTests

    Private Shared ReadOnly rowsLock As New Object

    Private Shared Sub prepareRows()
        SyncLock rowsLock
            TestData.Prepare()
            If Not IsNothing(TestData.Table("StockLocation").Rows.Find(601)) Then Return
            TestData.AddRow("StockLocation", "StockLocationID", 601, "Name", "Regal 601", "Capacity", 3500D, "ProductionLocation", False, "SiteID", 1, "Archived", False)
            TestData.AddRow("StockLocation", "StockLocationID", 602, "Name", "Säge 602", "Capacity", 3500D, "ProductionLocation", True, "SiteID", 1, "Archived", False)
            For id As Integer = 601 To 607
                Dim inProduction As Boolean = id >= 603
                TestData.AddRow("Plate", "PlateID", id, "ArticleID", 7, "StockLocationID", If(inProduction, 602, 601), "PreviousStockLocationID", If(inProduction, CType(601, Object), Nothing),
                                "SiteID", 1, "Archived", False, "Transport", False, "SizeX", 3000, "SizeY", 1500D, "ForeignMaterial", False)
            Next
            ' The stock movement types of the schema's seed rows.
            Dim typeID As Integer = 601
            For Each typeText In {"Eingang", "Transport", "Archiviert", "Gelöscht", "Lager zu Produktion", "Produktion zu Lager", "Umlagerung"}
                If TestData.Table("ObjectType").Select("TypeGroup = 'StockRotation' AND TypeText = '" & typeText & "'").Length = 0 Then
                    TestData.AddRow("ObjectType", "ObjectTypeID", typeID, "TypeGroup", "StockRotation", "TypeText", typeText, "TypeToken", typeText.Substring(0, 1))
                End If
                typeID += 1
            Next
        End SyncLock
    End Sub

    Private Shared Function plateOf(id As Integer) As Plate
        prepareRows()
        Return CType(ObjectCreationManager.getObjectByID(id, GetType(Plate), "GalveTo"), Plate)
    End Function

    Private Shared Function rotationTypeID(typeText As String) As Integer
        Return CInt(TestData.Table("ObjectType").Select("TypeGroup = 'StockRotation' AND TypeText = '" & typeText & "'").First()("ObjectTypeID"))
    End Function

    ''' <summary>The stock movement as ObjectCreationManager.createAndSaveStockRotation fills it.</summary>
    Private Shared Function rotation(p As Plate, type As ObjectType.StockRotationTypes, fromLocation As StockLocation) As StockRotation
        Dim r As New StockRotation(True)
        r.RootNameSpace = p.RootNameSpace
        r.plate = p
        r.rotationType = ObjectType.getStockRotationType(type)
        r.fromStockLocation = fromLocation
        Return r
    End Function

    <Fact>
    Public Sub ReservationIsWrittenAndUndone()
        Dim p As Plate = plateOf(601)
        ' windowReservePlate: the text of the dialog on every plate.
        p.BeginNestedEdit(p, False, True, False)
        p.reservedComment = "Auftrag 4711"
        Dim cmd As SqlCommand = writeCommand(p)
        Assert.StartsWith("UPDATE", cmd.CommandText)
        Assert.EndsWith("WHERE PlateID = @PlateID", cmd.CommandText)
        Assert.Equal(601, param(cmd, "PlateID"))
        Assert.Equal("Auftrag 4711", param(cmd, "ReservedComment"))

        ' deleteReservation: an empty text.
        p.reservedComment = ""
        Assert.Equal("", param(writeCommand(p), "ReservedComment"))
        p.CancelEdit(p)
    End Sub

    <Fact>
    Public Sub ArchiveAndDeleteWriteThePlateAndAStockRotationOfTheirType()
        ' archivePlateList without a reason (archive) and with one (delete).
        For Each reason In {"", "Bruch"}
            Dim p As Plate = plateOf(If(reason = "", 602, 603))
            Dim location As StockLocation = p.stockLocation
            p.BeginNestedEdit(p, False, True, False)
            p.archived = True
            p.deletedComment = If(reason = "", "", "[Gelöscht] " & reason)
            Dim cmd As SqlCommand = writeCommand(p)
            Assert.Equal(True, param(cmd, "Archived"))
            Assert.Equal(p.deletedComment, param(cmd, "DeletedComment"))

            Dim r As StockRotation = rotation(p, If(String.IsNullOrEmpty(p.deletedComment), ObjectType.StockRotationTypes.Archived, ObjectType.StockRotationTypes.Deleted), location)
            Assert.Equal("", r.Error)
            Dim insert As SqlCommand = writeCommand(r)
            Assert.StartsWith("INSERT INTO", insert.CommandText)
            Assert.Equal(p.plateID.Value, param(insert, "PlateID"))
            Assert.Equal(rotationTypeID(If(reason = "", "Archiviert", "Gelöscht")), param(insert, "RotationTypeID"))
            Assert.Equal(location.stockLocationID.Value, param(insert, "FromStockLocationID"))
            p.CancelEdit(p)
        Next
    End Sub

    <Fact>
    Public Sub TransferIntoTransportCreatesATransportFromThePreviousStockLocation()
        ' transferInTransport with a plate in production: back to its previous stock location first.
        Dim p As Plate = plateOf(604)
        Dim target As Site = CType(ObjectCreationManager.getObjectByID(2, GetType(Site), "GalveTo"), Site)
        Assert.NotEqual(target.siteID, p.siteID)
        p.BeginNestedEdit(p, False, True, False)
        p.transport = True
        If IsNothing(p.stockLocation) OrElse p.stockLocation.productionLocation Then
            If Not IsNothing(p.previousStockLocation) Then
                p.stockLocation = p.previousStockLocation
                p.previousStockLocation = Nothing
            End If
        End If
        Dim t As New Transport
        t.BeginNestedEdit(t, False, True, False)
        t.plate = p
        t.originSiteID = p.stockLocation.siteID
        t.targetSiteID = target.siteID
        t.complete = False

        Dim insert As SqlCommand = writeCommand(t)
        Assert.StartsWith("INSERT INTO", insert.CommandText)
        Assert.Equal(604, param(insert, "PlateID"))
        Assert.Equal(1, param(insert, "OriginSiteID"))
        Assert.Equal(2, param(insert, "TargetSiteID"))
        Assert.Equal(False, param(insert, "Complete"))
        Dim update As SqlCommand = writeCommand(p)
        Assert.Equal(True, param(update, "Transport"))
        Assert.Equal(601, param(update, "StockLocationID"))
        Assert.Equal(DBNull.Value, param(update, "PreviousStockLocationID"))
        p.CancelEdit(p)
        t.CancelEdit(t)
    End Sub

    <Fact>
    Public Sub TransferBackToStockMovesThePlateAndRecordsProductionToStorage()
        ' windowReturnPlate: remainder sizes, the chosen location, then the movement from the old one.
        Dim p As Plate = plateOf(605)
        p.BeginNestedEdit(p, False, True, False)
        p.sizeX = 1200
        p.sizeY = 800.5D
        Dim oldLocation As StockLocation = p.stockLocation
        Assert.True(oldLocation.productionLocation)
        p.stockLocationID = p.previousStockLocation.stockLocationID
        Assert.Equal("Regal 601", p.stockLocation.name)

        Dim update As SqlCommand = writeCommand(p)
        Assert.Equal(601, param(update, "StockLocationID"))
        Assert.Equal(1200, param(update, "SizeX"))
        Assert.Equal(800.5D, param(update, "SizeY"))
        Dim insert As SqlCommand = writeCommand(rotation(p, ObjectType.StockRotationTypes.ProductionToStorage, oldLocation))
        Assert.Equal(rotationTypeID("Produktion zu Lager"), param(insert, "RotationTypeID"))
        Assert.Equal(602, param(insert, "FromStockLocationID"))
        p.CancelEdit(p)
    End Sub

    <Fact>
    Public Sub SeveralPlatesAreEditedTogetherOnlyWhenEqual()
        ' editPlate and the production page's transfer to stock take several plates only when equal.
        Dim a As Plate = plateOf(606), b As Plate = plateOf(607)
        Assert.False(Plate.arePlatesInListEqual(Nothing))
        Assert.True(Plate.arePlatesInListEqual(New List(Of Plate) From {a}))
        Assert.True(Plate.arePlatesInListEqual(New List(Of Plate) From {a, b}))
        b.BeginNestedEdit(b, False, True, False)
        b.reservedComment = "Kunde"
        Assert.False(Plate.arePlatesInListEqual(New List(Of Plate) From {a, b}))
        b.CancelEdit(b)
    End Sub

End Class

''' <summary>The write command of a record and its parameter values (the screens' tests).</summary>
Friend Module ScreenWriteCommands
    Function writeCommand(obj As BaseClassData) As SqlCommand
        Return CType(DataBaseManager.DataBase("GalveTo"), BaseDB).getWriteCommand(obj)
    End Function

    Function param(cmd As SqlCommand, name As String) As Object
        Return cmd.Parameters("@" & name).Value
    End Function
End Module
