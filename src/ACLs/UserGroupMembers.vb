Imports System.ComponentModel

Namespace ACLs
Partial Public Class UserGroup

    Private _userGroupID As Integer?
    Private _name As String
    Private _userToGroupAssignments As List(Of Assignment)

    Public Overrides Property name As String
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

End Class
End Namespace
