' Article models one stock article row. It is filled from a DataRow or created blank for the GUI,
' and each column is a property that raises a change notification only when its value really
' changes. It saves itself through the database object chosen by RootNameSpace. The material type
' object is loaded lazily from materialTypeID. The count of current plates is queried once and
' cached, so amountUnderMinimumAmount can compare it with minimumAmount. Reading Error builds the
' validation text and also raises a notification while the description is empty.
Imports System.ComponentModel

<Serializable()>
Public Class Article
    Inherits BaseClassData

    Private _articleID As Integer?
    Private _description As String
    Private _description2 As String
    Private _articleNo As String
    Private _specificWeight As Decimal?
    Private _price As Decimal?
    Private _density As Decimal?
    Private _materialTypeID As Integer?
    Private _minimumAmount As Integer?
    Private _materialType As MaterialType
    Private _archived As Boolean

    Public Overrides ReadOnly Property tableName As String
        Get
            Return GalveTo.DBs.GalveToDB.TAB.Article
        End Get
    End Property

    Public Overrides ReadOnly Property ID As Integer?
        Get
            Return _articleID
        End Get
    End Property

    ''' <summary>
    ''' Passing True prepares a new object through CreateNewGUIObject; an exception there is logged
    ''' rather than thrown, so the caller still gets an object.
    ''' </summary>
    Sub New(createNewGuiObject As Boolean)
        If createNewGuiObject Then
            Try
                Me.CreateNewGUIObject()
            Catch ex As Exception
                LogManager.logError(ex, "Error creating new GUI object. ", True, True)
            End Try
        End If
    End Sub

    Sub New()

    End Sub

    Sub New(articleRow As DataRow)
        MyBase.New(articleRow)
        ' Columns are read in order inside one Try, so a missing column or failed cast logs the
        ' error and leaves every later field at its default; for example, a missing Density column
        ' leaves _density, _materialTypeID, _minimumAmount and _archived unset.
        Try
            With articleRow
                ' A database null becomes an empty nullable value for numeric columns and an empty
                ' string for text columns.
                _articleID = If(IsDBNull(.Item("ArticleID")), Nothing, .Item("ArticleID"))
                _description = If(IsDBNull(.Item("Description")), String.Empty, CStr(.Item("Description")))
                _description2 = If(IsDBNull(.Item("Description2")), String.Empty, CStr(.Item("Description2")))
                _articleNo = If(IsDBNull(.Item("ArticleNo")), String.Empty, CStr(.Item("ArticleNo")))
                _specificWeight = If(IsDBNull(.Item("SpecificWeight")), Nothing, .Item("SpecificWeight"))
                _price = If(IsDBNull(.Item("Price")), Nothing, .Item("Price"))
                _density = If(IsDBNull(.Item("Density")), Nothing, .Item("Density"))
                _materialTypeID = If(IsDBNull(.Item("MaterialTypeID")), Nothing, .Item("MaterialTypeID"))
                _minimumAmount = If(IsDBNull(.Item("MinimumAmount")), Nothing, .Item("MinimumAmount"))
                ' Nothing converted to Boolean is False, so a null archived column yields an
                ' article that is not archived.
                _archived = If(IsDBNull(.Item("archived")), Nothing, CBool(.Item("archived")))
            End With
        Catch ex As Exception
            LogManager.logError(ex, "Error creating articleObject. ", True, True)
        End Try
    End Sub

    ''' <summary>
    ''' Maps property names to the labels used for filtering; materialTypeID and minimumAmount are
    ''' not offered as filters.
    ''' </summary>
    Public Overrides Property filterColumns As New Dictionary(Of String, String) From {{"description", "Artikel-Bezeichnung"}, {"description2", "Werkstoffnr."}, {"articleNo", "ArtikelNr"}, {"specificWeight", "Spezifisches Gewicht"}, {"price", "Artikel Preis"}, {"density", "Artikeldichte"}, {"archived", "Archiviert"}}

    Public Overrides Function Save() As Integer?
        ' Passes itself as BaseClassData, so the base Save overload handles the save instead of
        ' this override.
        Return Save(CType(Me, BaseClassData))
    End Function

    Public Overrides Function saveMyObject(Optional useCurrentConn As Boolean = False) As Integer?
        ' The database object is looked up by RootNameSpace, and the result of writeThatObject is
        ' returned unchanged.
        Dim db As BaseDB = GalveTo.DBs.DataBaseManager.DataBase(RootNameSpace)
        Return db.writeThatObject(Me, useCurrentConn)
    End Function

    Public Overrides Sub CreateNewGUIObject(Optional resetAll As Boolean = True)
        ' New objects are marked modified and lose their ID through the property, so listeners are
        ' notified; both timestamps get the current local time.
        _isModified = True
        articleID = Nothing

        createTime = Date.Now
        modifyTime = Date.Now

    End Sub

    Public Overrides ReadOnly Property [Error] As String
        Get
            Dim tmp As String = ""
            ' Each read with an empty description also raises a change notification for
            ' description; an empty result string means the article passed validation.
            If String.IsNullOrEmpty(_description) Then
                OnPropertyChanged(Me, New PropertyChangedEventArgs("description"))
                tmp = tmp & "Die Bezeichnung darf nicht leer sein." & Environment.NewLine
            End If
            Return tmp
        End Get
    End Property

    Public Property articleID As Integer?
        Get
            Return _articleID
        End Get
        Set(value As Integer?)
            ' Each setter compares with Equals first, so assigning the current value raises no
            ' notification.
            If Not Equals(_articleID, value) Then
                _articleID = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("articleID"))
                ' A changed ID is also announced as a change of translatedDocumentName, so views
                ' that show the name re-read it.
                OnPropertyChanged(Me, New PropertyChangedEventArgs("translatedDocumentName"))
            End If
        End Set
    End Property

    Public Property description As String
        Get
            Return _description
        End Get
        Set(value As String)
            If Not Equals(_description, value) Then
                _description = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("description"))
            End If
        End Set
    End Property

    Public Property description2 As String
        Get
            Return _description2
        End Get
        Set(value As String)
            If Not Equals(_description2, value) Then
                _description2 = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("description2"))
            End If
        End Set
    End Property

    Public Property articleNo As String
        Get
            Return _articleNo
        End Get
        Set(value As String)
            If Not Equals(_articleNo, value) Then
                _articleNo = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("articleNo"))
                ' translatedDocumentName ends with articleNo, so it is announced as changed as
                ' well.
                OnPropertyChanged(Me, New PropertyChangedEventArgs("translatedDocumentName"))
            End If
        End Set
    End Property

    Public Property specificWeight As Decimal?
        Get
            Return _specificWeight
        End Get
        Set(value As Decimal?)
            If Not Equals(_specificWeight, value) Then
                _specificWeight = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("specificWeight"))
            End If
        End Set
    End Property

    Public Property price As Decimal?
        Get
            Return _price
        End Get
        Set(value As Decimal?)
            If Not Equals(_price, value) Then
                _price = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("price"))
            End If
        End Set
    End Property

    Public Property density As Decimal?
        Get
            Return _density
        End Get
        Set(value As Decimal?)
            If Not Equals(_density, value) Then
                _density = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("density"))
            End If
        End Set
    End Property

    Public Property materialTypeID As Integer?
        Get
            Return _materialTypeID
        End Get
        Set(value As Integer?)
            If Not Equals(_materialTypeID, value) Then
                _materialTypeID = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("materialTypeID"))
            End If
        End Set
    End Property

    Public Property minimumAmount As Integer?
        Get
            Return _minimumAmount
        End Get
        Set(value As Integer?)
            If Not Equals(_minimumAmount, value) Then
                _minimumAmount = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("minimumAmount"))
            End If
        End Set
    End Property

    Public Property materialType As MaterialType
        Get
            ' The type is reloaded when none is cached, the cached one has no ID, or its
            ' materialTypeID differs from _materialTypeID, and only when _materialTypeID is above
            ' 0. For example, a stored ID of 5 with a cached type of ID 3 loads type 5, while a
            ' null or zero ID returns whatever is cached.
            If (IsNothing(_materialType) OrElse _materialType.ID Is Nothing OrElse _materialType.materialTypeID <> _materialTypeID) AndAlso _materialTypeID > 0 Then
                _materialType = ObjectCreationManager.getObjectByID(_materialTypeID, GetType(MaterialType), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted)
            End If
            Return _materialType
        End Get
        Set(value As MaterialType)
            If Not Equals(_materialType, value) Then
                ' Assigning Nothing is refused: the error is logged and the old type stays, but
                ' the change notification below is still raised.
                If IsNothing(value) Then
                    LogManager.logError(Nothing, "Kein Wert für Materialart angegeben.", True, True)
                Else
                    _materialType = value
                    ' The ID is copied into the field directly, so no materialTypeID notification
                    ' is raised.
                    If Not IsNothing(_materialType) Then _materialTypeID = _materialType.ID
                End If
                OnPropertyChanged(Me, New PropertyChangedEventArgs("materialType"))
            End If
        End Set
    End Property

    Public Property archived As Boolean
        Get
            Return _archived
        End Get
        Set(value As Boolean)
            If Not Equals(_archived, value) Then
                _archived = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("archived"))
            End If
        End Set
    End Property

    Public ReadOnly Property descriptionAndAPZ As String
        Get
            ' Joins the description and the article number; for example, "Sheet" and "A-100" give
            ' "Sheet - A-100".
            Return description & " - " & articleNo
        End Get
    End Property

    Public Overrides ReadOnly Property translatedDocumentName As String
        Get
            Return MyBase.translatedDocumentName & " - " & articleNo
        End Get
    End Property

	''' <summary>
	''' Cache for amountPlates; it stays empty until a query returns one non-negative count.
	''' </summary>
	Dim _amountPlate As Integer? = Nothing
	Public ReadOnly Property amountPlates As Integer
		Get
			If Not _amountPlate.HasValue Then
				' Counts this article's plates that are neither archived nor in transport.
				Dim sql As String = "SELECT COUNT(PlateID) FROM Plate WHERE ArticleID = " & articleID & " AND Archived = 0 AND Transport = 0"
				Dim rows As List(Of Integer) = ObjectCreationManager.ExecuteCommandAndReturnIDs(sql, RootNameSpace, IsolationLevel.ReadCommitted)
				' Only a single non-negative result is cached; otherwise 0 is returned and the
				' query runs again on the next read.
				If rows.Count = 1 AndAlso rows.First >= 0 Then
					_amountPlate = rows.First
				End If
			End If
			Return _amountPlate.GetValueOrDefault()
		End Get
	End Property

	Public ReadOnly Property amountUnderMinimumAmount As Boolean
		Get
			' True only for a positive minimum above the current count; for example, a minimum of
			' 10 with 7 plates gives True. A missing or zero minimum gives False. The first read
			' runs the plate query.
			If minimumAmount.HasValue AndAlso minimumAmount.Value > 0 Then
				Return amountPlates < minimumAmount.Value
			Else
				Return False
			End If
		End Get
	End Property

End Class
