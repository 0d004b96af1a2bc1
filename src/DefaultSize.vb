''' <summary>
''' Holds one default-size record: a name, a description, three integer dimensions and an inactive
''' flag, wrapped as a serializable object on top of BaseClassData. An object comes from an empty
''' constructor, from one that also sets it up as a new GUI object, or from a DataRow, where DBNull
''' values become defaults. Every property setter raises PropertyChanged only when the value really
''' changes. Error checks that the name is filled in. saveMyObject writes the object through the
''' database that DataBaseManager returns for RootNameSpace.
''' </summary>
<Serializable()>
Public Class DefaultSize
    Inherits BaseClassData

    ''' <summary>
    ''' Nothing means no stored ID; CreateNewGUIObject resets it to Nothing, and both ID and
    ''' defaultSizeID read this field.
    ''' </summary>
    Private _defaultSizeID As Integer?
    Private _name As String
    Private _description As String
    Private _sizeX As Integer
    Private _sizeY As Integer
    Private _sizeZ As Integer
    Private _isInactive As Boolean

    Public Overrides ReadOnly Property tableName As String
        Get
            Return "DefaultSize"
        End Get
    End Property

    Public Overrides ReadOnly Property ID As Integer?
        Get
            Return _defaultSizeID
        End Get
    End Property

    Public Sub New(createNewGuiObject As Boolean)
        MyBase.New()

        ' A failure while setting up the new object is logged, not thrown, so the constructor
        ' still returns an object.
        If createNewGuiObject Then
            Try
                Me.CreateNewGUIObject(True)
            Catch ex As Exception
                LogManager.logError(ex, "Error creating new GUI object. ", True, True)
            End Try
        End If
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(defaultSizeRow As DataRow)
        MyBase.New(defaultSizeRow)

        ' A missing column or a value that can't be converted is logged here; fields assigned
        ' before the failure keep their values and the rest keep their type defaults.
        Try
            With defaultSizeRow
                ' A missing value maps to Nothing for the ID, an empty string for text, 0 for a
                ' size and False for the flag, so no DBNull reaches the fields.
                _defaultSizeID = If(IsDBNull(.Item("DefaultSizeID")), Nothing, .Item("DefaultSizeID"))
                ' _name is also read from the Description column, so name and description start
                ' out equal for loaded rows.
                _name = If(IsDBNull(.Item("Description")), String.Empty, .Item("Description"))
                _description = If(IsDBNull(.Item("Description")), String.Empty, .Item("Description"))
                _sizeX = If(IsDBNull(.Item("SizeX")), 0, .Item("SizeX"))
                _sizeY = If(IsDBNull(.Item("SizeY")), 0, .Item("SizeY"))
                _sizeZ = If(IsDBNull(.Item("SizeZ")), 0, .Item("SizeZ"))
                _isInactive = If(IsDBNull(.Item("IsInactive")), False, .Item("IsInactive"))
            End With

        Catch ex As Exception
            LogManager.logError(ex, "Error creating defaultSizeObject. ", True, True)
        End Try

    End Sub

    ''' <summary>
    ''' Keys are this class's property names and values are their German labels, e.g. "isInactive"
    ''' maps to "Inaktiv".
    ''' </summary>
    Public Overrides Property filterColumns As Dictionary(Of String, String) = New Dictionary(Of String, String) From {{"name", "Name"},
                                                                                                       {"description", "Beschreibung"},
                                                                                                       {"isInactive", "Inaktiv"}}

    Public Overrides Function Save() As Integer?
        Return Save(Me)
    End Function

    Overrides Function saveMyObject(Optional useCurrentConn As Boolean = False) As Integer?
        ' The database is looked up again on every call, and useCurrentConn is passed to
        ' writeThatObject unchanged.
        Dim defaultSizeDB As BaseDB = DBs.DataBaseManager.DataBase(RootNameSpace)

        Return defaultSizeDB.writeThatObject(Me, useCurrentConn)
    End Function

    Public Overrides Sub CreateNewGUIObject(Optional resetAll As Boolean = True)
        ' _isModified is set directly, while the other values go through their property setters,
        ' so each change raises PropertyChanged.
        _isModified = True

        defaultSizeID = Nothing
        createTime = Date.Now
        modifyTime = Date.Now
        isInactive = False

    End Sub

    Public Overrides ReadOnly Property [Error] As String
        Get
            ' An empty result means the object is valid; each failed rule adds one message line,
            ' so an empty name gives exactly one line ending in a newline.
            Dim result As String = ""

            If String.IsNullOrEmpty(name) Then
                ' Raising PropertyChanged for name lets bound controls read the error state again.
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("name"))
                result &= String.Concat("Die Bezeichnung darf nicht leer sein.", Environment.NewLine)
            End If

            Return result
        End Get
    End Property

    Public Property defaultSizeID As Integer?
        Get
            Return _defaultSizeID
        End Get
        Set(ByVal value As Integer?)
            ' Object.Equals treats two Nothing values as equal, so assigning Nothing to an unsaved
            ' object raises no event.
            If Not Object.Equals(_defaultSizeID, value) Then
                _defaultSizeID = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("defaultSizeID"))
                ' A change of ID also notifies translatedDocumentName, because listeners may
                ' depend on it.
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("translatedDocumentName"))
            End If
        End Set
    End Property

    Public Property name As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(_name, value) Then
                _name = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("name"))
            End If
        End Set
    End Property

    Public Property description As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(_description, value) Then
                _description = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("description"))
            End If
        End Set
    End Property

    Public Property sizeX As Integer
        Get
            Return _sizeX
        End Get
        Set(ByVal value As Integer)
            ' The boxed integers are compared by value, so assigning 5 when sizeX is already 5
            ' raises no event; the same holds for sizeY and sizeZ.
            If Not Object.Equals(_sizeX, value) Then
                _sizeX = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("sizeX"))
            End If
        End Set
    End Property

    Public Property sizeY As Integer
        Get
            Return _sizeY
        End Get
        Set(ByVal value As Integer)
            If Not Object.Equals(_sizeY, value) Then
                _sizeY = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("sizeY"))
            End If
        End Set
    End Property

    Public Property sizeZ As Integer
        Get
            Return _sizeZ
        End Get
        Set(ByVal value As Integer)
            If Not Object.Equals(_sizeZ, value) Then
                _sizeZ = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("sizeZ"))
            End If
        End Set
    End Property

    Public Property isInactive As Boolean
        Get
            Return _isInactive
        End Get
        Set(ByVal value As Boolean)
            ' Setting False on a freshly loaded active record changes nothing and raises no
            ' notification.
            If Not Object.Equals(_isInactive, value) Then
                _isInactive = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("isInactive"))
            End If
        End Set
    End Property

End Class
