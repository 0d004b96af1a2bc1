' UNCPath stores a network path with a description and a type, an ObjectType that is loaded lazily
' from UNCTypeID. Paths that contain % are expanded from environment variables when read. For
' printer types, a new path is copied into an empty description. The type and its ID are kept in
' step: setting the ID loads the type, and setting the type writes its ID back. Reading Error
' checks that non-printer types have a path and that a type is set.
Imports System.ComponentModel

<Serializable()>
Public Class UNCPath
    Inherits BaseClassData

    Private _UNCPathID As Integer?
    ''' <summary>
    ''' Both strings start empty, so the UNCPath getter can call Contains on a newly created object.
    ''' </summary>
    Private _UNCPath As String = String.Empty
    Private _UNCDescription As String = String.Empty
    Private _UNCTypeID As Integer?
    Private _UNCType As ObjectType

    Public Overrides ReadOnly Property tableName As String
        Get
            Return GalveTo.DBs.GalveToDB.TAB.UNCPath
        End Get
    End Property

    Public Overrides ReadOnly Property ID As Integer?
        Get
            Return _UNCPathID
        End Get
    End Property

    Sub New(createNewGuiObject As Boolean)
        If createNewGuiObject Then
            Try
                Me.CreateNewGUIObject()
            Catch ex As Exception
                LogManager.logError(ex, "Error creating new GUI object. ", True, True)
            End Try
        End If
    End Sub

    Sub New()

    End Sub

    ''' <summary>
    ''' The base row constructor is not called, so the audit columns CreateTime, ModifyTime,
    ''' ModifiedBy and CreatedBy are copied into the base fields here. A missing column logs the
    ''' error and leaves the later fields at their defaults.
    ''' </summary>
    Sub New(UNCPathRow As DataRow)
        Try
            With UNCPathRow
                _UNCPathID = If(IsDBNull(.Item("UNCPathID")), Nothing, .Item("UNCPathID"))
                _UNCPath = If(IsDBNull(.Item("UNCPath")), String.Empty, CStr(.Item("UNCPath")))
                _UNCDescription = If(IsDBNull(.Item("UNCDescription")), String.Empty, CStr(.Item("UNCDescription")))
                _UNCTypeID = If(IsDBNull(.Item("UNCTypeID")), Nothing, .Item("UNCTypeID"))
                _createTime = If(IsDBNull(.Item("CreateTime")), Nothing, CDate(.Item("CreateTime")))
                _modifyTime = If(IsDBNull(.Item("ModifyTime")), Nothing, CDate(.Item("ModifyTime")))
                _modifiedByString = If(IsDBNull(.Item("ModifiedBy")), String.Empty, CStr(.Item("ModifiedBy")))
                _createdByString = If(IsDBNull(.Item("CreatedBy")), String.Empty, CStr(.Item("CreatedBy")))
            End With
        Catch ex As Exception
            LogManager.logError(ex, "Error creating UNCPathObject. ", True, True)
        End Try
    End Sub

    Public Overrides Function Save() As Integer?
        Return Save(CType(Me, BaseClassData))
    End Function

    Public Overrides Function saveMyObject(Optional useCurrentConn As Boolean = False) As Integer?
        Dim db As BaseDB = GalveTo.DBs.DataBaseManager.DataBase(RootNameSpace)
        Return db.writeThatObject(Me, useCurrentConn)
    End Function

    Public Overrides Sub CreateNewGUIObject(Optional resetAll As Boolean = True)
        ' New objects are marked modified, lose their ID through the property, and get the current
        ' time as both timestamps.
        _isModified = True
        UNCPathID = Nothing

        createTime = Date.Now
        modifyTime = Date.Now

    End Sub

    Public Overrides ReadOnly Property [Error] As String
        Get
            Dim tmp As String = ""
            ' The path may stay empty only when the type equals the printer type.
            If String.IsNullOrEmpty(UNCPath) AndAlso Not Equals(UNCType, ObjectType.getUNCType(ObjectType.UNCTypes.Printer)) Then

                OnPropertyChanged(Me, New PropertyChangedEventArgs("UNCPath"))
                tmp = tmp & "UNCPath (for types that aren't printers) cannot be empty." & Environment.NewLine
            End If

            ' Reading UNCType here may first load the type from UNCTypeID.
            If Not UNCTypeID.HasValue AndAlso IsNothing(UNCType) Then
                OnPropertyChanged(Me, New PropertyChangedEventArgs("UNCTypeID"))
                tmp = tmp & "UNCType must be set." & Environment.NewLine
            End If

            Return tmp
        End Get
    End Property

    Public Property UNCPathID As Integer?
        Get
            Return _UNCPathID
        End Get
        Set(value As Integer?)
            If Not Equals(_UNCPathID, value) Then
                _UNCPathID = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("UNCPathID"))
                OnPropertyChanged(Me, New PropertyChangedEventArgs("translatedDocumentName"))
            End If
        End Set
    End Property

    Public Property UNCPath As String
        Get
            ' The expanded text is written back to the field, so later reads and saves see it. For
            ' example, "%TEMP%\scan" becomes the current user's temp folder followed by "\scan",
            ' and unknown variables are left as they are.
            If _UNCPath.Contains("%") Then
                _UNCPath = Environment.ExpandEnvironmentVariables(_UNCPath)
                Return _UNCPath
            Else
                Return _UNCPath
            End If
        End Get
        Set(value As String)

            If Not Equals(_UNCPath, value) Then
                _UNCPath = value


                ' True only when a type with an objectTypeID is set and that ID matches the
                ' printer type's ID; reading UNCType may load the type first.
                Dim isTypedPrinter As Boolean? = If(IsNothing(UNCType) OrElse UNCType.objectTypeID Is Nothing, False, UNCType.objectTypeID = ObjectType.getUNCType(ObjectType.UNCTypes.Printer).objectTypeID)
                Dim mergeName As Boolean? = isTypedPrinter AndAlso Not String.IsNullOrEmpty(_UNCPath)
                ' For a printer type with a non-empty path, an empty description takes the path as
                ' returned by the expanding getter; for example, the path "\\srv\p1" gives the
                ' description "\\srv\p1". This happens before the UNCPath notification.
                If mergeName Is Nothing OrElse mergeName Then

                    If String.IsNullOrEmpty(UNCDescription) AndAlso mergeName IsNot Nothing Then
                        UNCDescription = UNCPath
                    End If
                End If
                OnPropertyChanged(Me, New PropertyChangedEventArgs("UNCPath"))
            End If
        End Set
    End Property

    Public Property UNCDescription As String
        Get
            Return _UNCDescription
        End Get
        Set(value As String)
            ' Null or empty values are ignored, so the description cannot be cleared through this
            ' setter.
            If Not String.IsNullOrEmpty(value) AndAlso Not Equals(_UNCDescription, value) Then
                _UNCDescription = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("UNCDescription"))
            End If
        End Set
    End Property

    Public Property UNCType As ObjectType
        Get
            ' The type is loaded when none is cached or the cached one has no ID, provided an ID
            ' is stored.
            If (IsNothing(_UNCType) OrElse _UNCType.ID Is Nothing) And _UNCTypeID IsNot Nothing Then
                _UNCType = ObjectCreationManager.getObjectByID(_UNCTypeID, GetType(ObjectType), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted)
            End If
            Return _UNCType
        End Get
        Set(value As ObjectType)
            If Not Equals(value, _UNCType) Then
                _UNCType = value
                ' Setting Nothing clears the object but keeps the stored ID, so the getter loads
                ' the type again on the next read.
                If Not IsNothing(_UNCType) Then _UNCTypeID = _UNCType.ID
                OnPropertyChanged(Me, New PropertyChangedEventArgs("UNCType"))
            End If
        End Set
    End Property

    Public Property UNCTypeID As Integer?
        Get
            Return _UNCTypeID
        End Get
        Set(value As Integer?)
            If Not Equals(_UNCTypeID, value) Then
                ' The field is stored before the lookup, because the UNCType setter writes the
                ' loaded type's ID back into it. A negative ID clears both the ID and the type. If
                ' the lookup fails, the error is logged and the old type object stays in place.
                _UNCTypeID = If(value < 0, Nothing, value)
                Try
                    ' The loaded type goes through the UNCType setter, so the UNCType notification
                    ' is raised before the UNCTypeID one.
                    UNCType = If(_UNCTypeID < 0, Nothing, ObjectCreationManager.getObjectByID(_UNCTypeID, GetType(ObjectType), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted))
                Catch ex As Exception
                    LogManager.logError(ex, "Error retrieving UNCType using ID " & _UNCTypeID & ". ", True, True)
                End Try

                OnPropertyChanged(Me, New PropertyChangedEventArgs("UNCTypeID"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' This is always True here, and showCancelButton returns the same value.
    ''' </summary>
    Public Overrides ReadOnly Property canMoveOrDelete As Boolean
        Get
			Return True
        End Get
    End Property

    Public ReadOnly Property showCancelButton As Boolean
		Get
			Return canMoveOrDelete
		End Get
	End Property
End Class
