' Maps stored assignment-type rows to objects and back, tying each AssignmentTypes enum value to a
' record whose name is the text of that enum member. Rows arrive through the DataRow constructor.
' getAssignmentType looks a type up by name and, when none is stored, builds an unsaved instance
' from AssignmentTypeReferenceTable. The name property links record and enum: assignmentTypeEnum
' parses it on each read and rewrites it on each write. Saving passes the object to the database
' that RootNameSpace selects.
Imports System.ComponentModel
Imports System.Windows.Controls
Imports GalveTo.DBs
Imports GalveTo.DBs.GalveToDB
Imports System.Windows
Imports GalveTo.Configs


Namespace ACLs
<Serializable()>
Partial Public Class AssignmentType
    Inherits BaseClassData
    Public Overrides ReadOnly Property tableName As String
        Get
            Return GalveToDB.TAB.AssignmentType
        End Get
    End Property
    ''' <summary>
    ''' Returns the same backing field as assignmentTypeID, so base-class code sees the record key
    ''' without knowing this type.
    ''' </summary>
    Public Overrides ReadOnly Property ID() As Integer?
        Get
            Return _assignmentTypeID
        End Get
    End Property

    ''' <summary>
    ''' getAssignmentType indexes this dictionary directly, so only these two values can be built as
    ''' fallbacks; any other value, Unknown included, makes the Dictionary indexer throw
    ''' KeyNotFoundException.
    ''' </summary>
    Public Shared AssignmentTypeReferenceTable As Dictionary(Of AssignmentTypes, String) = New Dictionary(Of AssignmentTypes, String) From
    {{AssignmentTypes.AssignedToGroup, "UserGroup"},
     {AssignmentTypes.GroupAssignedToTicket, "Ticket"}}

    ''' <summary>
    ''' Enum.TryParse does the matching here: it is case-sensitive and also accepts numeric text.
    ''' Anything else is logged and mapped to Unknown instead of throwing, so callers must test for
    ''' Unknown.
    ''' </summary>
    Public Shared Function parseAssignmentType(ByRef assignType As String) As AssignmentTypes
        Dim result As AssignmentTypes
        If [Enum].TryParse(assignType, result) Then
            Return result
        Else
            LogManager.logError(Nothing, "Error try parsing assignmentType Name to enum AssignmentTypes: '" & assignType & "' is not a valid AssignmentType.")
            Return AssignmentTypes.Unknown
        End If
    End Function

#Region "Constructors"
    ''' <summary>
    ''' Looks up the stored record whose Name equals the enum member's text, e.g. "AssignedToGroup",
    ''' and returns the first match. With no match it returns a new, unsaved object marked as being
    ''' edited, so nothing reaches the database unless a caller saves it.
    ''' </summary>
    Public Shared ReadOnly Property getAssignmentType(ByVal assignType As AssignmentTypes, ByVal RootNameSpace As String) As AssignmentType
        Get
            Dim resultAssignToTypeList As List(Of BaseClassData) = ObjectCreationManager.getListByFilter(assignType.ToString(), "Name", GetType(AssignmentType), RootNameSpace)
            If Not IsNothing(resultAssignToTypeList) AndAlso resultAssignToTypeList.Count > 0 Then
                Return DirectCast(resultAssignToTypeList.First, AssignmentType)
            Else
                Dim tmpAssignmentType As AssignmentType = New AssignmentType
                tmpAssignmentType._beginEdit = True
                tmpAssignmentType.referencedTable = AssignmentTypeReferenceTable(assignType)
                tmpAssignmentType.name = assignType.ToString
                ' For GroupAssignedToTicket this gives the name "GroupAssignedToTicket" and the
                ' description " assigned to Ticket", leading space included.
                tmpAssignmentType.description = " assigned to " & AssignmentTypeReferenceTable(assignType)
                Return tmpAssignmentType
            End If
        End Get
    End Property

    ''' <summary>
    ''' Passing True clears the ID and stamps both times through CreateNewGUIObject; a failure there
    ''' is logged, not thrown.
    ''' </summary>
    Public Sub New(ByVal createNewGuiObject As Boolean)
        If createNewGuiObject Then
            Try
                Me.CreateNewGUIObject(True)
            Catch ex As Exception
                LogManager.logError(ex, "Error creating new GUI object. ")
            End Try
        End If
    End Sub
    Public Sub New()
    End Sub
    ''' <summary>
    ''' DBNull columns become Nothing for the ID and times and an empty string for text. Any
    ''' failure, such as a missing column, is logged and leaves the later fields at their defaults.
    ''' </summary>
    Public Sub New(ByVal assignmentTypeRow As DataRow)
        Try
            With assignmentTypeRow
                _assignmentTypeID = If(IsDBNull(.Item("AssignmentTypeID")), Nothing, .Item("AssignmentTypeID"))
                _name = If(IsDBNull(.Item("Name")), String.Empty, .Item("Name"))
                _description = If(IsDBNull(.Item("Description")), String.Empty, .Item("Description"))
                _referencedTable = If(IsDBNull(.Item("ReferencedTable")), String.Empty, .Item("ReferencedTable"))
                _createTime = If(IsDBNull(.Item("CreateTime")), Nothing, .Item("CreateTime"))
                _modifyTime = If(IsDBNull(.Item("ModifyTime")), Nothing, .Item("ModifyTime"))
                _modifiedByString = If(IsDBNull(.Item("ModifiedBy")), String.Empty, .Item("ModifiedBy"))
                _createdByString = If(IsDBNull(.Item("CreatedBy")), String.Empty, .Item("CreatedBy"))
            End With
        Catch ex As Exception
            LogManager.logError(ex, "Error creating AssignmentType Object. ")
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Write Object to DB
    ''' Update if _ID is not Nothing
    ''' Save to new Dataset and Retrieve new ID
    ''' </summary>
    ''' ''' <returns name="ID">The ID of the created/updated record in the DB</returns>
    Public Overrides Function Save() As Integer?
        Return Save(Me)
    End Function
    ''' <summary>
    ''' The database is chosen by RootNameSpace, so that must be set before saving.
    ''' </summary>
    Public Overrides Function saveMyObject(Optional useCurrentConn As Boolean = False) As Integer?
        Return DirectCast(DataBaseManager.DataBase(RootNameSpace), BaseDB).writeThatObject(Me, useCurrentConn)
    End Function

    ''' <summary>
    ''' Clearing the ID makes the next save create a new record; _isModified is set directly so the
    ''' object counts as changed.
    ''' </summary>
    Public Overrides Sub CreateNewGUIObject(Optional resetAll As Boolean = True)
        assignmentTypeID = Nothing
        _isModified = True
        createTime = DateTime.Now
        modifyTime = DateTime.Now
    End Sub
    Public Overrides Property referencedTable As String
        Get
            Return _referencedTable
        End Get
        Set(value As String)
            If Not Object.Equals(_referencedTable, value) Then
                _referencedTable = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("referencedTable"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Raising a change for name lets bound views re-check it. The result is one line when name is
    ''' empty, otherwise an empty string, which means valid.
    ''' </summary>
    Public Overrides ReadOnly Property [Error] As String
        Get
            Dim tmpErrorMessage As String = ""
            If String.IsNullOrEmpty(name) Then
                OnPropertyChanged(Me, New PropertyChangedEventArgs("name"))
                tmpErrorMessage &= "AssignmentType.Name cannot be empty (and must be unique)." & Environment.NewLine
            End If
            Return tmpErrorMessage
        End Get
    End Property

    Public Overrides Property RootNameSpace As String
        Get
            Return _RNS
        End Get
        Set(value As String)
            _RNS = value
        End Set
    End Property

#Region "GUI Properties"
    Public Property assignmentTypeID() As Integer?
        Get
            Return _assignmentTypeID
        End Get
        Set(ByVal value As Integer?)
            If Not Object.Equals(_assignmentTypeID, value) Then
                _assignmentTypeID = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("assignmentTypeID"))
            End If
        End Set
    End Property

    Public Property name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(_name, value) Then
                _name = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("name"))
            End If
        End Set
    End Property

    Public Property description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(_description, value) Then
                _description = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("description"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Derived from name on every read, so an unparsable name reads as Unknown; setting it replaces
    ''' name and raises that property's change event.
    ''' </summary>
    Public Property assignmentTypeEnum() As AssignmentTypes
        Get
            Return parseAssignmentType(name)
        End Get
        Set(value As AssignmentTypes)
            name = If(Not IsNothing(value), value.ToString, "")
        End Set
    End Property

#End Region


End Class
End Namespace
