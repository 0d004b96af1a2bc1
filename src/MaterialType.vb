Imports System.ComponentModel

''' <summary>
''' A material of articles (table MaterialType) with its price and density.
''' </summary>
<Serializable()>
Public Class MaterialType
    Inherits BaseClassData

    ''' <summary>
    ''' Nothing until the record is saved; ID returns this field, and code elsewhere that checks
    ''' ID.HasValue treats such a record as new.
    ''' </summary>
    Private _materialTypeID As Integer?
    Private _name As String = String.Empty
    Private _price As Decimal
    Private _density As Decimal
    Private _archived As Boolean

    ''' <summary>
    ''' Must return a constant: the table name is also read from an instance made without running
    ''' any constructor, where no field is set. It also gives the key column "MaterialTypeID" that
    ''' rows in dsData are looked up by.
    ''' </summary>
    Public Overrides ReadOnly Property tableName As String
        Get
            Return "MaterialType"
        End Get
    End Property

    Public Overrides ReadOnly Property ID As Integer?
        Get
            Return _materialTypeID
        End Get
    End Property

    ''' <summary>
    ''' With True the instance is prepared as a new, unsaved record through CreateNewGUIObject; a
    ''' failure is shown and logged, leaving a half-prepared object.
    ''' </summary>
    Public Sub New(createNewGuiObject As Boolean)
        If createNewGuiObject Then
            Try
                Me.CreateNewGUIObject(True)
            Catch ex As Exception
                LogManager.logError(ex, "Error creating new GUI object. ", True, True)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Leaves every field at its declared default: no ID, an empty name, zero price and density,
    ''' not archived.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(materialTypeRow As DataRow)
        MyBase.New(materialTypeRow)
        ' Each column is read by name and a DBNull becomes the field's default. A missing column
        ' or a failed conversion throws, which is logged and shown, and the fields after it keep
        ' their defaults.
        Try
            With materialTypeRow
                _materialTypeID = If(IsDBNull(.Item("MaterialTypeID")), Nothing, .Item("MaterialTypeID"))
                _name = If(IsDBNull(.Item("Name")), String.Empty, CStr(.Item("Name")))
                _price = If(IsDBNull(.Item("Price")), 0D, CDec(.Item("Price")))
                _density = If(IsDBNull(.Item("Density")), 0D, CDec(.Item("Density")))
                _archived = If(IsDBNull(.Item("Archived")), False, CBool(.Item("Archived")))
            End With
        Catch ex As Exception
            LogManager.logError(ex, "Error creating materialTypeObject. ", True, True)
        End Try
    End Sub

    Public Overrides Function Save() As Integer?
        ' Save(Me) is an overload outside this class; this override only hands the record to it.
        Return Save(Me)
    End Function

    Public Overrides Function saveMyObject(Optional useCurrentConn As Boolean = False) As Integer?
        ' The record is written through the database of its own RootNameSpace, so records of
        ' different namespaces go to their own connections.
        Dim myDB As BaseDB = DBs.DataBaseManager.DataBase(RootNameSpace)
        Return myDB.writeThatObject(Me, useCurrentConn)
    End Function

    Public Overrides Sub CreateNewGUIObject(Optional resetAll As Boolean = True)
        ' The record is marked modified and its ID cleared, so the next save writes it as a new
        ' row. Going through the materialTypeID property also raises its change notifications when
        ' an ID was set before.
        _isModified = True
        materialTypeID = Nothing
        createTime = Date.Now
        modifyTime = Date.Now
    End Sub

    Public Overrides ReadOnly Property [Error] As String
        Get
            Dim tmp As String = ""
            ' Raising PropertyChanged for name lets a control bound to name refresh its validation
            ' display whenever the error text is read.
            If String.IsNullOrEmpty(_name) Then
                OnPropertyChanged(Me, New PropertyChangedEventArgs("name"))
                tmp &= "Die Bezeichnung darf nicht leer sein." & Environment.NewLine
            End If
            Return tmp
        End Get
    End Property

    Public Property materialTypeID As Integer?
        Get
            Return _materialTypeID
        End Get
        Set(value As Integer?)
            ' The setters raise notifications only for a real change. Decimal comparison is by
            ' value, so setting price from 1.0 to 1.00 raises no event.
            If Not Object.Equals(_materialTypeID, value) Then
                _materialTypeID = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("materialTypeID"))
                ' Listeners of translatedDocumentName are told as well, since the ID changed.
                OnPropertyChanged(Me, New PropertyChangedEventArgs("translatedDocumentName"))
            End If
        End Set
    End Property

    Public Property name As String
        Get
            Return _name
        End Get
        Set(value As String)
            If Not Object.Equals(_name, value) Then
                _name = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("name"))
            End If
        End Set
    End Property

    Public Property price As Decimal
        Get
            Return _price
        End Get
        Set(value As Decimal)
            If Not Object.Equals(_price, value) Then
                _price = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("price"))
            End If
        End Set
    End Property

    Public Property density As Decimal
        Get
            Return _density
        End Get
        Set(value As Decimal)
            If Not Object.Equals(_density, value) Then
                _density = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("density"))
            End If
        End Set
    End Property

    Public Property archived As Boolean
        Get
            Return _archived
        End Get
        Set(value As Boolean)
            If Not Object.Equals(_archived, value) Then
                _archived = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("archived"))
            End If
        End Set
    End Property
End Class
