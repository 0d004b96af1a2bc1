Imports System.ComponentModel

Namespace ACLs
    ''' <summary>
    ''' Base of the principals Users and UserGroup: a record with a name that ACL entries are
    ''' granted to. ACLList holds the principal's own entries.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class BaseClassEntity
        Inherits BaseClassData

        Protected _name As String
        Protected _ACLList As List(Of ACL)

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(row As DataRow)
            MyBase.New(row)
        End Sub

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

        ''' <summary>
        ''' Loaded on first read from the ACL entries of this root namespace whose referencedID is
        ''' this record's ID (user entries for a Users, group entries for a UserGroup). An unsaved
        ''' record starts with an empty list.
        ''' </summary>
        Public ReadOnly Property ACLList As List(Of ACL)
            Get
                If IsNothing(_ACLList) Then
                    If ID.HasValue AndAlso Not IsNothing(ACLManager.ACLs(RootNameSpace)) Then
                        Dim isUser As Boolean = TypeOf Me Is Users
                        _ACLList = ACLManager.ACLs(RootNameSpace).FindAll(Function(x) x.isUserACL = isUser AndAlso Object.Equals(x.referencedID, ID))
                    Else
                        _ACLList = New List(Of ACL)
                    End If
                End If
                Return _ACLList
            End Get
        End Property
    End Class
End Namespace
