Imports System.ComponentModel

''' <summary>
''' A tracking number of an article (table ArticleTrackingNumber). It is never deleted: Delete
''' cancels (cancellates) it instead.
''' </summary>
<Serializable()>
Public Class ArticleTrackingNumber
    Inherits BaseClassData

    Private _articleTrackingNumberID As Integer?
    Private _articleID As Integer?
    Private _article As Article
    ''' <summary>
    ''' Starts as "" rather than Nothing, so a fresh object fails the Error check until a number is
    ''' entered.
    ''' </summary>
    Private _trackingNumber As String = String.Empty
    Private _cancellated As Boolean

    Public Overrides ReadOnly Property tableName As String
        Get
            Return "ArticleTrackingNumber"
        End Get
    End Property

    ''' <summary>
    ''' Nothing means unsaved: the BaseDB writer then builds an INSERT, and with a value an UPDATE
    ''' keyed on ArticleTrackingNumberID.
    ''' </summary>
    Public Overrides ReadOnly Property ID As Integer?
        Get
            Return _articleTrackingNumberID
        End Get
    End Property

    Public Sub New(createNewGuiObject As Boolean)
        If createNewGuiObject Then
            ' A failure here is only logged, so the constructor still returns an object, possibly
            ' without its new-object state.
            Try
                Me.CreateNewGUIObject(True)
            Catch ex As Exception
                LogManager.logError(ex, "Error creating new GUI object. ", True, True)
            End Try
        End If
    End Sub

    Public Sub New()

    End Sub

    Public Sub New(articleTrackingNumberRow As DataRow)
        MyBase.New(articleTrackingNumberRow)
        Try
            With articleTrackingNumberRow
                ' Each DBNull column gets a default: Nothing for the IDs, "" for the number, False
                ' for Cancellated. If a column is missing, the fields read before it keep their
                ' values and the later ones keep their defaults.
                _articleTrackingNumberID = If(IsDBNull(.Item("ArticleTrackingNumberID")), Nothing, .Item("ArticleTrackingNumberID"))
                _articleID = If(IsDBNull(.Item("ArticleID")), Nothing, .Item("ArticleID"))
                _trackingNumber = If(IsDBNull(.Item("TrackingNumber")), String.Empty, CStr(.Item("TrackingNumber")))
                _cancellated = If(IsDBNull(.Item("Cancellated")), False, CBool(.Item("Cancellated")))
            End With
        Catch ex As Exception
            LogManager.logError(ex, "Error creating articleTrackingNumberObject. ", True, True)
        End Try
    End Sub

    Public Overrides Function Save() As Integer?
        Return Save(Me)
    End Function

    Public Overrides Function saveMyObject(Optional useCurrentConn As Boolean = False) As Integer?
        Dim myDB As BaseDB = DBs.DataBaseManager.DataBase(RootNameSpace)
        ' Returns the new ID after an insert, the existing ID after an update, or Nothing if the
        ' write failed. With useCurrentConn True it joins the transaction WriteObjects holds open,
        ' if there is one.
        Return myDB.writeThatObject(Me, useCurrentConn)
    End Function

    Public Overrides Sub CreateNewGUIObject(Optional resetAll As Boolean = True)
        _isModified = True
        ' Going through the property raises its change notices; the cleared ID makes the next save
        ' an insert.
        articleTrackingNumberID = Nothing
        createTime = Date.Now
        modifyTime = Date.Now
    End Sub

    Public Overrides ReadOnly Property [Error] As String
        Get
            Dim tmp As String = ""
            ' Covers both Nothing and "". While the number is empty, every read of Error raises a
            ' change notice for trackingNumber.
            If String.IsNullOrEmpty(_trackingNumber) Then
                OnPropertyChanged(Me, New PropertyChangedEventArgs("trackingNumber"))
                tmp &= "Die Nummer darf nicht leer sein." & Environment.NewLine
            End If
            Return tmp
        End Get
    End Property

    Public Overrides ReadOnly Property isDeletedState As Boolean
        Get
            ' Cancellation is the deleted state, since a number is never removed from the table.
            Return _cancellated
        End Get
    End Property

    Public Overrides ReadOnly Property canCancellate As Boolean
        Get
            Return Not _cancellated
        End Get
    End Property

    ''' <summary>
    ''' Marks the number cancelled; with saveImmediately True it is saved at once, otherwise with
    ''' the next Save.
    ''' </summary>
    Public Sub cancellate(saveImmediately As Boolean)
        ' Set through the property so all three notices fire. If the number is already cancelled,
        ' nothing changes, but saveImmediately True still saves.
        cancellated = True
        If saveImmediately Then Save()
    End Sub

    Public Property articleTrackingNumberID As Integer?
        Get
            Return _articleTrackingNumberID
        End Get
        Set(value As Integer?)
            ' Object.Equals on Integer? treats Nothing and Nothing as equal, so assigning the same
            ' value raises no notices.
            If Not Object.Equals(_articleTrackingNumberID, value) Then
                _articleTrackingNumberID = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("articleTrackingNumberID"))
                OnPropertyChanged(Me, New PropertyChangedEventArgs("translatedDocumentName"))
            End If
        End Set
    End Property

    Public Property articleID As Integer?
        Get
            Return _articleID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_articleID, value) Then
                _articleID = value
                ' A cached article of another ID is dropped, so the next read loads the new one.
                If Not IsNothing(_article) AndAlso Not Object.Equals(_article.ID, value) Then _article = Nothing
                OnPropertyChanged(Me, New PropertyChangedEventArgs("articleID"))
                OnPropertyChanged(Me, New PropertyChangedEventArgs("article"))
            End If
        End Set
    End Property

    Public Property article As Article
        Get
            ' With _articleID Nothing the comparison yields Nothing, which If treats as False, so
            ' nothing loads. For example, articleID 5 loads article 5 on the first read and then
            ' reuses it. A lookup that returns Nothing is retried on every read.
            If IsNothing(_article) AndAlso _articleID > 0 Then
                _article = DirectCast(ObjectCreationManager.getObjectByID(_articleID, GetType(Article), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted), Article)
            End If
            Return _article
        End Get
        Set(value As Article)
            If Not Object.ReferenceEquals(_article, value) Then
                _article = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("article"))
            End If
            ' Runs even when the reference is unchanged. For an unsaved article, ID Nothing makes
            ' articleID Nothing, and the articleID setter keeps it cached because both IDs are
            ' Nothing.
            articleID = If(IsNothing(value), Nothing, value.ID)
        End Set
    End Property

    Public Property trackingNumber As String
        Get
            Return _trackingNumber
        End Get
        Set(value As String)
            If Not Object.Equals(_trackingNumber, value) Then
                _trackingNumber = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("trackingNumber"))
            End If
        End Set
    End Property

    Public Property cancellated As Boolean
        Get
            Return _cancellated
        End Get
        Set(value As Boolean)
            If Not Object.Equals(_cancellated, value) Then
                _cancellated = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("cancellated"))
                ' isDeletedState and canCancellate are derived from this flag, so their notices
                ' must fire with it.
                OnPropertyChanged(Me, New PropertyChangedEventArgs("isDeletedState"))
                OnPropertyChanged(Me, New PropertyChangedEventArgs("canCancellate"))
            End If
        End Set
    End Property
End Class
