' Lists the non-archived material types in a data grid, filtered by a search box, and lets ribbon
' buttons create, edit, archive or reload them. loadData builds a SQL query, turns the result into
' MaterialType objects through ObjectCreationManager and binds them to the grid. Loading is
' skipped while an edit dialog is open (isEditMode) or while the control is hidden. The create,
' edit and archive actions each check an ACL permission first and reload the grid when they
' succeed. The Loaded event, the filter button and search-text changes all lead to loadData.
Imports System.Windows
Imports System.Windows.Controls
Imports GalveTo.Configs

Partial Public Class UCTabMaterialList
    Inherits BaseTabGalveTo

    ''' <summary>
    ''' Starts True and is cleared after the first load in the Loaded handler; only filterData reads
    ''' it, and returns early while it is still True.
    ''' </summary>
    Private isInit As Boolean = True

    ''' <summary>
    ''' Hands this tab's material grid to the base tab class through the override.
    ''' </summary>
    Protected Overrides ReadOnly Property dgForTabItem As DataGrid
        Get
            Return Me.dgMaterialList
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The first load runs here rather than in the constructor, because loadData returns False
    ''' while IsVisible is false.
    ''' </summary>
    Private Sub UCTabArticleList_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.loadData()
        Me.isInit = False
    End Sub

    Public Overrides Function loadData() As Boolean
        Try
            ' A False return means nothing was reloaded; callers in this class ignore the return
            ' value.
            If isEditMode Then Return False
            If Me.IsVisible = False Then Return False
            Dim query As String = "SELECT MaterialTypeID FROM MaterialType
                    WHERE Archived = 'false'"

            ' Shorter input shows every non-archived type: "a" adds no filter, while "al" adds
            ' LIKE '%al%'. Single quotes are doubled, so O'Neil becomes 'O''Neil' inside the
            ' literal.
            If txtSearch.Text.Length >= 2 Then
                query &= " AND name Like '%" & txtSearch.Text.Replace("'", "''") & "%'"
            End If
            query &= " ORDER BY MaterialtypeID ASC"
            LogManager.logDebug("Tab MaterialType: Filtering: " & Environment.NewLine & query, True, Nothing)
            ' The query selects only IDs, and the result is cast to MaterialType; if the cast
            ' fails, the catch below logs the error and False is returned.
            Dim data As List(Of MaterialType) = ObjectCreationManager.GetObjectsByQuery(GetType(MaterialType), query, GalveToConfig.RootNameSpace, "", IsolationLevel.ReadCommitted).Cast(Of MaterialType).ToList

            dgMaterialList.AutoGenerateColumns = False
            ' Assigning a new list replaces the grid's items, so the previous selection does not
            ' carry over.
            dgMaterialList.ItemsSource = data
            LogManager.logInfo("Tab Materialart wurde aktualisiert.", True, True)
            Return True
        Catch ex As Exception
            LogManager.logError(ex, "Daten laden im Tab Materialart fehlgeschlagen.", True, True)
        End Try
        Return False
    End Function

    Private Sub archiveMaterialType()
        Try
            ' Archiving is gated by the Delete permission; on denial, the denial is logged and
            ' nothing is changed.
            If ACLControl.ACLController.IsGranted(ACLs.ACLOperation.ACLOperationType.Delete, ACLs.ACLResource.TagResource.MaterialType.ToString) = False Then
                LogManager.logAccessDenied(Nothing, "Löschen von Materialarten verweigert.", True)
                Exit Sub
            End If
            If Me.dgMaterialList.SelectedItem Is Nothing Then
                LogManager.logInfo("Benutzer hat keine Materialart ausgewählt.", True, True)
                Exit Sub
            End If
            Dim type As MaterialType = DirectCast(Me.dgMaterialList.SelectedItem, MaterialType)
            ' Only OK continues; Cancel just logs that the user aborted.
            If MessageBoxResult.OK = MessageBox.Show("Soll die Materialart '" & type.name & "' archiviert werden?", "Materialart archivieren", MessageBoxButton.OKCancel) Then
                ' The object is put into a nested edit before the archived flag is set; Save then
                ' persists the change.
                type.BeginNestedEdit(type, False, True, False)
                type.archived = True
                Dim saveResult As Boolean? = type.Save
                ' Save returns a nullable Boolean. Any value, True or False, is treated as
                ' archived. Only Nothing throws, and the catch below logs it.
                If saveResult.HasValue Then
                    LogManager.logInfo(type.translatedDocumentName & " wurde archiviert.", True, True)
                    Me.loadData()
                Else
                    Throw New Exception("Materialart archivieren fehlgeschlagen.")
                End If
            Else
                LogManager.logInfo("Benutzer hat Materialart archiveren abgebrochen.", True, True)
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Materialart archivieren wurde abgebrochen.", True, True)
        End Try
    End Sub

    ''' <summary>
    ''' The sender is typed Object, so Tag and Name are resolved late-bound at runtime. Senders with
    ''' an empty Tag are ignored. Names are compared upper-cased on both sides, so case does not
    ''' matter. Unknown names fall through without action.
    ''' </summary>
    Public Sub HandleRibbonButtonEvent(sender As Object, e As RoutedEventArgs)
        Try
            If e.Handled = True Then Exit Sub
            If Not IsNothing(sender) Then
                If Not String.IsNullOrEmpty(sender.tag) Then
                    If e.Handled = True Then
                        Exit Sub
                    End If
                    Select Case sender.Name.ToString.ToUpper
                        Case "rbbtnMaterialTypeNew".ToUpper
                            createNewMaterialType()
                        Case "rbbtnMaterialTypeEdit".ToUpper
                            editMaterialType()

                        Case "rbbtnMaterialTypeDelete".ToUpper
                            archiveMaterialType()

                        Case "rbbtnMaterialTypeRefresh".ToUpper
                            loadData()

                    End Select
                End If
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Aktion ausführen fehlgeschlagen", True, True)
        End Try
    End Sub

    Private Sub createNewMaterialType()
        Try
            If ACLControl.ACLController.IsGranted(ACLs.ACLOperation.ACLOperationType.Edit, ACLs.ACLResource.TagResource.MaterialType.ToString) = False Then
                LogManager.logAccessDenied(Nothing, "Anlegen/Bearbeiten von Materialarten verweigert.", True)
                Exit Sub
            End If
            ' While the modal dialog is open, loadData calls (for example from the refresh button)
            ' return False; the catch also resets the flag so that a failure does not leave
            ' reloads blocked.
            isEditMode = True
            Dim dlgEdit As New windowEditMaterialType
            dlgEdit.ShowDialog()
            isEditMode = False
            ' Only an OK result from the dialog triggers a reload; any other result is logged as
            ' cancelled.
            If dlgEdit.result = MessageBoxResult.OK Then
                LogManager.logInfo("Benutzer hat Materialart angelegt.", True, True)
                Me.loadData()
            Else
                LogManager.logInfo("Benutzer hat Materialart anlegen abgebrochen.", True, True)
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Materialart anlegen wurde abgebrochen.", True, True)
            isEditMode = False
        End Try
    End Sub

    Private Sub editMaterialType()
        Try
            If ACLControl.ACLController.IsGranted(ACLs.ACLOperation.ACLOperationType.Edit, ACLs.ACLResource.TagResource.MaterialType.ToString) = False Then
                LogManager.logAccessDenied(Nothing, "Anlegen/Bearbeiten von Materialarten verweigert.", True)
                Exit Sub
            End If
            ' DirectCast of Nothing yields Nothing, so an empty selection reaches the IsNothing
            ' check instead of throwing.
            Dim type As MaterialType = DirectCast(Me.dgMaterialList.SelectedItem, MaterialType)
            If IsNothing(type) Then
                LogManager.logInfo("Benutzer hat keine Materialart ausgewählt.", True, True)
                Exit Sub
            End If
            Me.isEditMode = True

            Dim dlgEdit As New windowEditMaterialType
            ' isEditMode spans only the OpenEdit call.
            dlgEdit.OpenEdit(type)
            Me.isEditMode = False
            If dlgEdit.result = MessageBoxResult.OK Then
                LogManager.logInfo("Benutzer hat Materialart gespeichert.", True, True)
                Me.loadData()
            Else
                LogManager.logInfo("Benutzer hat Materialart bearbeiten abgebrochen.", True, True)
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Materialart bearbeiten wurde abgebrochen.", True, True)
            isEditMode = False
        End Try
    End Sub

    Private Sub btnFilter_Click(sender As Object, e As RoutedEventArgs) Handles btnFilter.Click
        Me.loadData()
    End Sub

    ''' <summary>
    ''' Every keystroke reloads the grid; text shorter than two characters still queries, just
    ''' without a name filter.
    ''' </summary>
    Private Sub txtSearch_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtSearch.TextChanged
        Me.loadData()
    End Sub

    Private Sub btnClearFilter_Click(sender As Object, e As RoutedEventArgs) Handles btnClearFilter.Click
        ' Clearing the text raises TextChanged, which reloads the unfiltered list.
        Me.txtSearch.Text = ""
    End Sub

    ''' <summary>
    ''' Unlike loadData, this sorts by ID descending, ignores isEditMode and visibility, and does
    ''' not set AutoGenerateColumns.
    ''' </summary>
    <Obsolete("Bitte loadData verwenden, das filtert jetzt auch!")>
    Private Function filterData() As Boolean
        If isInit Then Return False

        Try
            Dim query As String = "SELECT materialTypeID FROM MaterialType WHERE archived = 'false'"
            If Me.txtSearch.Text.Length >= 2 Then
                query &= " AND name Like '%" & Me.txtSearch.Text.Replace("'", "''") & "%'"
            End If
            query &= " ORDER BY MaterialtypeID DESC"
            LogManager.logDebug("Tab MaterialType: Filtering: " & Environment.NewLine & query, True, Nothing)
            Dim data As List(Of MaterialType) = ObjectCreationManager.GetObjectsByQuery(GetType(MaterialType), query, GalveToConfig.RootNameSpace, "", IsolationLevel.ReadCommitted).Cast(Of MaterialType).ToList
            Me.dgMaterialList.ItemsSource = data
            Return True
        Catch ex As Exception
            LogManager.logError(ex, "Nach Materialart filtern fehlgeschlagen.", True, True)
        End Try
        Return False
    End Function

End Class
