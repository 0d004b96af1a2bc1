Imports System.ComponentModel

''' <summary>
''' A typed lookup entry of table ObjectType. typeGroup is the table the type belongs to (for
''' example "StockRotation" or "UNCPath"), typeText the stored type text, typeToken a short code and
''' typeColor an optional colour ("#RRGGBB" or a colour name).
''' </summary>
<Serializable()>
Public Class ObjectType
    Inherits BaseClassData

    ''' <summary>
    ''' Each member's description is the typeText that getArticleType looks up. The caller supplies
    ''' the group as tableName, so the same member can resolve to a different stored entry in each
    ''' table.
    ''' </summary>
    Public Enum ArticleTypes
        <Description("Standard")> Standard
    End Enum

    ''' <summary>
    ''' The description is the typeText of the stored entry; its first letter is the token of a new
    ''' entry ('E' and 'T' are the tokens the dashboard adds for new plates and transports).
    ''' </summary>
    Public Enum StockRotationTypes
        <Description("Eingang")> Incoming
        <Description("Transport")> Transport
        <Description("Archiviert")> Archived
        <Description("Gelöscht")> Deleted
        <Description("Lager zu Produktion")> StorageToProduction
        <Description("Produktion zu Lager")> ProductionToStorage
        <Description("Umlagerung")> Relocation
    End Enum

    ''' <summary>
    ''' getUNCType looks up these descriptions in the UNCPath group, in the same way that
    ''' getStockRotationType uses the StockRotation group.
    ''' </summary>
    Public Enum UNCTypes
        <Description("Drucker")> Printer
        <Description("Bericht")> Report
    End Enum

    ''' <summary>
    ''' The row constructor and the property setters fill these fields. The ID stays Nothing when
    ''' CreateNewGUIObject has cleared it or when the row held DBNull.
    ''' </summary>
    Private _objectTypeID As Integer?
    Private _typeGroup As String
    Private _typeText As String
    Private _typeToken As String
    Private _typeColor As String

    Public Overrides ReadOnly Property tableName As String
        Get
            Return "ObjectType"
        End Get
    End Property

    Public Overrides ReadOnly Property ID As Integer?
        Get
            Return _objectTypeID
        End Get
    End Property

    ''' <summary>
    ''' Passing True sets the instance up as a new, modified entry. Any exception is logged and not
    ''' rethrown, so construction still finishes.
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
    ''' All fields stay at their defaults here, so the strings are Nothing rather than empty. Error
    ''' uses IsNullOrEmpty, which treats both alike.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' The base constructor runs outside the Try, so its exceptions reach the caller. A missing
    ''' column inside the Try is only logged, and the fields after it keep their defaults.
    ''' </summary>
    Public Sub New(objectTypeRow As DataRow)
        MyBase.New(objectTypeRow)
        Try
            With objectTypeRow
                ' The If expression is typed Object, so DBNull becomes a null Integer? and any
                ' other value is converted implicitly. The text columns below map DBNull to
                ' String.Empty instead.
                _objectTypeID = If(IsDBNull(.Item("ObjectTypeID")), Nothing, .Item("ObjectTypeID"))
                _typeGroup = If(IsDBNull(.Item("TypeGroup")), String.Empty, CStr(.Item("TypeGroup")))
                _typeText = If(IsDBNull(.Item("TypeText")), String.Empty, CStr(.Item("TypeText")))
                _typeToken = If(IsDBNull(.Item("TypeToken")), String.Empty, CStr(.Item("TypeToken")))
                _typeColor = If(IsDBNull(.Item("TypeColor")), String.Empty, CStr(.Item("TypeColor")))
            End With
        Catch ex As Exception
            LogManager.logError(ex, "Error creating objectTypeObject. ", True, True)
        End Try
    End Sub

    Public Overrides Function Save() As Integer?
        Return Save(Me)
    End Function

    Public Overrides Function saveMyObject(Optional useCurrentConn As Boolean = False) As Integer?
        ' The database is picked by RootNameSpace, and useCurrentConn is handed through unchanged
        ' to writeThatObject.
        Dim myDB As BaseDB = DBs.DataBaseManager.DataBase(RootNameSpace)
        Return myDB.writeThatObject(Me, useCurrentConn)
    End Function

    ''' <summary>
    ''' resetAll is not read. The ID is cleared through the property, so objectTypeID and
    ''' translatedDocumentName change notifications fire. Both timestamps get the current local
    ''' time.
    ''' </summary>
    Public Overrides Sub CreateNewGUIObject(Optional resetAll As Boolean = True)
        _isModified = True
        objectTypeID = Nothing
        createTime = Date.Now
        modifyTime = Date.Now
    End Sub

    ''' <summary>
    ''' An empty result means the entry is valid. Each failing check adds one message ending in a
    ''' newline, so with both fields empty the result has two lines. Raising PropertyChanged for the
    ''' failing field prompts bound views to query validation again.
    ''' </summary>
    Public Overrides ReadOnly Property [Error] As String
        Get
            Dim tmp As String = ""
            If String.IsNullOrEmpty(_typeGroup) Then
                OnPropertyChanged(Me, New PropertyChangedEventArgs("typeGroup"))
                tmp &= "Die Typgruppe darf nicht leer sein." & Environment.NewLine
            End If
            If String.IsNullOrEmpty(_typeText) Then
                OnPropertyChanged(Me, New PropertyChangedEventArgs("typeText"))
                tmp &= "Der Typtext darf nicht leer sein." & Environment.NewLine
            End If
            Return tmp
        End Get
    End Property

    ''' <summary>
    ''' All stored types of one group (the owning table name). Failures are logged and give an
    ''' empty list.
    ''' </summary>
    Public Shared Function getTypeListForTypeGroup(typeGroup As String, Optional RNS As String = Nothing, Optional reload As Boolean = False) As List(Of ObjectType)
        Try
            ' A null or empty RNS falls back to the configured root namespace.
            If String.IsNullOrEmpty(RNS) Then RNS = Configs.GalveToConfig.RootNameSpace
            ' Rows are filtered on the TypeGroup column, and reload is passed on unchanged. The
            ' cast throws if any element is not an ObjectType, and the Catch turns that into the
            ' empty list below.
            Return ObjectCreationManager.getListByFilter(typeGroup, "TypeGroup", GetType(ObjectType), RNS, reload).Cast(Of ObjectType).ToList
        Catch ex As Exception
            LogManager.logError(ex, "ObjectTypes of group " & typeGroup & " could not be loaded.", True, True)
        End Try
        ' This line is reached only when the Try failed, so callers never receive Nothing.
        Return New List(Of ObjectType)
    End Function

    Public Shared Function getArticleType(articleType As ArticleTypes, tableName As String) As ObjectType
        Return getTypeOfGroup(tableName, articleType.GetDescription)
    End Function

    Public Shared Function getStockRotationType(stockRotationType As StockRotationTypes) As ObjectType
        Return getTypeOfGroup(DBs.GalveToDB.TAB.StockRotation, stockRotationType.GetDescription)
    End Function

    Public Shared Function getUNCType(UNCType As UNCTypes) As ObjectType
        Return getTypeOfGroup(DBs.GalveToDB.TAB.UNCPath, UNCType.GetDescription)
    End Function

    ''' <summary>
    ''' The stored type of the group whose typeText equals the text (ignoring case); the schema
    ''' script seeds one per enum member. Nothing (logged) when the type is not stored.
    ''' </summary>
    Private Shared Function getTypeOfGroup(typeGroup As String, typeText As String) As ObjectType
        ' Find returns the first match, so duplicate texts resolve to whichever entry was loaded
        ' first. With the current culture ignoring case, "eingang" matches a stored "Eingang". An
        ' empty or failed list gives Nothing.
        Dim result As ObjectType = getTypeListForTypeGroup(typeGroup).Find(Function(x) String.Equals(x.typeText, typeText, StringComparison.CurrentCultureIgnoreCase))
        ' The error is logged without an exception object and does not throw, so callers must
        ' handle a Nothing result.
        If IsNothing(result) Then LogManager.logError(Nothing, "ObjectType '" & typeText & "' der Gruppe " & typeGroup & " ist nicht in der Datenbank angelegt.", False, True)
        Return result
    End Function

    Public Property objectTypeID As Integer?
        Get
            Return _objectTypeID
        End Get
        Set(value As Integer?)
            ' Assigning the current value raises no events. A new ID also notifies
            ' translatedDocumentName, which depends on it.
            If Not Equals(_objectTypeID, value) Then
                _objectTypeID = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("objectTypeID"))
                OnPropertyChanged(Me, New PropertyChangedEventArgs("translatedDocumentName"))
            End If
        End Set
    End Property

    Public Property typeGroup As String
        Get
            Return _typeGroup
        End Get
        Set(value As String)
            ' Equals on two strings compares ordinally, so a change that only alters letter case
            ' still counts as a change and raises the event.
            If Not Equals(_typeGroup, value) Then
                _typeGroup = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("typeGroup"))
            End If
        End Set
    End Property

    Public Property typeText As String
        Get
            Return _typeText
        End Get
        Set(value As String)
            If Not Equals(_typeText, value) Then
                _typeText = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("typeText"))
                ' typeTextTranslated is computed from typeText on every read, so it needs this
                ' extra notification to stay current in bindings.
                OnPropertyChanged(Me, New PropertyChangedEventArgs("typeTextTranslated"))
            End If
        End Set
    End Property

    Public ReadOnly Property typeTextTranslated As String
        Get
            ' Each read calls the translation again; nothing is cached.
            Return GermanDictionary.translate(typeText)
        End Get
    End Property

    Public Property typeToken As String
        Get
            Return _typeToken
        End Get
        Set(value As String)
            If Not Equals(_typeToken, value) Then
                _typeToken = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("typeToken"))
            End If
        End Set
    End Property

    Public Property typeColor As String
        Get
            Return _typeColor
        End Get
        Set(value As String)
            If Not Equals(_typeColor, value) Then
                _typeColor = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("typeColor"))
                ' The brush is rebuilt from the colour text on each read, so bindings need this
                ' notification to pick up the new colour.
                OnPropertyChanged(Me, New PropertyChangedEventArgs("typeColorBrush"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nothing when no colour is stored or the text is no colour.
    ''' </summary>
    Public ReadOnly Property typeColorBrush As Brush
        Get
            Try
                If Not String.IsNullOrEmpty(_typeColor) Then
                    ' ColorConverter accepts colour names as well as "#RRGGBB" and "#AARRGGBB".
                    ' For example, "#FF0000" gives an opaque red brush. Text that is not a colour
                    ' throws, is logged at debug level, and yields Nothing.
                    Return New SolidColorBrush(CType(ColorConverter.ConvertFromString(_typeColor), Color))
                End If
            Catch ex As Exception
                LogManager.logDebug("Invalid colour '" & _typeColor & "' for " & translatedDocumentName, True, Nothing)
            End Try
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The stored colour for charts; Nothing lets the chart choose one.
    ''' </summary>
    Public ReadOnly Property typeColorAsColor As System.Drawing.Color?
        Get
            ' If typeColorBrush is Nothing, the result is Nothing here as well.
            Dim brush As SolidColorBrush = TryCast(typeColorBrush, SolidColorBrush)
            If IsNothing(brush) Then Return Nothing
            ' Alpha is carried over, so "#80FF0000" becomes A=128, R=255, G=0, B=0.
            Return System.Drawing.Color.FromArgb(brush.Color.A, brush.Color.R, brush.Color.G, brush.Color.B)
        End Get
    End Property
End Class
