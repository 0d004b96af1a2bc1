' A WPF control that lets the user tick which users are assigned to the IAssignable object in its
' DataContext. The combo box is filled with one CheckBox per user, named "CheckBox_" plus the
' user's ID, so the ID can later be parsed back from the name. Checking a box adds or undeletes an
' Assignment on the bound object, and unchecking removes it. After each change, SetAssignmentTexts
' rebuilds the semicolon-separated summary in the label and the combo text. A user-group search
' popup can replace the ticked set with that group's members.
Imports System.Windows
Imports System.Windows.Controls
Imports GalveTo.ACLs

Partial Public Class UCAssignments

    Private ReadOnly Property RootNameSpace As String
        Get
            ' With no DataContext, an empty namespace is returned instead of failing the cast.
            If IsNothing(baseObject) Then
                Return String.Empty
            End If
            ' The DataContext must also be a BaseClassData, or CType throws.
            Return CType(baseObject, BaseClassData).RootNameSpace
        End Get
    End Property

    ''' <summary>
    ''' The list is built both on load and on DataContext change, and CheckBoxAssignedTo clears the
    ''' items first, so a repeated build does not duplicate boxes.
    ''' </summary>
    Private Sub UCAssignment_Loaded(sender As Object, e As EventArgs) Handles Me.Loaded
        CheckBoxAssignedTo()
    End Sub

    Private ReadOnly Property baseObject As IAssignable
        Get
            ' A DataContext that does not implement IAssignable makes this conversion throw.
            Return DataContext
        End Get
    End Property
    Private Sub Me_DataContextChanged() Handles Me.DataContextChanged
        If baseObject IsNot Nothing Then
            CheckBoxAssignedTo()
        End If
    End Sub

    Sub CheckBoxAssignedTo()
        If baseObject IsNot Nothing Then
            cboAssignment.Items.Clear()
            For Each user In ACLManager.userList(RootNameSpace, True)
                Dim cb As New CheckBox() With {.Height = 24, .Margin = New Thickness(0, 0, 0, 0)}
                ' The ID is encoded in the name, for example "CheckBox_42", and
                ' getUsersIDFromCheckboxName recovers 42 from the text after the first underscore.
                cb.Name = "CheckBox_" & user.usersID
                AddHandler cb.Checked, AddressOf HandleCheck
                AddHandler cb.Unchecked, AddressOf HandleUnCheck
                cb.Content = user.fullName
                ' The handlers are already attached, so setting IsChecked to True raises Checked
                ' and runs HandleCheck, which finds the existing assignment and does not add
                ' another.
                cb.IsChecked = ACLManager.isUserAssignedTo(baseObject.assignmentList, user)
                cboAssignment.Items.Add(cb)
            Next
            SetAssignmentTexts()
            cboAssignment.MaxDropDownHeight = 200
        End If
    End Sub

    Sub CheckBoxChangeAssignments(ByVal selectUsers As List(Of Users))
        Try
            If baseObject IsNot Nothing Then
                For Each cbObj In cboAssignment.Items
                    If TypeOf cbObj Is CheckBox Then
                        ' Setting IsChecked fires HandleCheck or HandleUnCheck, so the assignment
                        ' list is changed box by box. A box whose user is not in selectUsers is
                        ' unchecked, which removes that user's assignment.
                        CType(cbObj, CheckBox).IsChecked = selectUsers.Exists(Function(x) x.usersID.Equals(getUsersIDFromCheckboxName(cbObj)))
                    End If
                Next
            Else
                LogManager.logError(Nothing, "baseobject in UCAssignment is nothing. Can't change assignments")
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed to select users")
        End Try
    End Sub

    Private Sub cboAssignment_DropDownClosed(sender As Object, e As EventArgs)
        ' Puts the summary held in the label back into the combo text when the drop-down closes.
        cboAssignment.Text = lblAssignedToName.Content
    End Sub

    Private Function getUsersIDFromCheckboxName(ByVal sender As Object) As Integer?
        Try
            ' The member is late-bound on Object. For "CheckBox_42", IndexOf returns 8 and
            ' Substring(9) gives "42". A non-numeric tail makes CInt throw, which is logged, and
            ' Nothing is returned.
            Return CInt(sender.Name.Substring(sender.Name.IndexOf("_") + 1))
        Catch ex As Exception
            LogManager.logError(ex, "Failed to find UsersID from Checkbox with name " & sender.name)
            Return Nothing
        End Try
    End Function

    Private Sub HandleCheck(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If baseObject IsNot Nothing Then
            Dim usersID As Integer? = getUsersIDFromCheckboxName(sender)
            If usersID IsNot Nothing Then
                Dim user As Users = ACLManager.getUserObject(RootNameSpace, usersID)
                If IsNothing(user) Then
                    LogManager.logError(Nothing, "current user in UCAssignment is nothing. Can't change assignments")
                    Exit Sub
                End If
                If IsNothing(baseObject.assignmentList) Then
                    LogManager.logError(Nothing, "assignmentList in UCAssignment is nothing. Can't change assignments")
                    Exit Sub
                End If
                ' Matches on user equality and skips entries that have no user.
                Dim assignment As Assignment = baseObject.assignmentList.Find(Function(x) If(IsNothing(x.users) = False, x.users.Equals(user), False))
                If IsNothing(assignment) Then
                    ' The new assignment is created with no referenced row or table and is
                    ' attached to baseObject through addAssignment.
                    Dim newAssignment As New Assignment()
                    newAssignment.BeginNestedEdit(baseObject, False, True, False)
                    newAssignment.RootNameSpace = RootNameSpace
                    newAssignment.users = user
                    newAssignment.referencedID = Nothing
                    newAssignment.referencedTable = ""
                    baseObject.addAssignment(newAssignment)
                Else
                    ' A soft-deleted entry for this user is revived rather than duplicated.
                    If assignment.isDeleted Then
                        assignment.Undelete()
                    End If
                End If
                SetAssignmentTexts()
            End If
        Else
            LogManager.logError(Nothing, "baseobject in UCAssignment is nothing. Can't change assignments")
        End If
    End Sub
    Private Sub HandleUnCheck(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If baseObject IsNot Nothing Then
            Dim usersID As Integer? = getUsersIDFromCheckboxName(sender)
            If usersID IsNot Nothing Then
                Dim user As Users = ACLManager.getUserObject(RootNameSpace, usersID)
                If IsNothing(baseObject.assignmentList) Then
                    LogManager.logError(Nothing, "assignmentList in UCAssignment is nothing. Can't change assignments")
                    Exit Sub
                End If
                ' Unlike HandleCheck, a missing user is not checked for here before the search.
                Dim assignment As Assignment = baseObject.assignmentList.Find(Function(x) If(IsNothing(x.users) = False, x.users.Equals(user), False))
                If Not IsNothing(assignment) Then
                    baseObject.removeAssignment(assignment)
                End If
                SetAssignmentTexts()
            End If
        Else
            LogManager.logError(Nothing, "baseobject in UCAssignment is nothing. Can't change assignments")
        End If
    End Sub

    Private Sub SetAssignmentTexts()
        Dim assignToText As String
        assignToText = ""
        For Each cbObj In cboAssignment.Items
            ' Every item is assumed to be a CheckBox, and any other item makes this conversion
            ' throw.
            Dim checkbox As CheckBox = cbObj
            If checkbox.IsChecked Then
                Dim usersID As Integer? = getUsersIDFromCheckboxName(cbObj)
                ' An unparsable name ends the whole method, so the label and combo text keep their
                ' old values.
                If usersID Is Nothing Then
                    Exit Sub
                End If
                Dim user As Users = ACLManager.getUserObject(RootNameSpace, usersID)
                assignToText = assignToText + user.abbreviatedName + "; "
            End If
        Next
        If assignToText.Length > 0 Then
            ' Drops the trailing "; ", so "AB; CD; " becomes "AB; CD".
            assignToText = assignToText.Remove(assignToText.Length - 2, 2)
        End If
        lblAssignedToName.Content = assignToText
        cboAssignment.Text = assignToText
    End Sub

    Private Sub cboAssignment_IsEnabledChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles btnSearchGroup.IsEnabledChanged

    End Sub

    Protected Overridable Sub OpenToolbarSearch(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            If baseObject IsNot Nothing Then
                Dim popup As New Window() With {
                    .WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner,
                    .Title = "Benutzergruppe auswählen",
                    .Width = 900,
                    .Height = 400
                }
                Dim returnVar As New TextBox()
                Dim customSearch As New UCSearch("UserGroup", returnVar, popup, "userGroupID", "", Nothing, "", Nothing)
                popup.Content = customSearch
                popup.ShowDialog()
                If popup.DialogResult.HasValue = True Then
                    If popup.DialogResult = True Then
                        ' UCSearch writes the chosen userGroupID into the returnVar TextBox, which
                        ' CInt then converts.
                        Dim userGroup As UserGroup = ObjectCreationManager.getObjectByID(CInt(returnVar.Text), GetType(UserGroup), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted)
                        If Not IsNothing(userGroup) Then
                            Dim assignUserList As New List(Of Users)
                            assignUserList.AddRange(userGroup.assignedUserList)
                            ' The current user is looked up in the configured root namespace, not
                            ' in the bound object's RootNameSpace.
                            Dim currentUser As Users = ACLManager.getCurrentUser(Configs.GalveToConfig.RootNameSpace)
                            ' If the current user is already assigned, they are kept in the list,
                            ' so applying a group does not unassign them.
                            If ACLManager.isUserAssignedTo(baseObject.assignmentList, currentUser) AndAlso Not assignUserList.Contains(currentUser) Then
                                assignUserList.Add(currentUser)
                            End If
                            ' Replacing the ticked set goes through the checkbox handlers rather
                            ' than editing assignmentList directly.
                            CheckBoxChangeAssignments(assignUserList)
                        End If
                    End If
                End If
            Else
                LogManager.logError(Nothing, "baseobject in UCAssignment is nothing. Can't change assignments")
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Error showing search popup. ")
        End Try
    End Sub
End Class
