Namespace DBs
    ''' <summary>
    ''' What DataBaseManager asks of every database class it holds in its dictionary
    ''' (see getTable, getRowByID and getRowsByFilter).
    ''' </summary>
    Public Interface IDataBase
        ReadOnly Property RootNameSpace As String
        Function getTable(tableName As String, Optional filter As String = "", Optional offset As Integer = 0, Optional fetchNext As Integer = 0) As Object
    End Interface
End Namespace
