Imports System.ComponentModel

''' <summary>
''' One stock movement of a plate (table StockRotation): its type (an ObjectType of group
''' StockRotation) and the stock location the plate came from. CreateTime is the time of the move.
''' </summary>
<Serializable()>
Public Class StockRotation
    Inherits BaseClassData

    ''' <summary>
    ''' Nothing until the movement is saved; the ID property returns it.
    ''' </summary>
    Private _stockRotationID As Integer?
    Private _plateID As Integer?
    ''' <summary>
    ''' _plate, _rotationType and _fromStockLocation cache loaded objects. Each is filled on its
    ''' first read and dropped by its ID setter when the ID no longer matches.
    ''' </summary>
    Private _plate As Plate
    Private _rotationTypeID As Integer?
    Private _rotationType As ObjectType
    ''' <summary>
    ''' Optional: Error does not check it, so a movement without a source location passes
    ''' validation.
    ''' </summary>
    Private _fromStockLocationID As Integer?
    Private _fromStockLocation As StockLocation

    Public Overrides ReadOnly Property tableName As String
        Get
            Return DBs.GalveToDB.TAB.StockRotation
        End Get
    End Property

    Public Overrides ReadOnly Property ID As Integer?
        Get
            Return _stockRotationID
        End Get
    End Property

    ''' <summary>
    ''' With True the object starts as a new unsaved movement. Any exception from that setup is
    ''' logged instead of thrown.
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
    ''' Reads only the four ID columns, so plate, type and location stay unloaded until their
    ''' properties are read. A DBNull gives Nothing. A missing column is logged and leaves the IDs
    ''' after it at Nothing.
    ''' </summary>
    Public Sub New(stockRotationRow As DataRow)
        MyBase.New(stockRotationRow)
        Try
            With stockRotationRow
                _stockRotationID = If(IsDBNull(.Item("StockRotationID")), Nothing, .Item("StockRotationID"))
                _plateID = If(IsDBNull(.Item("PlateID")), Nothing, .Item("PlateID"))
                _rotationTypeID = If(IsDBNull(.Item("RotationTypeID")), Nothing, .Item("RotationTypeID"))
                _fromStockLocationID = If(IsDBNull(.Item("FromStockLocationID")), Nothing, .Item("FromStockLocationID"))
            End With
        Catch ex As Exception
            LogManager.logError(ex, "Error creating stockRotationObject. ", True, True)
        End Try
    End Sub

    Public Overrides Function Save() As Integer?
        Return Save(Me)
    End Function

    ''' <summary>
    ''' Writes through the database registered for RootNameSpace. useCurrentConn is passed on
    ''' unchanged.
    ''' </summary>
    Public Overrides Function saveMyObject(Optional useCurrentConn As Boolean = False) As Integer?
        Dim myDB As BaseDB = DBs.DataBaseManager.DataBase(RootNameSpace)
        Return myDB.writeThatObject(Me, useCurrentConn)
    End Function

    Public Overrides Sub CreateNewGUIObject(Optional resetAll As Boolean = True)
        ' Marks the record modified and stamps createTime with now, which for a movement is the
        ' time of the move.
        _isModified = True
        stockRotationID = Nothing
        createTime = Date.Now
        modifyTime = Date.Now
    End Sub

    Public Overrides ReadOnly Property [Error] As String
        Get
            ' One German message per missing required ID, plate and movement type. An empty result
            ' means both are set.
            Dim tmp As String = ""
            If Not _plateID.HasValue Then
                ' Raising PropertyChanged for the failing field lets anything bound to plateID
                ' read it again.
                OnPropertyChanged(Me, New PropertyChangedEventArgs("plateID"))
                tmp &= "Es wurde keine Platte angegeben." & Environment.NewLine
            End If
            If Not _rotationTypeID.HasValue Then
                OnPropertyChanged(Me, New PropertyChangedEventArgs("rotationTypeID"))
                tmp &= "Es wurde keine Bewegungsart angegeben." & Environment.NewLine
            End If
            Return tmp
        End Get
    End Property

    Public Property stockRotationID As Integer?
        Get
            Return _stockRotationID
        End Get
        Set(value As Integer?)
            ' Object.Equals compares the boxed nullables, so setting the same ID again, or Nothing
            ' again, raises no event.
            If Not Object.Equals(_stockRotationID, value) Then
                _stockRotationID = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("stockRotationID"))
                OnPropertyChanged(Me, New PropertyChangedEventArgs("translatedDocumentName"))
            End If
        End Set
    End Property

    Public Property plateID As Integer?
        Get
            Return _plateID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_plateID, value) Then
                _plateID = value
                ' A cached plate of another ID is dropped, so the next read loads the new one.
                If Not IsNothing(_plate) AndAlso Not Object.Equals(_plate.ID, value) Then _plate = Nothing
                OnPropertyChanged(Me, New PropertyChangedEventArgs("plateID"))
                OnPropertyChanged(Me, New PropertyChangedEventArgs("plate"))
            End If
        End Set
    End Property

    Public Property plate As Plate
        Get
            ' Loads only when nothing is cached and the ID is above 0. A Nothing ID makes the
            ' comparison Nothing, which counts as False.
            If IsNothing(_plate) AndAlso _plateID > 0 Then
                ' Fetched with LoadSource.All and ReadCommitted. A result of Nothing leaves the
                ' cache empty, so the lookup is repeated on the next read.
                _plate = DirectCast(ObjectCreationManager.getObjectByID(_plateID, GetType(Plate), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted), Plate)
            End If
            Return _plate
        End Get
        Set(value As Plate)
            If Not Object.ReferenceEquals(_plate, value) Then
                _plate = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("plate"))
            End If
            ' Runs even when the reference is unchanged. Example: a plate with ID 7 is cached,
            ' then plateID becomes 7. The plateID setter keeps the cache because the IDs match,
            ' and plate is notified a second time. An unsaved plate with ID Nothing stays cached
            ' while plateID is Nothing, so Error still reports no plate.
            plateID = If(IsNothing(value), Nothing, value.ID)
        End Set
    End Property

    Public Property rotationTypeID As Integer?
        Get
            Return _rotationTypeID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_rotationTypeID, value) Then
                _rotationTypeID = value
                ' A cached rotationType of another ID is dropped, so the next read loads the new one.
                If Not IsNothing(_rotationType) AndAlso Not Object.Equals(_rotationType.ID, value) Then _rotationType = Nothing
                OnPropertyChanged(Me, New PropertyChangedEventArgs("rotationTypeID"))
                OnPropertyChanged(Me, New PropertyChangedEventArgs("rotationType"))
            End If
        End Set
    End Property

    Public Property rotationType As ObjectType
        Get
            ' Same rule as plate: the ObjectType is loaded by _rotationTypeID on the first read,
            ' and only when the ID is above 0.
            If IsNothing(_rotationType) AndAlso _rotationTypeID > 0 Then
                _rotationType = DirectCast(ObjectCreationManager.getObjectByID(_rotationTypeID, GetType(ObjectType), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted), ObjectType)
            End If
            Return _rotationType
        End Get
        Set(value As ObjectType)
            If Not Object.ReferenceEquals(_rotationType, value) Then
                _rotationType = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("rotationType"))
            End If
            ' Syncs rotationTypeID from the new type. Setting Nothing clears both the cache and
            ' the ID.
            rotationTypeID = If(IsNothing(value), Nothing, value.ID)
        End Set
    End Property

    Public Property fromStockLocationID As Integer?
        Get
            Return _fromStockLocationID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_fromStockLocationID, value) Then
                _fromStockLocationID = value
                ' A cached fromStockLocation of another ID is dropped, so the next read loads the new one.
                If Not IsNothing(_fromStockLocation) AndAlso Not Object.Equals(_fromStockLocation.ID, value) Then _fromStockLocation = Nothing
                OnPropertyChanged(Me, New PropertyChangedEventArgs("fromStockLocationID"))
                OnPropertyChanged(Me, New PropertyChangedEventArgs("fromStockLocation"))
            End If
        End Set
    End Property

    Public Property fromStockLocation As StockLocation
        Get
            ' Loaded as a StockLocation by ID on the first read. A lookup that returns Nothing is
            ' repeated on the next read.
            If IsNothing(_fromStockLocation) AndAlso _fromStockLocationID > 0 Then
                _fromStockLocation = DirectCast(ObjectCreationManager.getObjectByID(_fromStockLocationID, GetType(StockLocation), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted), StockLocation)
            End If
            Return _fromStockLocation
        End Get
        Set(value As StockLocation)
            If Not Object.ReferenceEquals(_fromStockLocation, value) Then
                _fromStockLocation = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("fromStockLocation"))
            End If
            ' Syncs fromStockLocationID. Because the cached location's ID matches, the ID setter
            ' does not drop it.
            fromStockLocationID = If(IsNothing(value), Nothing, value.ID)
        End Set
    End Property
End Class
