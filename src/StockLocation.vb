Imports System.ComponentModel

''' <summary>
''' A stock location of a site (table StockLocation). Production locations hold plates in work;
''' capacity is the weight the location can take.
''' </summary>
<Serializable()>
Public Class StockLocation
    Inherits BaseClassData

    ''' <summary>
    ''' Nothing until the record is saved. ID returns this field, and CreateNewGUIObject clears it
    ''' for a new record.
    ''' </summary>
    Private _stockLocationID As Integer?
    Private _name As String = String.Empty
    ''' <summary>
    ''' A DBNull Capacity column loads as 0, so a stored NULL and a stored 0 look the same here.
    ''' </summary>
    Private _capacity As Decimal
    Private _productionLocation As Boolean
    Private _siteID As Integer?
    ''' <summary>
    ''' Cache behind the site property. It is filled on the first read from _siteID, and the siteID
    ''' setter drops it when the IDs no longer match.
    ''' </summary>
    Private _site As Site
    Private _archived As Boolean

    Public Overrides ReadOnly Property tableName As String
        Get
            Return "StockLocation"
        End Get
    End Property

    Public Overrides ReadOnly Property ID As Integer?
        Get
            Return _stockLocationID
        End Get
    End Property

    ''' <summary>
    ''' With True the object starts as a new unsaved record: modified, no ID, and both times set to
    ''' now. A failure there is logged, not thrown.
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

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Writes straight into the backing fields, so no PropertyChanged is raised. A DBNull column
    ''' gives Nothing, empty, 0 or False. If a column is missing or a cast fails, the error is
    ''' logged and the fields after it keep their defaults.
    ''' </summary>
    Public Sub New(stockLocationRow As DataRow)
        MyBase.New(stockLocationRow)
        Try
            With stockLocationRow
                _stockLocationID = If(IsDBNull(.Item("StockLocationID")), Nothing, .Item("StockLocationID"))
                _name = If(IsDBNull(.Item("Name")), String.Empty, CStr(.Item("Name")))
                _capacity = If(IsDBNull(.Item("Capacity")), 0D, CDec(.Item("Capacity")))
                _productionLocation = If(IsDBNull(.Item("ProductionLocation")), False, CBool(.Item("ProductionLocation")))
                _siteID = If(IsDBNull(.Item("SiteID")), Nothing, .Item("SiteID"))
                _archived = If(IsDBNull(.Item("Archived")), False, CBool(.Item("Archived")))
            End With
        Catch ex As Exception
            LogManager.logError(ex, "Error creating stockLocationObject. ", True, True)
        End Try
    End Sub

    Public Overrides Function Save() As Integer?
        Return Save(Me)
    End Function

    ''' <summary>
    ''' Writes through the database registered for RootNameSpace. useCurrentConn is passed on to
    ''' writeThatObject unchanged.
    ''' </summary>
    Public Overrides Function saveMyObject(Optional useCurrentConn As Boolean = False) As Integer?
        Dim myDB As BaseDB = DBs.DataBaseManager.DataBase(RootNameSpace)
        Return myDB.writeThatObject(Me, useCurrentConn)
    End Function

    Public Overrides Sub CreateNewGUIObject(Optional resetAll As Boolean = True)
        _isModified = True
        ' Set through the property, not the field, so listeners see stockLocationID and
        ' translatedDocumentName change when an ID was set.
        stockLocationID = Nothing
        createTime = Date.Now
        modifyTime = Date.Now
    End Sub

    Public Overrides ReadOnly Property [Error] As String
        Get
            ' Collects one German message per failed check, each ending in a newline. An empty
            ' result means that both name and site are set.
            Dim tmp As String = ""
            If String.IsNullOrEmpty(_name) Then
                ' Raising PropertyChanged for the failing field makes anything bound to name read
                ' it again.
                OnPropertyChanged(Me, New PropertyChangedEventArgs("name"))
                tmp &= "Die Bezeichnung darf nicht leer sein." & Environment.NewLine
            End If
            If Not _siteID.HasValue Then
                OnPropertyChanged(Me, New PropertyChangedEventArgs("siteID"))
                tmp &= "Es wurde kein Standort angegeben." & Environment.NewLine
            End If
            Return tmp
        End Get
    End Property

    Public Property stockLocationID As Integer?
        Get
            Return _stockLocationID
        End Get
        Set(value As Integer?)
            ' Object.Equals compares the boxed values, so Nothing against Nothing counts as equal
            ' and no event is raised.
            If Not Object.Equals(_stockLocationID, value) Then
                _stockLocationID = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("stockLocationID"))
                ' translatedDocumentName is notified as well, so anything bound to it is read
                ' again after the ID changes.
                OnPropertyChanged(Me, New PropertyChangedEventArgs("translatedDocumentName"))
            End If
        End Set
    End Property

    Public Property name As String
        Get
            Return _name
        End Get
        Set(value As String)
            If Not Object.Equals(_name, value) Then
                _name = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("name"))
            End If
        End Set
    End Property

    Public Property capacity As Decimal
        Get
            Return _capacity
        End Get
        Set(value As Decimal)
            If Not Object.Equals(_capacity, value) Then
                _capacity = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("capacity"))
            End If
        End Set
    End Property

    Public Property productionLocation As Boolean
        Get
            Return _productionLocation
        End Get
        Set(value As Boolean)
            If Not Object.Equals(_productionLocation, value) Then
                _productionLocation = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("productionLocation"))
            End If
        End Set
    End Property

    Public Property siteID As Integer?
        Get
            Return _siteID
        End Get
        Set(value As Integer?)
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
            ' Loads only when no site is cached and the ID is above 0. With _siteID Nothing the
            ' comparison gives Nothing, which If treats as False, so nothing is loaded.
            If IsNothing(_site) AndAlso _siteID > 0 Then
                ' The loaded object stays cached until siteID changes to another ID. A lookup that
                ' returns Nothing leaves the cache empty, so it is tried again on the next read.
                _site = DirectCast(ObjectCreationManager.getObjectByID(_siteID, GetType(Site), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted), Site)
            End If
            Return _site
        End Get
        Set(value As Site)
            If Not Object.ReferenceEquals(_site, value) Then
                _site = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("site"))
            End If
            ' Runs even when the reference was unchanged. Example: a site with ID 3 sets _site,
            ' then _siteID becomes 3, and the cache stays because the IDs match. An unsaved site
            ' whose ID is Nothing stays cached while siteID is Nothing, so Error still reports a
            ' missing site.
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
End Class
