' Keeps per-root-namespace access to users, user groups, ACL operations, ACL resources, assignment
' types and ACLs, each fetched through ObjectCreationManager and usually sorted before it is
' returned. A shared dictionary records, per namespace, whether ACL is initialized.
' isACLInitialized reads that dictionary and adds a False entry on first use. InitializeACL writes
' the real value at login and then raises ACLInitialized. The first time that event is handled,
' the class subscribes to ObjectAddedOrChanged, so later changes to ACL objects re-query the ACL
' list. Most list getters log failures and return an empty list instead of throwing, and
' getCurrentUser falls back to a guest user.
Imports System.ComponentModel
Imports System.Linq.Expressions
Imports System.Windows
Imports System.Windows.Markup
Imports GalveTo.Attributes
Imports GalveTo.Configs
Imports GalveTo.DBs
Imports GalveTo.Logging

Namespace ACLs

    ''' <summary>
    ''' Diese Klasse triggert alles rund um das ACL. Objekte vom Typen der meisten ACL-Klassen können durch hier verwaltet werden.
    ''' </summary>
    ''' <remarks></remarks>
    Partial Public Class ACLManager
        ''' <summary>
        ''' Maps each root namespace to its ACL initialization flag. It stays Nothing until
        ''' isACLInitialized or InitializeACL first creates it, and a namespace missing from it
        ''' counts as not initialized.
        ''' </summary>
        Private Shared _isACLInitialized As Dictionary(Of String, Boolean)
        ''' <summary>
        ''' InitializeACL raises this after it stores the namespace's flag, whether that flag ended
        ''' up True or False.
        ''' </summary>
        Public Shared Event ACLInitialized(ByVal RootNameSpace As String)


        ''' <summary>
        ''' Set once the ObjectAddedOrChanged subscription exists, so that repeated ACLInitialized
        ''' events do not attach the same handler again.
        ''' </summary>
        Private Shared flagEventHandlerSet As Boolean = False


        ''' <summary>
        ''' Shared handler for the class's own shared event, so every InitializeACL call that finds
        ''' the database ready passes through here. Only the first call does any work.
        ''' </summary>
        Private Shared Sub handleACLInitialized(ByVal RootNameSpace As String) Handles MyClass.ACLInitialized
            If Not flagEventHandlerSet Then
                ' jedesmal wenn Objekte geändert, neu geladen oder neu erstellt wurden, die was mit ACL und rechten zu tun haben, muss der ACLManager benachrichtigt werden

                ' verzögert, erst wenn ACLManager aktiv genutzt wird, sonst gibt es performance-probleme
                AddHandler ObjectCreationManager.ObjectAddedOrChanged, AddressOf handleObjectAddedOrChanged
                flagEventHandlerSet = True
            End If
        End Sub

        ''' <summary>
        ''' Reacts only to changed ACL objects. Reading ACLs for the object's namespace re-runs
        ''' getObjectList with its last argument True, and the result is deliberately thrown away.
        ''' </summary>
        Private Shared Sub handleObjectAddedOrChanged(ByVal addedOrChangedObject As BaseClassData)
            Try
                If TypeOf addedOrChangedObject Is ACL Then
                    ' Any exception from the re-query is swallowed, so a failing refresh never
                    ' reaches the code that raised ObjectAddedOrChanged.
                    Dim x = ACLs(addedOrChangedObject.RootNameSpace) ' list neu laden
                End If
            Catch
                ' ignore all errors here
            End Try
        End Sub

        ''' <summary>
        ''' Returns users sorted by surname, optionally limited to those whose isInactive is False.
        ''' On any error it logs and returns an empty list, so callers get a list even when loading
        ''' fails.
        ''' </summary>
        Public Shared ReadOnly Property userList(ByVal RootNameSpace As String, Optional activeUsersOnly As Boolean = False) As List(Of Users)
            Get
                Try
                    ' The last argument is True while ACL for this namespace is not yet
                    ' initialized, for example during InitializeACL's own user check. Calling
                    ' isACLInitialized here also registers the namespace with False if it was
                    ' unknown.
                    Dim workList = ObjectCreationManager.getObjectList(GetType(Users), RootNameSpace, False, False, Not isACLInitialized(RootNameSpace)).Cast(Of Users).ToList
                    If activeUsersOnly Then
                        workList = workList.FindAll(Function(x) Not x.isInactive)
                    End If
                    ' GenericSorter takes the sort as a text spec of property name and direction;
                    ' "surName ASC" orders users ascending by surname.
                    workList.Sort(New GenericSorter(Of Users)("surName ASC"))
                    If IsNothing(workList) Then
                        Throw New Exception("Userliste wurde nicht initialisiert.")
                    Else
                        Return workList
                    End If
                Catch ex As Exception
                    LogManager.logError(ex, "Loading of " & GetType(Users).ToString & "-list.", True, True)
                End Try
                Return New List(Of Users)
            End Get
        End Property


        ''' <summary>
        ''' Returns the stored ACL operations. With addMissingItems, it also appends a new operation
        ''' for each ACLOperationType value except NOTHING whose enum name is not yet used as an
        ''' operation name.
        ''' </summary>
        Public Shared ReadOnly Property ACLOperationList(ByVal RNS As String, Optional addMissingItems As Boolean = False) As List(Of ACLOperation)
            Get
                Try
                    Dim workList = ObjectCreationManager.getObjectList(GetType(ACLOperation), RNS, False, False, False).Cast(Of ACLOperation).ToList
                    If IsNothing(workList) Then
                        Throw New Exception("ACLOperation wurden nicht initialisiert.")
                    Else
                        If addMissingItems Then
                            ' The DirectCast to Integer() works only because the enum's values are
                            ' held as Integer. Each value is then converted back to the enum to
                            ' get its name.
                            For Each opType As Integer In DirectCast([Enum].GetValues(GetType(ACLOperation.ACLOperationType)), Integer())
                                Dim currentOpType As ACLOperation.ACLOperationType = opType
                                ' The inner ACLOperationList(RNS) call uses addMissingItems =
                                ' False, so it fetches the stored list again without recursing.
                                ' Example: if only READ exists and the enum has NOTHING, READ and
                                ' WRITE, only WRITE is added.
                                If currentOpType <> ACLOperation.ACLOperationType.NOTHING AndAlso IsNothing(ACLOperationList(RNS).Find(Function(x) x.name = currentOpType.ToString)) Then
                                    ' ACLOperation noch nicht in der liste -> als neues Element hinzufügen
                                    Dim newOP As New ACLOperation With {
                                        .RootNameSpace = RNS}
                                    newOP.name = currentOpType.ToString
                                    ' BeginNestedEdit is started before description is assigned,
                                    ' matching the order used for new resources and groups
                                    ' elsewhere in this class.
                                    newOP.BeginNestedEdit(newOP, False, True, False)
                                    newOP.description = ACLOperation.translateOperation(currentOpType)
                                    ' The new operation goes only into the returned list; nothing
                                    ' in this getter writes it anywhere else.
                                    workList.Add(newOP)
                                End If
                            Next
                        End If
                        Return workList
                    End If
                Catch ex As Exception
                    LogManager.logError(ex, "Loading of " & GetType(ACLOperation).ToString & "-list.", True, True)
                End Try
                Return New List(Of ACLOperation)
            End Get
        End Property

        ''' <summary>
        ''' Returns ACL resources ordered by their translated text. With addMissingItems, it first
        ''' appends resources for enum tags that have no stored resource yet.
        ''' </summary>
        Public Shared ReadOnly Property ACLResourceList(ByVal RNS As String, Optional addMissingItems As Boolean = False) As List(Of ACLResource)
            Get
                Try
                    ' Result goes into the shared _ACLResourceList field. The last argument is
                    ' True while that field is still Nothing or ACL for the namespace is not
                    ' initialized.
                    _ACLResourceList = ObjectCreationManager.getObjectList(GetType(ACLResource), RNS, False, False, IsNothing(_ACLResourceList) OrElse Not isACLInitialized(RNS)).Cast(Of ACLResource).ToList
                    If IsNothing(_ACLResourceList) Then
                        Throw New Exception("ACLResource wurden nicht initialisiert.")
                    Else
                        If addMissingItems Then
                            ' generateMissingACLResources calls this getter again without
                            ' addMissingItems, once per tag. Each of those calls reassigns
                            ' _ACLResourceList, so the AddRange on the next line appends to the
                            ' list left by the last nested call.
                            Dim missingResources = generateMissingACLResources(RNS)
                            _ACLResourceList.AddRange(missingResources)
                        End If

                        ' Sorting runs after any additions, so new resources are placed by their
                        ' translatedResource value along with the stored ones.
                        _ACLResourceList = (From x As ACLResource In _ACLResourceList Order By x.translatedResource).ToList

                        Return _ACLResourceList
                    End If
                Catch ex As Exception
                    LogManager.logError(ex, "Loading of " & GetType(ACLResource).ToString & "-list.", True, True)
                End Try
                Return New List(Of ACLResource)
            End Get
        End Property

        ''' <summary>
        ''' Builds unsaved ACLResource objects for each ACLResource.TagResource name that has no
        ''' stored resource with the same name, compared case-insensitively. Errors are logged and
        ''' whatever was collected so far is returned.
        ''' </summary>
        Private Shared Function generateMissingACLResources(ByVal RNS As String) As List(Of ACLResource)
            Dim newResources As New List(Of String)
            Dim missingResources As New List(Of ACLResource)
            Try
                Dim RNSLists As List(Of DataBaseManager.queryStruct) = Nothing
                ' Missing resources are generated only for the configured GalveTo root namespace.
                ' Any other namespace gets an empty list straight away.
                If RNS = GalveToConfig.RootNameSpace Then
                    RNSLists = (GalveToDB.tableList.AsEnumerable.Concat(GalveToDB.specialQueries.AsEnumerable)).ToList
                Else
                    Return New List(Of ACLResource)
                End If

                If Not IsNothing(RNSLists) Then
                    Dim dictionary As New Dictionary(Of String, String)

                    ' alle Resourcentypen durchgehen und dictionary abgleichen, Key = name des Resorucentyps, value = description
                    ' die Liste muss durch die Aufzählung aller ACLResource.TagResource iteriert werden -> in Deutsch.vb nach Kommentaren suchen
                    For Each Resourcetag As Integer In [Enum].GetValues(GetType(ACLResource.TagResource))
                        ' Converts the integer from Enum.GetValues back to the enum, so that
                        ' ToString yields the tag's name as the dictionary key.
                        Dim resourceTagResource As ACLResource.TagResource = Resourcetag
                        ' gibt es zu diesem tag schon eine Resource.name?
                        If Not dictionary.ContainsKey(resourceTagResource.ToString) Then
                            ' The description for each tag name comes from
                            ' GermanDictionary.translate applied to that same name.
                            dictionary.Add(resourceTagResource.ToString, GermanDictionary.translate(resourceTagResource.ToString))
                        End If

                    Next

                    For Each FunktionalResource As Integer In [Enum].GetValues(GetType(ACLResource.ACLFunctionalResource))
                        Dim currentFunctionalResource As ACLResource.ACLFunctionalResource = FunktionalResource
                    Next

                    ' nun evt. neue, vergessene resourcen eintragen
                    For Each newACLResourceName As String In dictionary.Keys
                        Dim currentResourceName = newACLResourceName
                        ' Each check calls ACLResourceList(RNS) again, which re-queries through
                        ' ObjectCreationManager and replaces the shared field, so this loop costs
                        ' one fetch per tag name.
                        If IsNothing(ACLManager.ACLResourceList(RNS).Find(Function(x) x.name.Equals(currentResourceName, StringComparison.CurrentCultureIgnoreCase))) Then
                            If Not newResources.Contains(currentResourceName) Then
                                newResources.Add(currentResourceName)

                                Dim newResource As New ACLResource With {.RootNameSpace = RNS}
                                With newResource
                                    ' The new resource gets its namespace in the initializer, and
                                    ' then its edit is begun before name and description are set.
                                    .BeginNestedEdit(newResource, False, True, False)
                                    .name = currentResourceName
                                    .description = dictionary.Item(currentResourceName) ' neue Description dazugeben
                                End With
                                missingResources.Add(newResource)
                            End If
                        End If
                    Next
                End If
            Catch ex As Exception
                LogManager.logError(ex, "Failed to read list of ACL Resources.", True, True)
            End Try
            ' Returns an empty list for other namespaces, when every tag already has a resource,
            ' or when an exception occurs before any resource is built.
            Return missingResources
        End Function

        ''' <summary>
        ''' Returns assignment types sorted by name. Unlike the other getters here, the caller's
        ''' reload flag is passed through as the third getObjectList argument.
        ''' </summary>
        Public Shared ReadOnly Property AssignmentTypeList(ByVal RNS As String, Optional ByVal reload As Boolean = False) As List(Of AssignmentType)
            Get

                Try
                    Dim worklist = New List(Of AssignmentType)
                    worklist = ObjectCreationManager.getObjectList(GetType(AssignmentType), RNS, reload, False, False).Cast(Of AssignmentType).ToList
                    worklist.Sort(New GenericSorter(Of AssignmentType)("name ASC"))
                    If IsNothing(worklist) Then
                        Throw New Exception("AssignmentTypes wurden nicht initialisiert.")
                    Else
                        Return worklist
                    End If
                Catch ex As Exception
                    LogManager.logError(ex, "Loading of " & GetType(AssignmentType).ToString & "-list.", True, True)
                End Try
                Return New List(Of AssignmentType)
            End Get
        End Property


        ''' <summary>
        ''' Every read passes True as the last getObjectList argument, which is why
        ''' handleObjectAddedOrChanged uses this property to refresh the ACL list.
        ''' </summary>
        Public Shared ReadOnly Property ACLs(ByVal RootNameSpace As String) As List(Of ACL)
            Get
                Try
                    Dim workList = ObjectCreationManager.getObjectList(GetType(ACL), RootNameSpace, False, False, True).Cast(Of ACL).ToList
                    If IsNothing(workList) Then
                        Throw New Exception("ACLs wurden nicht initialisiert.")
                    Else
                        Return workList
                    End If
                Catch ex As Exception
                    LogManager.logError(ex, "Loading of " & GetType(ACL).ToString & "-list.", True, True)
                End Try
                Return New List(Of ACL)
            End Get
        End Property

        ''' <summary>
        ''' Liefert die sortierte Liste der Usergruppen.
        ''' </summary>
        ''' <returns></returns>
        Public Shared ReadOnly Property userGroupList(ByVal RootNameSpace As String) As List(Of UserGroup)
            Get
                Try
                    ' Fetches user groups with every flag False, then sorts them ascending by name
                    ' through GenericSorter.
                    Dim workList = ObjectCreationManager.getObjectList(GetType(UserGroup), RootNameSpace, False, False, False).Cast(Of UserGroup).ToList
                    workList.Sort(New GenericSorter(Of UserGroup)("name ASC"))
                    If IsNothing(workList) Then
                        Throw New Exception("Usergruppen wurden nicht initialisiert.")
                    Else
                        Return workList
                    End If
                Catch ex As Exception
                    LogManager.logError(ex, "Loading of " & GetType(UserGroup).ToString & "-list failed.", True, True)
                End Try
                Return New List(Of UserGroup) ' nur leere liste, damit es nicht gleich kracht. fehler wurde schon protokolliert
            End Get
        End Property

        ''' <summary>
        ''' Gibt eine liste von Assignments von einem bestimmten Typen und einer bestimmten objektID zurück
        ''' </summary>
        ''' <param name="RootNameSpace"></param>
        ''' <param name="ModuleName"></param>
        ''' <param name="AssignedToID"></param>
        ''' <returns></returns>
        Public Shared ReadOnly Property getAssignmentsByObjectID(RootNameSpace As String, ModuleName As String, AssignedToID As Integer) As List(Of Assignment)
            Get
                Try
                    ' Looks up the Assignment objects that getReferencedList links to AssignedToID
                    ' within the given module and namespace.
                    Return ObjectCreationManager.getReferencedList(AssignedToID, ModuleName, GetType(Assignment), RootNameSpace).Cast(Of Assignment).ToList
                Catch ex As Exception
                    LogManager.logError(ex, "Error finding Assignment based on AssignmentID. " & CStr(AssignedToID) & " in Rootnamespace " & RootNameSpace, True, True)
                    ' Unlike the list getters, a failure here returns Nothing rather than an empty
                    ' list, so callers must check for Nothing.
                    Return Nothing
                End Try
            End Get

        End Property

        ''' <summary>
        ''' gibt User ID der anmeldung mit usersID zurück
        ''' </summary>
        ''' <param name="UsersID">usersID</param>
        ''' <returns>User-Objekt oder nothing</returns>
        Public Shared ReadOnly Property getUserObject(RootNameSpace As String, UsersID As Integer?) As Users
            Get
                Try
                    ' A UsersID without a value returns Nothing without loading the user list.
                    If UsersID.HasValue Then
                        ' Find returns Nothing when no user in the namespace's sorted list has
                        ' this usersID.
                        Return userList(RootNameSpace).Find(Function(x) x.usersID = UsersID)
                    Else
                        Return Nothing
                    End If
                Catch ex As Exception
                    LogManager.logError(ex, "Error finding User based on usersID " & CStr(UsersID) & " in Rootnamespace " & RootNameSpace, True, True)
                    Return Nothing
                End Try
            End Get
        End Property

        ''' <summary>
        ''' alle defaultgroups übergeben. diese werden zur Zeit angelegt, aber dürfen weder gelöscht noch umbenannt werden.
        ''' </summary>
        ''' <returns></returns>
        Public Shared ReadOnly Property DefaultGroups(ByVal RootNameSpace As String) As List(Of UserGroup)
            Get
                ' Always loads with the last argument True, then resolves the default group and
                ' the super-admin group in that order.
                Dim list = ObjectCreationManager.getObjectList(GetType(UserGroup), RootNameSpace, False, False, True).Cast(Of UserGroup).ToList
                Dim listToReturn As New List(Of UserGroup)
                ' The result always has two entries, in this order. Example: if only the default
                ' group is stored, the list holds that stored group followed by a new, unsaved
                ' group named UserGroup.SuperAdminGroup.
                For Each groupName As String In {UserGroup.DefaultGroup, UserGroup.SuperAdminGroup}
                    Dim currentGroup = groupName
                    If list.Any(Function(x) x.name = currentGroup.ToString Or x.name = currentGroup) Then
                        listToReturn.Add(list.Find(Function(x) x.name = currentGroup.ToString Or x.name = currentGroup))
                    Else
                        ' Default Gruppe nicht gefunden -> als neue Gruppe anlegen
                        Dim newGroup As New UserGroup With {.RootNameSpace = RootNameSpace}
                        With newGroup
                            ' A group that does not exist is created in memory with an edit begun.
                            ' This getter does not save it.
                            .BeginNestedEdit(newGroup, False, True, False)
                            .name = currentGroup
                            listToReturn.Add(newGroup)
                        End With
                    End If
                Next
                Return listToReturn
            End Get
        End Property

        Public Shared ReadOnly Property DefaultGroup(ByVal RootNameSpace As String) As UserGroup
            Get
                ' Delegates to getUsergroup, so this returns Nothing when the default group is
                ' missing or duplicated, unlike DefaultGroups.
                Return getUsergroup(UserGroup.DefaultGroup, RootNameSpace)
            End Get
        End Property

        ''' <summary>
        ''' gibt die Usergruppe mit dem angegebenen Namen zurück.
        ''' </summary>
        ''' <returns></returns>
        Public Shared ReadOnly Property getUsergroup(GroupName As String, ByVal RootNameSpace As String) As UserGroup
            Get
                Try

                    Dim UGList As List(Of UserGroup) = ObjectCreationManager.getObjectList(GetType(UserGroup), RootNameSpace, False, False, False).Cast(Of UserGroup).ToList ' über ObjectCreationManager 
                    ' Group names are matched through getListByFilter on the "Name" column, not by
                    ' searching UGList.
                    Dim resultList As List(Of UserGroup) = ObjectCreationManager.getListByFilter(GroupName, "Name", GetType(UserGroup),
                                                                                                 RootNameSpace,
                                                                                                 False).Cast(Of UserGroup).ToList
                    ' Exactly one match is returned. Zero matches return Nothing silently, while
                    ' two or more log an error and also return Nothing. Example: two groups called
                    ' "Admin" produce "There are 2 groups named 'Admin'".
                    If resultList.Count = 1 Then
                        Return resultList(0)
                    ElseIf resultList.Count > 1 Then
                        LogManager.logError(Nothing, "There are " & resultList.Count & " groups named '" & GroupName & "', only one group is allowed.", True, True)
                    End If

                Catch ex As Exception
                    LogManager.logError(ex, "Error finding UserGroup based on GroupName '" & GroupName & "' in Rootnamespace " & RootNameSpace, True, True)
                End Try
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Matches windowsUserName case-insensitively and skips users with an empty name. It
        ''' returns one match directly, Nothing for none, and picks one user when several match.
        ''' </summary>
        Public Shared ReadOnly Property getUserObjectByWindowsUsername(ByVal RootNameSpace As String, ByVal windowsUserName As String, Optional activeOnly As Boolean = False) As Users
            Get
                Try
                    Dim resultList = userList(RootNameSpace).FindAll(Function(x) Not String.IsNullOrEmpty(x.windowsUserName) AndAlso x.windowsUserName.Equals(windowsUserName, StringComparison.CurrentCultureIgnoreCase)).ToList
                    If activeOnly Then
                        ' Filters on isActive, whereas userList's activeUsersOnly filters on
                        ' isInactive.
                        resultList = resultList.FindAll(Function(x) x.isActive)
                    End If
                    If resultList.Count = 1 Then
                        Return resultList.First
                    ElseIf resultList.Count = 0 Then
                        Return Nothing
                    End If

                    ' mehrere user für gleichen benutzernamen, einen filtern!
                    Dim temp = resultList.FindAll(Function(x) x.isActive)
                    ' With several matches, active users are preferred. If exactly one is active,
                    ' that user is returned.
                    If temp.Count = 1 Then
                        LogManager.logDebug(resultList.Count & " Users have been found for Windows Username " & Environment.UserName & ". Returning the only one active (User-ID " & CStr(temp.First.usersID) & ")", True, Nothing)
                        Return temp.First
                    ElseIf temp.Count > 1 Then
                        LogManager.logDebug(resultList.Count & " Users have been found for Windows Username " & Environment.UserName & ". Returning active User with the ID " & CStr(temp.First.usersID) & ")", True, Nothing)
                        ' If several are active, the first is taken. Because userList is sorted by
                        ' surname, that is the active user whose surname sorts first.
                        Return temp.First
                    End If

                    ' keiner aktiv
                    LogManager.logDebug(resultList.Count & " Users have been found for Windows Username (all of them inactive)" & Environment.UserName & ". Returning User with ID " & CStr(resultList.First.usersID), True, Nothing)
                    ' Reached only when several users match and none is active, and only when
                    ' activeOnly is False, since with activeOnly every remaining user is active.
                    ' The first one in surname order is returned.
                    Return resultList.First
                Catch ex As Exception
                    LogManager.logError(ex, "Error retrieving User based on WindowsUserName " & windowsUserName & " in Rootnamespace " & RootNameSpace, True, True)
                    Return Nothing
                End Try

            End Get
        End Property

        ''' <summary>
        ''' Resolves the logged-in Windows account to a user of the namespace. Whenever no active
        ''' user is found, it returns a new guest Users object that is not taken from the user list.
        ''' </summary>
        Public Shared ReadOnly Property getCurrentUser(ByVal RootNameSpace As String) As Users
            Get
                If String.IsNullOrEmpty(RootNameSpace) Then
                    ' hartcodiert, kann in Zukunft entfernt werden, wegen altem Objekten, die kein RNS haben
                    If String.IsNullOrEmpty(RootNameSpace) Then
                        ' Namespace-less objects are treated as belonging to
                        ' ObjectCreationManager's default root namespace.
                        RootNameSpace = ObjectCreationManager.defaultRootNameSpace ' wenn es gar keinen rootnamespace gibt
                    End If
                End If

                ' Before InitializeACL has marked the namespace as initialized, no lookup is
                ' attempted and the guest user is returned immediately.
                If isACLInitialized(RootNameSpace) Then
                    Try
                        ' Uses Environment.UserName with activeOnly True, so an inactive account
                        ' also ends in the guest fallback.
                        Dim temp = getUserObjectByWindowsUsername(RootNameSpace, Environment.UserName, True)
                        If Not IsNothing(temp) Then ' aktiver User gefunden
                            Return temp
                        End If
                    Catch ex As Exception
                        LogManager.logError(ex, "Error finding currentUser.  in Rootnamespace " & RootNameSpace, True, True)
                    End Try

                    ' Logged only when ACL is initialized but no active user matched or the lookup
                    ' threw.
                    LogManager.logInfo("Benutzer " & Environment.UserName & " nicht gefunden, angemeldet als Gast.", True, True)
                End If


                ' default -> gast
                ' ACL ist noch nicht initialisiert oder angemeldet als gast
                Return New Users(True) With {.windowsUserName = "guest",
                             .isInactive = False,
                             .name = "",
                             .surName = "Gast",
                             .RootNameSpace = RootNameSpace}
            End Get
        End Property

        Public Shared ReadOnly Property isUserAssignedTo(assignmentList As List(Of Assignment), ByVal userobj As Users) As Boolean
            Get
                Return False
            End Get
        End Property


        ''' <summary>
        ''' schaut ob ACL schon initialisiert wurde
        ''' </summary>
        ''' <returns></returns>
        Public Shared ReadOnly Property isACLInitialized(ByVal RootNameSpace As String) As Boolean
            Get
                ' An empty or missing namespace is never stored in the dictionary. It simply
                ' reports False.
                If String.IsNullOrEmpty(RootNameSpace) Then
                    LogManager.logDebug("Cannot check if ACL is initialized, no rootnamespace given, returning false", True, Nothing)
                    Return False
                ElseIf Not IsNothing(_isACLInitialized) AndAlso _isACLInitialized.ContainsKey(RootNameSpace) Then
                    Return _isACLInitialized(RootNameSpace)
                Else
                    ' nicht gefunden -> initialisieren, wenn dann aber false, weil noch kein login vollzogen
                    If IsNothing(_isACLInitialized) Then
                        ' The first query for any namespace creates the dictionary. Later queries
                        ' for unknown namespaces add them with False, and only InitializeACL can
                        ' change that value to True.
                        _isACLInitialized = New Dictionary(Of String, Boolean)
                        _isACLInitialized.Add(RootNameSpace, False)
                    Else
                        If Not _isACLInitialized.ContainsKey(RootNameSpace) Then
                            _isACLInitialized.Add(RootNameSpace, False)
                        End If
                    End If

                    ' At this point the key is guaranteed to exist, so this always returns False
                    ' for a newly registered namespace.
                    Return _isACLInitialized.Item(RootNameSpace)
                End If
            End Get
        End Property


        ''' <summary>
        ''' triggert initialisierung der ACL Kernmodule. muss beim login erfolgen. diese Kernmodule sind ab dann verfügbar. nur wenn  rootnamespace der haldderBDEConfig
        ''' </summary>
        Public Shared Sub InitializeACL(ByVal RootNameSpace As String)
            ' Nothing is stored and no event is raised unless the database for this namespace is
            ' initialized. The request is only logged.
            If DBs.DataBaseManager.isDBInitialised(RootNameSpace) Then
                LogManager.logAccessDebug("InitializeACL requested for RNS " & RootNameSpace & ". DB is initialized.", True, Nothing)
                ' Stays False unless the checks below find users, so a namespace other than the
                ' configured one is always stored as not initialized.
                Dim isInitialized As Boolean = False
                ' prüfen, ob relevante tabellen in der db enthalten sind (tabelle users)
                If ObjectCreationManager.defaultRootNameSpace = GalveToConfig.RootNameSpace AndAlso GalveToConfig.RootNameSpace = RootNameSpace Then
                    ' nur für rootnamespace, denn noch ist kein anderer verfügbar
                    If userList(RootNameSpace).Count > 0 Then
                        ' ACL counts as initialized as soon as the user list holds at least one
                        ' user. Because the flag is still False at this point, userList loads with
                        ' its last argument True.
                        isInitialized = True
                    End If
                End If
                ' dictionary initialisieren, damit false status für isACLInitialized zurückgegeben wird, das wird hier gesetzt!
                If Not IsNothing(_isACLInitialized) AndAlso _isACLInitialized.ContainsKey(RootNameSpace) Then

                    ' Overwrites any False entry that an earlier isACLInitialized call registered.
                    ' The other branches add the entry instead.
                    _isACLInitialized(RootNameSpace) = isInitialized
                Else
                    ' not initialized!
                    If IsNothing(_isACLInitialized) Then
                        _isACLInitialized = New Dictionary(Of String, Boolean)
                        _isACLInitialized.Add(RootNameSpace, isInitialized)
                    Else
                        If Not _isACLInitialized.ContainsKey(RootNameSpace) Then
                            _isACLInitialized.Add(RootNameSpace, isInitialized)
                        End If
                    End If
                End If

                ' Raised on every call that reaches this point. The first raise also triggers the
                ' one-time ObjectAddedOrChanged subscription in handleACLInitialized.
                RaiseEvent ACLInitialized(RootNameSpace)
            Else
                ' ACL kann nicht aktiviert werden bzw. wird nicht, weil Datenbank nicht initialisert ist.
                LogManager.logAccessDebug("InitializeACL requested for RNS " & RootNameSpace & ". Not possible -> DB is NOT initialized.", True, Nothing)
            End If


        End Sub


        ''' <summary>
        ''' Declares a delegate with the same signature as InitializeACL, taking a root namespace
        ''' string.
        ''' </summary>
        Private Delegate Sub initializeACLDelegate(RootNameSpace As String)

    End Class

End Namespace
