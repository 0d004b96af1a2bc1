Imports GalveTo.Configs

Namespace ACLs
Partial Public Class AssignmentType

    ''' <summary>
    ''' Values below are stored as integers; Unknown = 0 is also what a default, unset variable of
    ''' this enum holds.
    ''' </summary>
    Public Enum AssignmentTypes As Integer
        Unknown = 0
        AssignedToGroup = 1
        GroupAssignedToTicket = 2
    End Enum

    Private _assignmentTypeID As Integer?
    Private _name As String
    Private _description As String
    Private _referencedTable As String
    ''' <summary>
    ''' Read from GalveToConfig.RootNameSpace when each instance is constructed, not on every later
    ''' use.
    ''' </summary>
    Private _RNS As String = GalveToConfig.RootNameSpace

End Class
End Namespace
