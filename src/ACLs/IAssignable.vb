Namespace ACLs
''' <summary>
''' A record (a BaseClassData) users can be assigned to through UCAssignments.
''' </summary>
Public Interface IAssignable
    ReadOnly Property assignmentList As List(Of Assignment)
    Sub addAssignment(assignment As Assignment)
    Sub removeAssignment(assignment As Assignment)
End Interface
End Namespace
