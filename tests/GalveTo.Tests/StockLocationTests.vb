Imports System.Data.SqlClient
Imports GalveTo
Imports GalveTo.DBs

''' <summary>
''' Stock locations and material types, without WPF: the steps of windowEditStockLocation,
''' UCTabStockLocation, windowEditMaterialType and UCTabMaterialList taken on the records, and the
''' write command the object writer sends for them (no server here). Rows: stock location 611,
''' material type 611.
''' </summary>
Public Class StockLocationTests

    ''' <summary>
    ''' Guards the row setup, so that test methods running in parallel do not add the same rows
    ''' twice.
    ''' </summary>
    Private Shared ReadOnly rowsLock As New Object

    ''' <summary>
    ''' Prepares the offline snapshot, then adds stock location 611 and material type 611 once;
    ''' every test here calls it before touching records.
    ''' </summary>
    Private Shared Sub prepareRows()
        SyncLock rowsLock
            TestData.Prepare()
            ' Both rows are added together, so finding location 611 means material type 611 is
            ' already there too, and a second AddRow would repeat an existing ID.
            If Not IsNothing(TestData.Table("StockLocation").Rows.Find(611)) Then Return
            TestData.AddRow("StockLocation", "StockLocationID", 611, "Name", "Regal 611", "Capacity", 3500D, "ProductionLocation", False, "SiteID", 1, "Archived", False)
            TestData.AddRow("MaterialType", "MaterialTypeID", 611, "Name", "Edelstahl 611", "Price", 4.5D, "Density", 7.9D, "Archived", False)
        End SyncLock
    End Sub

    <Fact>
    Public Sub StockLocationIsSavedArchivedAndRestored()
        prepareRows()
        ' windowEditStockLocation.editStockLocation for a new production location.
        Dim created As New StockLocation
        created.BeginNestedEdit(created, False, True, False)
        created.name = "Säge 612"
        ' Visual Basic passes the property ByRef by copying back, so a successful parse sets
        ' capacity to 2500, as the dialog parses its text box.
        Assert.True(Decimal.TryParse("2500", created.capacity))
        created.productionLocation = True
        ' A new location has no ID yet, so it takes the configured site, the value the SiteID
        ' parameter is checked against below.
        If created.stockLocationID Is Nothing Then created.siteID = Configs.GalveToConfig.SiteID
        ' An empty Error means the record passes its own validation before a write command is
        ' built for it.
        Assert.Equal("", created.Error)
        Dim insert As SqlCommand = writeCommand(created)
        ' Without an ID the writer builds an INSERT, whereas the loaded record below gets a
        ' command keyed on StockLocationID.
        Assert.StartsWith("INSERT INTO", insert.CommandText)
        Assert.Equal("Säge 612", param(insert, "Name"))
        Assert.Equal(2500D, param(insert, "Capacity"))
        Assert.Equal(True, param(insert, "ProductionLocation"))
        Assert.Equal(Configs.GalveToConfig.SiteID, param(insert, "SiteID"))
        Assert.Equal(False, param(insert, "Archived"))

        ' UCTabStockLocation.archiveStockLocation: archive, then restore from the archived view.
        Dim location As StockLocation = CType(ObjectCreationManager.getObjectByID(611, GetType(StockLocation), "GalveTo"), StockLocation)
        location.BeginNestedEdit(location, False, True, False)
        location.archived = True
        Dim archive As SqlCommand = writeCommand(location)
        Assert.EndsWith("WHERE StockLocationID = @StockLocationID", archive.CommandText)
        Assert.Equal(611, param(archive, "StockLocationID"))
        Assert.Equal(True, param(archive, "Archived"))
        ' Restoring rebuilds the command from the current values within the same edit, so Archived
        ' goes back to False without a new BeginNestedEdit.
        location.archived = False
        Assert.Equal(False, param(writeCommand(location), "Archived"))
        ' Archived is already False again, so the cached record 611 keeps its original archive
        ' state after the edit ends.
        location.CancelEdit(location)
    End Sub

    <Fact>
    Public Sub StockLocationWithoutNameOrSiteIsNotSaved()
        prepareRows()
        Dim noName As New StockLocation(True)
        noName.siteID = 1
        ' Each record misses one required value, name here and site below, and Save returns
        ' Nothing for both.
        Assert.Null(noName.Save())
        Dim noSite As New StockLocation(True)
        noSite.name = "Regal 613"
        Assert.Null(noSite.Save())
    End Sub

    <Fact>
    Public Sub MaterialTypeIsSavedAndArchived()
        prepareRows()
        ' windowEditMaterialType.editAndSaveMaterialType for a new type.
        Dim created As New MaterialType
        created.BeginNestedEdit(created, False, True, False)
        created.name = "Aluminium 612"
        created.price = 3.2D
        created.density = 2.7D
        Dim insert As SqlCommand = writeCommand(created)
        Assert.StartsWith("INSERT INTO", insert.CommandText)
        Assert.Equal("Aluminium 612", param(insert, "Name"))
        Assert.Equal(3.2D, param(insert, "Price"))
        Assert.Equal(2.7D, param(insert, "Density"))

        ' UCTabMaterialList.archiveMaterialType.
        Dim type As MaterialType = CType(ObjectCreationManager.getObjectByID(611, GetType(MaterialType), "GalveTo"), MaterialType)
        type.BeginNestedEdit(type, False, True, False)
        type.archived = True
        Dim archive As SqlCommand = writeCommand(type)
        ' The archive command carries the key of record 611 alongside the new Archived value.
        Assert.Equal(611, param(archive, "MaterialTypeID"))
        Assert.Equal(True, param(archive, "Archived"))
        type.CancelEdit(type)

        ' A material type with nothing set is not saved either: Save returns Nothing.
        Assert.Null(New MaterialType(True).Save())
    End Sub

End Class
