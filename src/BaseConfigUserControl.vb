' Abstract WPF base for configuration pages that show BaseClassData objects in a ZALVOLORDataGrid
' and let the user add or delete them. Subclasses implement the four MustOverride members and
' provide contentType, objectList and dgLeftContent, which the shared helpers read.
' createNewObject and deleteRow change the objectList instance in place, and refreshBinding then
' redraws the grid. updateListInDatagrid rebinds the grid and handles each new object's Deleted
' event. Errors in these helpers are logged through LogManager rather than thrown.
Imports System.Windows
Imports System.Windows.Controls

Public MustInherit Class BaseConfigUserControl
    Inherits UserControl


    Public MustOverride Function saveConfig() As Boolean
    Public MustOverride Function reloadConfig() As Boolean
    Public MustOverride Function beginEditConfig() As Boolean
    Public MustOverride Sub toggleEditMode(ByVal enabled As Boolean)
    ''' <summary>
    ''' Because the field is Shared, one converter instance serves every page of every subclass.
    ''' </summary>
    Protected Shared dataToStatusImgConverter As New GalveTo.DataToStatusImageConverter


    Private _requiredWriteAccess As New List(Of ACLs.ACLResource.ACLFunctionalResource)


    Public Overridable ReadOnly Property requiredWriteAccess As List(Of ACLs.ACLResource.ACLFunctionalResource)
        Get
            Return Me._requiredWriteAccess
        End Get
    End Property

    Private _contentType As Type
    Public Overridable ReadOnly Property contentType As Type
        Get
            Return Me._contentType
        End Get
    End Property

    ''' <summary>
    ''' This is evaluated as each instance is built and holds the namespace of the type that
    ''' declares the entry assembly's entry point, so construction needs an entry assembly that has
    ''' an entry point.
    ''' </summary>
    Private _rootNameSpace As String = Reflection.Assembly.GetEntryAssembly().EntryPoint.DeclaringType.Namespace
    Public Overridable ReadOnly Property rootNameSpace As String
        Get
            Return _rootNameSpace
        End Get
    End Property

    Private _objectList As List(Of BaseClassData)
    Protected Overridable Property objectList As List(Of BaseClassData)
        Get
            Return Me._objectList
        End Get
        Set(ByVal value As List(Of BaseClassData))
            Me._objectList = value
        End Set
    End Property


    Private _dgLeftContent As ZALVOLORDataGrid
    Protected Overridable ReadOnly Property dgLeftContent As ZALVOLORDataGrid
        Get
            Return Me._dgLeftContent
        End Get
    End Property

    ''' <summary>
    ''' Click handler for a delete Button whose Tag holds the DataGridRow. The row's DataContext
    ''' must be exactly contentType, since a subclass fails the Equals test, and must derive from
    ''' BaseClassData; otherwise nothing happens.
    ''' </summary>
    Protected Sub deleteRow(sender As Object, e As Windows.RoutedEventArgs)
        Try
            If Not IsNothing(sender) AndAlso
                sender.GetType Is GetType(Button) AndAlso
                Not IsNothing(Me.contentType) AndAlso
                Not IsNothing(sender.Tag) AndAlso
                TypeOf sender.Tag Is DataGridRow AndAlso
                CType(sender.Tag, DataGridRow).DataContext.GetType.Equals(Me.contentType) AndAlso
                GetType(BaseClassData).IsAssignableFrom(CType(sender.Tag, DataGridRow).DataContext.GetType) Then

                Dim o As BaseClassData = CType(CType(sender.Tag, DataGridRow).DataContext, BaseClassData)

                If Not IsNothing(o) Then
                    Try
                        ' Objects with an ID need canMoveOrDelete and an OK in the dialog. They
                        ' leave the list only when Save returns more than zero, so a save that
                        ' returns zero keeps the row visible.
                        If o.ID.HasValue Then
                            If o.canMoveOrDelete Then
                                If MessageBoxResult.OK = MessageBox.Show("Soll " & o.translatedDocumentName & " wirklich gelöscht werden?", "Objekt löschen", MessageBoxButton.OKCancel) Then
                                    If Not o.editMode Then
                                        ' Delete is called only on an object in edit mode, so a
                                        ' nested edit is opened here when none is active.
                                        o.BeginNestedEdit(o, False, True, False)
                                    End If
                                    o.Delete()
                                    If o.Save > 0 Then
                                        ' temp is the same list instance as objectList, so Remove
                                        ' changes it in place, and assigning it back still runs
                                        ' any overriding setter.
                                        Dim temp As List(Of BaseClassData) = Me.objectList
                                        If temp.Contains(o) Then
                                            temp.Remove(o)
                                        End If
                                        Me.objectList = temp
                                        refreshBinding()
                                    End If
                                End If
                            Else
                                LogManager.logInfoMessageBox("Objekte vom Typ " & o.translatedTableName & " können nicht gelöscht werden.", "Objekt löschen", True, True)
                            End If
                        Else
                            ' Objects without an ID are only marked deleted and dropped from the
                            ' list, with no prompt and no call to Save.
                            If Not o.isDeleted Then
                                o.Delete()
                            End If
                            Dim temp As List(Of BaseClassData) = Me.objectList
                            If temp.Contains(o) Then
                                temp.Remove(o)
                            End If
                            Me.objectList = temp
                            refreshBinding()
                        End If
                    Catch ex As Exception
                        LogManager.logError(ex, o.translatedDocumentName & " konnte nicht gelöscht werden.", True, True)
                    End Try
                End If
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed to delete row", True, True)
        End Try
    End Sub


    ''' <summary>
    ''' List(Of T) raises no change notifications, so Items.Refresh rebuilds the grid's view from
    ''' the current list, and UpdateTarget re-reads ItemsSource when it is bound. A missing grid is
    ''' logged, not thrown to the caller.
    ''' </summary>
    Protected Overridable Sub refreshBinding()
        Try
            If Not IsNothing(Me.dgLeftContent) Then
                Me.dgLeftContent.Items.Refresh()
                Dim bex As System.Windows.Data.BindingExpression = Me.dgLeftContent.GetBindingExpression(ItemsControl.ItemsSourceProperty)
                If Not IsNothing(bex) Then
                    bex.UpdateTarget()
                End If
            Else
                Throw New Exception("refreshBinding: Datagrid Property not set")
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed to refresh binding.", True, True)
        End Try
    End Sub


    ''' <summary>
    ''' Reassigns ItemsSource to the current objectList; it also serves as the Deleted handler for
    ''' objects made by createNewObject.
    ''' </summary>
    Protected Sub updateListInDatagrid()
        If Not IsNothing(Me.dgLeftContent) Then
            Me.dgLeftContent.ItemsSource = Me.objectList
        Else
            LogManager.logError(Nothing, "updateListInDatagrid: Datagrid Property not set", True, True)
        End If
    End Sub


    ''' <summary>
    ''' contentType must have a public parameterless constructor. The new object enters edit mode,
    ''' is appended to objectList and is selected in the grid. Returns Nothing if the grid is unset,
    ''' objectList is Nothing or any step throws.
    ''' </summary>
    Protected Overridable Function createNewObject() As BaseClassData
        Try
            If Not IsNothing(Me.dgLeftContent) Then
                Dim temp As List(Of BaseClassData) = Me.objectList
                Dim bcd As BaseClassData = CType(Activator.CreateInstance(Me.contentType), BaseClassData)
                bcd.RootNameSpace = Me.rootNameSpace
                bcd.BeginEdit(bcd)
                bcd.RootNameSpace = Me.rootNameSpace
                AddHandler bcd.Deleted, AddressOf Me.updateListInDatagrid
                temp.Add(bcd)
                If Not IsNothing(Me.dgLeftContent) Then
                    Me.dgLeftContent.ItemsSource = temp
                    Me.dgLeftContent.SelectedItem = bcd
                    Me.refreshBinding()
                    Return bcd
                Else
                    LogManager.logError(Nothing, "createNewObject: Datagrid Property not set", True, True)
                End If
            Else
                LogManager.logError(Nothing, "createNewObject: contentType Property not set", True, True)
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed to create new object", True, True)
        End Try
        Return Nothing
    End Function

End Class
