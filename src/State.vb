Imports System.ComponentModel

''' <summary>
''' A record state of table State: stateTableName is the table the state belongs to, stateText the
''' stored text and stateColor an optional row colour ("#RRGGBB" or a colour name).
''' </summary>
<Serializable()>
Public Class State
    Inherits BaseClassData

    ''' <summary>
    ''' getFullStateList compares these description texts with the stored stateText values and adds
    ''' the missing ones.
    ''' </summary>
    Public Enum DefaultStates
        <Description("Aktiv")> Active
        <Description("Archiviert")> Archived
        <Description("Gelöscht")> Deleted
    End Enum

    ''' <summary>
    ''' getFullStateList adds none of these.
    ''' </summary>
    Public Enum AdditonalStates
        <Description("Reserviert")> Reserved
        <Description("Transport")> Transport
    End Enum

    Private _stateID As Integer?
    ''' <summary>
    ''' The text fields are Nothing on a new State but empty strings on one read from a row with
    ''' null columns.
    ''' </summary>
    Private _stateTableName As String
    Private _stateText As String
    Private _stateColor As String

    Public Overrides ReadOnly Property tableName As String
        Get
            Return "State"
        End Get
    End Property

    Public Overrides ReadOnly Property ID As Integer?
        Get
            Return _stateID
        End Get
    End Property

    ''' <summary>
    ''' With True the state is set up as a new record; a failure is logged, not thrown.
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

    Public Sub New(stateRow As DataRow)
        MyBase.New(stateRow)
        ' Unlike Plate, every null text column, StateColor included, becomes an empty string; a
        ' failure is logged and leaves the fields not yet read unset.
        Try
            With stateRow
                _stateID = If(IsDBNull(.Item("StateID")), Nothing, .Item("StateID"))
                _stateTableName = If(IsDBNull(.Item("StateTableName")), String.Empty, CStr(.Item("StateTableName")))
                _stateText = If(IsDBNull(.Item("StateText")), String.Empty, CStr(.Item("StateText")))
                _stateColor = If(IsDBNull(.Item("StateColor")), String.Empty, CStr(.Item("StateColor")))
            End With
        Catch ex As Exception
            LogManager.logError(ex, "Error creating stateObject. ", True, True)
        End Try
    End Sub

    Public Overrides Function Save() As Integer?
        Return Save(Me)
    End Function

    Public Overrides Function saveMyObject(Optional useCurrentConn As Boolean = False) As Integer?
        Dim myDB As BaseDB = DBs.DataBaseManager.DataBase(RootNameSpace)
        Return myDB.writeThatObject(Me, useCurrentConn)
    End Function

    Public Overrides Sub CreateNewGUIObject(Optional resetAll As Boolean = True)
        ' The ID is cleared through the property so its change events fire; both timestamps are
        ' set to now.
        _isModified = True
        stateID = Nothing
        createTime = Date.Now
        modifyTime = Date.Now
    End Sub

    Public Overrides ReadOnly Property [Error] As String
        Get
            Dim tmp As String = ""
            ' Nothing and "" both count as an empty state text.
            If String.IsNullOrEmpty(_stateText) Then
                OnPropertyChanged(Me, New PropertyChangedEventArgs("stateText"))
                tmp &= "Der Statustext darf nicht leer sein." & Environment.NewLine
            End If
            Return tmp
        End Get
    End Property

    ''' <summary>
    ''' The stored states of a table, followed by each default state whose text is not stored for
    ''' it (these have no colour). Failures are logged and give the defaults only.
    ''' </summary>
    Public Shared Function getFullStateList(stateTableName As String, RNS As String) As List(Of State)
        ' Starts empty, so a failed load still yields the default states.
        Dim result As New List(Of State)
        Try
            ' Asks ObjectCreationManager for the State records filtered on the StateTableName
            ' column with this table name, in the given root namespace.
            result = ObjectCreationManager.getListByFilter(stateTableName, "StateTableName", GetType(State), RNS, False).Cast(Of State).ToList
        Catch ex As Exception
            LogManager.logError(ex, "States of " & stateTableName & " could not be loaded.", True, True)
        End Try
        ' A default state is added unless a stored state has the same text, compared with the
        ' current culture ignoring case; e.g. a stored "aktiv" keeps "Aktiv" out. Added states
        ' come after the stored ones, in enum order.
        For Each defaultState As DefaultStates In [Enum].GetValues(GetType(DefaultStates))
            Dim stateText As String = defaultState.GetDescription
            If IsNothing(result.Find(Function(x) String.Equals(x.stateText, stateText, StringComparison.CurrentCultureIgnoreCase))) Then
                ' Added entries have no ID and exist only in this list; nothing is saved here.
                result.Add(New State With {.stateTableName = stateTableName, .stateText = stateText})
            End If
        Next
        Return result
    End Function

    Public Property stateID As Integer?
        Get
            Return _stateID
        End Get
        Set(value As Integer?)
            ' Equals with two arguments is the shared Object.Equals, so Nothing equals Nothing and
            ' strings compare ordinally.
            If Not Equals(_stateID, value) Then
                _stateID = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("stateID"))
                OnPropertyChanged(Me, New PropertyChangedEventArgs("translatedDocumentName"))
            End If
        End Set
    End Property

    Public Property stateTableName As String
        Get
            Return _stateTableName
        End Get
        Set(value As String)
            If Not Equals(_stateTableName, value) Then
                _stateTableName = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("stateTableName"))
            End If
        End Set
    End Property

    Public Property stateText As String
        Get
            Return _stateText
        End Get
        Set(value As String)
            If Not Equals(_stateText, value) Then
                _stateText = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("stateText"))
                OnPropertyChanged(Me, New PropertyChangedEventArgs("stateTextTranslated"))
            End If
        End Set
    End Property

    Public ReadOnly Property stateTextTranslated As String
        Get
            ' Translated on every read from the current stateText; the stateText setter announces
            ' this property.
            Return GermanDictionary.translate(stateText)
        End Get
    End Property

    Public Property stateColor As String
        Get
            Return _stateColor
        End Get
        Set(value As String)
            If Not Equals(_stateColor, value) Then
                _stateColor = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("stateColor"))
                ' hasColor and stateColorBrush are computed from the colour text, so their changes
                ' are announced with it.
                OnPropertyChanged(Me, New PropertyChangedEventArgs("hasColor"))
                OnPropertyChanged(Me, New PropertyChangedEventArgs("stateColorBrush"))
            End If
        End Set
    End Property

    Public ReadOnly Property hasColor As Boolean
        Get
            ' Builds a brush to decide, so an invalid colour text is logged again on every read of
            ' hasColor.
            Return Not IsNothing(stateColorBrush)
        End Get
    End Property

    ''' <summary>
    ''' Nothing when no colour is stored or the text is no colour.
    ''' </summary>
    Public ReadOnly Property stateColorBrush As Brush
        Get
            ' A new brush is made on every read; ColorConverter accepts e.g. "#FF0000" or "Red",
            ' and text it cannot convert throws, is logged at debug level and gives Nothing.
            Try
                If Not String.IsNullOrEmpty(_stateColor) Then
                    Return New SolidColorBrush(CType(ColorConverter.ConvertFromString(_stateColor), Color))
                End If
            Catch ex As Exception
                LogManager.logDebug("Invalid colour '" & _stateColor & "' for " & translatedDocumentName, True, Nothing)
            End Try
            Return Nothing
        End Get
    End Property
End Class
