Imports System.ComponentModel

''' <summary>
''' A plate in stock (table Plate). It lies on a stock location of a site; previousStockLocation is
''' the location it came from before production. Archived plates are kept; a deleted one is an
''' archived plate whose deletedComment starts with "[Gelöscht]".
''' </summary>
<Serializable()>
Public Class Plate
    Inherits BaseClassData

    ''' <summary>
    ''' Returned by ID; CreateNewGUIObject resets it to Nothing.
    ''' </summary>
    Private _plateID As Integer?
    ''' <summary>
    ''' Each ID field is the stored value; the object field beside it is a cache filled on the first
    ''' read of article, stockLocation, previousStockLocation or site and dropped by the ID setter
    ''' when the cached object has another ID.
    ''' </summary>
    Private _articleID As Integer?
    Private _article As Article
    Private _stockLocationID As Integer?
    Private _stockLocation As StockLocation
    Private _previousStockLocationID As Integer?
    Private _previousStockLocation As StockLocation
    Private _siteID As Integer?
    Private _site As Site
    Private _archived As Boolean
    Private _transport As Boolean
    ''' <summary>
    ''' Text fields start as empty strings, the same value the row constructor gives null columns,
    ''' so a new plate and a loaded one without text look alike.
    ''' </summary>
    Private _comment As String = String.Empty
    Private _apzNo As String = String.Empty
    Private _reservedComment As String = String.Empty
    Private _palletNo As String = String.Empty
    ''' <summary>
    ''' Both sizes fall back to 0 for a null column; sizeX is a whole number, sizeY a Decimal.
    ''' </summary>
    Private _sizeX As Integer
    Private _sizeY As Decimal
    ''' <summary>
    ''' measuredZ and weight stay Nothing for a null column rather than 0, and arePlatesInListEqual
    ''' treats Nothing and 0 as different.
    ''' </summary>
    Private _measuredZ As Decimal?
    Private _foreignMaterial As Boolean
    ''' <summary>
    ''' Has no initial value, so it is Nothing both for a new plate and for a loaded one whose
    ''' column is null.
    ''' </summary>
    Private _deletedComment As String
    Private _weight As Decimal?

    Public Overrides ReadOnly Property tableName As String
        Get
            Return "Plate"
        End Get
    End Property

    Public Overrides ReadOnly Property ID As Integer?
        Get
            Return _plateID
        End Get
    End Property

    ''' <summary>
    ''' With True the plate is set up as a new record by CreateNewGUIObject; a failure there is
    ''' logged, not thrown, so the constructor still returns an object.
    ''' </summary>
    Public Sub New(createNewGuiObject As Boolean)
        If createNewGuiObject Then
            Try
                Me.CreateNewGUIObject(True)
            Catch ex As Exception
                LogManager.logError(ex, "Error creating new GUI object. ", True, True)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Does not call CreateNewGUIObject, so the timestamps and the modified flag are not set here.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Null text columns become empty strings, except DeletedComment, which stays Nothing for a
    ''' plate that was not deleted.
    ''' </summary>
    Public Sub New(plateRow As DataRow)
        ' The base constructor reads the row first; the fields below come from the same row.
        MyBase.New(plateRow)
        ' A missing column or a value that cannot be converted stops reading at that column; the
        ' error is logged and the fields not yet read keep their initial values.
        Try
            With plateRow
                ' The non-null column value is converted to the nullable field on assignment, so
                ' the column must hold a value convertible to Integer.
                _plateID = If(IsDBNull(.Item("PlateID")), Nothing, .Item("PlateID"))
                _articleID = If(IsDBNull(.Item("ArticleID")), Nothing, .Item("ArticleID"))
                _stockLocationID = If(IsDBNull(.Item("StockLocationID")), Nothing, .Item("StockLocationID"))
                _previousStockLocationID = If(IsDBNull(.Item("PreviousStockLocationID")), Nothing, .Item("PreviousStockLocationID"))
                _siteID = If(IsDBNull(.Item("SiteID")), Nothing, .Item("SiteID"))
                ' Null Boolean columns become False.
                _archived = If(IsDBNull(.Item("Archived")), False, CBool(.Item("Archived")))
                _transport = If(IsDBNull(.Item("Transport")), False, CBool(.Item("Transport")))
                _comment = If(IsDBNull(.Item("Comment")), String.Empty, CStr(.Item("Comment")))
                _apzNo = If(IsDBNull(.Item("APZNo")), String.Empty, CStr(.Item("APZNo")))
                _reservedComment = If(IsDBNull(.Item("ReservedComment")), String.Empty, CStr(.Item("ReservedComment")))
                _palletNo = If(IsDBNull(.Item("PalletNo")), String.Empty, CStr(.Item("PalletNo")))
                _sizeX = If(IsDBNull(.Item("SizeX")), 0, CInt(.Item("SizeX")))
                _sizeY = If(IsDBNull(.Item("SizeY")), 0D, CDec(.Item("SizeY")))
                _measuredZ = If(IsDBNull(.Item("MeasuredZ")), Nothing, .Item("MeasuredZ"))
                _foreignMaterial = If(IsDBNull(.Item("ForeignMaterial")), False, CBool(.Item("ForeignMaterial")))
                _deletedComment = If(IsDBNull(.Item("DeletedComment")), Nothing, CStr(.Item("DeletedComment")))
                _weight = If(IsDBNull(.Item("Weight")), Nothing, .Item("Weight"))
            End With
        Catch ex As Exception
            LogManager.logError(ex, "Error creating plateObject. ", True, True)
        End Try
    End Sub

    Public Overrides Function Save() As Integer?
        ' Passes itself to the Save overload that takes an object.
        Return Save(Me)
    End Function

    Public Overrides Function saveMyObject(Optional useCurrentConn As Boolean = False) As Integer?
        ' The database is looked up by this object's RootNameSpace; useCurrentConn is passed
        ' through unchanged.
        Dim myDB As BaseDB = DBs.DataBaseManager.DataBase(RootNameSpace)
        Return myDB.writeThatObject(Me, useCurrentConn)
    End Function

    Public Overrides Sub CreateNewGUIObject(Optional resetAll As Boolean = True)
        ' The ID is cleared through the property so its change events fire, and both timestamps
        ' are set to the current time.
        _isModified = True
        plateID = Nothing
        createTime = Date.Now
        modifyTime = Date.Now
    End Sub

    ''' <summary>
    ''' Only a missing article counts; an empty text means no error, and each message ends with a
    ''' line break so several can be joined.
    ''' </summary>
    Public Overrides ReadOnly Property [Error] As String
        Get
            Dim tmp As String = ""
            If Not _articleID.HasValue Then
                ' Each read of Error while the article is missing raises PropertyChanged for
                ' articleID.
                OnPropertyChanged(Me, New PropertyChangedEventArgs("articleID"))
                tmp &= "Es wurde kein Artikel angegeben." & Environment.NewLine
            End If
            Return tmp
        End Get
    End Property

    ''' <summary>
    ''' True when all plates agree in article, sizes, thickness, weight, APZ number, foreign
    ''' material, comment, reservation and pallet number (the fields the edit dialogs write back to
    ''' every plate), so one dialog can edit them together. An empty list is equal; Nothing is not.
    ''' </summary>
    Public Shared Function arePlatesInListEqual(plateList As List(Of Plate)) As Boolean
        ' Nothing gives False while an empty list or a single plate gives True, so callers must
        ' test for Nothing separately from emptiness.
        If IsNothing(plateList) Then Return False
        If plateList.Count <= 1 Then Return True
        ' Each plate is compared with the first. Nullable fields use Object.Equals, so two Nothing
        ' values are equal but Nothing and 0 are not. Texts compare ordinally and with case, so
        ' "A1" and "a1" differ, as do Nothing and "". Site, stock locations, archived, transport
        ' and deletedComment are not compared.
        Dim first As Plate = plateList.First
        Return plateList.All(Function(x) Object.Equals(x.articleID, first.articleID) AndAlso x.sizeX = first.sizeX AndAlso
                                 x.sizeY = first.sizeY AndAlso Object.Equals(x.measuredZ, first.measuredZ) AndAlso
                                 Object.Equals(x.weight, first.weight) AndAlso String.Equals(x.apzNo, first.apzNo) AndAlso
                                 x.foreignMaterial = first.foreignMaterial AndAlso String.Equals(x.comment, first.comment) AndAlso
                                 String.Equals(x.reservedComment, first.reservedComment) AndAlso String.Equals(x.palletNo, first.palletNo))
    End Function

    Public Property plateID As Integer?
        Get
            Return _plateID
        End Get
        Set(value As Integer?)
            ' Events fire only on a real change; translatedDocumentName is announced along with
            ' every ID change.
            If Not Object.Equals(_plateID, value) Then
                _plateID = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("plateID"))
                OnPropertyChanged(Me, New PropertyChangedEventArgs("translatedDocumentName"))
            End If
        End Set
    End Property

    Public Property articleID As Integer?
        Get
            Return _articleID
        End Get
        Set(value As Integer?)
            ' Every setter below uses Object.Equals first, so setting the same value raises no
            ' event.
            If Not Object.Equals(_articleID, value) Then
                _articleID = value
                ' A cached article of another ID is dropped, so the next read loads the new one.
                If Not IsNothing(_article) AndAlso Not Object.Equals(_article.ID, value) Then _article = Nothing
                ' article is announced too, since the cache may have been dropped and the next
                ' read may load another object.
                OnPropertyChanged(Me, New PropertyChangedEventArgs("articleID"))
                OnPropertyChanged(Me, New PropertyChangedEventArgs("article"))
            End If
        End Set
    End Property

    Public Property article As Article
        Get
            ' Loads only for a positive ID: with Nothing the comparison yields Nothing, which If
            ' treats as false. A load that returns Nothing is not cached, so each later read tries
            ' again.
            If IsNothing(_article) AndAlso _articleID > 0 Then
                ' Loaded with LoadSource.All and read-committed isolation; DirectCast throws if
                ' the returned object is not an Article.
                _article = DirectCast(ObjectCreationManager.getObjectByID(_articleID, GetType(Article), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted), Article)
            End If
            Return _article
        End Get
        Set(value As Article)
            ' The cache is set first and compared by reference; the articleID assignment below
            ' then finds a cached article with the same ID and keeps it. E.g. setting article 7 on
            ' a plate with articleID 3 stores the object, changes articleID to 7, and events fire
            ' for both.
            If Not Object.ReferenceEquals(_article, value) Then
                _article = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("article"))
            End If
            ' Runs even when the same article is set again, so articleID always ends equal to the
            ' article's ID; setting Nothing clears both.
            articleID = If(IsNothing(value), Nothing, value.ID)
        End Set
    End Property

    Public Property stockLocationID As Integer?
        Get
            Return _stockLocationID
        End Get
        Set(value As Integer?)
            ' Works like articleID, for the current stock location.
            If Not Object.Equals(_stockLocationID, value) Then
                _stockLocationID = value
                ' A cached stockLocation of another ID is dropped, so the next read loads the new one.
                If Not IsNothing(_stockLocation) AndAlso Not Object.Equals(_stockLocation.ID, value) Then _stockLocation = Nothing
                OnPropertyChanged(Me, New PropertyChangedEventArgs("stockLocationID"))
                OnPropertyChanged(Me, New PropertyChangedEventArgs("stockLocation"))
            End If
        End Set
    End Property

    Public Property stockLocation As StockLocation
        Get
            ' Same lazy load as article; an ID of Nothing or 0 returns the cached value, which may
            ' be Nothing.
            If IsNothing(_stockLocation) AndAlso _stockLocationID > 0 Then
                _stockLocation = DirectCast(ObjectCreationManager.getObjectByID(_stockLocationID, GetType(StockLocation), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted), StockLocation)
            End If
            Return _stockLocation
        End Get
        Set(value As StockLocation)
            ' Same order as the article setter: cache first, then the ID, so the new object is
            ' kept.
            If Not Object.ReferenceEquals(_stockLocation, value) Then
                _stockLocation = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("stockLocation"))
            End If
            stockLocationID = If(IsNothing(value), Nothing, value.ID)
        End Set
    End Property

    Public Property previousStockLocationID As Integer?
        Get
            Return _previousStockLocationID
        End Get
        Set(value As Integer?)
            ' Works like articleID; this cache is separate from stockLocation even when both IDs
            ' are equal.
            If Not Object.Equals(_previousStockLocationID, value) Then
                _previousStockLocationID = value
                ' A cached previousStockLocation of another ID is dropped, so the next read loads the new one.
                If Not IsNothing(_previousStockLocation) AndAlso Not Object.Equals(_previousStockLocation.ID, value) Then _previousStockLocation = Nothing
                OnPropertyChanged(Me, New PropertyChangedEventArgs("previousStockLocationID"))
                OnPropertyChanged(Me, New PropertyChangedEventArgs("previousStockLocation"))
            End If
        End Set
    End Property

    Public Property previousStockLocation As StockLocation
        Get
            ' Loaded on its own, so reading stockLocation and previousStockLocation with the same
            ' ID loads the location twice.
            If IsNothing(_previousStockLocation) AndAlso _previousStockLocationID > 0 Then
                _previousStockLocation = DirectCast(ObjectCreationManager.getObjectByID(_previousStockLocationID, GetType(StockLocation), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted), StockLocation)
            End If
            Return _previousStockLocation
        End Get
        Set(value As StockLocation)
            If Not Object.ReferenceEquals(_previousStockLocation, value) Then
                _previousStockLocation = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("previousStockLocation"))
            End If
            previousStockLocationID = If(IsNothing(value), Nothing, value.ID)
        End Set
    End Property

    Public Property siteID As Integer?
        Get
            Return _siteID
        End Get
        Set(value As Integer?)
            ' Works like articleID, for the site.
            If Not Object.Equals(_siteID, value) Then
                _siteID = value
                ' A cached site of another ID is dropped, so the next read loads the new one.
                If Not IsNothing(_site) AndAlso Not Object.Equals(_site.ID, value) Then _site = Nothing
                OnPropertyChanged(Me, New PropertyChangedEventArgs("siteID"))
                OnPropertyChanged(Me, New PropertyChangedEventArgs("site"))
            End If
        End Set
    End Property

    Public Property site As Site
        Get
            ' Same lazy load as article, loading a Site.
            If IsNothing(_site) AndAlso _siteID > 0 Then
                _site = DirectCast(ObjectCreationManager.getObjectByID(_siteID, GetType(Site), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted), Site)
            End If
            Return _site
        End Get
        Set(value As Site)
            ' Same order as the article setter: cache first, then siteID.
            If Not Object.ReferenceEquals(_site, value) Then
                _site = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("site"))
            End If
            siteID = If(IsNothing(value), Nothing, value.ID)
        End Set
    End Property

    Public Property archived As Boolean
        Get
            Return _archived
        End Get
        Set(value As Boolean)
            If Not Object.Equals(_archived, value) Then
                _archived = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("archived"))
            End If
        End Set
    End Property

    Public Property transport As Boolean
        Get
            Return _transport
        End Get
        Set(value As Boolean)
            If Not Object.Equals(_transport, value) Then
                _transport = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("transport"))
            End If
        End Set
    End Property

    Public Property comment As String
        Get
            Return _comment
        End Get
        Set(value As String)
            ' Strings compare ordinally and with case, so changing only the case is a change, and
            ' so is going from Nothing to "".
            If Not Object.Equals(_comment, value) Then
                _comment = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("comment"))
            End If
        End Set
    End Property

    Public Property apzNo As String
        Get
            Return _apzNo
        End Get
        Set(value As String)
            If Not Object.Equals(_apzNo, value) Then
                _apzNo = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("apzNo"))
            End If
        End Set
    End Property

    Public Property reservedComment As String
        Get
            Return _reservedComment
        End Get
        Set(value As String)
            If Not Object.Equals(_reservedComment, value) Then
                _reservedComment = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("reservedComment"))
            End If
        End Set
    End Property

    Public Property palletNo As String
        Get
            Return _palletNo
        End Get
        Set(value As String)
            If Not Object.Equals(_palletNo, value) Then
                _palletNo = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("palletNo"))
            End If
        End Set
    End Property

    Public Property sizeX As Integer
        Get
            Return _sizeX
        End Get
        Set(value As Integer)
            ' A value type here: Object.Equals compares the boxed values, so 5 against 5 raises no
            ' event.
            If Not Object.Equals(_sizeX, value) Then
                _sizeX = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("sizeX"))
            End If
        End Set
    End Property

    Public Property sizeY As Decimal
        Get
            Return _sizeY
        End Get
        Set(value As Decimal)
            ' Decimal values compare by value, so 2.50 and 2.5 count as equal and raise no event.
            If Not Object.Equals(_sizeY, value) Then
                _sizeY = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("sizeY"))
            End If
        End Set
    End Property

    Public Property measuredZ As Decimal?
        Get
            Return _measuredZ
        End Get
        Set(value As Decimal?)
            ' Nullable: a change between Nothing and a number raises the event, Nothing to Nothing
            ' does not.
            If Not Object.Equals(_measuredZ, value) Then
                _measuredZ = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("measuredZ"))
            End If
        End Set
    End Property

    Public Property foreignMaterial As Boolean
        Get
            Return _foreignMaterial
        End Get
        Set(value As Boolean)
            If Not Object.Equals(_foreignMaterial, value) Then
                _foreignMaterial = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("foreignMaterial"))
            End If
        End Set
    End Property

    Public Property deletedComment As String
        Get
            Return _deletedComment
        End Get
        Set(value As String)
            ' Can be set back to Nothing, which is the value of a plate that was never deleted.
            If Not Object.Equals(_deletedComment, value) Then
                _deletedComment = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("deletedComment"))
            End If
        End Set
    End Property

    Public Property weight As Decimal?
        Get
            Return _weight
        End Get
        Set(value As Decimal?)
            ' Like measuredZ, Nothing and 0 are distinct values and switching between them raises
            ' the event.
            If Not Object.Equals(_weight, value) Then
                _weight = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("weight"))
            End If
        End Set
    End Property
End Class
