' A WPF user control, hosted in a popup window, for searching the business documents or document
' positions of one table, filtered by a column/value pair and a date field. The constructor
' decides which buttons and position-grid columns exist, depending on whether the table is the
' mandate table and whether only positions are listed. The time-span radio buttons turn their Tag
' into a cutoff date and rebuild both the normal and the summed list. The apply buttons hand the
' relevant grid to the double-click handler. Apply-and-close then marks the popup's result and
' closes it.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls

Public Class UCSearchBusinessDocument

    Private _parent As HelperClasses.PopupWindow
    Private _positionsOnly As Boolean = False
    Private _referencedObject As BaseClassData ' to know which object this list belongs to
    Private _resultObject As BaseClassData ' for communication with the calling object
    Private _filterMng As FilterManager
    Private _tableName As String = "" ' the table name which will be shown on the list
    Private _additionalFilter As Object = "" ' filter with a second condition
    Private _filterValue As String = "" ' i.e. the id of the customer
    Private _filterColumn As String = "" ' the column the filter value applies to
    Private _filterInfo As String = " - " ' i.e. name of customer/article/articleGroup
    Private _rootNameSpace As String = "" ' namespace where the actual table-object can be found
    Private _filterDateField As String = "documentDate"

    ''' <summary>
    ''' gets the namespace of the table we're working on
    ''' </summary>
    ''' <returns></returns>
    Private ReadOnly Property rootNameSpace As String
        Get
            Try
                ' The namespace is resolved once from an instance of the table's type. A failure
                ' is logged and leaves it empty, so the next call tries again.
                If String.IsNullOrEmpty(_rootNameSpace) Then
                    Dim tmpObjectType As Type = ObjectCreationManager.getTypeByTableName(_tableName)
                    If Not IsNothing(tmpObjectType) Then
                        ' If the resolved type does not derive from BaseClassData, the cast throws
                        ' and the Catch below logs it, leaving the namespace empty.
                        Dim tmpObject As BaseClassData = CType(Activator.CreateInstance(tmpObjectType), BaseClassData)
                        If Not IsNothing(tmpObject) Then
                            _rootNameSpace = tmpObject.RootNameSpace
                        End If
                    End If
                End If
            Catch ex As Exception
                LogManager.logError(ex, "Namespace der Tabelle " & _tableName & " konnte nicht ermittelt werden.")
            End Try

            Return _rootNameSpace
        End Get
    End Property

    ''' <summary>
    ''' Set to True only in btnApplyAndClose_Click, before the selection is handed to the
    ''' double-click handler, and never reset in this class.
    ''' </summary>
    Private willBeClosed As Boolean = False

    ''' <summary>
    ''' to communicate with the parent window which is used with es resultObject
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property resultObject() As BaseClassData
        Get
            Return _resultObject
        End Get
    End Property

    Public Sub New(ByVal tableName As String, referencedObject As BaseClassData, parent As Window, positionsOnly As Boolean, ByVal filterColumn As String, ByVal filterValue As String, Optional ByVal additionalFilter As String = "", Optional RNS As String = "", Optional filterDateField As String = "")

        ' This call is required by the designer.
        If Not ComponentModel.DesignerProperties.GetIsInDesignMode(Me) Then
            InitializeComponent()
        End If

        ' Case-insensitive match against the mandate table. Mandate lists keep the delivery,
        ' invoiced, booked and invoiceable amount columns and show the invoice-customer button.
        ' All other tables drop those columns. Both branches remove the mandate ID, minimum amount
        ' and stock columns.
        If tableName.ToUpper = DBs.GalveToDB.TAB.Mandate.ToUpper Then
            Me.btnInvoiceCustomer.Visibility = Visibility.Visible

            If positionsOnly = True Then
                Me.btnSum.Visibility = Visibility.Visible
            End If

            dgPosList.Columns.Remove(Me.dgPosMandateID)
            dgPosList.Columns.Remove(Me.dgPosColarticleMinAmount)
            dgPosList.Columns.Remove(Me.dgPosColarticleStock)

        Else
            dgPosList.Columns.Remove(Me.dgPosMandateID)
            dgPosList.Columns.Remove(Me.dgPosColTxtDeliveryDate)
            dgPosList.Columns.Remove(Me.dgPosColTxtInvoicedAmount)
            dgPosList.Columns.Remove(Me.dgPosColTxtBookedAmount)
            dgPosList.Columns.Remove(Me.dgPosColarticleMinAmount)
            dgPosList.Columns.Remove(Me.dgPosColarticleStock)
            dgPosList.Columns.Remove(Me.dgPosColTxtInvoiceableAmount)

        End If

        Me.chkNoClosedOrMandatedOffers.Visibility = Windows.Visibility.Collapsed
        Me._positionsOnly = positionsOnly
        If Not positionsOnly Then
            Me.btnSelectAll.Visibility = Windows.Visibility.Collapsed
        End If

        ' The window goes through CObj before CType, so a window that is not a PopupWindow fails
        ' here with an InvalidCastException, while Nothing stays Nothing.
        _parent = CType(CObj(parent), HelperClasses.PopupWindow)
        _referencedObject = referencedObject
        _tableName = tableName
        _filterValue = filterValue
        _filterColumn = filterColumn
        _additionalFilter = additionalFilter

        ' A supplied namespace pre-fills the cache, so rootNameSpace skips the lookup by table
        ' name.
        If Not String.IsNullOrEmpty(RNS) Then
            _rootNameSpace = RNS
        End If

        If Not String.IsNullOrEmpty(filterDateField) Then
            _filterDateField = filterDateField
        End If

        Me.btnLast6Months.IsChecked = True

    End Sub

    Public Sub createList(filterTime As Date, filterMedicalSupply As Boolean?)

    End Sub

    Private Sub DataGrid_Doubleclick(sender As Object, e As RoutedEventArgs)

    End Sub

    Private Sub btnApply_Click(sender As Object, e As RoutedEventArgs) Handles btnApply.Click
        ' In positions mode the Sum toggle picks the accumulated grid or the plain position grid;
        ' otherwise the document grid is used.
        If _positionsOnly Then
            If Me.btnSum.IsChecked = True Then
                DataGrid_Doubleclick(dgPosAccumulated, e)
            Else
                DataGrid_Doubleclick(dgPosList, e)
            End If
        Else
            DataGrid_Doubleclick(dgList, e)
        End If
    End Sub

    Private Sub btnSelectAll_Click(sender As Object, e As RoutedEventArgs) Handles btnSelectAll.Click
        If _positionsOnly Then
            dgPosList.SelectAll()
        End If
    End Sub

    Private Sub btnApplyAndClose_Click(sender As Object, e As RoutedEventArgs) Handles btnApplyAndClose.Click

        willBeClosed = True

        ' Unlike btnApply, this ignores the Sum toggle and always uses dgPosList in positions
        ' mode.
        If _positionsOnly Then
            DataGrid_Doubleclick(dgPosList, e)
        Else
            DataGrid_Doubleclick(dgList, e)
        End If

        ' The result is flagged only when both a result object and a parent exist. DialogResult is
        ' set only for a modal popup, because WPF throws when DialogResult is set on a window not
        ' shown as a dialog.
        If Not IsNothing(_resultObject) And Not IsNothing(_parent) Then
            If HelperClasses.PopupWindow.IsModal(CType(_parent, HelperClasses.PopupWindow)) Then
                CType(_parent, HelperClasses.PopupWindow).DialogResult = True
            End If
            CType(_parent, HelperClasses.PopupWindow).useResult = True
        End If

        ' The popup closes even when no result was produced, so the caller must check useResult or
        ' DialogResult.
        If Not IsNothing(_parent) Then
            CType(_parent, HelperClasses.PopupWindow).Close()
        End If

    End Sub

    Private Sub btnInvoiceCustomerChecked(sender As Object, e As RoutedEventArgs)

        ' Toggling invoice-customer makes the parent reload, signalled through reloadWindow, and
        ' then closes this popup.
        If Not IsNothing(_parent) Then
            CType(_parent, HelperClasses.PopupWindow).reloadWindow = True
            CType(_parent, HelperClasses.PopupWindow).Close()
        End If

    End Sub

    Private Sub btnSumChecked(sender As Object, e As RoutedEventArgs)

        ' The document grid is always hidden here, and the Sum toggle swaps between the position
        ' grid and the accumulated grid.
        grdDgList.Visibility = Visibility.Collapsed
        grdDgPosList.Visibility = If(Me.btnSum.IsChecked = True, Visibility.Collapsed, Visibility.Visible)
        grdDgPosAccumulated.Visibility = If(Me.btnSum.IsChecked = True, Visibility.Visible, Visibility.Collapsed)

        createSummedUpList()

    End Sub

    ' creates summed up list
    Private Sub createSummedUpList()

    End Sub

    Private Sub buttonFilterChanged(sender As Object, e As RoutedEventArgs)
        ' search for the right button
        Dim filterDate As Date
        Dim n As Integer = 0
        For Each c In spFilters.Children
            ' The inner If guards the cast, and AndAlso short-circuits, so the later CType calls
            ' run only for RadioButtons. n stays 0 when no checked TimeSpan button has an integer
            ' Tag.
            If If(TypeOf c Is RadioButton, CType(c, RadioButton).IsChecked, False) AndAlso CType(c, RadioButton).GroupName = "TimeSpan" AndAlso Integer.TryParse(c.Tag, n) Then
                Exit For
            End If
        Next
        ' set the date according to the time to subtract (number of month)
        If n < -1000 Or n > 1000 Then
            filterDate = New Date(1900, 1, 1)
        Else
            filterDate = Date.Now.AddMonths(n)
        End If

        ' (Re) Initializing the datagrid
        createList(filterDate, False)
        createSummedUpList()

    End Sub

    Private Sub UCSearchBusinessDocument_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Not IsNothing(lblFilteredInfo) Then
            ' Shows _filterInfo, which defaults to " - ".
            lblFilteredInfo.Content = _filterInfo
        End If
    End Sub

    Private Sub DataGridCell_Selected(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Only editable cells are considered. Cells headed "Abzurechnen" or "Aufteilung
        ' prozentual" enter edit mode on a single click. Other editable cells leave through Exit
        ' Sub, so their event is not marked handled. Read-only cells and non-cell sources fall
        ' through and are marked handled.
        If TypeOf (e.OriginalSource) Is DataGridCell AndAlso Not CType(e.OriginalSource, DataGridCell).Column.IsReadOnly Then
            ' start editing on a single click on the checkbox
            Dim header As String = CType(CType(e.OriginalSource, DataGridCell).Column.Header, String)
            If header = "Abzurechnen" Or header = "Aufteilung prozentual" Then
                Dim grid As DataGrid = CType(sender, DataGrid)
                grid.BeginEdit(e)
            Else
                Exit Sub
            End If
        End If

        ' Stop bubbling this event further up the tree
        e.Handled = True
    End Sub

End Class
