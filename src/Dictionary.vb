Imports System.ComponentModel

''' <summary>
''' An entry of table Dictionary: one selectable value (dictionaryValue) of the extra-field column
''' named dictionaryName. Extra-field columns that reference Dictionary hold its ID. Not to be
''' confused with the generic System.Collections.Generic.Dictionary(Of TKey, TValue).
''' </summary>
<Serializable()>
Public Class Dictionary
    Inherits BaseClassData

    ''' <summary>
    ''' Stays Nothing until the record is saved, and ID returns it. While it is Nothing,
    ''' GenericCompareBaseClassData treats the record as equal only to itself.
    ''' </summary>
    Private _dictionaryID As Integer?
    ''' <summary>
    ''' Both text fields default to String.Empty, and the row constructor maps DBNull to
    ''' String.Empty. So Nothing reaches them only through the setters.
    ''' </summary>
    Private _dictionaryName As String = String.Empty
    Private _dictionaryValue As String = String.Empty

    ''' <summary>
    ''' Must match GalveToDB.TAB.Dictionary, the name under which this table is loaded and
    ''' translated.
    ''' </summary>
    Public Overrides ReadOnly Property tableName As String
        Get
            Return "Dictionary"
        End Get
    End Property

    Public Overrides ReadOnly Property ID As Integer?
        Get
            Return _dictionaryID
        End Get
    End Property

    ''' <summary>
    ''' If CreateNewGUIObject throws, the error is only logged and the object is still built.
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

    Public Sub New()

    End Sub

    ''' <summary>
    ''' DBNull becomes Nothing or String.Empty. Any exception, such as a missing column, is logged
    ''' and not rethrown. The fields not yet read then keep their defaults, so the object can come
    ''' back half filled.
    ''' </summary>
    Public Sub New(dictionaryRow As DataRow)
        MyBase.New(dictionaryRow)
        Try
            With dictionaryRow
                _dictionaryID = If(IsDBNull(.Item("DictionaryID")), Nothing, .Item("DictionaryID"))
                _dictionaryName = If(IsDBNull(.Item("DictionaryName")), String.Empty, CStr(.Item("DictionaryName")))
                _dictionaryValue = If(IsDBNull(.Item("DictionaryValue")), String.Empty, CStr(.Item("DictionaryValue")))
            End With
        Catch ex As Exception
            LogManager.logError(ex, "Error creating dictionaryObject. ", True, True)
        End Try
    End Sub

    ''' <summary>
    ''' Hands itself to the base Save overload, which takes the record to save.
    ''' </summary>
    Public Overrides Function Save() As Integer?
        Return Save(Me)
    End Function

    ''' <summary>
    ''' Looks up the database registered under this record's RootNameSpace and writes the record
    ''' through that database's writeThatObject.
    ''' </summary>
    Public Overrides Function saveMyObject(Optional useCurrentConn As Boolean = False) As Integer?
        Dim myDB As BaseDB = DBs.DataBaseManager.DataBase(RootNameSpace)
        Return myDB.writeThatObject(Me, useCurrentConn)
    End Function

    ''' <summary>
    ''' Marks the record modified and clears the ID through the property, which raises change
    ''' events. DataToStatusImageConverter checks isModified before ID, so a new record shows orange
    ''' rather than blue.
    ''' </summary>
    Public Overrides Sub CreateNewGUIObject(Optional resetAll As Boolean = True)
        _isModified = True
        dictionaryID = Nothing
        createTime = Date.Now
        modifyTime = Date.Now
    End Sub

    ''' <summary>
    ''' Empty text means valid. With both fields empty, it returns two messages, each ending in a
    ''' newline. It also raises PropertyChanged for each empty field so that bound controls show the
    ''' error again.
    ''' </summary>
    Public Overrides ReadOnly Property [Error] As String
        Get
            Dim tmp As String = ""
            If String.IsNullOrEmpty(_dictionaryName) Then
                OnPropertyChanged(Me, New PropertyChangedEventArgs("dictionaryName"))
                tmp &= "Der Spaltenname darf nicht leer sein." & Environment.NewLine
            End If
            If String.IsNullOrEmpty(_dictionaryValue) Then
                OnPropertyChanged(Me, New PropertyChangedEventArgs("dictionaryValue"))
                tmp &= "Der Wert darf nicht leer sein." & Environment.NewLine
            End If
            Return tmp
        End Get
    End Property

    ''' <summary>
    ''' PropertyChanged fires only on a real change. Object.Equals compares the boxed values, so
    ''' setting Nothing over Nothing, or 5 over 5, raises nothing.
    ''' </summary>
    Public Property dictionaryID As Integer?
        Get
            Return _dictionaryID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_dictionaryID, value) Then
                _dictionaryID = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("dictionaryID"))
                OnPropertyChanged(Me, New PropertyChangedEventArgs("translatedDocumentName"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The comparison is case-sensitive, so changing "abc" to "ABC" counts as a change and raises
    ''' PropertyChanged.
    ''' </summary>
    Public Property dictionaryName As String
        Get
            Return _dictionaryName
        End Get
        Set(value As String)
            If Not Object.Equals(_dictionaryName, value) Then
                _dictionaryName = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("dictionaryName"))
            End If
        End Set
    End Property

    Public Property dictionaryValue As String
        Get
            Return _dictionaryValue
        End Get
        Set(value As String)
            If Not Object.Equals(_dictionaryValue, value) Then
                _dictionaryValue = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("dictionaryValue"))
            End If
        End Set
    End Property
End Class
