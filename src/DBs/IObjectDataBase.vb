Namespace DBs
    ''' <summary>
    ''' A database that writes and deletes the records (BaseClassData) of its tables.
    ''' </summary>
    Public Interface IObjectDataBase
        Function translateTableName(tableName As String) As String
        ''' <summary>Inserts or updates the record; returns 1, or Nothing when the write failed.</summary>
        Function WriteObject(obj As BaseClassData, Optional useCurrentConn As Boolean = False, Optional updateLocalData As Boolean = True) As Integer?
        ''' <summary>Writes all records; with useTransaction all or nothing.</summary>
        Function WriteObjects(objList As List(Of BaseClassData), Optional useTransaction As Boolean = True) As Boolean
        Function DeleteObject(obj As BaseClassData, Optional useCurrentConn As Boolean = False) As Boolean
    End Interface
End Namespace
