' Builds the header shown on a tab: an icon, a title and a context menu chosen by where the tab
' sits. The constructor sets the title and the icon from a tag. Once the header is loaded, it
' subscribes to edit-mode changes of its parent TabItem's L1OverViewTabContent and marks the title
' with " *" in red bold while editing. Closing, by middle click or closeThisTab, collapses the
' parent TabItem and raises TabClosed. The context-menu handlers only raise eventTabControlRequest
' with an action and the parent, leaving the work to the listener. Both paths find the parent
' through the header's direct Parent, which must be a TabItem.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Public Class UCTabHeaderBDE

    ''' <summary>
    ''' Backing field for TabLocation; only the property setter swaps the context menu, so writing
    ''' the field directly leaves the menu as it was.
    ''' </summary>
    Private _tabitemState As BDETabManager.TabLocation
    Public Property TabLocation() As BDETabManager.TabLocation
        Get
            Return _tabitemState
        End Get
        Set(ByVal value As BDETabManager.TabLocation)
            _tabitemState = value
            ' Each location maps to a context-menu resource found through FindResource. A missing
            ' resource throws and is swallowed, leaving the previous menu in place, and a value
            ' outside the four cases also changes nothing.
            Try
                Select Case _tabitemState
                    Case BDETabManager.TabLocation.Left
                        Me.UCTabStackP.ContextMenu = CType(FindResource("ContextMenuTabCtrlLeft"), ContextMenu)
                    Case BDETabManager.TabLocation.Right
                        Me.UCTabStackP.ContextMenu = CType(FindResource("ContextMenuTabCtrlRight"), ContextMenu)
                    Case BDETabManager.TabLocation.DetachedShared
                        Me.UCTabStackP.ContextMenu = CType(FindResource("ContextMenuTabCtrlDetachedShared"), ContextMenu)
                    Case BDETabManager.TabLocation.DetachedSingle
                        Me.UCTabStackP.ContextMenu = CType(FindResource("ContextMenuTabCtrlDetachedSingle"), ContextMenu)
                End Select
            Catch ex As Exception
                'Nothing to do
            End Try
        End Set
    End Property


    Public Property TabHeaderTitle() As String
        Get
            Return UCTabText.Text
        End Get
        Set(ByVal value As String)
            ' A null or empty title is ignored, so the constructor given no title keeps whatever
            ' text UCTabText already had.
            If Not String.IsNullOrEmpty(value) Then
                UCTabText.Text = value
            End If
        End Set
    End Property

    Public Event TabClosed(ByVal tabTag As String)
    ''' <summary>
    ''' The TabItem passed along is Nothing when getParentTabPage could not find a TabItem parent.
    ''' </summary>
    Public Event eventTabControlRequest(ByRef requestedAction As TabControlRequest, ByRef tabPage As TabItem)
    ''' <summary>
    ''' Keeps the subscription to a single one, because Loaded can fire again each time the header
    ''' re-enters the visual tree.
    ''' </summary>
    Private isHandlerSet As Boolean = False

    Public Sub New(ByRef tag As String, ByRef title As String)
        InitializeComponent()

        ' The tag selects the icon, so it is required, while the title may be empty.
        If String.IsNullOrEmpty(tag) Then
            Throw New Exception("Error: Element 'tag' cannot be empty when creating a TabHeader")
        End If

        TabHeaderTitle = title

        changeImageSource(tag)
    End Sub

    Private Sub UCTabHeader_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
        If Not isHandlerSet Then
            Dim parentTabPage As TabItem = Me.getParentTabPage()
            If Not IsNothing(parentTabPage) AndAlso Not IsNothing(parentTabPage.Content) Then
                ' IsAssignableFrom also accepts subclasses of L1OverViewTabContent. For any other
                ' content the flag stays False and the check runs again on the next Loaded.
                If GetType(L1OverViewTabContent).IsAssignableFrom(parentTabPage.Content.GetType()) Then
                    AddHandler CType(getParentTabPage.Content, L1OverViewTabContent).editModeChangedNotShared, AddressOf handleEditModeChanged
                    isHandlerSet = True
                End If
            End If
        End If
    End Sub

    Private Function getParentTabPage() As TabItem
        Dim parentObject As DependencyObject = Me.Parent
        Try
            If Not IsNothing(parentObject) Then
                ' Only an exact TabItem passes; a subclass of TabItem takes the error path.
                If Not IsNothing(parentObject) AndAlso parentObject.GetType() Is GetType(TabItem) Then
                    Return CType(parentObject, TabItem)
                Else
                    Throw New Exception("Fehler beim Finden vom parentTab in TabHeader: Parent ist kein TabItem sondern " & parentObject.GetType().ToString())
                End If
            End If
        Catch ex As Exception
            ' The error is logged, not rethrown, so callers receive Nothing and must cope with it.
            LogManager.logFatalError(ex, "Fehler beim Finden vom parentTab in TabHeader: Parent ist kein TabItem sondern " & If(Not IsNothing(parentObject), parentObject.GetType().ToString(), " ist nothing."), True)
        End Try

        Return Nothing
    End Function

    Private Sub handleEditModeChanged(ByVal isEdit As Boolean)
        Try
            If isEdit Then
                Foreground = Brushes.Red
                FontWeight = FontWeights.Bold
                ' The marker is appended only once, so a repeated True notification leaves "Orders
                ' *" unchanged.
                If Not TabHeaderTitle.EndsWith(" *") Then
                    TabHeaderTitle += " *"
                End If
            Else
                Foreground = Brushes.Black
                FontWeight = FontWeights.Normal
                If TabHeaderTitle.EndsWith(" *") Then
                    TabHeaderTitle = TabHeaderTitle.Replace(" *", "")
                End If
            End If
        Catch ex As Exception
            LogManager.logDebug("Failed in UCTabHeader.handleEditModeChanged - " & ex.Message, True, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the tab was hidden. Returns False when the user cancelled the edit-mode
    ''' prompt, the parent is not a TabItem, or there is no parent at all.
    ''' </summary>
    Public Function closeThisTab() As Boolean
        'Das TabItem in welchem der FE-Header liegt abholen und Tab entfernen
        Dim parentTabPage As TabItem = Nothing

        If IsNothing(parentTabPage) Then
            If Not IsNothing(Me.Parent) Then
                If Me.Parent.GetType() Is GetType(TabItem) Then
                    parentTabPage = CType(Me.Parent, TabItem)
                    ' Only overview content that is in edit mode asks for confirmation; any other
                    ' content closes without a prompt.
                    If Not IsNothing(parentTabPage) AndAlso Not IsNothing(parentTabPage.Content) AndAlso GetType(L1OverViewTabContent).IsAssignableFrom(parentTabPage.Content.GetType()) Then
                        If CType(parentTabPage.Content, L1OverViewTabContent).overViewEditMode Then
                            If MessageBox.Show("Die Seite " & Me.TabHeaderTitle & " befindet sich im Bearbeitungsmodus. " & Environment.NewLine &
                                               "Trotzdem schließen?", "Seite schließen", MessageBoxButton.OKCancel) = MessageBoxResult.Cancel Then
                                Return False
                            End If
                        End If
                    End If
                Else
                    LogManager.logFatalError(Nothing, "Fehler beim Schließen des Tabs: Parent ist kein TabItem sondern " & Me.Parent.GetType().ToString(), True)
                    Return False
                End If
            End If
        End If

        If IsNothing(parentTabPage) Then
            Return False
        End If

        'Die Tabpage ausblenden statt löschen
        parentTabPage.Visibility = Visibility.Collapsed
        ' The TabItem stays in its TabControl, only collapsed. Listeners receive its Tag, which
        ' must be a String or Nothing for the cast to succeed.
        RaiseEvent TabClosed(CType(parentTabPage.Tag, String))
        Return True
    End Function

    ''' <summary>
    ''' Each context-menu handler looks up the parent TabItem and passes the request to the listener
    ''' of eventTabControlRequest without acting itself.
    ''' </summary>
    Private Sub ContextMenu_CloseOtherTabs(sender As Object, e As Windows.RoutedEventArgs)
        Dim parentTabPage As TabItem = getParentTabPage()
        RaiseEvent eventTabControlRequest(TabControlRequest.CloseOtherTabs, parentTabPage)
    End Sub

    ''' <summary>
    ''' Sends MoveTab, which carries no direction; where the tab goes is up to the listener.
    ''' </summary>
    Private Sub ContextMenu_MoveToRight(sender As Object, e As Windows.RoutedEventArgs)
        Dim parentTabPage As TabItem = getParentTabPage()
        RaiseEvent eventTabControlRequest(TabControlRequest.MoveTab, parentTabPage)
    End Sub

    Private Sub ContextMenu_Detach(sender As Object, e As Windows.RoutedEventArgs)
        Dim parentTabPage As TabItem = getParentTabPage()
        RaiseEvent eventTabControlRequest(TabControlRequest.DetachTab, parentTabPage)
    End Sub

    Private Sub ContextMenu_UnDetach(sender As Object, e As Windows.RoutedEventArgs)
        Dim parentTabPage As TabItem = getParentTabPage()
        RaiseEvent eventTabControlRequest(TabControlRequest.UnDetachTab, parentTabPage)
    End Sub

    Private Sub changeImageSource(ByRef imageTag As String)
        Try
            ' A known icon from BDETabManager.TabIcon is used first. Otherwise the tag serves as
            ' the file name of a PNG in the TabPages image folder.
            If Not IsNothing(BDETabManager.TabIcon(imageTag)) Then
                Me.UCTabImage.Source = BDETabManager.TabIcon(imageTag)
                UCTabImage.MaxWidth = 18 'PngBitmapEncoder.Frames (32x32 -> image verschwindet, wenn Größe 18x18 -> Workaround über unten stehende if)
                UCTabImage.MaxHeight = 18
                ' Tabs tagged Transport get a fixed height of 15, inside the 18 cap.
                If imageTag = ACLs.ACLResource.TagResource.Transport.ToString Then UCTabImage.Height = 15
            Else
                'Keine Standard-Resource gefunden -> Muss auf jeden Fall vorhanden sein -> Anderer Pfad
                Dim imagePng As New BitmapImage
                imagePng.BeginInit()
                ' OnLoad makes the image fully load during EndInit instead of on first use.
                imagePng.CacheOption = BitmapCacheOption.OnLoad
                ' The file name is the tag itself, for example tag "X" loads
                ' ".../TabPages/32x32/X.png" from the GalveTo assembly.
                imagePng.UriSource = New Uri("/GalveTo;component/ZALVOLORPeltevel/Resources/Images/TabPages/32x32/" & imageTag & ".png", System.UriKind.Relative)
                Me.UCTabImage.Source = imagePng
                imagePng.EndInit()
            End If
        Catch ex As Exception
            ' Any exception thrown above ends here, and the header falls back to a generic icon.
            LogManager.logDebug("Image Resource für Button '" & imageTag & "' nicht gefunden. Setze Standardicon", True, Nothing)
            Dim imagePng As New BitmapImage
            imagePng.BeginInit()
            imagePng.CacheOption = BitmapCacheOption.OnLoad
            imagePng.UriSource = New Uri("/GalveTo;component/ZALVOLORPeltevel/Resources/Images/RBCOM_Icon.png", System.UriKind.Relative)
            Me.UCTabImage.Source = imagePng
            imagePng.EndInit()
        End Try
    End Sub

    Private Sub UCTabStackP_KeyDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles UCTabStackP.MouseUp
        ' Only a released middle button closes the tab. Other buttons are left unhandled so
        ' elements further up the tree still receive them.
        If e.ChangedButton = MouseButton.Middle AndAlso e.ButtonState = MouseButtonState.Released Then ' -> MiddleMouseButtonClick
            closeThisTab()
            e.Handled = True
        Else
            e.Handled = False
        End If
    End Sub

End Class
