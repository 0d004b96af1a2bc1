' Decides whether a user may perform an operation on a resource within a root namespace (RNS),
' using user-level and group-level access lists kept per RNS. Every IsGranted overload ends in the
' principal overload. That overload makes sure ACLManager and then this controller are initialized
' before it queries the lists. initialize splits the active, non-deleted ACL entries of an RNS
' into the user list and the group list, then marks the RNS as loaded. Answers for functional
' resources in the default RNS are cached per operation and resource for one user at a time, and a
' user change or a reload of the default RNS empties that cache.
Imports GalveTo.ACLs
Namespace ACLControl
Public Class ACLController
    Private Shared _isInitialized As New Dictionary(Of String, Boolean)

    Public Shared ReadOnly Property isInitialized(RNS As String) As Boolean
        Get
            If IsNothing(RNS) Then Return False
            If _isInitialized.ContainsKey(RNS) Then
                Return _isInitialized(RNS)
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Per-RNS list whose principals are user IDs as strings, while ACLForGroups below holds group
    ''' IDs. Each RNS gets its list object once, and every later initialize reuses it.
    ''' </summary>
    Private Shared ACLForUsers As New Dictionary(Of String, IAccessControlList)
    Private Shared ACLForGroups As New Dictionary(Of String, IAccessControlList)

    ''' <summary>
    ''' Loads the RNS lazily on first use and reports whether loading succeeded. It stays False when
    ''' ACLManager has no ACLs for the RNS, so callers deny and the next call tries again.
    ''' </summary>
    Private Shared Function checkInitialized(RNS As String) As Boolean
        If IsNothing(RNS) Then Return False
        If isInitialized(RNS) = False Then
            initialize(RNS)
        End If
        Return isInitialized(RNS)
    End Function

    Public Shared Sub initialize(RNS As String)
        Dim ACLListAll = ACLManager.ACLs(RNS)

        ' The load flag is left untouched here, so a failed first load leaves the RNS unloaded and
        ' checkInitialized will retry.
        If IsNothing(ACLListAll) Then
            LogManager.logError(Nothing, "Failed to initialize ACLController, parameterlist of ACLs is empty", True, True)
            Return
        End If

        ' ACLForUsers auf Basis der Session bereitstellen
        If Not ACLForUsers.ContainsKey(RNS) Then ACLForUsers.Add(RNS, New AccessControlList)
        AccessControlListAdapter.Load(ACLForUsers(RNS), ACLListAll.FindAll(Function(x) x.RootNameSpace = RNS AndAlso x.isUserACL AndAlso x.isInactive = False AndAlso x.isDeleted = False))

        ' ACLForGroups auf Basis der Session bereitstellen
        If Not ACLForGroups.ContainsKey(RNS) Then ACLForGroups.Add(RNS, New AccessControlList)
        AccessControlListAdapter.Load(ACLForGroups(RNS), ACLListAll.FindAll(Function(x) x.RootNameSpace = RNS AndAlso x.isUserACL = False AndAlso x.isInactive = False AndAlso x.isDeleted = False))

        ' Set only after both lists have been loaded. Cached answers from the old rules are dropped.
        _isInitialized(RNS) = True
        If RNS = ObjectCreationManager.defaultRootNameSpace Then grantedFunctionals.Clear()

    End Sub

    ''' <summary>
    ''' Caches results for functional resources by operation, then resource, and only in the default
    ''' RNS. The results are those of the user in grantedFunctionalsUserID; another current user, or
    ''' reloaded rules (initialize), empty the cache.
    ''' </summary>
    Shared grantedFunctionals As New Dictionary(Of ACLs.ACLOperation.ACLOperationType, Dictionary(Of ACLResource.ACLFunctionalResource, Boolean))
    ''' <summary>
    ''' Starts as Nothing, so the first cached lookup clears the cache and records the current
    ''' user's ID.
    ''' </summary>
    Shared grantedFunctionalsUserID As Integer?

    Public Shared Function IsGranted(operation As ACLOperation.ACLOperationType, resource As String) As Boolean
        Return IsGranted(operation, resource, Configs.GalveToConfig.RootNameSpace)
    End Function

    Public Shared Function IsGranted(operation As ACLOperation.ACLOperationType, resource As String, RNS As String) As Boolean
        'There is no more systemadmin on default-rns
        If Configs.ConfigManager.getConfig(RNS).IisDefaultConfig Then
            Return False
        End If

        Return IsGranted(ACLManager.getCurrentUser(RNS), operation, resource, RNS)
    End Function

    Public Shared Function IsGranted(operation As ACLOperation.ACLOperationType, resource As ACLResource.ACLFunctionalResource, RNS As String) As Boolean
        Try

            If String.IsNullOrEmpty(RNS) Then RNS = ObjectCreationManager.defaultRootNameSpace
            Dim result As Boolean
            Dim currentUser As Users = ACLManager.getCurrentUser(RNS)
            If RNS = ObjectCreationManager.defaultRootNameSpace Then
                ' Nullable.Equals compares the stored and current IDs as values, including two
                ' Nothing IDs, so the cache is emptied only when the user actually changes.
                If Not Nullable.Equals(grantedFunctionalsUserID, currentUser.ID) Then
                    grantedFunctionals.Clear()
                    grantedFunctionalsUserID = currentUser.ID
                End If
                'code for default RNS ( if ACL unit initialized ) with caching
                If Not grantedFunctionals.ContainsKey(operation) Then
                    grantedFunctionals.Add(operation, New Dictionary(Of ACLResource.ACLFunctionalResource, Boolean))
                End If

                ' A cache hit answers without re-running the checks of the principal overload,
                ' including the isACLEnabled and login checks.
                If grantedFunctionals(operation).ContainsKey(resource) Then
                    result = grantedFunctionals(operation)(resource)
                    Return result
                End If
            End If

            result = IsGranted(currentUser, operation, resource.ToString(), RNS)

            ' Stores the answer only when the RNS is loaded, so a denial caused by a failed load
            ' is not kept. The RNS test comes first because grantedFunctionals(operation) exists
            ' only on the default-RNS path.
            If RNS = ObjectCreationManager.defaultRootNameSpace AndAlso Not grantedFunctionals(operation).ContainsKey(resource) AndAlso checkInitialized(RNS) Then
                grantedFunctionals(operation).Add(resource, result)
            End If

            Return result

        Catch ex As Exception
            ' Any exception, for example a Nothing current user whose ID is read, is logged here
            ' and ends in the deny below.
            LogManager.logError(ex, $"Failed to do isGranted for  functional resource {resource.ToString()} in RNS {RNS}", True, True)
        End Try

        'If something fails => deny
        Return False
    End Function

    ''' <summary>
    ''' Checks run in a fixed order. AutoUpdater and a disabled ACL option grant at once, then load,
    ''' config and principal problems deny, and only after that are the lists consulted.
    ''' </summary>
    Public Shared Function IsGranted(principal As Users, operation As ACLOperation.ACLOperationType, resource As String, RNS As String) As Boolean
        If String.IsNullOrEmpty(RNS) Then RNS = ObjectCreationManager.defaultRootNameSpace
        If resource = ACLResource.TagResource.AutoUpdater.ToString Then
            'there is no ACL for autoupdater
            Return True
        End If

        If SystemOptionsManager.isACLEnabled = False Then
            Return True
        End If
        'Server bootstrapping
        If Not ACLManager.isACLInitialized(RNS) Then
            ACLManager.InitializeACL(RNS)
        End If
        If checkInitialized(RNS) = False Then
            Return False
        End If

        If IsNothing(Configs.ConfigManager.getConfig(RNS)) Then
            LogManager.logError(Nothing, "Cannot check access rights to RNS " & RNS & ": corresponding config not found. Access for '" & resource & "' denied.", True, True)
            Return False
        End If

        ' A principal without an ID cannot be matched against the lists. A guest user is logged
        ' only as access debug and any other case as an error, and both are denied.
        If IsNothing(principal) OrElse principal.ID Is Nothing Then
            If Not IsNothing(principal) AndAlso principal.isGuestUser Then
                LogManager.logAccessDebug("Requesting resource " & resource & " for guestuser was denied" & " . RNS: " & RNS, True, Nothing)
                Return False
            Else
                LogManager.logError(Nothing, "Cannot check Access Right, no user given.", True, True)
                Return False
            End If
        End If

        'User logged in once => user entry

        LogManager.logAccessDebug("Requesting resource " & resource & " for user " & If(Not IsNothing(principal), principal.windowsUserName & ". RNS: " & RNS, ""), True, Nothing)

        'Query ACL Subsystem for permissions on principal-basis
        Dim UserGranted = ACLForUsers(RNS).IsGranted(principal.ID.ToString, operation.ToString, resource) OrElse ACLForUsers(RNS).IsGranted(principal.ID.ToString, operation.ToString, ACLResource.ACLFunctionalResource.ANY.ToString)
        ' User-level entries are checked for the exact resource and for the ANY wildcard resource,
        ' so an entry on ANY covers every resource for that operation.
        Dim UserDenied = ACLForUsers(RNS).IsDenied(principal.ID.ToString, operation.ToString, resource) Or ACLForUsers(RNS).IsDenied(principal.ID.ToString, operation.ToString, ACLResource.ACLFunctionalResource.ANY.ToString)

        Dim GroupGranted = False
        Dim GroupDenied = False
        ' One matching group is enough to set a flag. Grants also match the Any operation on the
        ' ANY resource, while denials are looked up only for the requested operation, on the
        ' resource or on ANY.
        For Each UserGroup As UserGroup In principal.assignedGroupList
            If _
               ACLForGroups(RNS).IsGranted(UserGroup.ID.ToString, operation.ToString, resource) Or
               ACLForGroups(RNS).IsGranted(UserGroup.ID.ToString, operation.ToString, ACLResource.ACLFunctionalResource.ANY.ToString) Or
               ACLForGroups(RNS).IsGranted(UserGroup.ID.ToString, ACLOperation.ACLOperationType.Any.ToString, ACLResource.ACLFunctionalResource.ANY.ToString) Then
                GroupGranted = True
            End If
            If _
                ACLForGroups(RNS).IsDenied(UserGroup.ID.ToString, operation.ToString, resource) Or
                ACLForGroups(RNS).IsDenied(UserGroup.ID.ToString, operation.ToString, ACLResource.ACLFunctionalResource.ANY.ToString) Then
                GroupDenied = True
            End If
        Next

        LogManager.logAccessDebug("ACL Result for resource: " & resource, True, Nothing)
        LogManager.logAccessDebug("- User Granted: " & UserGranted, True, Nothing)
        LogManager.logAccessDebug("- User Denied: " & UserDenied, True, Nothing)
        LogManager.logAccessDebug("- Group Granted: " & GroupGranted, True, Nothing)
        LogManager.logAccessDebug("- Group Denied: " & GroupDenied, True, Nothing)
        ' Any denial, from the user or from a group, overrides every grant. Example: the user is
        ' granted Read on a resource, but one group denies Read on ANY, so GroupDenied is True and
        ' the result is False. Without that group, UserGranted alone would return True.
        If SystemOptionsManager.isACLEnabled = False Then
            'Anyway all actions allowed if acl function deactivated
            Return True
        ElseIf UserGranted And Not UserDenied And Not GroupDenied Then
            Return True
        ElseIf GroupGranted And Not UserDenied And Not GroupDenied Then
            Return True
        Else
            Return False
        End If
    End Function
End Class
End Namespace
