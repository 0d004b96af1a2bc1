Imports System.Data.SqlClient
Imports System.Reflection
Imports GalveTo
Imports GalveTo.DBs

''' <summary>
''' The article page, without WPF: the steps of windowEditArticle, UCTabArticle and
''' windowStockUpdate taken on the records, and the write command the object writer sends for them
''' (no server here). Rows: material type 621, articles 621-623, stock location 621 (site 2).
''' </summary>
Public Class ArticleTests

    Private Shared ReadOnly rowsLock As New Object

    Private Shared Sub prepareRows()
        SyncLock rowsLock
            TestData.Prepare()
            If Not IsNothing(TestData.Table("Article").Rows.Find(621)) Then Return
            TestData.AddRow("MaterialType", "MaterialTypeID", 621, "Name", "Stahl 621", "Archived", False)
            For id As Integer = 621 To 623
                TestData.AddRow("Article", "ArticleID", id, "ArticleNo", "A-" & id, "Description", "Blech " & id, "MaterialTypeID", 621, "MinimumAmount", If(id = 621, CType(5, Object), Nothing), "Archived", False)
            Next
            TestData.AddRow("StockLocation", "StockLocationID", 621, "Name", "Regal 621", "Capacity", 3500D, "ProductionLocation", False, "SiteID", 2, "Archived", False)
        End SyncLock
    End Sub

    Private Shared Function article(id As Integer) As Article
        prepareRows()
        Return CType(ObjectCreationManager.getObjectByID(id, GetType(Article), "GalveTo"), Article)
    End Function

    <Fact>
    Public Sub ArticleIsSavedAndArchived()
        prepareRows()
        ' windowEditArticle.editAndSaveArticle for a new article.
        Dim created As New Article(True)
        created.BeginNestedEdit(created, False, True, False)
        created.description = "Lochblech"
        created.articleNo = "A-624"
        created.materialTypeID = 621
        created.minimumAmount = 3
        created.price = 12.5D
        Dim insert As SqlCommand = writeCommand(created)
        Assert.StartsWith("INSERT INTO", insert.CommandText)
        Assert.Equal("Lochblech", param(insert, "Description"))
        Assert.Equal("A-624", param(insert, "ArticleNo"))
        Assert.Equal(621, param(insert, "MaterialTypeID"))
        Assert.Equal(3, param(insert, "MinimumAmount"))
        Assert.Equal(12.5D, param(insert, "Price"))
        Assert.Equal(False, param(insert, "Archived"))

        ' UCTabArticle.archiveArticle.
        Dim a As Article = article(622)
        a.BeginNestedEdit(a, False, True, False)
        a.archived = True
        Dim archive As SqlCommand = writeCommand(a)
        Assert.EndsWith("WHERE ArticleID = @ArticleID", archive.CommandText)
        Assert.Equal(622, param(archive, "ArticleID"))
        Assert.Equal(True, param(archive, "Archived"))
        a.CancelEdit(a)

        ' The record refuses an article without description before any write.
        Assert.Null(New Article(True).Save())
    End Sub

    <Fact>
    Public Sub UnderMinimumAmountComparesThePlatesInStockWithTheMinimum()
        ' Without a minimum there is no check, and no count is read.
        Assert.False(article(623).amountUnderMinimumAmount)
        ' A new article has no plates yet.
        Assert.True(New Article(True) With {.minimumAmount = 5}.amountUnderMinimumAmount)
        ' amountPlates counts with SQL on the server; the test gives the count it would read.
        Dim a As Article = article(621)
        Dim count As FieldInfo = GetType(Article).GetField("_amountPlate", BindingFlags.Instance Or BindingFlags.NonPublic)
        count.SetValue(a, New Integer?(3))
        Assert.Equal(3, a.amountPlates)
        Assert.True(a.amountUnderMinimumAmount)
        count.SetValue(a, New Integer?(5))
        Assert.False(a.amountUnderMinimumAmount)
        count.SetValue(a, Nothing)
    End Sub

    <Fact>
    Public Sub PlateIsCreatedTheWayWindowStockUpdateSavesIt()
        ' UCTabArticle.createNewPlate gives the article, windowStockUpdate.readFields the rest.
        Dim location As StockLocation = CType(ObjectCreationManager.getObjectByID(621, GetType(StockLocation), "GalveTo"), StockLocation)
        Dim p As New Plate(True)
        p.articleID = article(621).articleID
        p.BeginNestedEdit(p, False, True, False)
        p.stockLocationID = location.stockLocationID
        p.siteID = location.siteID
        p.sizeX = 3000
        p.sizeY = 0
        p.measuredZ = 12.5D
        p.weight = Nothing
        p.apzNo = "APZ 1"
        p.comment = "Ronde"
        p.reservedComment = ""
        Assert.Equal("", p.Error)
        Dim insert As SqlCommand = writeCommand(p)
        Assert.StartsWith("INSERT INTO", insert.CommandText)
        Assert.Equal(621, param(insert, "ArticleID"))
        Assert.Equal(621, param(insert, "StockLocationID"))
        Assert.Equal(2, param(insert, "SiteID"))
        Assert.Equal(3000, param(insert, "SizeX"))
        Assert.Equal(0D, param(insert, "SizeY"))
        Assert.Equal(12.5D, param(insert, "MeasuredZ"))
        Assert.Equal(DBNull.Value, param(insert, "Weight"))
        Assert.Equal("APZ 1", param(insert, "APZNo"))
        Assert.Equal(False, param(insert, "Archived"))
        Assert.Equal(False, param(insert, "Transport"))
        p.CancelEdit(p)

        ' A plate without article is refused by the record before any write.
        Assert.Null(New Plate(True).Save())
    End Sub

End Class
