' Abstract base for persistent records: it keeps audit data (creation and modification time and
' user), turns every PropertyChanged raised during an edit into a modified flag through
' PropertyHasChanged, and runs an edit lifecycle of BeginEdit or BeginNestedEdit, changes, Save or
' SaveObjects, then AcceptChanges or CancelEdit. Starting, ending and cancelling an edit cascade
' by reflection to positions, to properties and fields typed as BaseClassData, and to
' listOfObjectsToEndEdit, all sharing one owner stored in editedByObject. While an edit is open,
' TempObjectManager holds an instance of the object under its objectTag. Extra fields live in a
' separate "<tableName>_Extra" DataSet that is loaded lazily and cached in fields that
' resetExtraFields clears. Validation reaches the UI through the IDataErrorInfo indexer, which
' joins database validation with the optional per-property ruleset.
Option Explicit On

Imports GalveTo.ACLs
Imports System.ComponentModel
Imports System.Reflection

''' <summary>
''' Events carry &lt;NonSerialized&gt; so that their handler lists are not part of the serialized
''' state. After deserialization or cloning, handlers are wired again through resetEventHandler.
''' </summary>
<Serializable>
Public MustInherit Class BaseClassData
    Implements IDataErrorInfo, ICloneable, IDisposable, System.ComponentModel.INotifyPropertyChanged


    ''' <summary>
    ''' Set only by PropertyHasChanged while an edit is open. AcceptChanges, CancelEdit and
    ''' CancelEdit's reload reset it. Save reads it before writing to decide whether to log "not
    ''' changed".
    ''' </summary>
    Protected _isModified As Boolean = False
    ''' <summary>
    ''' The IDataErrorInfo indexer returns no errors while this is False, so validation messages
    ''' show only during an edit. replaceAllValues also refuses to overwrite the object while it is
    ''' True unless forced.
    ''' </summary>
    Protected _beginEdit As Boolean = False 'Add a property to identify whether BeginEdit has been called
    ''' <summary>
    ''' Set by BeginNestedEdit and cleared by AcceptChanges and EndNestedEdit. EndNestedEdit does
    ''' nothing unless it is set, and PropertyHasChanged does not create a temp instance for nested
    ''' objects.
    ''' </summary>
    Protected _isNested As Boolean = False 'Der aktuelle Datensatz wird als Teil eines anderen Vorgangs editiert 
    Protected _createTime As DateTime
    Protected _modifyTime As DateTime
    Protected _createdByString As String = String.Empty
    Protected _modifiedByString As String = String.Empty
    ''' <summary>
    ''' Delete sets this for stored records, and Save then calls DeleteObject instead of
    ''' WriteObject. While it is set, Save skips the error check.
    ''' </summary>
    Protected _isDeleted As Boolean ' boolean flag, used to update Database data when saving to flag record as deleted.
    ''' <summary>
    ''' Evaluated once per instance when it is constructed. Save falls back to this value if the
    ''' overridable RootNameSpace property returns an empty string.
    ''' </summary>
    Protected _rootNameSpace As String = System.Reflection.Assembly.GetEntryAssembly.EntryPoint.DeclaringType.Namespace
    Protected _disposed As Boolean = False
    ''' <summary>
    ''' Save resets this to 0, both on the instance and on the object it writes. Nothing else in
    ''' this class changes it.
    ''' </summary>
    Public rerunCounter As Integer = 0
    ''' <summary>
    ''' Owner of the current edit session. BeginEdit and BeginNestedEdit reject another owner, and
    ''' CancelEdit and EndNestedEdit ignore calls from anyone but the owner. It is cleared whenever
    ''' the edit ends.
    ''' </summary>
    Public editedByObject As BaseClassData
    Public Const errorMsgNoPositions As String = " kann nicht ohne Positionen gespeichert werden."
    Public Const errorMsgPositionsHaveErros As String = " - Die Positionen enthalten Fehler: "
    Private _notificationText As String
    ''' <summary>
    ''' Save and SaveObjects set this when ID is Nothing just before writing. After a successful
    ''' write it triggers invokeObjectAddedOrChanged once and is then reset, so it is True only
    ''' during the save.
    ''' </summary>
    Private _wasNewObject As Boolean = False
    ''' <summary>
    ''' Backing store read through the overridable _parentBCD. CancelEdit skips a field that holds
    ''' this parent, so that cancelling a child does not cancel its parent.
    ''' </summary>
    Private __parentBCD As BaseClassData
    'Falls die Daten zwischengespeichert werden und ein Temp.-Objekt ist muss hier der Hash gerundet über das Strukturgefüge gespeichert werden, damit es bei mehrmaliger Bearbeitung nicht neu eingeführt wird
    Private _tempID As Long = Date.Now.Ticks
    ''' <summary>
    ''' When True, BeginEdit does not log the "edited twice" error for an object already found in
    ''' TempObjectManager.
    ''' </summary>
    Private _isTempObject As Boolean = False

#Region "Virtuals"
    ''' <summary>
    ''' Extra objects whose edit ends or is cancelled together with this one. EndAllNestedEdit and
    ''' CancelEdit walk the list and then clear it.
    ''' </summary>
    Protected _listOfObjectsToEndEdit As List(Of BaseClassData) = New List(Of BaseClassData)
    ''' <summary>
    ''' Keyed by property name. The indexer appends the ObjectValidation text of the matching entry,
    ''' and setValidationRuleActiveState toggles all entries at once.
    ''' </summary>
    Private _validationRuleset As Dictionary(Of String, ItemValidation)
    ''' <summary>
    ''' Parameterless save for derived types. Save(obj) further down is the shared implementation
    ''' that writes a given object.
    ''' </summary>
    Public MustOverride Function Save() As Integer?
    Public MustOverride Function saveMyObject(Optional useCurrentConn As Boolean = False) As Integer?
    Public MustOverride Sub CreateNewGUIObject(Optional resetAll As Boolean = True)
    Public MustOverride ReadOnly Property tableName As String
    ''' <summary>
    ''' Nothing means the record has never been stored. That choice drives objectTag, the new-object
    ''' flag in Save, the unsaved path in Delete, the default creator and modifier, and the early
    ''' exit of reloadDataFromDataBase.
    ''' </summary>
    Public MustOverride ReadOnly Property ID As Integer?
    ''' <summary>
    ''' Any non-empty text makes Save refuse to write (unless deleting) and makes SaveObjects abort
    ''' the whole batch.
    ''' </summary>
    Public MustOverride ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
#End Region

    <NonSerialized>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Always raises with Me as sender, whatever sender it gets. The extra-field row's
    ''' PropertyChanged is routed here, so changes to extra fields look like changes to this object
    ''' and mark it modified while editing.
    ''' </summary>
    Protected Overridable Sub OnPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, e)
    End Sub

    ''' <summary>
    ''' Subscribes the object to its own PropertyChanged, so every property change raised during an
    ''' edit passes through PropertyHasChanged.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        AddHandler PropertyChanged, AddressOf PropertyHasChanged
    End Sub

    ''' <summary>
    ''' Reads only the audit columns the row actually has. A DBNull time becomes the default Date,
    ''' and reloadDataFromDataBase treats that value as "unknown" and skips its modification-time
    ''' comparison.
    ''' </summary>
    Public Sub New(row As DataRow)
        MyBase.New()
        With row
            If .Table.Columns.Contains("CreateTime") Then
                ' CType(Nothing, Date) yields the default Date, so a NULL CreateTime turns into
                ' the default Date rather than an error.
                _createTime = CType(If(Not IsDBNull(.Item("CreateTime")), .Item("CreateTime"), Nothing), Date)
            End If
            If .Table.Columns.Contains("ModifyTime") Then
                _modifyTime = CType(If(Not IsDBNull(.Item("ModifyTime")), .Item("ModifyTime"), Nothing), Date)
            End If

            If .Table.Columns.Contains("ModifiedBy") Then
                _modifiedByString = CStr(If(Not IsDBNull(.Item("ModifiedBy")), .Item("ModifiedBy"), String.Empty))
            End If

            If .Table.Columns.Contains("CreatedBy") Then
                _createdByString = CStr(If(Not IsDBNull(.Item("CreatedBy")), .Item("CreatedBy"), String.Empty))
            End If

        End With
        AddHandler PropertyChanged, AddressOf PropertyHasChanged
    End Sub

    ''' <summary>
    ''' Looks the schema up by table name within this object's root namespace.
    ''' </summary>
    Public ReadOnly Property dbScheme As String
        Get
            Return CStr(DBs.DataBaseManager.getDBScheme(tableName, _rootNameSpace))
        End Get
    End Property

    ''' <summary>
    ''' Falls back to the raw tableName when there is no root namespace or when the database returns
    ''' an empty translation.
    ''' </summary>
    Public Overridable ReadOnly Property translatedTableName As String
        Get
            If String.IsNullOrEmpty(RootNameSpace) Then
                Return tableName
            Else
                Dim _dataBase As DBs.IObjectDataBase = CType(DBs.DataBaseManager.DataBase(RootNameSpace), DBs.IObjectDataBase)
                Dim translatedTable = _dataBase.translateTableName(tableName)
                If String.IsNullOrEmpty(translatedTable) Then
                    Return tableName
                Else
                    Return translatedTable
                End If
            End If

        End Get
    End Property

    ''' <summary>
    ''' For example, with translation "Auftrag", ID 42 and isDeletedState True the result is
    ''' "Auftrag 42 [Gesperrt]", and with ID Nothing it is "Auftrag (Neu)". With an empty
    ''' RootNameSpace only the untranslated tableName comes back, without the ID.
    ''' </summary>
    Public Overridable ReadOnly Property translatedDocumentName As String
        Get
            If String.IsNullOrEmpty(RootNameSpace) Then
                Return tableName
            Else
                Dim _dataBase As DBs.IObjectDataBase = CType(DBs.DataBaseManager.DataBase(RootNameSpace), DBs.IObjectDataBase)
                If ID IsNot Nothing Then
                    Return translatedTableName & " " &
                        ID & If(isDeletedState, " [Gesperrt]", "")
                Else
                    Return translatedTableName & " (Neu)"
                End If
            End If

        End Get
    End Property

    Public Overridable ReadOnly Property translatedFullDocumentName As String
        Get
            Return translatedDocumentName
        End Get
    End Property

    Public ReadOnly Property linkInfo As String
        Get
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' The base value is False, so the "[Gesperrt]" suffix appears only where an override returns
    ''' True.
    ''' </summary>
    Public Overridable ReadOnly Property isDeletedState As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property notificationText As String
        Get
            Return _notificationText
        End Get
    End Property

    ''' <summary>
    ''' Counts a record with no resolvable modifier as the current user's. For new objects the
    ''' modifiedBy getter may itself fall back to the current user. The comparison goes through
    ''' Users.Equals.
    ''' </summary>
    Public ReadOnly Property modifiedByCurrentUser As Boolean
        Get
            If IsNothing(Me.modifiedBy) Then
                Return True
            Else
                Dim currentUser As ACLs.Users = ACLs.ACLManager.getCurrentUser(RootNameSpace)
                Return Object.Equals(Me.modifiedBy, currentUser)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Builds "changed by … on … at … Uhr." only when modifiedBy resolves. It then adds the creator
    ''' line if createdBy resolves, otherwise the creation date alone. IsNothing on a DateTime is
    ''' always False, so the Year &gt; 2000 test is what keeps an unset default creation date out of
    ''' the text.
    ''' </summary>
    Public ReadOnly Property modifiedInfo As String
        Get
            Dim result As String = ""
            If Not IsNothing(Me.modifiedBy) Then
                result = "Geändert von: " & Me.modifiedBy.name & " " & Me.modifiedBy.surName &
                    " am " & Me.modifyTime.ToString("dd.MM.yyyy") & " um " & Me.modifyTime.ToString("HH:mm") & " Uhr. "
                If Not IsNothing(Me.createdBy) AndAlso Not IsNothing(Me.createTime) Then
                    result &=
                      Environment.NewLine &
                    "Erstellt von " & Me.createdBy.name & " " & Me.createdBy.surName &
                    " am " & Me.createTime.ToString("dd.MM.yyyy") & " um " & Me.createTime.ToString("HH:mm") & " Uhr. "
                ElseIf Not IsNothing(Me.createTime) AndAlso Me.createTime.Year > 2000 Then
                    result &=
                         Environment.NewLine &
                  "Erstellt am " & Me.createTime.ToString("dd.MM.yyyy") & " um " & Me.createTime.ToString("HH:mm") & " Uhr. "

                End If

            Else
                result = "Keine Datenbankinformationen vorhanden."
            End If
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Stored records get "tableName.ID". New records, or callers passing getTempID True, get the
    ''' temp form "tableName.#" followed by tempID. TempObjectManager is queried with both forms, so
    ''' one object can be found under either tag.
    ''' </summary>
    Public ReadOnly Property objectTag(Optional getTempID As Boolean = False) As String
        Get
            If ID IsNot Nothing And Not getTempID Then
                Return tableName & "." & ID
            Else
                Return tempObjectTag
            End If
        End Get
    End Property

    Protected ReadOnly Property tempObjectTag As String
        Get
            Return tableName & ".#" & tempID
        End Get
    End Property

    Public ReadOnly Property wasNewObject As Boolean
        Get
            Return _wasNewObject
        End Get
    End Property

    ''' <summary>
    ''' Overridable so that a derived type can supply its parent. parentBCD exposes it read-only,
    ''' and CancelEdit uses it to avoid cancelling upward.
    ''' </summary>
    Protected Overridable ReadOnly Property _parentBCD As BaseClassData
        Get
            Return __parentBCD
        End Get
    End Property

    Public ReadOnly Property parentBCD As BaseClassData
        Get
            Return _parentBCD
        End Get
    End Property

    Public ReadOnly Property tempID As Long
        Get
            Return _tempID
        End Get
    End Property

    Public Property isTempObject As Boolean
        Get
            Return _isTempObject
        End Get
        Set(value As Boolean)
            _isTempObject = value
        End Set
    End Property

    ''' <summary>
    ''' The base getter builds a fresh empty list on each call, so items added to the returned list
    ''' are lost and every cascade over positions does nothing. The setter only raises
    ''' PropertyChanged("positions"), which marks the object modified while it is being edited.
    ''' </summary>
    Public Overridable Property positions As IList
        Get
            Return New List(Of BaseClassData)
        End Get
        Set(value As IList)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("positions"))
        End Set
    End Property

    ''' <summary>
    ''' The base has no reference: the getter returns Nothing and the setter ignores its value.
    ''' referencedTable and referencedObject below follow the same no-op pattern.
    ''' </summary>
    Public Overridable Property referencedID As Integer?
        Get
            Return Nothing
        End Get
        Set(value As Integer?)

        End Set
    End Property


    Public Overridable Property referencedTable() As String
        Get
            Return ""
        End Get
        Set(value As String)

        End Set
    End Property

    Public Overridable Property referencedObject As BaseClassData
        Get
            Return Nothing
        End Get
        Set(value As BaseClassData)

        End Set
    End Property

    ''' <summary>
    ''' Never returns Nothing. Assigning Nothing installs a new empty list, which is how CancelEdit
    ''' and EndAllNestedEdit clear it.
    ''' </summary>
    Public Property listOfObjectsToEndEdit As List(Of BaseClassData)
        Get
            If IsNothing(_listOfObjectsToEndEdit) Then
                _listOfObjectsToEndEdit = New List(Of BaseClassData)
            End If
            Return _listOfObjectsToEndEdit
        End Get
        Set(value As List(Of BaseClassData))
            If Not IsNothing(value) Then
                _listOfObjectsToEndEdit = value
            Else
                _listOfObjectsToEndEdit = New List(Of BaseClassData)
            End If

        End Set
    End Property

    Protected Overridable Property validationRuleset As Dictionary(Of String, ItemValidation)
        Get
            Return _validationRuleset
        End Get
        Set(value As Dictionary(Of String, ItemValidation))
            _validationRuleset = value
        End Set
    End Property

    ''' <summary>
    ''' Enables or disables every rule at once. It does nothing when no ruleset is assigned.
    ''' </summary>
    Protected Sub setValidationRuleActiveState(active As Boolean)
        If Not IsNothing(validationRuleset) Then
            For Each validationItem As ItemValidation In validationRuleset.Values
                validationItem.Enabled = active
            Next
        End If
    End Sub

#Region "Events"

    ''' <summary>
    ''' AcceptedChanges is raised by AcceptChanges and EndNestedEdit, CanceledEdit by CancelEdit,
    ''' Deleted by Delete, BegunEdit by both edit starts, ObjectModified by PropertyHasChanged, and
    ''' ReloadedData by replaceAllValues.
    ''' </summary>
    <NonSerialized>
    Public Event AcceptedChanges(acceptedObject As BaseClassData)
    <NonSerialized>
    Public Event CanceledEdit(canceledObject As BaseClassData)
    <NonSerialized>
    Public Event Deleted(deletedObject As BaseClassData)
    <NonSerialized>
    Public Event BegunEdit(editedObject As BaseClassData)
    <NonSerialized>
    Public Event ObjectModified(modifiedObject As BaseClassData)
    <NonSerialized>
    Public Event ReloadedData(reloadedObject As BaseClassData)
    ''' <summary>
    ''' Shared events: one subscriber receives the popup and tab requests of every instance, raised
    ''' through OpenNotificationPopup and openObjectTabPage.
    ''' </summary>
    <NonSerialized>
    Public Shared Event openNotificationPopupEvent(ObjectToNotify As BaseClassData)
    <NonSerialized>
    Public Shared Event openObjectTabPageEvent(ObjectToOpen As BaseClassData)
    <NonSerialized>
    Public Event resetExtraFieldsEvent(ObjectToNotify As BaseClassData)
#End Region

#Region "Properties"

    ''' <summary>
    ''' Selects the database, the ACL context and the translations used by almost every call in this
    ''' class. Save repairs it from _rootNameSpace when it is empty.
    ''' </summary>
    Public Overridable Property RootNameSpace As String
        Get
            Return _rootNameSpace
        End Get
        Set(value As String)
            _rootNameSpace = value
        End Set
    End Property

    ''' <summary>
    ''' When True, BeginEdit refuses to start an edit. BeginNestedEdit does not check it.
    ''' </summary>
    Public Overridable ReadOnly Property editIsLocked As Boolean
        Get
            Return False
        End Get

    End Property

    Public Overridable ReadOnly Property editMode As Boolean
        Get
            Return _beginEdit
        End Get
    End Property
    Public Overridable ReadOnly Property nestedEditMode As Boolean
        Get
            Return _isNested
        End Get
    End Property


    ''' <summary>
    ''' The base value is False, so stored records can be neither soft-deleted by Delete nor
    ''' restored by Undelete unless an override allows it.
    ''' </summary>
    Public Overridable ReadOnly Property canMoveOrDelete As Boolean
        Get
            Dim canMoveOrDeleteObject As Boolean = False
            Return canMoveOrDeleteObject
        End Get
    End Property

    Public Overridable ReadOnly Property canCancellate As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property isDeleted() As Boolean
        Get
            Return _isDeleted
        End Get
    End Property

    Public ReadOnly Property isModified As Boolean
        Get
            Return _isModified
        End Get
    End Property
    ''' <summary>
    ''' WPF binding calls this for each bound property. columnName must name a public property of
    ''' the runtime type, because its value is read by reflection and handed to the database
    ''' validator. An empty result means valid; otherwise the ruleset message is appended to the
    ''' database message.
    ''' </summary>
    Default Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
        Get

            If Not _beginEdit Then Return String.Empty
            Dim itemvalue = Me.GetType.GetProperty(columnName).GetValue(Me, Nothing)
            Dim error_c As String = ""
            error_c = DBs.DataBaseManager.Validate(RootNameSpace, columnName, tableName, itemvalue)


            If Not IsNothing(validationRuleset) Then
                If validationRuleset.ContainsKey(columnName) Then
                    error_c += validationRuleset(columnName).ObjectValidation
                End If
            End If

            Return error_c
        End Get
    End Property

    ''' <summary>
    ''' Resolves dotted paths one segment at a time. For "customer.name", the part before the first
    ''' dot is read, and if it holds a BaseClassData the rest "name" is resolved on it recursively.
    ''' An empty path, an unknown property, a Nothing value or a value that is not a BaseClassData
    ''' yields Nothing.
    ''' </summary>
    Public ReadOnly Property getItemValue(itemName As String) As Object
        Get
            If String.IsNullOrEmpty(itemName) Then
                Return Nothing
            Else
                Dim searchedItemName As String = itemName
                If itemName.Contains(".") Then
                    searchedItemName = itemName.Substring(0, itemName.IndexOf("."))
                    If Not IsNothing(Me.GetType.GetProperty(searchedItemName)) AndAlso
                     Not IsNothing(Me.GetType.GetProperty(searchedItemName).GetValue(Me)) AndAlso
                        GetType(BaseClassData).IsAssignableFrom(Me.GetType.GetProperty(searchedItemName).GetValue(Me).GetType) Then

                        Return DirectCast(Me.GetType.GetProperty(searchedItemName).GetValue(Me), BaseClassData).getItemValue(itemName.Substring(itemName.IndexOf(".") + 1))

                    Else
                        Return Nothing
                    End If

                ElseIf IsNothing(Me.GetType.GetProperty(searchedItemName)) Then
                    Return Nothing
                Else
                    Return Me.GetType.GetProperty(searchedItemName).GetValue(Me)
                End If
            End If

        End Get
    End Property

    ''' <summary>
    ''' Returns False instead of throwing when the property does not exist or when SetValue fails,
    ''' for example on a read-only property or a value of the wrong type. A successful set raises
    ''' the property's own change notification, if it has one.
    ''' </summary>
    Public Overloads Function setItemValue(itemName As String, valueToSet As Object) As Boolean

        Try

            If IsNothing(Me.GetType.GetProperty(itemName)) Then
                Return False
            Else
                Me.GetType.GetProperty(itemName).SetValue(Me, valueToSet)
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Empty in the base. The overridable accessor below lets derived types supply states to hide.
    ''' </summary>
    Private _suppressedDefaultStates As List(Of State.DefaultStates) = New List(Of State.DefaultStates)

    Protected Overridable ReadOnly Property suppressedDefaultStates As List(Of State.DefaultStates)
        Get
            Return _suppressedDefaultStates
        End Get

    End Property

    ''' <summary>
    ''' Empty in the base. Its overridable accessor lets derived types add states.
    ''' </summary>
    Private _additionalStates As List(Of State.AdditonalStates) = New List(Of State.AdditonalStates)

    Protected Overridable ReadOnly Property additionalStates As List(Of State.AdditonalStates)
        Get
            Return _additionalStates
        End Get
    End Property
    ''' <summary>
    ''' The base always yields an empty list. The try/catch keeps any failure in an override path
    ''' from reaching bindings.
    ''' </summary>
    Public Overridable ReadOnly Property stateList As List(Of State)
        Get
            Try
                Return New List(Of State)
            Catch ex As Exception
                LogManager.logError(ex, "Statelist could not be retrieved: ", True, True)
            End Try

            Return New List(Of State)
        End Get
    End Property
    ''' <summary>
    ''' Loads the object types stored for this table. For articles and stock rotations, every enum
    ''' member whose description is not already present (case-insensitive text and same typeGroup)
    ''' is added as well. The merged list is de-duplicated with ObjectType's equality and sorted by
    ''' translated text. Any failure is logged and gives an empty list.
    ''' </summary>
    Public ReadOnly Property typeList As List(Of ObjectType)
        Get
            Try
                Dim result As New List(Of ObjectType)

                Select Case tableName
                    Case DBs.GalveToDB.TAB.Article
                        result = ObjectType.getTypeListForTypeGroup(tableName, Configs.GalveToConfig.RootNameSpace, False)
                        For Each articleTypeValue In [Enum].GetValues(GetType(ObjectType.ArticleTypes))
                            Dim articleTypeText As String = CType(articleTypeValue, ObjectType.ArticleTypes).GetDescription
                            If IsNothing(result.Find(Function(x) String.Equals(x.typeText, articleTypeText, StringComparison.CurrentCultureIgnoreCase) And x.typeGroup = Me.tableName)) Then
                                result.Add(ObjectType.getArticleType(CType(articleTypeValue, ObjectType.ArticleTypes), tableName))
                            End If
                        Next
                    Case DBs.GalveToDB.TAB.StockRotation
                        result = ObjectType.getTypeListForTypeGroup(tableName, Configs.GalveToConfig.RootNameSpace, False)
                        For Each stockRotationTypeValue In [Enum].GetValues(GetType(ObjectType.StockRotationTypes))
                            Dim stockRotationTypeText As String = CType(stockRotationTypeValue, ObjectType.StockRotationTypes).GetDescription
                            If IsNothing(result.Find(Function(x) String.Equals(x.typeText, stockRotationTypeText, StringComparison.CurrentCultureIgnoreCase) And x.typeGroup = Me.tableName)) Then
                                result.Add(ObjectType.getStockRotationType(CType(stockRotationTypeValue, ObjectType.StockRotationTypes)))
                            End If
                        Next
                    Case Else
                        ' result is still the empty list created above, so this test falls through
                        ' and the types always come from getTypeListForTypeGroup.
                        If Not IsNothing(result) AndAlso result.Count > 0 Then
                            Return result
                        Else
                            result = ObjectType.getTypeListForTypeGroup(tableName, Configs.GalveToConfig.RootNameSpace, False)
                        End If
                End Select

                If Not IsNothing(result) AndAlso result.Count > 0 Then
                    result = result.Distinct.ToList
                    result = result.OrderBy(Function(x) x.typeTextTranslated).Cast(Of ObjectType).ToList
                    Return result

                End If

            Catch ex As Exception
                LogManager.logError(ex, "TypeList could not be retrieved.", True, True)
            End Try

            Return New List(Of ObjectType)
        End Get
    End Property

    ''' <summary>
    ''' Only users that have a Windows user name, ordered by full name, taken from the default root
    ''' namespace with the second argument True.
    ''' </summary>
    Public Shared ReadOnly Property activeWindowsUserList As List(Of ACLs.Users)
        Get
            Return ACLs.ACLManager.userList(ObjectCreationManager.defaultRootNameSpace, True).FindAll(Function(x) Not String.IsNullOrEmpty(x.windowsUserName)).
                        OrderBy(Function(x) x.fullName).ToList()
        End Get
    End Property

    ''' <summary>
    ''' Returns the user list of the configured root namespace. A Nothing list or an exception
    ''' (logged) gives an empty list instead.
    ''' </summary>
    Public Shared ReadOnly Property userList As List(Of ACLs.Users)
        Get
            Try
                If Not IsNothing(ACLs.ACLManager.userList(Configs.GalveToConfig.RootNameSpace, False)) Then
                    Return ACLs.ACLManager.userList(Configs.GalveToConfig.RootNameSpace, False)
                End If
            Catch ex As Exception


                LogManager.logError(ex, "UserList could not be retrieved: ", True, True)

            End Try
            Return New List(Of ACLs.Users)
        End Get
    End Property



    ''' <summary>
    ''' Derived types can expose a Boolean "isInactive" property, and this reads it by reflection
    ''' and negates it. When the property is missing, returns Nothing or is not Boolean, the object
    ''' counts as active.
    ''' </summary>
    Public Overridable ReadOnly Property isActive As Boolean
        Get
            Dim minAmount As PropertyInfo = Me.GetType().GetProperty("isInactive")
            If Not IsNothing(minAmount) AndAlso Not IsNothing(minAmount.GetValue(Me)) AndAlso
                            TypeOf (minAmount.GetValue(Me)) Is Boolean Then
                Return Not CBool(minAmount.GetValue(Me))
            Else
                Return True
            End If

        End Get
    End Property
    ''' <summary>
    ''' Raises only on a real change. During an edit that notification marks the object modified
    ''' through PropertyHasChanged.
    ''' </summary>
    Public Property createTime() As DateTime
        Get
            Return _createTime
        End Get
        Set(value As DateTime)
            If Not Object.Equals(_createTime, value) Then
                _createTime = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("createTime"))

            End If
        End Set
    End Property

    Public Property modifyTime() As DateTime
        Get
            Return _modifyTime
        End Get
        Set(value As DateTime)
            If Not Object.Equals(_modifyTime, value) Then
                _modifyTime = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("modifyTime"))
            End If
        End Set
    End Property


    Private _createdBy As Users

    Public Overridable Property createdBy As Users
        Get
            If (IsNothing(_createdBy) OrElse Not _createdBy.usersID.HasValue) And _createdByString <> "" Then
                _createdBy = ACLManager.getUserObjectByWindowsUsername(RootNameSpace,
                                If(_createdByString.Contains("\"), _createdByString.Substring(_createdByString.LastIndexOf("\") + 1), _createdByString), False)
            End If
            If IsNothing(_createdBy) Then
                If Not ID.HasValue Then
                    Try
                        _createdBy = ACLManager.getCurrentUser(RootNameSpace)
                    Catch ex As Exception

                    End Try

                End If
            End If

            Return _createdBy
        End Get
        Set(value As Users)
            If Not Object.Equals(value, _createdBy) Then
                _createdBy = value
                If Not IsNothing(value) Then
                    _createdByString = value.fullName
                    OnPropertyChanged(Me, New PropertyChangedEventArgs("createdByString"))
                End If
                OnPropertyChanged(Me, New PropertyChangedEventArgs("createdBy"))
            End If
        End Set
    End Property

    Private _modifiedBy As Users

    ''' <summary>
    ''' Same lazy resolution as createdBy, from _modifiedByString. For unsaved records it falls back
    ''' to the current user.
    ''' </summary>
    Public Overridable Property modifiedBy As Users
        Get


            If (IsNothing(_modifiedBy) OrElse Not _modifiedBy.usersID.HasValue) And _modifiedByString <> "" Then
                'Kann bei manchen Nutzern hängen
                _modifiedBy = ACLs.ACLManager.getUserObjectByWindowsUsername(RootNameSpace,
                                If(_modifiedByString.Contains("\"), _modifiedByString.Substring(_modifiedByString.LastIndexOf("\") + 1), _modifiedByString), False)
            End If
            If IsNothing(_modifiedBy) Then
                If Not ID.HasValue Then
                    Try
                        _modifiedBy = ACLManager.getCurrentUser(RootNameSpace)
                    Catch ex As Exception

                    End Try

                End If
            End If

            Return _modifiedBy
        End Get
        Set(value As Users)
            If Not Object.Equals(value, _modifiedBy) Then
                _modifiedBy = value
                If Not IsNothing(value) Then
                    _modifiedByString = value.fullName
                    OnPropertyChanged(Me, New PropertyChangedEventArgs("modifiedByString"))
                End If
                OnPropertyChanged(Me, New PropertyChangedEventArgs("modifiedBy"))
            End If
        End Set
    End Property
    Public ReadOnly Property modifiedByHost As String
        Get
            If Not String.IsNullOrEmpty(_modifiedByString) Then
                Return If(_modifiedByString.Contains("\"), _modifiedByString.Substring(0, _modifiedByString.IndexOf("\")), "")
            Else
                Return ""
            End If

        End Get
    End Property

    ''' <summary>
    ''' Setting the raw string does not update the cached user object. The modifiedBy getter
    ''' re-resolves from the string only when no user with a usersID is cached.
    ''' </summary>
    Public Property modifiedByString As String
        Get
            Return _modifiedByString
        End Get
        Set(value As String)
            If Not String.Equals(_modifiedByString, value) Then
                _modifiedByString = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("modifiedByString"))
            End If
        End Set
    End Property

    Public Property createdByString As String
        Get
            Return _createdByString
        End Get
        Set(value As String)
            If Not String.Equals(_createdByString, value) Then
                _createdByString = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("createdByString"))
            End If
        End Set
    End Property

    Public Overridable Property filterColumns As Dictionary(Of String, String) = New Dictionary(Of String, String)

    Public Overridable Property useFulltextSearch As Boolean = False

    ''' <summary>
    ''' Not serialized. Clone copies the extra row separately through cloneAndImportDataRow.
    ''' </summary>
    <NonSerialized>
    Protected _extraFieldDataSet As DataSet

    ''' <summary>
    ''' Guards the lazy load in extraFieldRow so the database is asked once per reset.
    ''' resetExtraFields clears it, and so does reloadDataFromDataBase after replacing values.
    ''' </summary>
    Protected _triedToGetExtraFields As Boolean = False
    ''' <summary>
    ''' Three states: Nothing means not yet probed, and True or False is the probe result. Callers
    ''' read it with If(x, False), so "unknown" counts as unavailable.
    ''' </summary>
    Protected _extraFieldTableAvailable As Boolean?
    <NonSerialized>
    Protected _extraFieldRow As DataRowView

    ''' <summary>
    ''' On first use loads the extra DataSet for this ID, where ID Nothing means a new record. If
    ''' the "&lt;tableName&gt;_Extra" table has no row, it adds one through the DataView and sets
    ''' its "&lt;tableName&gt;_ExtraID" to the ID or DBNull. Otherwise it takes the first row.
    ''' Either way the row is put into edit and its PropertyChanged is routed to OnPropertyChanged.
    ''' Any exception yields Nothing.
    ''' </summary>
    Public ReadOnly Property extraFieldRow As DataRowView
        Get
            Try
                If IsNothing(_extraFieldDataSet) And Not _triedToGetExtraFields Then
                    _extraFieldDataSet = DBs.DataBaseManager.GetExtraFields(Me.ID, Me.tableName, True, Me.RootNameSpace)
                    _triedToGetExtraFields = True
                    If Not IsNothing(_extraFieldDataSet) AndAlso
                        _extraFieldDataSet.Tables.Contains(Me.tableName & "_Extra") Then
                        _extraFieldTableAvailable = True
                        If _extraFieldDataSet.Tables(Me.tableName & "_Extra").Rows.Count = 0 Then
                            _extraFieldRow = _extraFieldDataSet.Tables(Me.tableName & "_Extra").AsDataView.AddNew

                            ' A row added through DataView.AddNew stays detached until its edit is
                            ' ended. BeginNestedEdit checks for that Detached state before setting
                            ' the key.
                            _extraFieldRow.Row.BeginEdit()
                            _extraFieldRow.Row.Item(Me.tableName & "_ExtraID") = If(Me.ID IsNot Nothing, Me.ID, DBNull.Value)
                        Else
                            _extraFieldRow = _extraFieldDataSet.Tables(Me.tableName & "_Extra").AsDataView.Item(0)
                            _extraFieldRow.Row().BeginEdit()
                        End If

                        AddHandler _extraFieldRow.PropertyChanged, AddressOf OnPropertyChanged

                    End If
                End If
                ' Recovers the row reference when the DataSet is still loaded but the row was
                ' dropped, as long as the table holds exactly one row. This re-pick does not
                ' subscribe the row's PropertyChanged.
                If IsNothing(_extraFieldRow) AndAlso Not IsNothing(_extraFieldDataSet) AndAlso
                        _extraFieldDataSet.Tables.Contains(Me.tableName & "_Extra") AndAlso
                        _extraFieldDataSet.Tables(Me.tableName & "_Extra").Rows.Count = 1 Then
                    _extraFieldRow = _extraFieldDataSet.Tables(Me.tableName & "_Extra").AsDataView.Item(0)
                    _extraFieldRow.Row.BeginEdit()

                End If
                Return _extraFieldRow

            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Replaces the extra table's content with a copy of the given row and then turns it into an
    ''' insert for this object. The key column is made nullable, constraints are switched off, the
    ''' key is set to DBNull and the row is marked Added. A missing table or a failed import throws
    ''' inside the try and is only logged at debug level.
    ''' </summary>
    Public Sub cloneAndImportDataRow(dataRowToImport As DataRow)
        Try
            If IsNothing(_extraFieldDataSet) Then
                _extraFieldDataSet = DBs.DataBaseManager.GetExtraFields(Me.ID, Me.tableName, True, Me.RootNameSpace)
            End If
            If Not _extraFieldDataSet.Tables.Contains(Me.tableName & "_Extra") Then
                Throw New Exception("Table " & Me.tableName & "_Extra does not exist in Extrafieldsrow.")
            End If
            _extraFieldDataSet.Tables(tableName & "_Extra").Clear()
            _extraFieldDataSet.Tables(tableName & "_Extra").ImportRow(dataRowToImport)
            If _extraFieldDataSet.Tables(Me.tableName & "_Extra").Rows.Count = 0 Then
                Throw New Exception("Failed to import Extrafieldrow.")
            End If

            _extraFieldRow = _extraFieldDataSet.Tables(Me.tableName & "_Extra").AsDataView.Item(0)
            _extraFieldRow.BeginEdit()


            ' The key column of "<tableName>_Extra" is named after the table plus "ID", that is
            ' "<tableName>_ExtraID".
            _extraFieldRow.Row.Table.Columns(_extraFieldRow.Row.Table.TableName + "ID").AllowDBNull = True
            _extraFieldDataSet.EnforceConstraints = False
            _extraFieldRow.Item(_extraFieldRow.Row.Table.TableName + "ID") = DBNull.Value
            _extraFieldRow.Row.SetAdded()
            ' Raised so that views showing extra fields rebind to the newly imported row.
            RaiseEvent resetExtraFieldsEvent(Me)

        Catch ex As Exception
            LogManager.logDebug("ExtrafieldRow could not be cloned to new object. " & ex.Message, True, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Probes once with ID Nothing and the third argument False. A Nothing DataSet means no extra
    ''' table. If extraFieldRow already made its own attempt, the probe is skipped and an unknown
    ''' state reads as False.
    ''' </summary>
    Public ReadOnly Property extraFieldTableAvailable As Boolean
        Get
            If _extraFieldTableAvailable Is Nothing And Not _triedToGetExtraFields Then
                If IsNothing(DBs.DataBaseManager.GetExtraFields(Nothing, Me.tableName, False, Me.RootNameSpace)) Then
                    _extraFieldTableAvailable = False
                    _triedToGetExtraFields = True
                Else
                    _extraFieldTableAvailable = True
                End If
            End If
            Return If(_extraFieldTableAvailable, False)
        End Get
    End Property

    Private _dictionaryColumns As Dictionary(Of String, List(Of Dictionary))
    ''' <summary>
    ''' Caches one list per column. A new column is filled through getDictionaryEntries, and a
    ''' single Nothing entry is appended once, giving the list an empty element. A column without a
    ''' constraint caches and returns Nothing.
    ''' </summary>
    Public ReadOnly Property extraFieldDictionary(columnName As String) As List(Of Dictionary)
        Get
            If Not IsNothing(_dictionaryColumns) AndAlso _dictionaryColumns.ContainsKey(columnName) Then
                Return _dictionaryColumns(columnName)
            Else
                If Not IsNothing(_dictionaryColumns) AndAlso Not _dictionaryColumns.ContainsKey(columnName) Then
                    _dictionaryColumns.Add(columnName, getDictionaryEntries(columnName))
                ElseIf IsNothing(_dictionaryColumns) Then
                    _dictionaryColumns = New Dictionary(Of String, List(Of Dictionary))
                    _dictionaryColumns.Add(columnName, getDictionaryEntries(columnName))
                End If
                If _dictionaryColumns.ContainsKey(columnName) AndAlso Not IsNothing(_dictionaryColumns(columnName)) AndAlso Not _dictionaryColumns(columnName).Contains(Nothing) Then
                    _dictionaryColumns(columnName).Add(Nothing)
                End If
            End If

            Return _dictionaryColumns(columnName)

        End Get
    End Property

    ''' <summary>
    ''' Expects extraFieldDictionary to have run first, because _dictionaryColumns is dereferenced
    ''' without a null check. The new item is placed after the Nothing entry, and the notification
    ''' is raised even when the column is not cached.
    ''' </summary>
    Public Sub addExtraFieldDictionaryItem(columnName As String, itemToAdd As Dictionary)
        If _dictionaryColumns.ContainsKey(columnName) Then
            _dictionaryColumns(columnName).Add(itemToAdd)
        End If
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("extraFieldDictionary"))

    End Sub

    ''' <summary>
    ''' A column counts as dictionary-backed only when the ConstraintList table of the extra DataSet
    ''' has a row whose FK_COLUMN_NAME equals it. The entries are then the Dictionary objects whose
    ''' dictionaryName equals the column name.
    ''' </summary>
    Private Function getDictionaryEntries(columnName As String) As List(Of Dictionary)

        If IsNothing(_extraFieldDataSet) Then
            _extraFieldDataSet = DBs.DataBaseManager.GetExtraFields(Me.ID, Me.tableName, True, Me.RootNameSpace)
        End If

        If Not IsNothing(_extraFieldDataSet) AndAlso
            _extraFieldDataSet.Tables.Contains("ConstraintList") AndAlso
            _extraFieldDataSet.Tables("ConstraintList").Select("FK_COLUMN_NAME = '" & columnName & "'").Count > 0 Then
            Return ObjectCreationManager.getListByFilter(columnName, "dictionaryName",
                                                              GetType(Dictionary), Me.RootNameSpace, False).Cast(Of Dictionary).ToList
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Drops every cached piece of extra-field state, so the next access to extraFieldRow,
    ''' extraFieldTableAvailable or extraFieldDictionary reloads from the database.
    ''' </summary>
    Public Sub resetExtraFields()
        _extraFieldTableAvailable = Nothing
        _extraFieldRow = Nothing
        _triedToGetExtraFields = False
        _extraFieldDataSet = Nothing
        _extraFieldTableAvailable = Nothing
        _dictionaryColumns = Nothing
        RaiseEvent resetExtraFieldsEvent(Me)
    End Sub
    ''' <summary>
    ''' Resets both objects, so each loads its own current extra row. It then copies every target
    ''' column that matches a source column by name, ignoring case. Key and audit columns are
    ''' excluded so the target keeps its identity and history. Failures are logged at debug level,
    ''' and the target is returned either way.
    ''' </summary>
    Protected Shared Function copyExtraFields(sourceObject As BaseClassData,
                                               targetObject As BaseClassData) As BaseClassData
        Try
            sourceObject.resetExtraFields()
            targetObject.resetExtraFields()
            If sourceObject.extraFieldTableAvailable AndAlso targetObject.extraFieldTableAvailable Then
                If Not IsNothing(sourceObject.extraFieldRow) AndAlso
                Not IsNothing(targetObject.extraFieldRow) Then
                    For Each col As DataColumn In targetObject.extraFieldRow.Row.Table.Columns
                        'Falls die Spalte ID, CreateTime, ModifyTime, CreatedBy oder ModifiedBy ist: diese Werte nicht überschreiben
                        If col.ColumnName.EndsWith("_ExtraID") OrElse
                        col.ColumnName = "CreateTime" OrElse col.ColumnName = "ModifyTime" OrElse
                        col.ColumnName = "CreatedBy" OrElse col.ColumnName = "ModifiedBy" Then
                            Continue For

                        End If
                        For Each originalColumn As DataColumn In sourceObject.extraFieldRow.Row.Table.Columns
                            If originalColumn.ColumnName.Equals(col.ColumnName, StringComparison.CurrentCultureIgnoreCase) Then
                                targetObject.extraFieldRow.BeginEdit()
                                targetObject.extraFieldRow.Item(col.ColumnName) = sourceObject.extraFieldRow.Item(originalColumn.ColumnName)
                            End If
                        Next
                    Next
                End If
            End If


        Catch ex As Exception
            LogManager.logDebug("Copying extrafields.. failed." & System.Environment.NewLine & ex.Message, True, Nothing)
        End Try
        Return targetObject
    End Function

    ''' <summary>
    ''' Reading this can trigger the lazy load of the extra DataSet. A Nothing column name, a
    ''' missing table or a missing row gives False.
    ''' </summary>
    Public ReadOnly Property extraFieldAvailable(ByVal columnName As String) As Boolean
        Get
            Try

                Return Not IsNothing(columnName) AndAlso Me.extraFieldTableAvailable AndAlso Not IsNothing(Me.extraFieldRow) AndAlso Me.extraFieldRow.DataView.Table.Columns.Contains(columnName)
            Catch ex As Exception
                LogManager.logDebug("Failed to check if extrafield " & columnName & " is available in " & translatedDocumentName & ": " & ex.Message, True, Nothing)
            End Try
            Return False
        End Get
    End Property

#End Region


#Region "Edit Handling"


    ''' <summary>
    ''' Writes obj and returns the database result, or Nothing on failure. The error check, the
    ''' deleted flag and the database come from this instance; the written data and the new-object
    ''' flag come from obj. The method does not end the edit itself. A deletion returns 1 or 0, and
    ''' both count as completed. An UnauthorizedAccessException is logged as access denied rather
    ''' than as an error.
    ''' </summary>
    Public Function Save(obj As BaseClassData) As Integer?
        Try
            Dim result As New Integer?
            result = Nothing
            ' Captured before writing, because the "not changed" message must reflect the state
            ' before WriteObject runs.
            Dim wasModified As Boolean = obj.isModified
            obj._wasNewObject = If(obj.ID Is Nothing, True, False)
            If [Error] <> "" And Not Me._isDeleted Then

                LogManager.logError(Nothing, obj.translatedDocumentName & " enthält Fehler, Speichern wird abgebrochen. " &
                                       [Error], True, True)
                Return Nothing

            End If
            If String.IsNullOrEmpty(RootNameSpace) AndAlso Not String.IsNullOrEmpty(_rootNameSpace) Then
                LogManager.logError(Nothing, "RootNameSpace was not set for object of " & obj.tableName & " " & obj.ID,
                                        True, True)
                RootNameSpace = _rootNameSpace
            End If
            If Not IsNothing(obj) Then
                obj.rerunCounter = 0
            End If
            rerunCounter = 0
            Dim db As DBs.IObjectDataBase = CType(DBs.DataBaseManager.DataBase(RootNameSpace), DBs.IObjectDataBase)
            If Me._isDeleted Then
                result = If(db.DeleteObject(Me, False) = True, 1, 0)
                If result = 1 Then
                    LogManager.logInfo(translatedDocumentName & " wurde gelöscht.", True, True)
                Else
                    LogManager.logError(Nothing, "Löschen von " & translatedDocumentName & " fehlgeschlagen.", True,
                                           True)

                End If
            Else
                result = db.WriteObject(obj, False, True)
                ' A successful write of an unmodified object is only reported. The extra message
                ' box appears only for one specific Windows user name.
                If result IsNot Nothing AndAlso wasModified = False Then
                    LogManager.logInfo(obj.translatedDocumentName & " wurde nicht geändert." & If(obj.extraFieldTableAvailable, " (Extrafelder schon)", ""), True, True)
                    If Not String.IsNullOrEmpty(ACLs.ACLManager.getCurrentUser(Configs.GalveToConfig.RootNameSpace).windowsUserName) AndAlso
                        ACLs.ACLManager.getCurrentUser(Configs.GalveToConfig.RootNameSpace).windowsUserName.ToLower.Equals("m.muster") Then
                        LogManager.logInfoMessageBox(obj.translatedDocumentName & " wurde nicht geändert. ", obj.translatedDocumentName & " wurde nicht geändert und wird daher nicht in der Datenbank gespeichert.", True, True)
                    End If
                End If
            End If
            ' A Nothing result is turned into an exception so that it reaches the shared logging
            ' in the Catch block.
            If result Is Nothing Then
                Throw New Exception("Speichern von " & translatedDocumentName & " fehlgeschlagen.")
            Else
                If obj.wasNewObject Then
                    ObjectCreationManager.invokeObjectAddedOrChanged(obj, RootNameSpace)
                End If

                obj._wasNewObject = False
                Return result
            End If
        Catch ex As Exception
            If TypeOf (ex) Is UnauthorizedAccessException Then
                LogManager.logAccessDenied(CType(ex, UnauthorizedAccessException), "Speichern nicht möglich: Zugriff verweigert.", True)
            Else
                LogManager.logError(ex, "Could not save object of type " & obj.GetType().Name & ". ", True, True)
            End If
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' The batch is all-or-nothing up front: the first item with an error or a deleted flag is
    ''' logged and nothing is written. All items go in one WriteObjects call to the database of the
    ''' first item's RootNameSpace. After success, new items are announced once. A Nothing or empty
    ''' list returns False.
    ''' </summary>
    Shared Function SaveObjects(objList As List(Of BaseClassData), Optional cancelEditOnError As Boolean = False) As Boolean
        Try
            If IsNothing(objList) OrElse objList.Count = 0 Then Return False
            For Each obj As BaseClassData In objList.FindAll(Function(x) x.Error <> "" Or x._isDeleted)
                If obj._isDeleted Then
                    LogManager.logError(Nothing, "Found item with deleted=true, abort saving. " & obj.translatedDocumentName & ": " & obj.Error, True, True)

                Else
                    LogManager.logError(Nothing, "Found item with error, abort saving. " & obj.translatedDocumentName & ": " & obj.Error, True, True)
                End If
                Return False
            Next

            objList.FindAll(Function(x) Not x.ID.HasValue).ForEach(Sub(obj) obj._wasNewObject = True)             'neue Objekte markieren
            Dim result As Boolean = CType(DBs.DataBaseManager.DataBase(objList(0).RootNameSpace), DBs.IObjectDataBase).WriteObjects(objList, True)

            If result Then
                objList.FindAll(Function(x) x.wasNewObject).ForEach(Sub(obj)
                                                                        ObjectCreationManager.invokeObjectAddedOrChanged(obj, obj.RootNameSpace)
                                                                        obj._wasNewObject = False

                                                                    End Sub)
            End If
            SaveObjects = result
        Catch ex As Exception
            ' Optionally rolls back every item still in edit mode, each cancelled on behalf of its
            ' own owner so that CancelEdit's owner check accepts it.
            If cancelEditOnError Then
                LogManager.logDebug("Exception happened in saveObjects, doing cancelEdit for all objects in list", True, Nothing)

                For Each obj As BaseClassData In objList
                    If obj.editMode Then obj.CancelEdit(obj.editedByObject)

                Next
            End If
            ' Thread aborts and access-denied errors are rethrown to the caller. Every other
            ' exception is logged and gives False.
            If TypeOf (ex) Is Threading.ThreadAbortException OrElse
                            TypeOf (ex) Is UnauthorizedAccessException Then
                Throw ex
            Else
                LogManager.logError(ex, "Objektliste vom Typ '" & objList(0).GetType().Name & "' konnte nicht gespeichert werden. ", True, True)
                Return False
            End If

        End Try
    End Function

    ''' <summary>
    ''' An unsaved record (ID Nothing) is discarded immediately: its edit is cancelled, it is
    ''' disposed and Deleted is raised, with no database call. A stored record that may be deleted
    ''' only gets _isDeleted set inside a nested edit, and the next Save routes it to DeleteObject.
    ''' Stored records that may not be deleted return False.
    ''' </summary>
    Public Function Delete() As Boolean
        Try
            Dim _id As Integer?
            _id = Me.ID
            If _id Is Nothing Then
                Me.CancelEdit(Me.editedByObject)
                Me.Dispose()
                RaiseEvent Deleted(Me)
                Return True
            Else
                LogManager.logDebug(Me.translatedDocumentName & ".Delete() requested.", True, Nothing)

                If Me.canMoveOrDelete Then
                    ' Joins the existing owner's edit without reloading, so pending changes are
                    ' kept alongside the deletion flag.
                    Me.BeginNestedEdit(Me.editedByObject, True, True, False)
                    Me._isDeleted = True
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("isDeleted"))
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("cancellation"))
                    RaiseEvent Deleted(Me)
                    Return True
                ElseIf Me.GetType() Is GetType(ArticleTrackingNumber) Then
                    Dim thisArticleTrackingNumber = TryCast(Me, ArticleTrackingNumber)


                    If Not IsNothing(thisArticleTrackingNumber) AndAlso System.Windows.MessageBox.Show("Soll " & thisArticleTrackingNumber.translatedDocumentName & " storniert werden? Dieser Vorgang kann nicht rückgängig gemacht werden.", "Position stornieren?", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question) = System.Windows.MessageBoxResult.Yes Then
                        thisArticleTrackingNumber.cancellate(False)
                    End If
                    'Kann aktuell nicht gelöscht werden
                    Return False
                Else
                    'Gelöschtes darf nicht mehr veränderbar sein.
                    Return False
                End If

            End If
        Catch ex As Exception

            LogManager.logError(ex, "Could not delete object of type " & Me.tableName & ". " & Environment.NewLine, True, True)
            If TypeOf (ex) Is UnauthorizedAccessException Then
                LogManager.logAccessDenied(CType(ex, UnauthorizedAccessException), "Löschen von " &
                                Me.translatedTableName & " " & Me.ID & " fehlgeschlagen.", True)
            Else


                LogManager.logInfo("Löschen von " &
                                Me.translatedTableName & " " & Me.ID & " fehlgeschlagen.", True, True)

            End If

        End Try

        Return False
    End Function

    ''' <summary>
    ''' Only clears the flag. It raises no PropertyChanged, so views bound to isDeleted do not
    ''' refresh from this call.
    ''' </summary>
    Public Function Undelete() As Boolean
        If Me.canMoveOrDelete And _isDeleted Then
            _isDeleted = False
            Return True
        Else
            Return False

        End If
    End Function

    Public Sub ThrowMyTempAway()
        TempObjectManager.RemoveInstance(Me)
    End Sub

    Dim _isMissingPositionsFromDatabase As Boolean = False
    ''' <summary>
    ''' Re-entrancy guard: the cancel cascade can reach this object again through fields, positions
    ''' or listOfObjectsToEndEdit, and the second call returns immediately.
    ''' </summary>
    Protected beingCancelled As Boolean = False
    Protected reloadingPositions As Boolean = False

    ''' <summary>
    ''' Compares the position rows stored in the database with the loaded ones. The position table
    ''' is taken from the first loaded position, and the query selects "&lt;pos&gt;ID" rows whose
    ''' "&lt;tableName&gt;ID" equals this ID. For example, 3 stored rows against 2 loaded positions
    ''' gives True. A failed query is logged and counts as False.
    ''' </summary>
    Public ReadOnly Property isMissingPositionsFromDatabase As Boolean
        Get
            If _isMissingPositionsFromDatabase Then
                Return _isMissingPositionsFromDatabase
            Else
                'Überprüfen ob Positionen von der Datenbank fehlen
                If Not IsNothing(Me.positions) AndAlso Me.positions.Count > 0 Then
                    Dim idList As List(Of Integer) = Nothing
                    Dim tableNameOfPosition As String = Nothing
                    Try
                        tableNameOfPosition = DirectCast(Me.positions(0), BaseClassData).tableName
                        idList =
                                ObjectCreationManager.ExecuteCommandAndReturnIDs _
                                    ("SELECT " & tableNameOfPosition & "ID FROM dbo." & tableNameOfPosition & " " _
                                     & "WITH (NOLOCK) WHERE " & Me.tableName & "ID  = " & Me.ID, RootNameSpace, IsolationLevel.ReadCommitted)

                    Catch ex As Exception
                        LogManager.logDebug("Could not do ExecuteCommandAndReturnIDs for " & Me.translatedDocumentName & " and tablename = " & tableNameOfPosition & System.Environment.NewLine & ex.Message, True, Nothing)
                    End Try
                    If Not IsNothing(idList) AndAlso idList.Count > Me.positions.Count Then
                        Return True
                    End If
                End If
                Return False
            End If

        End Get
    End Property

    ''' <summary>
    ''' Starts a top-level edit owned by editedByObject and returns False if it cannot. An
    ''' UnauthorizedAccessException propagates; other errors are logged. The order matters: the
    ''' reload runs while _beginEdit is still False, because replaceAllValues refuses to overwrite
    ''' an object in edit mode.
    ''' </summary>
    Public Function BeginEdit(editedByObject As BaseClassData) As Boolean
        Try
            If Me.editIsLocked Then
                LogManager.logDebug("Edit could not be started, because edit is locked.", True, Nothing)
                Return False
            End If

            ' The ACL check is skipped when no root namespace is set, and Relation objects are
            ' exempt. A denial throws instead of returning False.
            If Not String.IsNullOrEmpty(Me.RootNameSpace) AndAlso
                Not ACLControl.ACLController.IsGranted(ACLs.ACLOperation.ACLOperationType.Edit, Me.tableName, Me.RootNameSpace) AndAlso Not TypeOf (Me) Is Relation Then

                Throw New UnauthorizedAccessException("Permission to " & If(ID Is Nothing, "create ", "edit ") & Me.tableName & " object (RNS:" & Me.RootNameSpace & ") denied.")
            End If

            ' Selber Datensatz kann hier mehrfach geöffnet werden
            Dim wasAlreadyinEditMode = _beginEdit
            ' Re-entering with the same owner, or when there is no owner, returns True at once
            ' without re-subscribing positions or re-cascading. A different owner gets an error
            ' and False.
            If _beginEdit Then
                If Not IsNothing(Me.editedByObject) AndAlso Not Me.editedByObject.Equals(editedByObject) Then
                    LogManager.logError(Nothing, "Der Datensatz " & Me.translatedFullDocumentName & " wird bereits durch " & If(IsNothing(Me.editedByObject), "unbekanntes Objekt", Me.editedByObject.translatedFullDocumentName) & " bearbeitet." & If(Not IsNothing(editedByObject), " Bearbeitung durch " & editedByObject.translatedDocumentName & " nicht möglich.", "") & System.Environment.NewLine &
                            " Beenden Sie vorher die andere Eingabe", True, True)
                    Return False
                Else
                    If TempObjectManager.checkForObject(Me, Me.objectTag(False)) AndAlso Not Me.isTempObject Then
                        LogManager.logError(Nothing, "Trying to edit " & tableName & " document " & ID & " twice.", True, True)
                    End If

                    Return True
                End If

            Else
                Try
                    ' wasAlreadyinEditMode is False in this branch, so the reload is always
                    ' forced. An exception here, including the user declining the concurrency
                    ' reload dialog, aborts the edit.
                    Me.reloadDataFromDataBase(Not wasAlreadyinEditMode, False)
                Catch reloadEx As Exception
                    LogManager.logError(reloadEx, "Dokument kann nicht bearbeitet werden.", True, True)
                    Return False
                End Try

                ' Puts the extra row into edit and aligns its key with this ID, for example after
                ' the record received an ID in an earlier save.
                If If(_extraFieldTableAvailable, False) Then
                    If Not IsNothing(Me.extraFieldRow) AndAlso _extraFieldTableAvailable IsNot Nothing Then
                        Me.extraFieldRow.BeginEdit()
                        If ID IsNot Nothing AndAlso Not Object.Equals(Me.ID, Me.extraFieldRow(_extraFieldRow.Row.Table.TableName & "ID")) Then
                            Me.extraFieldRow(_extraFieldRow.Row.Table.TableName & "ID") = Me.ID

                        End If
                    End If

                End If
            End If
            LogManager.logDebug("Beginning edit of document " & If(Me.ID Is Nothing, "<newID>", Me.ID.Value) & " of table " & tableName, True, Nothing)
            ' Removing before adding keeps exactly one PropertyHasChanged subscription on this
            ' object, however often an edit starts.
            Me.RemoveDelegates()
            Me.resetEventHandler()

            Me._beginEdit = True
            Me.editedByObject = editedByObject
            RaiseEvent BegunEdit(Me)

            ' No temp instance is registered while a debugger is attached.
            If Not System.Diagnostics.Debugger.IsAttached Then TempObjectManager.createNewInstance(Me)
            TempObjectManager.KeepUpdated(True)
            Try
                ' Every position joins the edit under the same owner and is reloaded. If one
                ' refuses, the whole edit is cancelled and False is returned.
                If Not IsNothing(Me.positions) AndAlso Me.positions.Count > 0 Then
                    For Each item As BaseClassData In Me.positions

                        If Not item.BeginNestedEdit(editedByObject, False, True, False) Then
                            Me.CancelEdit(editedByObject)
                            Return False
                        End If

                        Try
                            ' refreshCancelButtons is called by reflection only on position types
                            ' that declare it. A parameter-count mismatch skips the rest of that
                            ' position's setup.
                            Dim methodToInvoke As MethodInfo = CType(item.GetType().GetMethod("refreshCancelButtons",
                                                                                                (BindingFlags.Instance Or BindingFlags.Public)), MethodInfo)
                            If Not IsNothing(methodToInvoke) Then
                                methodToInvoke.Invoke(item, Nothing)
                            End If
                        Catch TargetParameterCountException1 As TargetParameterCountException
                            Continue For
                        End Try
                        ' Remove before Add prevents double subscription when the edit is
                        ' re-entered. PositionHasChanged makes any change in a position mark this
                        ' parent modified.
                        RemoveHandler item.ObjectModified, AddressOf PositionHasChanged
                        AddHandler item.ObjectModified, AddressOf PositionHasChanged
                    Next

                End If
                ' Every public, non-indexed property typed as BaseClassData, except
                ' self-references and the listed lookup types, joins the edit through
                ' BeginNestedEdit with a reload. For unsaved records, Article-typed properties are
                ' skipped.
                Dim properties As PropertyInfo() =
                        Me.GetType.
                        GetProperties(BindingFlags.Instance Or BindingFlags.Public)
                For Each PI2 As PropertyInfo In properties
                    If GetType(BaseClassData).IsAssignableFrom(PI2.PropertyType) AndAlso
                        PI2.GetIndexParameters.Count <= 0 AndAlso Not Object.Equals(PI2.GetValue(Me), Me) AndAlso
                        Not PI2.PropertyType.Equals(GetType(ACLs.Users)) AndAlso Not PI2.PropertyType.Equals(GetType(State)) AndAlso Not PI2.PropertyType.Equals(GetType(ObjectType)) AndAlso Not PI2.PropertyType.Equals(GetType(ArticleGroup)) AndAlso Not PI2.PropertyType.Equals(GetType(ACLs.UserGroup)) AndAlso Not PI2.PropertyType.Equals(GetType(StockLocation)) _
                    Then
                        If PI2.PropertyType.Equals(GetType(Article)) AndAlso Me.ID Is Nothing Then
                            Continue For
                        End If

                        Try
                            ' BeginNestedEdit is called by reflection on the property value with
                            ' owner, no "doNotReloadData", logging on and no article skip. A False
                            ' result cancels this object's edit and returns False.
                            Dim methodToInvoke As MethodInfo = CType(GetType(BaseClassData).
                                GetMethod("BeginNestedEdit", (BindingFlags.Instance Or BindingFlags.Public)), MethodInfo)

                            If Not IsNothing(methodToInvoke) AndAlso Not IsNothing(PI2.GetValue(Me)) AndAlso
                                Not CBool(methodToInvoke.Invoke(PI2.GetValue(Me),
                                    New Object() {editedByObject, False, True, False})) Then
                                Me.CancelEdit(editedByObject)
                                Return False
                            End If
                        Catch TargetParameterCountException1 As TargetParameterCountException
                        End Try
                    End If
                Next
            Catch ex As Exception
                LogManager.logError(ex, "Could not set nested beginEdit", True, True)
            End Try

            ' Exceptions thrown inside the cascade are logged, and the edit still counts as
            ' started.
            Return True
        Catch ex1 As UnauthorizedAccessException
            Throw ex1
        Catch ex As Exception
            LogManager.logError(ex, "Could not set beginEdit", True, True)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Joins an edit owned by editedByObject, typically as a position or a referenced object. It
    ''' refuses only when already in edit for a different owner, and two unsaved owners of the same
    ''' type count as the same owner. Unlike BeginEdit, it checks neither editIsLocked nor ACLs and
    ''' does not cascade BeginNestedEdit to positions; it only subscribes to their ObjectModified.
    ''' </summary>
    Public Function BeginNestedEdit(editedByObject As BaseClassData, Optional doNotReloadData As Boolean = False,
                                            Optional logBeginEdit As Boolean = True, Optional skipArticleBeginEdit As Boolean = False) As Boolean
        Try
            If _beginEdit AndAlso
                Not IsNothing(Me.editedByObject) AndAlso
                Not ((Me.editedByObject.ID Is Nothing AndAlso editedByObject.ID Is Nothing) AndAlso Me.editedByObject.GetType.Equals(editedByObject.GetType)) AndAlso
                Not Me.editedByObject.Equals(editedByObject) Then
                LogManager.logError(Nothing, "Der Datensatz " & Me.translatedFullDocumentName & " wird bereits durch " & If(IsNothing(Me.editedByObject), "unbekanntes Objekt", Me.editedByObject.translatedFullDocumentName) & " bearbeitet." & If(Not IsNothing(editedByObject), " Bearbeitung durch " & editedByObject.translatedDocumentName & " nicht möglich.", "") & System.Environment.NewLine &
                                 " Beenden Sie vorher die andere Eingabe.", True, True)
                Return False

            Else


                If If(_extraFieldTableAvailable, False) Then
                    If Not IsNothing(Me.extraFieldRow) Then
                        Try
                            Me.extraFieldRow.BeginEdit()

                            ' A freshly added row is still detached, so its key is always written.
                            ' An attached row gets the ID only when ID is Nothing or differs from
                            ' the stored key.
                            If Me.extraFieldRow.Row.RowState = DataRowState.Detached Then
                                Me.extraFieldRow.Item(_extraFieldRow.Row.Table.TableName + "ID") = Me.ID
                            ElseIf Me.ID Is Nothing OrElse Not Object.Equals(Me.ID, Me.extraFieldRow.Item(_extraFieldRow.Row.Table.TableName + "ID")) Then
                                Me.extraFieldRow.Item(_extraFieldRow.Row.Table.TableName + "ID") = Me.ID
                            End If


                        Catch ex As Exception
                            LogManager.logDebug("ExtraFieldRow has not been set correctly." & System.Environment.NewLine & ex.Message, True, Nothing)
                        End Try
                    End If

                End If
            End If

            Me._isNested = True
            ' The reload runs before _beginEdit is set, so on a first join replaceAllValues may
            ' still overwrite the fields. When the object is already in edit, the reload leaves
            ' the values alone.
            If doNotReloadData = False Then Me.reloadDataFromDataBase(True, False)
            If logBeginEdit = True Then LogManager.logDebug("Beginning edit of Document " & If(Me.ID Is Nothing, "<newID>", Me.ID) & " of table " & Me.tableName, True, Nothing)
            Me.RemoveDelegates()
            Me.resetEventHandler()
            Me._isNested = True
            Me._beginEdit = True
            Me.editedByObject = editedByObject
            'Speziell für Positionen
            If Not IsNothing(Me.positions) AndAlso Me.positions.Count > 0 Then
                For Each item As BaseClassData In Me.positions
                    RemoveHandler item.ObjectModified, AddressOf PositionHasChanged
                    AddHandler item.ObjectModified, AddressOf PositionHasChanged

                Next
            End If


            RaiseEvent BegunEdit(Me)
            Return True
        Catch ex As Exception
            LogManager.logError(ex, "Failed to edit object.", True, True)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Commits the edit without writing anything: flags and owner are cleared, the temp instance is
    ''' removed, and the extra row's changes become its new original values. Children that joined
    ''' under the former owner are released through EndAllNestedEdit. Bindings are refreshed after
    ''' _beginEdit is False, so the burst of notifications does not mark the object modified again.
    ''' </summary>
    Public Sub AcceptChanges()

        Me._isModified = False
        If Me._beginEdit Then
            Me._beginEdit = False
            Dim editedByObject = Me.editedByObject
            Me.editedByObject = Nothing
            Me._isNested = False
            TempObjectManager.RemoveInstance(Me)
            If _extraFieldTableAvailable AndAlso Not IsNothing(Me.extraFieldRow) Then
                Me.extraFieldRow.Row.AcceptChanges()
            End If


            Me.EndAllNestedEdit(editedByObject)
            Me.refreshAllBindings()
            LogManager.logDebug("Accepted changes of document " & If(Me.ID Is Nothing, "<newID>", Me.ID.Value) & " of table " & Me.tableName, True, Nothing)


        End If

        ' For StockRotation and Article, the public AcceptedChanges event is not raised while
        ' progress messages are disabled. The handleAcceptedChanges hook below runs in every case.
        If Not DBs.DataBaseManager.ProgressMessagesEnabled AndAlso (TypeOf (Me) Is StockRotation OrElse TypeOf (Me) Is Article) Then
            LogManager.logDebug("Skipping HandleAcceptedChanges Event for " & Me.translatedDocumentName, True, Nothing)
        Else
            RaiseEvent AcceptedChanges(Me)
        End If


        Me.handleAcceptedChanges(Me)

    End Sub

    ''' <summary>
    ''' Hook with no body in the base. AcceptChanges, CancelEdit and EndNestedEdit call it after an
    ''' edit ends.
    ''' </summary>
    Protected Overridable Sub handleAcceptedChanges(ByVal acceptedObject As BaseClassData)

    End Sub

    ''' <summary>
    ''' Discards an edit and restores database state. It returns at once when not editing, when
    ''' already cancelling, or when another object than the owner asks. Unmodified objects only
    ''' release their nested children. Modified ones cancel BaseClassData fields, positions and
    ''' listOfObjectsToEndEdit, and then reload from the database. _beginEdit is cleared first,
    ''' because replaceAllValues will not overwrite an object still in edit.
    ''' </summary>
    Public Overridable Sub CancelEdit(cancelledByObject As BaseClassData)
        If _beginEdit = False Or beingCancelled Then Exit Sub

        If Not IsNothing(editedByObject) AndAlso Not editedByObject.Equals(cancelledByObject) Then
            LogManager.logDebug("Another Object tried to cancel " & translatedFullDocumentName & " (cancelledByObject=" & If(Not IsNothing(cancelledByObject), cancelledByObject.translatedDocumentName, "-") & ").", True, Nothing)
            Exit Sub
        End If
        beingCancelled = True
        _beginEdit = False
        Me.editedByObject = Nothing

        ' Only fields visible through the runtime type: its own non-public fields plus the
        ' protected and friend fields it inherits, but not private fields of base classes. Generic
        ' fields such as lists are skipped.
        Dim fields As FieldInfo() = Me.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic)
        If _isModified Then
            For Each PI As FieldInfo In fields
                Try
                    If PI.FieldType.IsGenericType Then
                        ' beginedit not needed...
                        Continue For
                    End If

                    If GetType(BaseClassData).IsAssignableFrom(PI.FieldType) Then
                        If Not IsNothing(Me.parentBCD) AndAlso Object.Equals(Me.parentBCD, PI.GetValue(Me)) Then
                            Continue For ' do not undo parent object itself
                        End If

                        Dim methodToInvoke As MethodInfo = CType(GetType(BaseClassData).
                                        GetMethod("CancelEdit", (BindingFlags.Instance Or BindingFlags.Public)), MethodInfo)


                        If Not IsNothing(methodToInvoke) AndAlso Not IsNothing(PI.GetValue(Me)) Then
                            methodToInvoke.Invoke(PI.GetValue(Me), New Object() {cancelledByObject})
                        End If
                    End If
                Catch TargetParameterCountException1 As TargetParameterCountException
                Catch ex As Exception
                    LogManager.logError(ex, "could not reset property.", True, True)
                End Try

            Next
            'CancelEdit Delegate to positions
            If Not IsNothing(Me.positions) AndAlso Me.positions.Count > 0 Then
                For Each item As BaseClassData In Me.positions
                    item.CancelEdit(cancelledByObject)
                Next
                ' After cancelling, unsaved positions (ID Nothing) are dropped through the setter,
                ' so positions added during the edit disappear.
                Dim listofpositions As List(Of BaseClassData) =
                    (From item In Me.positions
                     Select CType(item, BaseClassData)).ToList()
                listofpositions.RemoveAll(Function(x) x.ID Is Nothing)
                Me.positions = listofpositions
            End If
            'CancelEdit Delegate for listOfObjectsToEndEdit
            If Not IsNothing(Me.listOfObjectsToEndEdit) AndAlso Me.listOfObjectsToEndEdit.Count > 0 Then
                For Each item As BaseClassData In Me.listOfObjectsToEndEdit

                    item.CancelEdit(cancelledByObject)
                Next
                Me.listOfObjectsToEndEdit = Nothing
            End If
            Me.reloadDataFromDataBase(True, False)
        Else
            Me.EndAllNestedEdit(cancelledByObject)
        End If

        Me._isModified = False
        If _extraFieldTableAvailable AndAlso Not IsNothing(Me.extraFieldRow) Then
            Me.extraFieldRow.CancelEdit()
        End If
        Me.refreshAllBindings()
        TempObjectManager.RemoveInstance(Me)
        LogManager.logDebug("Cancel edit of changes to " & Me.tableName & " " & If(ID Is Nothing, "<newID>", ID), True, Nothing)

        RaiseEvent CanceledEdit(Me)
        Me.handleAcceptedChanges(Me)
        beingCancelled = False
    End Sub

    ''' <summary>
    ''' Releases the children that joined this edit under the given owner: positions, public
    ''' BaseClassData properties other than Users, and listOfObjectsToEndEdit. EndNestedEdit is
    ''' private, which is why the reflection lookup asks for non-public members. It does nothing for
    ''' objects that are not in nested edit.
    ''' </summary>
    Protected Sub EndAllNestedEdit(cancelledByObject As BaseClassData)
        Try

            If Not IsNothing(Me.positions) AndAlso Me.positions.Count > 0 Then
                For Each item As BaseClassData In Me.positions
                    item.EndNestedEdit(cancelledByObject)
                Next
            End If

            Dim properties As PropertyInfo() =
                   Me.GetType.
                   GetProperties(BindingFlags.Instance Or BindingFlags.Public)
            For Each PI2 As PropertyInfo In properties
                If GetType(BaseClassData).IsAssignableFrom(PI2.PropertyType) AndAlso
                    PI2.GetIndexParameters.Count <= 0 AndAlso Not Object.Equals(PI2.GetValue(Me), Me) AndAlso
                    Not PI2.PropertyType.Equals(GetType(ACLs.Users)) _
                Then
                    Try
                        Dim methodToInvoke As MethodInfo = GetType(BaseClassData).
                            GetMethod("EndNestedEdit", (BindingFlags.Instance Or BindingFlags.NonPublic))
                        If Not IsNothing(methodToInvoke) AndAlso Not IsNothing(PI2.GetValue(Me)) Then
                            methodToInvoke.Invoke(PI2.GetValue(Me), New Object() {cancelledByObject})
                        End If
                    Catch TargetParameterCountException1 As TargetParameterCountException
                    End Try
                End If
            Next
            If Not IsNothing(Me.listOfObjectsToEndEdit) AndAlso Me.listOfObjectsToEndEdit.Count > 0 Then
                For Each item As BaseClassData In Me.listOfObjectsToEndEdit
                    item.EndNestedEdit(cancelledByObject)
                    ' The setter installs a new empty list while the For Each keeps enumerating
                    ' the list it started on, so every item is still visited.
                    Me.listOfObjectsToEndEdit = Nothing
                Next

            End If

        Catch ex As Exception
            LogManager.logError(ex, "Could not set nested endEdit: ", True, True)
        End Try

    End Sub

    ''' <summary>
    ''' Ends a nested edit on behalf of its owner. An object with unsaved changes stays in edit
    ''' mode, since it must be saved first. A nested object that is not in edit only loses its
    ''' nested flag, and one that is in edit raises AcceptedChanges as if committed.
    ''' </summary>
    Private Sub EndNestedEdit(cancelledByObject As BaseClassData)
        If Me._isNested Then
            If Not IsNothing(Me.editedByObject) AndAlso Not Me.editedByObject.Equals(cancelledByObject) Then
                LogManager.logDebug("Another Object tried to end nested edit of " & Me.translatedFullDocumentName & ".", True, Nothing)
                Exit Sub
            End If
            If Me._beginEdit AndAlso Me._isModified Then
                ' ich bin noch im editmode und vorher wirddas objekt selbst gespeichert...
                LogManager.logDebug("Object " & Me.translatedFullDocumentName & " was modified and another object tried to end nested edit but it should be saved first.", True, Nothing)
                Exit Sub
            End If
            Me._isNested = False
            If Me._beginEdit Then
                Me._beginEdit = False
                Me.editedByObject = Nothing
                RaiseEvent AcceptedChanges(Me)
                Me.handleAcceptedChanges(Me)
                LogManager.logDebug("End edit of changes to  " & Me.tableName & " " & If(Me.ID Is Nothing, "<newID>", Me.ID.Value), True, Nothing)


            End If
        End If
    End Sub


    ''' <summary>
    ''' Raises PropertyChanged for every public non-indexed property so bindings re-read all values.
    ''' Called while _beginEdit is True, this would mark the object modified through
    ''' PropertyHasChanged.
    ''' </summary>
    Public Sub refreshAllBindings()
        Dim properties As PropertyInfo() =
                Me.GetType.GetProperties(BindingFlags.Instance Or BindingFlags.Public)
        For Each PI As PropertyInfo In properties
            If PI.GetIndexParameters.Count = 0 Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PI.Name))
            End If

        Next

    End Sub



    ''' <summary>
    ''' DBCall: reloads current object from DataBase. ONLY if no changes were done by another User.
    ''' </summary>
    ''' <param name="forceReload">if true, data from database will be reloaded regardless if data has been modified by another user.</param>
    ''' <remarks></remarks>
    Protected Sub reloadDataFromDataBase(Optional ByVal forceReload As Boolean = False, Optional logModifyDateToDebug As Boolean = False)
        Dim currentOnDBData As BaseClassData
        ' Unsaved records have nothing to reload. Otherwise a fresh copy is read from SQL only. It
        ' replaces this object when forced, or when this object has a known modifyTime that
        ' differs from the stored one. Every call in this class passes forceReload True, so the
        ' overwrite is silent.
        If Me.ID Is Nothing Then Exit Sub
        currentOnDBData = CType(ObjectCreationManager.getObjectByID(Me.ID, Me.GetType, Me.RootNameSpace, ObjectCreationManager.LoadSource.SQLDataBaseOnly, IsolationLevel.ReadCommitted), BaseClassData)
        If logModifyDateToDebug = True AndAlso Not IsNothing(currentOnDBData) Then LogManager.logDebug("Checked out Document " & currentOnDBData.translatedFullDocumentName & " with modifyInformation: " & currentOnDBData.modifiedInfo, True, Nothing)
        If Not IsNothing(currentOnDBData) Then
            If Not Me.modifyTime.Equals(New Date) And
                Not currentOnDBData.modifyTime.Equals(Me.modifyTime) Or forceReload Then
                ' Without force, the overwrite is silent only if the stored copy was last changed
                ' by the current Windows user, or for the Users table. Otherwise the user is
                ' asked, and a "No" throws, which BeginEdit turns into a refused edit. For
                ' example, local 10:00 against stored 10:05 by someone else shows the dialog.
                If (Not IsNothing(currentOnDBData.modifiedBy) AndAlso currentOnDBData.modifiedBy.windowsUserName.Equals(ACLs.ACLManager.getCurrentUser(Me.RootNameSpace).windowsUserName)) Or forceReload Or
                    Me.tableName = DBs.GalveToDB.TAB.Users Then
                    Me.replaceAllValues(currentOnDBData, False, True)
                    Me._triedToGetExtraFields = False
                Else
                    If System.Windows.MessageBox.Show("Die Daten von " & translatedDocumentName &
         ", die Sie speichern möchten, wurden in der Zwischenzeit von Benutzer '" & currentOnDBData.modifiedBy.windowsUserName & "' verändert. Möchten Sie die Daten der Tabelle '" &
         If(Not String.IsNullOrEmpty(DBs.DataBaseManager.translateTableName(tableName, RootNameSpace)), DBs.DataBaseManager.translateTableName(tableName, RootNameSpace), tableName) &
         "' neu laden? Eventuell geänderte Daten gehen hierbei verloren.", "Daten nicht mehr aktuell", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question) = System.Windows.MessageBoxResult.Yes Then
                        Me.replaceAllValues(currentOnDBData, False, True)
                    Else
                        Throw New Exception("Row of " & translatedDocumentName & " was changed in DataBase by '" & currentOnDBData.modifiedBy.windowsUserName & "' at " & currentOnDBData.modifyTime.ToString("dd.MM HH:mm.ss") & ", cannot save. Please refresh your Data first.")
                    End If
                End If

            End If

        End If

        ' A record that has vanished from the database is only logged at debug level, and the
        ' object keeps its current values.
        If IsNothing(currentOnDBData) Then
            LogManager.logDebug(translatedDocumentName & " müsste aktualisiert werden, wurde aber nicht in der Datenbank gefunden. Bitte beachten Sie, dass das Dokument nicht aktuell sein könnte.", True, Nothing)
        End If


    End Sub

    ''' <summary>
    ''' Refreshes only idle objects, so open edits and unsaved modifications are never overwritten
    ''' through this entry point.
    ''' </summary>
    Public Sub reloadMeFromDataBase(Optional logModifyDateToDebug As Boolean = False)
        If Not editMode AndAlso Not isModified Then
            reloadDataFromDataBase(True, logModifyDateToDebug)
        End If
    End Sub


    ''' <summary>
    ''' Copies the loaded state into this instance field by field. Unless forced, it proceeds only
    ''' when newValueObject is not Nothing, equals this object through the Equals override, and this
    ''' object is not in edit. Afterwards positions are replaced when not editing and can each be
    ''' reloaded as well. ReloadedData is raised at the end.
    ''' </summary>
    Public Sub replaceAllValues(newValueObject As BaseClassData, Optional ByVal force As Boolean = False,
                                Optional ByVal reloadPositionsAsWell As Boolean = True)


        If Not ((IsNothing(newValueObject) OrElse Not Object.Equals(newValueObject, Me) Or Me._beginEdit) And
                    Not force) Then

            Dim myFields As FieldInfo() = Me.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic)
            Dim otherFields As FieldInfo() = newValueObject.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic)
            For Each PI As FieldInfo In myFields
                Try

                    ' Nullable(Of Integer) is a generic type, so a test on the name suffix keeps
                    ' ID fields such as "_customerID" copied while lists and dictionaries are
                    ' skipped.
                    If PI.FieldType.IsGenericType AndAlso Not PI.Name.EndsWith("ID") Then Continue For

                    ' Referenced objects are not shared with the loaded copy. Each differing one
                    ' is fetched again by its ID, using the runtime type when the field's declared
                    ' type is abstract. A Nothing in the loaded copy keeps the current reference.
                    If GetType(BaseClassData).IsAssignableFrom(PI.FieldType) Then
                        If Not IsNothing(newValueObject) AndAlso Not IsNothing(PI.GetValue(newValueObject)) AndAlso Not PI.GetValue(newValueObject).Equals(PI.GetValue(Me)) Then

                            If PI.FieldType.IsAbstract Then
                                PI.SetValue(Me,
                                            ObjectCreationManager.getObjectByID(PI.GetValue(newValueObject).ID,
                                                                                             PI.GetValue(newValueObject).GetType(), Me.RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted))
                            Else

                                PI.SetValue(Me,
                                            ObjectCreationManager.getObjectByID(PI.GetValue(newValueObject).ID,
                                                                                             PI.FieldType, Me.RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted))

                            End If
                        End If
                    ElseIf Not IsNothing(newValueObject) Then
                        ' Value and string fields, including the protected audit fields and edit
                        ' flags declared in this class, are overwritten directly.
                        PI.SetValue(Me, PI.GetValue(newValueObject))
                    End If

                Catch ex As TargetParameterCountException

                    LogManager.logDebug("parameterCountExeption in replaceAllValues(): " & ex.Message, True, Nothing)
                Catch ex As Exception

                    LogManager.logError(ex, "could not replaceAllValues.", True, True)
                End Try

            Next
            If Not Me.editMode Then Me.positions = newValueObject.positions
            If reloadPositionsAsWell Then
                If Not IsNothing(Me.positions) AndAlso Me.positions.Count > 0 Then
                    For Each item As BaseClassData In Me.positions
                        item.reloadDataFromDataBase(True, False)
                    Next
                End If
            End If
            RaiseEvent ReloadedData(Me)

        End If

    End Sub

    ''' <summary>
    ''' Refuses to refresh while any position is in edit. Otherwise it assigns a new empty list and
    ''' reloads each item that the positions getter then returns. reloadingPositions is True for the
    ''' duration of the call.
    ''' </summary>
    Public Sub reloadPositions()
        Me.reloadingPositions = True
        Dim somethingIsBeingedited As Boolean = False
        If Not IsNothing(Me.positions) AndAlso Me.positions.Count > 0 Then
            For Each item As BaseClassData In positions
                If item._beginEdit Then somethingIsBeingedited = True
            Next
            If somethingIsBeingedited Then
                LogManager.logInfo("Could not refresh positions of object " & Me.translatedDocumentName & ", at least one of them is being edited.", True, True)
                Me.reloadingPositions = False
                Exit Sub
            Else
                Me.positions = New List(Of BaseClassData)

                For Each item As BaseClassData In positions
                    item.reloadDataFromDataBase(True, False)
                Next

            End If

        End If
        Me.reloadingPositions = False
    End Sub

    ''' <summary>
    ''' Hook with no body in the base class.
    ''' </summary>
    Public Overridable Sub clearRelations()

    End Sub

    Public Sub reLinkPositions()


    End Sub
#End Region

    ''' <summary>
    ''' Adds the PropertyHasChanged subscription without removing an existing one, here and
    ''' recursively on positions. The callers in this class call RemoveDelegates on this object
    ''' first.
    ''' </summary>
    Public Sub resetEventHandler()
        AddHandler PropertyChanged, AddressOf PropertyHasChanged
        If Not IsNothing(Me.positions) AndAlso Me.positions.Count > 0 Then
            For Each item As BaseClassData In Me.positions
                item.resetEventHandler()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Aufrufen zum Öffnen des Benachrungungsfensters
    ''' </summary>
    ''' <param name="ObjectToNotify"> zu öffnendes Objekt, überwachen, ob die ID sich ändert, um das Tabitem oben zu ändern</param>
    ''' <remarks></remarks>
    Protected Sub OpenNotificationPopup(ObjectToNotify As BaseClassData)
        RaiseEvent openNotificationPopupEvent(ObjectToNotify)
    End Sub

    Protected Sub openObjectTabPage(ObjectToNotify As BaseClassData)

        RaiseEvent openObjectTabPageEvent(ObjectToNotify)
    End Sub

    ''' <summary>
    ''' Appends by inserting at the current count. A Nothing item or Nothing positions does nothing.
    ''' </summary>
    Public Sub addPositionItem(posItem As BaseClassData)
        If IsNothing(posItem) OrElse IsNothing(Me.positions) Then Exit Sub
        insertPositionItem(Me.positions.Count, posItem)
    End Sub

    ''' <summary>
    ''' The positions are handed back through the setter as a new list of the same type, so the
    ''' document is marked modified and grids bound to the list show the change. An index outside
    ''' the list appends the item.
    ''' </summary>
    Public Sub insertPositionItem(index As Integer, posItem As BaseClassData)
        If IsNothing(posItem) OrElse IsNothing(Me.positions) Then Exit Sub
        ' The list type must have a parameterless constructor for Activator.CreateInstance.
        ' Copying into a new list lets the positions setter see a different list object.
        Dim newPositions As IList = CType(Activator.CreateInstance(Me.positions.GetType), IList)
        For Each position As Object In Me.positions
            newPositions.Add(position)
        Next
        ' For example, with 3 positions an index of 7 or -1 becomes 3 and the item is appended.
        If index < 0 OrElse index > newPositions.Count Then index = newPositions.Count
        newPositions.Insert(index, posItem)
        Me.positions = newPositions
        ' An empty property name is the binding convention for "all properties changed".
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(String.Empty))
    End Sub

    Public Sub removePositionItem(posItem As BaseClassData)
        If IsNothing(posItem) OrElse IsNothing(Me.positions) Then Exit Sub
        ' The item itself is removed, not every position that equals it (unsaved positions share
        ' the empty ID).
        Dim newPositions As IList = CType(Activator.CreateInstance(Me.positions.GetType), IList)
        For Each position As Object In Me.positions
            If Not Object.ReferenceEquals(posItem, position) Then newPositions.Add(position)
        Next
        ' If the item was not in the list, nothing is reassigned, so the document is not marked
        ' modified.
        If newPositions.Count = Me.positions.Count Then Exit Sub
        Me.positions = newPositions
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(String.Empty))
    End Sub

    ''' <summary>
    ''' Plain storage with no side effects. Setting it raises no PropertyChanged.
    ''' </summary>
    Private _originalIDOfImport As Object

    Public Property originalIDOfImport As Object
        Get
            Return _originalIDOfImport
        End Get
        Set(value As Object)
            _originalIDOfImport = value
        End Set
    End Property


#Region "Properties changed"
    ''' <summary>
    ''' Runs for every PropertyChanged of this object and for position changes. It first registers a
    ''' temp instance for a top-level edit if none exists under either tag. It then marks the object
    ''' modified and raises ObjectModified, so modification climbs from a position to its parent and
    ''' beyond. Changes outside an edit are ignored.
    ''' </summary>
    Protected Sub PropertyHasChanged(Optional sender As Object = Nothing, Optional e As PropertyChangedEventArgs = Nothing)

        If Me._beginEdit And Not TempObjectManager.checkForObject(Me, Me.objectTag(False)) And
                Not TempObjectManager.checkForObject(Me, Me.tempObjectTag) And Not Me._isNested Then
            TempObjectManager.createNewInstance(Me)
        End If

        ' Exempts nested Article objects from being marked by read-only properties and by changes
        ' to state, stateID, articleType, articleTypeID or isLocationConfirmed.
        If Me._beginEdit AndAlso Not (Not IsNothing(sender) AndAlso
            Not IsNothing(e) AndAlso Me.GetType = GetType(Article) AndAlso
            Me._isNested AndAlso (Not IsNothing(sender.GetType.GetProperty(e.PropertyName)) AndAlso Not sender.GetType.GetProperty(e.PropertyName).CanWrite OrElse e.PropertyName = "state" Or e.PropertyName = "stateID" Or e.PropertyName = "articleType" Or e.PropertyName = "articleTypeID" Or e.PropertyName = "isLocationConfirmed")) Then
            ' Any nested object also ignores notifications for read-only properties of the sender,
            ' such as computed totals.
            If Not IsNothing(sender) AndAlso Not IsNothing(e) AndAlso Me._isNested AndAlso
                Not IsNothing(sender.GetType.GetProperty(e.PropertyName)) AndAlso
                Not sender.GetType.GetProperty(e.PropertyName).CanWrite Then Exit Sub
            ' showCancelButton, canMoveOrDelete and total notifications never mark the object
            ' modified. A call without event arguments always marks it.
            If IsNothing(e) OrElse Not (e.PropertyName = "showCancelButton" Or e.PropertyName = "canMoveOrDelete" Or e.PropertyName = "total") Then

                Me._isModified = True
                RaiseEvent ObjectModified(Me)

            End If
        End If

    End Sub

    ' PropertyHasChanged with the signature of ObjectModified, so that RemoveHandler finds it.
    Protected Sub PositionHasChanged(modifiedObject As BaseClassData)
        ' Passes the position as sender with no event arguments, so the property-name filters are
        ' skipped and the parent is always marked modified.
        PropertyHasChanged(modifiedObject)
    End Sub
#End Region

    ''' <summary>
    ''' Deep copy through TempObjectManager, with the PropertyHasChanged subscription rebuilt. The
    ''' extra row is imported again as a new Added row with an empty key, so saving the clone
    ''' inserts a fresh extra row. Reading extraFieldRow here may trigger the source's lazy load.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim result = TempObjectManager.DeepClone(Me)
        result.RemoveDelegates()
        result.resetEventHandler()
        If Not IsNothing(extraFieldRow) AndAlso Not IsNothing(extraFieldRow.Row) Then
            result.cloneAndImportDataRow(extraFieldRow.Row)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Shallow copy: lists, positions and the extra DataSet are shared with the original until
    ''' CreateNewGUIObject replaces them. The clone joins an edit owned by the given object, else
    ''' its copied owner, else itself, without reloading from the database.
    ''' </summary>
    Public Function CloneForNewGUI(Optional resetAll As Boolean = True, Optional editedByObject As BaseClassData = Nothing) As BaseClassData
        Dim cloneObj As BaseClassData = CType(Me.MemberwiseClone, BaseClassData)
        cloneObj.RemoveDelegates()
        cloneObj.resetEventHandler()
        cloneObj.BeginNestedEdit(If(editedByObject, If(cloneObj.editedByObject, cloneObj)), True, True, False)
        cloneObj.CreateNewGUIObject(resetAll)
        Return cloneObj
    End Function

    ''' <summary>
    ''' Equality is delegated to GenericCompareBaseClassData. The owner checks, replaceAllValues and
    ''' the Remove and Equals calls throughout this class depend on it.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean

        Dim comparer As New GenericCompareBaseClassData(Of Object)
        Return comparer.Equals(obj, Me)
    End Function

    ''' <summary>
    ''' Only records disposal. Overrides can release resources and should call the base.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        _disposed = True
    End Sub

    ''' <summary>
    ''' Delete calls this when it discards an unsaved record.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        Me.Finalize()
    End Sub

    ''' <summary>
    ''' Removes only the PropertyHasChanged subscription from this object's own PropertyChanged.
    ''' External subscribers stay attached.
    ''' </summary>
    Protected Sub RemoveDelegates()
        RemoveHandler PropertyChanged, AddressOf PropertyHasChanged
    End Sub


End Class
