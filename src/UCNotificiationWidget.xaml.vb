' Shows a notification tile that displays either a count or a single id of referenced records and,
' when clicked, opens the matching tab page filtered to them. Callers fill referencedObjects and
' referencedIDs. The referencedIDs setter writes the tile text and calls actualizeUI, which
' adjusts cursors and then has actualizeTextSize pick font size and colour from the text length
' and the border brush set through HeadlineBrush. hasNotifications and adaptVisibility decide
' whether the tile is shown, and a one-shot timer can make it visible again. referencedType should
' be set before referencedIDs, because the setter, hasNotifications and the link logic all branch
' on it.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports GalveTo.Configs

Public Class UCNotificiationWidget
Inherits L0BasicTabContent

#Region "members"

    ''' contains well defined objects of the actual object type.
    ''' this list acts as single point of truth as objects added here may not be loaded again using the Id lists
    Private _referencedObjects As List(Of BaseClassData)

    ''' contains IDs of objects that shall be shown in the linked tables
    Private _referencedIDs As List(Of Integer)

    ''' <summary>
    ''' One-shot 20 second timer: AutoReset False means Elapsed fires once per start, and it begins
    ''' disabled, so nothing happens until code enables it.
    ''' </summary>
    Dim WithEvents blinkTimer As New Timers.Timer With {.Interval = 20000, .AutoReset = False, .Enabled = False}
#End Region

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Assigns through the referencedObjects property, which does not call actualizeUI, so the tile
    ''' text is only written once referencedIDs is set or actualizeUI runs.
    ''' </summary>
    Public Sub New(ByVal referencedObjects As List(Of BaseClassData), Optional ByVal widgetRemainsOpen As Boolean = True, Optional ByVal generateTexts As Boolean = False)
        MyBase.New()

        InitializeComponent()

        Me.referencedObjects = referencedObjects
        _widgetRemainsOpen = widgetRemainsOpen
        Me.generateTexts = generateTexts
    End Sub

    ''' <summary>
    ''' When False, the blink timer leaves the widget's visibility unchanged instead of making it
    ''' visible again.
    ''' </summary>
    Private _widgetRemainsOpen As Boolean = True

    ''' <summary>
    ''' For Integer or Long types the IDs are the displayed values themselves, so an empty list or
    ''' the single placeholder 0 means nothing to show. For example, type Integer with IDs {0} gives
    ''' False, while type Plate with IDs {0} reaches the last line and gives True.
    ''' </summary>
    Public ReadOnly Property hasNotifications As Boolean
        Get
            If IsNothing(referencedIDs) Then Return False

            If Not IsNothing(referencedType) Then
                If referencedType Is GetType(Integer) OrElse referencedType Is GetType(Long) Then
                    If referencedIDs.Count = 0 Then Return False
                    If referencedIDs.Count = 1 AndAlso referencedIDs.First = 0 Then Return False
                End If
            End If

            Return Me.referencedObjects.Count > 0 OrElse referencedIDs.Count > 0
        End Get
    End Property

    Property generateTexts As Boolean = False

    Public Sub adaptVisibility()
        Me.Visibility = If(hasNotifications, Visibility.Visible, Visibility.Collapsed)
    End Sub

    Private Delegate Sub simpleDelegate()
    Private Delegate Sub timerElapsedDelegate()

    ''' <summary>
    ''' Timers.Timer raises Elapsed on a thread-pool thread, so the first branch re-enters this
    ''' method on the UI thread through Dispatcher.Invoke. Only the second branch touches the timer
    ''' and Visibility.
    ''' </summary>
    Private Sub blinkTimer_Elapsed() Handles blinkTimer.Elapsed
        If Not Me.Dispatcher.CheckAccess Then
            Try
                Me.Dispatcher.Invoke(New timerElapsedDelegate(AddressOf blinkTimer_Elapsed))
            Catch ex As ThreadInterruptedException
                'nothing to log
            End Try
        Else
            Try
                If blinkTimer.Enabled Then
                    blinkTimer.Stop()
                    blinkTimer.Enabled = False
                End If

                If _widgetRemainsOpen Then
                    Me.Visibility = Visibility.Visible
                End If

            Catch ex As Exception
                LogManager.logError(ex, "Failed in blinktimer_elapsed", True, True)
            End Try
        End If
    End Sub

    Private _referencedType As Type
    ''' <summary>
    ''' in case of encapsulated lists of data, _referencedType describes the type of the referenced elements to provide a page relevant entry link.
    ''' Also types are used for direct access.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property referencedType As Type
        Get
            Return _referencedType
        End Get
        Set(value As Type)
            _referencedType = value
        End Set
    End Property

#Region "Properties containing object id_s"

    ''' <summary>
    ''' Property holding a list of the referenced data
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Property referencedObjects As List(Of BaseClassData)
        Get
            If IsNothing(_referencedObjects) Then
                _referencedObjects = New List(Of BaseClassData)
            End If

            ' Each read replaces the stored list with a de-duplicated copy, using the element
            ' type's default equality, and a Nothing field becomes an empty list. Items added to
            ' the returned list land in the stored list, but duplicates disappear on the next
            ' read.
            _referencedObjects = _referencedObjects.Distinct.ToList
            Return _referencedObjects
        End Get
        Set(value As List(Of BaseClassData))
            _referencedObjects = value
        End Set
    End Property

    Public Property referencedIDs As List(Of Integer)
        Get
            ' Same pattern as referencedObjects: this never returns Nothing and drops duplicate
            ' IDs on every read.
            If IsNothing(_referencedIDs) Then _referencedIDs = New List(Of Integer)
            _referencedIDs = _referencedIDs.Distinct.ToList
            Return _referencedIDs
        End Get
        Set(value As List(Of Integer))
            _referencedIDs = value

            ' Chooses the tile text. A single id is shown as itself when referencedType is Integer
            ' or Long; otherwise the count is shown, with a trailing + only when exactly 1000 IDs
            ' are given (1000 gives "1000+", 999 gives "999").
            If IsNothing(_referencedIDs) Then
                tbDetails.Text = "<Keine Daten>"
            ElseIf _referencedIDs.Count = 1 AndAlso Not IsNothing(referencedType) AndAlso (referencedType Is GetType(Long) Or referencedType Is GetType(Integer)) Then
                'actual id
                tbDetails.Text = _referencedIDs.First
            ElseIf _referencedIDs.Count <> 1000 Then
                tbDetails.Text = _referencedIDs.Count
            Else
                tbDetails.Text = _referencedIDs.Count & "+"
            End If
            ' actualizeUI then sizes the new text; if generateTexts is True it first clears the
            ' text written above.
            actualizeUI()
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Only empties referencedObjects; referencedIDs and the tile text are left as they are.
    ''' </summary>
    Public Sub cleanUp()
        referencedObjects.Clear()
        actualizeUI()
    End Sub

    Public Sub addReferencedObject(ByVal obj As BaseClassData)
        ' The Contains check plus the de-duplicating getter keep each object at most once.
        If Not referencedObjects.Contains(obj) Then
            referencedObjects.Add(obj)
        End If
        actualizeUI()
    End Sub

    Public Sub actualizeUI()
        Try
            ' With generateTexts set, the details text is emptied, so actualizeTextSize then
            ' applies the large centered style to the empty text.
            If generateTexts Then
                tbDetails.Text = ""
                Dim currentUser = ACLs.ACLManager.getCurrentUser(GalveToConfig.RootNameSpace)
            End If

            ' Without a referencedType there is no link to open, so both elements get the plain
            ' arrow cursor.
            If IsNothing(referencedType) Then
                Me.BorderElement.Cursor = Cursors.Arrow
                Me.tbDetails.Cursor = Cursors.Arrow

            End If
            actualizeTextSize()
        Catch ex As Exception
            LogManager.logError(ex, "failed to initialize Notification Widget", True, True)
        End Try
    End Sub

    ''' <summary>
    ''' Drops the objects and hides the tile; in this class only adaptVisibility or the blink timer
    ''' make it visible again.
    ''' </summary>
    Private Sub btnHide_Click(sender As Object, e As EventArgs)
        cleanUp()
        Me.Visibility = Visibility.Collapsed
    End Sub


    Private Sub openObjectLink()
        Try
            ' Integer and Long types carry plain values rather than a linkable record type, so
            ' they get the same no-link message as a missing type.
            If IsNothing(referencedType) OrElse referencedType Is GetType(Integer) OrElse referencedType Is GetType(Long) Then
                LogManager.logInfoMessageBox("Es ist keine Verlinkung vorhanden.", "Link öffnen nicht möglich.", True, True)
                Exit Sub
            End If

            Dim tabPageEntry As String = referencedType.Name

            ' Production opens its tab directly without a filter and returns here. Plate maps to
            ' the plate list resource, and every other type uses its class name as the tab entry.
            If Equals(GetType(UCTabProduction), referencedType) Then
                tabPageEntry = ACLs.ACLResource.TagResource.Production.ToString
                GlobalWindow.CreateTabContent(tabPageEntry, Nothing)
                Exit Sub
            ElseIf Equals(GetType(Plate), referencedType) Then
                tabPageEntry = ACLs.ACLResource.TagResource.PlateList.ToString
            End If
            'if internal or remote access, determine type and open tab page if possible    
            If Not IsNothing(referencedType) AndAlso referencedIDs.Count > 0 Then
                Dim btnLink As New System.Windows.Controls.Button
                btnLink.Tag = ListToTabPageFilterConverter.convertToTabPageFilter(referencedIDs, referencedType, "TabPage=" & tabPageEntry)
                GlobalWindow.OpenRelatedTabPage(btnLink, Nothing)
            ElseIf Not IsNothing(referencedType) AndAlso referencedObjects.Count = 0 Then
                GlobalWindow.CreateTabContent(tabPageEntry, Nothing)

            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed to open widget " & Me.Name & " link.", True, True)
        End Try

    End Sub

    ''' <summary>
    ''' Handles both double-click and left-button-up, but only a ClickCount of 1 opens the link, so
    ''' a double click opens one page rather than two. Marking the event handled stops it bubbling
    ''' to parent elements.
    ''' </summary>
    Private Sub UCNotificiationWidget_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseDoubleClick, Me.MouseLeftButtonUp
        If e.ClickCount = 1 Then openObjectLink()
        e.Handled = True
    End Sub


    Private Sub actualizeTextSize()
        ' Texts of up to five characters, such as "1000+", get font size 35, centering and the
        ' border colour as foreground, unless that brush is missing or White. Longer texts drop to
        ' size 12.
        If tbDetails.Text.Length <= 5 Then
            tbDetails.FontSize = 35
            Me.tbDetails.TextAlignment = TextAlignment.Center
            If Not IsNothing(BorderElement.BorderBrush) AndAlso Not Equals(BorderElement.BorderBrush, Brushes.White) Then
                tbDetails.Foreground = BorderElement.BorderBrush
            End If
        Else
            tbDetails.FontSize = 12
        End If


    End Sub

#Region "Dependency Properties used in xaml"

    ''' <summary>
    ''' Two-way by default, so a binding on Headline writes back; the callback copies each new value
    ''' into tbHeadline.
    ''' </summary>
    Public Shared ReadOnly HeadlineProperty As DependencyProperty = DependencyProperty.Register(
    "Headline", GetType(String), GetType(UCNotificiationWidget),
    New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf onHeadlinePropertyChanged))

    Public Property Headline() As String
        Get
            Return CType(GetValue(HeadlineProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(HeadlineProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Eigenschaftswert ändern
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Sub onHeadlinePropertyChanged(ByVal d As System.Windows.DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
        Dim tempObj As UCNotificiationWidget = TryCast(d, UCNotificiationWidget)

        If Not IsNothing(tempObj) Then
            tempObj.tbHeadline.Text = tempObj.Headline
        End If
    End Sub

    ''' <summary>
    ''' The brush colours the border and, through actualizeTextSize, the short detail text as well.
    ''' </summary>
    Public Shared ReadOnly HeadlineBrushProperty As DependencyProperty = DependencyProperty.Register(
    "HeadlineBrush", GetType(System.Windows.Media.Brush), GetType(UCNotificiationWidget),
    New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf onHeadlineBrushPropertyChanged))

    Public Property HeadlineBrush() As System.Windows.Media.Brush
        Get
            Return CType(GetValue(HeadlineBrushProperty), Media.Brush)
        End Get
        Set(ByVal value As System.Windows.Media.Brush)
            SetValue(HeadlineBrushProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Eigenschaftswert ändern
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Sub onHeadlineBrushPropertyChanged(ByVal d As System.Windows.DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
        Dim tempObj As UCNotificiationWidget = TryCast(d, UCNotificiationWidget)

        If Not IsNothing(tempObj) Then
            tempObj.BorderElement.BorderBrush = tempObj.HeadlineBrush
        End If
    End Sub


#End Region


End Class
