Imports System.Xml.Linq
Imports GalveTo
Imports GalveTo.Configs

''' <summary>
''' Filter texts applied to a list in memory (Tokenizer, Parser), the tab tag of
''' ListToTabPageFilterConverter read back by the main window, the page tags with their filters kept in
''' the settings, and the position methods of BaseClassData.
''' FilterManager itself holds WPF types in its fields and so does not load under Mono, not even its
''' Shared members: its own filter texts (AddFilter, getFilterStringFromFilters, getFiltersFromFilterString)
''' are out of reach here.
''' </summary>
Public Class FilterAndPositionTests

    Public Class TestPosition
        Inherits BaseClassData
        Public Property positionID As Integer?
        Public Property description As String
        Public Property amount As Decimal
        Public Property isClosed As Boolean
        Public Overrides Function Save() As Integer?
            Return Nothing
        End Function
        Public Overrides Function saveMyObject(Optional useCurrentConn As Boolean = False) As Integer?
            Return Nothing
        End Function
        Public Overrides Sub CreateNewGUIObject(Optional resetAll As Boolean = True)
        End Sub
        Public Overrides ReadOnly Property tableName As String
            Get
                Return "TestPosition"
            End Get
        End Property
        Public Overrides ReadOnly Property ID As Integer?
            Get
                Return positionID
            End Get
        End Property
        Public Overrides ReadOnly Property [Error] As String
            Get
                Return ""
            End Get
        End Property
    End Class

    Public Class TestDocument
        Inherits TestPosition
        Private _positionList As List(Of TestPosition)
        Public Overrides Property positions As IList
            Get
                If IsNothing(_positionList) Then _positionList = New List(Of TestPosition)
                Return _positionList
            End Get
            Set(value As IList)
                If TypeOf value Is List(Of TestPosition) Then _positionList = CType(value, List(Of TestPosition))
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Records are made without running BaseClassData's constructor, which reads the entry assembly
    ''' (a test host has none).
    ''' </summary>
    Private Shared Function newRecord(Of T As BaseClassData)() As T
        Return CType(System.Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(T)), T)
    End Function

    Private Shared Function newPosition(id As Integer?, description As String, Optional amount As Decimal = 0, Optional isClosed As Boolean = False) As TestPosition
        Dim position As TestPosition = newRecord(Of TestPosition)()
        position.positionID = id
        position.description = description
        position.amount = amount
        position.isClosed = isClosed
        Return position
    End Function

    Private Shared Function testList() As List(Of BaseClassData)
        Return New List(Of BaseClassData) From {
            newPosition(1, "Blech 2 mm", 3),
            newPosition(2, "Rohr", 1, True),
            newPosition(3, "Blech 5 mm", 0),
            newPosition(4, Nothing, 7)}
    End Function

    Private Shared Function filtered(filterText As String) As List(Of Integer?)
        Return New Parser(New Tokenizer(filterText).Tokenize, testList()).Filter.Select(Function(x) x.ID).ToList
    End Function

    <Fact>
    Public Sub TokensGiveTheirTextBack()
        Dim tokens As List(Of Token) = New Tokenizer("(Description LIKE '%blech%' Or PositionID = 4) AND isClosed = 0").Tokenize.ToList
        Assert.Equal("Description", tokens.OfType(Of FieldToken).First.ToString)
        Assert.Equal("LIKE", tokens.OfType(Of CompareToken).First.ToString)
        Assert.Equal("'%blech%'", tokens.OfType(Of ValueToken).First.ToString)
        Assert.Single(tokens.OfType(Of AndToken))
        Assert.Single(tokens.OfType(Of OrToken))
    End Sub

    <Fact>
    Public Sub ListIsFilteredInMemory()
        Assert.Equal(New List(Of Integer?) From {1, 3}, filtered("Description LIKE '%blech%'"))
        Assert.Equal(New List(Of Integer?) From {1, 3, 4}, filtered("(Description LIKE '%blech%' Or PositionID = 4) AND isClosed = 0"))
        Assert.Equal(New List(Of Integer?) From {2, 4}, filtered("PositionID IN (2, 4)"))
        Assert.Equal(New List(Of Integer?) From {4}, filtered("description IS NULL"))
        Assert.Equal(New List(Of Integer?) From {1, 4}, filtered("amount >= 3"))
        Assert.Empty(filtered("PositionID =  - 1"))
    End Sub

    ''' <summary>
    ''' The users page's box "Inaktive Benutzer anzeigen": its tag (FilterValue:False) has FilterManager apply the tag's query
    ''' while the box is not ticked, and no filter once it is ticked. Users 550-551.
    ''' </summary>
    <Fact>
    Public Sub InactiveUsersAreHiddenUnlessTheBoxIsTicked()
        Dim xaml As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "src", "UCTabUsers.xaml")
        Dim tag As String = CStr(XDocument.Load(xaml).Descendants.First(Function(el) CStr(el.Attribute(XName.Get("Name", "http://schemas.microsoft.com/winfx/2006/xaml"))) = "chkShowInactiveUsers").Attribute("Tag"))
        Assert.Contains("FilterValue:False", tag)
        Dim query As String = tag.Split(";"c).First(Function(part) part.StartsWith("FilterQuery:")).Substring("FilterQuery:".Length)
        Dim users As New List(Of BaseClassData) From {
            New ACLs.Users(TestData.AddRow("Users", "UsersID", 550, "SurName", "Aktiv", "IsInactive", False)),
            New ACLs.Users(TestData.AddRow("Users", "UsersID", 551, "SurName", "Inaktiv", "IsInactive", True))}
        ' Not ticked: the inactive user is hidden; ticked: no filter, so both are listed.
        Assert.Equal(New List(Of Integer?) From {550}, New Parser(New Tokenizer(query).Tokenize, users).Filter.Select(Function(x) x.ID).ToList)
    End Sub

    <Fact>
    Public Sub TabPageFilterHasOneIDPerRecord()
        Dim tag As String = ListToTabPageFilterConverter.convertToTabPageFilter(New List(Of Integer) From {5, 7, 5}, GetType(TestPosition), "TabPage=PlateList")
        Assert.Equal("TabPage=PlateList;testPositionID=5;testPositionID=7", tag)
        Dim filters As List(Of FilterManager.Filter) = Nothing
        Assert.Equal("PlateList", BDETabManager.parseTag(tag, filters))
        Assert.Equal({"testPositionID", "testPositionID"}, filters.Select(Function(f) f.Tag).ToArray)
        Assert.Equal({"5", "7"}, filters.Select(Function(f) f.Value).ToArray)
    End Sub

    ''' <summary>
    ''' The main window keeps the tags of its open pages, filters included, in GalveToConfig.LastTabs
    ''' ("|" between pages) and opens them from there at the next start.
    ''' </summary>
    <Fact>
    Public Sub PageFiltersAreSavedAndRestoredWithTheOpenPages()
        Dim before As String = GalveToConfig.LastTabs
        Try
            GalveToConfig.saveLastTabs("TabPage=StockLocation;stockLocationID=501;stockLocationID=502|Production")
            GalveToConfig.LastTabs = ""
            Assert.True(ConfigManager.loadConfig(GalveToConfig.RootNameSpace, True))

            Dim tags As String() = GalveToConfig.LastTabs.Split("|"c)
            Dim filters As List(Of FilterManager.Filter) = Nothing
            Assert.Equal(2, tags.Length)
            Assert.Equal("StockLocation", BDETabManager.parseTag(tags(0), filters))
            Assert.Equal({"501", "502"}, filters.Select(Function(f) f.Value).ToArray)
            Assert.Equal("Production", BDETabManager.parseTag(tags(1), filters))
            Assert.Empty(filters)
        Finally
            GalveToConfig.LastTabs = before
            ConfigManager.saveConfig(GetType(GalveToConfig))
        End Try
    End Sub

    <Fact>
    Public Sub PositionsAreAddedInsertedAndRemoved()
        Dim doc As TestDocument = newRecord(Of TestDocument)()
        Dim first As TestPosition = newPosition(Nothing, "a")
        Dim second As TestPosition = newPosition(Nothing, "b")
        Dim third As TestPosition = newPosition(Nothing, "c")
        doc.addPositionItem(first)
        doc.addPositionItem(second)
        doc.insertPositionItem(1, third)
        Assert.Equal({"a", "c", "b"}, doc.positions.Cast(Of TestPosition).Select(Function(x) x.description).ToArray)
        doc.removePositionItem(first)
        Assert.Equal({"c", "b"}, doc.positions.Cast(Of TestPosition).Select(Function(x) x.description).ToArray)
        doc.insertPositionItem(99, first)
        Assert.Same(first, doc.positions(2))
    End Sub

End Class
