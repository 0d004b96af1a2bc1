' Supporting types and helpers for the database manager: per-database state flags, the queryStruct
' description of a query, schema and database-type enums, and the delegates for connection and
' progress events. The shared helpers work on the per-namespace entry in DBDictionary.
' GetExtraFields finds a table's "_Extra" companion in a TableList table. It gathers the
' companion's foreign keys to Dictionary through TestForDictionaryReferences, and loads its rows
' or schema with DBtoDataSet. GetExtraFieldCommands then turns such a table into INSERT, UPDATE
' and DELETE text templates with numbered placeholders.
Imports GalveTo.DataManager
Imports GalveTo.LogManager
Imports GalveTo.CodeToText
Imports GalveTo.DBs
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.IO.Ports
Imports System.Runtime.InteropServices.ComTypes
Imports System.Security.AccessControl
Imports System.Security.Cryptography
Imports System.Text
Imports System.Timers
Imports System.Windows.Forms.LinkLabel
Imports System.Xml.Serialization


Namespace DBs
Partial Public Class DataBaseManager
    Public Class DBStates
        Public isDBInitialised As Boolean
        Public isInitInProgress As Boolean
        Public isLicenseFree As Boolean
        Public lastLicenseCheck As DateTime
    End Class
    ''' <summary>
    ''' Describes one query to run against the database. The schema is kept behind a property so
    ''' that a struct that never had it set still reports a usable schema.
    ''' </summary>
    Public Structure queryStruct
        Public query As String
        Public tableName As String
        Public dataSetTableName As String
        Public loadDuringStartup As Boolean
        Public dataBaseType As DataBaseType?
        Public RelationObject As Object
        Public loadTopItems As Integer
        Public RefreshTable As Boolean
        Public doNotSaveInLocalObjectList As Boolean
        Private _databaseScheme As DBScheme
        'db-scheme for MSSQL
        Public Property databaseScheme As DBScheme
            Get
                ' An enum field in a structure starts at its zero value, so an unset struct yields
                ' dbo, the first member.
                If Not IsNothing(Me._databaseScheme) Then
                    Return Me._databaseScheme
                Else
                    Return DBScheme.dbo    'if queryScheme is not defined, return dbo as default
                End If
            End Get
            Set(value As DBScheme)
                If Not IsNothing(value) Then
                    Me._databaseScheme = value
                End If
            End Set
        End Property
        Public ReadOnly Property databaseSchemeName As String
            Get
                ' Wraps the schema name in square brackets for use in SQL Server object names,
                ' e.g. dbo gives "[dbo]".
                Return "[" & Me.databaseScheme.ToString & "]"
            End Get
        End Property
    End Structure

    Public Enum DBScheme
        dbo
        med
        stat
        exe
    End Enum
    Friend Enum QueryType
        write
        update
        delete
        extra
        dictionary
    End Enum
    ''' <summary>
    ''' Returns Nothing when an argument is empty, when the namespace is not registered, or when
    ''' neither TableList table exists. It also returns Nothing when no match is found or the load
    ''' gives no columns.
    ''' </summary>
    Public Shared Function GetExtraFields(referencedID As Integer?, tableName As String, getData As Boolean, RootNameSpace As String) As DataSet
        If (String.IsNullOrEmpty(RootNameSpace) OrElse String.IsNullOrEmpty(tableName) OrElse
            Not DBDictionary.ContainsKey(RootNameSpace) OrElse (Not DBDictionary(RootNameSpace).dsData.Tables.Contains("TableList_" & DBDictionary(RootNameSpace).TableName) And Not DBDictionary(RootNameSpace).dsData.Tables.Contains("TableList_WiWa"))) Then
            Return Nothing
        End If
        Dim res As New DataSet
        Dim dt As New DataTable
        ' The companion table is always the given name plus "_Extra", e.g. "Patient" becomes
        ' "Patient_Extra".
        Dim extraTableName As String = tableName & "_Extra"
        ' The namespace's own table list is searched first, using its main connection string. The
        ' WiWa table list is tried only if no match was found there.
        If DBDictionary(RootNameSpace).dsData.Tables.Contains("TableList_" & DBDictionary(RootNameSpace).TableName) Then
            Dim matchedTables As DataRow() = DBDictionary(RootNameSpace).dsData.Tables("TableList_" & DBDictionary(RootNameSpace).TableName).Select("TABLE_NAME = '" & extraTableName & "'")
            If Not IsNothing(matchedTables) AndAlso matchedTables.Count > 0 Then
                ' Attaches a copy of the Dictionary foreign keys for the extra table, so the
                ' caller gets constraints and data in one DataSet.
                Dim dsConst As DataSet = TestForDictionaryReferences(extraTableName, RootNameSpace)
                If Not IsNothing(dsConst) AndAlso Not IsNothing(dsConst.Tables("ConstraintList")) Then
                    res.Tables.Add(dsConst.Tables("ConstraintList").Copy)
                End If
                ' Rows are fetched only when an ID is given and data is requested. Otherwise the
                ' always-false WHERE returns the columns with no rows.
                If referencedID.HasValue And getData = True Then
                    DBtoDataSet("SELECT * FROM " & extraTableName & " WHERE " & extraTableName & "ID = " & referencedID.Value, extraTableName, RootNameSpace, DBDictionary(RootNameSpace).config.ConnectionString, res, True, IsolationLevel.ReadCommitted)
                Else
                    DBtoDataSet("SELECT * FROM " & extraTableName & " WHERE 'TRUE' = 'FALSE'", extraTableName, RootNameSpace, DBDictionary(RootNameSpace).config.ConnectionString, res, True, IsolationLevel.ReadCommitted)
                End If
                If res.Tables.Contains(extraTableName) Then
                    If res.Tables(extraTableName).Columns.Count > 0 Then
                        ' Only the empty schema, not the loaded rows, is registered in the
                        ' namespace's shared dsData, and only the first time that table is seen.
                        Dim newTable As DataTable = res.Tables(extraTableName).Clone
                        newTable.TableName = extraTableName
                        If Not DBDictionary(RootNameSpace).dsData.Tables.Contains(extraTableName) Then
                            DBDictionary(RootNameSpace).dsData.Tables.Add(newTable)
                        End If
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
                Return res
            End If
        End If
        ' Same steps as above, but matched against the WiWa table list and loaded through the WiWa
        ' connection string.
        If DBDictionary(RootNameSpace).dsData.Tables.Contains("TableList_Wiwa") Then
            Dim matchedTables As DataRow() = DBDictionary(RootNameSpace).dsData.Tables("TableList_Wiwa").Select("TABLE_NAME = '" & extraTableName & "'")
            If Not IsNothing(matchedTables) AndAlso matchedTables.Count > 0 Then
                Dim dsConst As DataSet = TestForDictionaryReferences(extraTableName, RootNameSpace)
                If Not IsNothing(dsConst) AndAlso Not IsNothing(dsConst.Tables("ConstraintList")) Then
                    res.Tables.Add(dsConst.Tables("ConstraintList").Copy)
                End If
                If referencedID.HasValue And getData = True Then
                    DBtoDataSet("SELECT * FROM " & extraTableName & " WHERE " & extraTableName & "ID = " & referencedID.Value, extraTableName, RootNameSpace, DBDictionary(RootNameSpace).config.WiWaConnectionString, res, True, IsolationLevel.ReadCommitted)
                Else
                    DBtoDataSet("SELECT * FROM " & extraTableName & " WHERE 'TRUE' = 'FALSE'", extraTableName, RootNameSpace, DBDictionary(RootNameSpace).config.WiWaConnectionString, res, True, IsolationLevel.ReadCommitted)
                End If
                If res.Tables.Contains(extraTableName) Then
                    If res.Tables(extraTableName).Columns.Count > 0 Then
                        Dim newTable As DataTable = res.Tables(extraTableName).Clone
                        newTable.TableName = extraTableName
                        If Not DBDictionary(RootNameSpace).dsData.Tables.Contains(extraTableName) Then
                            DBDictionary(RootNameSpace).dsData.Tables.Add(newTable)
                        End If
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
                Return res
            End If
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns Nothing if the namespace has no ConstraintList. Returns an empty DataSet if no key
    ''' matches. Otherwise it holds one table, still named ConstraintList, so callers can look it up
    ''' by that name.
    ''' </summary>
    Private Shared Function TestForDictionaryReferences(tabname As String, RootNameSpace As String) As DataSet
        Dim dsConst As New DataTable
        If Not DBDictionary(RootNameSpace).dsData.Tables.Contains("ConstraintList") Then
            LogManager.logDebug("DictionaryReferences cannot be loaded, ConstraintList is nothing.", True, Nothing)
            Return Nothing
        End If
        dsConst = DBDictionary(RootNameSpace).dsData.Tables("ConstraintList").Clone
        Dim res As New DataSet
        For Each row As DataRow In DBDictionary(RootNameSpace).dsData.Tables("ConstraintList").Rows
            ' Keeps only keys from the given table to the Dictionary table. The FK_NAME check
            ' skips a key already imported, so a key listed once per column appears once.
            If row.Item("FK_TABLE_NAME") = tabname AndAlso row.Item("PK_TABLE_NAME") = "Dictionary" AndAlso dsConst.Select("FK_NAME = '" & row.Item("FK_NAME") & "'").Count = 0 Then
                dsConst.ImportRow(row)
            End If
        Next
        If dsConst.Rows.Count > 0 Then
            res.Tables.Add(dsConst)
        End If
        Return res
    End Function
    ''' <summary>
    ''' The templates use {n} placeholders, where n is the column's index in extraFieldTable.
    ''' Callers fill them with the row's values in column order. The table must have a primary key,
    ''' because PrimaryKey(0) is read without a check.
    ''' </summary>
    Public Shared Function GetExtraFieldCommands(extraFieldTable As DataTable, tableName As String, RootNameSpace As String) As DataTable
        Dim res As New DataTable
        res.TableName = "Commands"
        res.Columns.Add(New DataColumn("CommandType", GetType(String)))
        res.Columns.Add(New DataColumn("CommandText", GetType(String)))
        If Not IsNothing(extraFieldTable) Then
            Dim insertComm As StringBuilder = New StringBuilder("INSERT INTO " & tableName & " (")
            Dim insertComm_values As StringBuilder = New StringBuilder
            Dim updateComm As StringBuilder = New StringBuilder("UPDATE " & tableName & " SET ")
            Dim updateComm_Where As StringBuilder = New StringBuilder("")

            Dim tableIdName = extraFieldTable.PrimaryKey(0).ColumnName
            Dim tableIdIndex = extraFieldTable.Columns.IndexOf(extraFieldTable.PrimaryKey(0).ColumnName)
            For i = 0 To extraFieldTable.Columns.Count - 1
                Dim thisColumn As DataColumn = extraFieldTable.Columns(i)
                Dim thisIndex As Integer = extraFieldTable.Columns.IndexOf(thisColumn.ColumnName)
                ' The WHERE clause of the update points at the primary key's own column index.
                If i = tableIdIndex Then
                    updateComm_Where.Append(" WHERE " & tableIdName & " = " & "{" & thisIndex & "}")
                End If
                ' Every column but the last is added with a trailing ", ". The last column decides
                ' how the three statements are closed.
                If Not i = extraFieldTable.Columns.Count - 1 Then
                    Dim datatype = thisColumn.DataType.Name
                    ' The key column is never assigned in the UPDATE SET list, but it is still
                    ' part of the INSERT.
                    If Not thisColumn.ColumnName = tableIdName Then
                        updateComm.Append(thisColumn.ColumnName & " = " & "{" & thisIndex & "}" & ", ")
                    End If
                    insertComm_values.Append("{" & thisIndex & "}, ")
                    insertComm.Append(thisColumn.ColumnName & ", ")
                Else
                    Dim datatype = thisColumn.DataType.Name
                    ' When the last column is named tableName plus "ID", it is left out of the
                    ' INSERT and UPDATE. The trailing ", " already written is cut from all three
                    ' builders before they are closed.
                    If Not thisColumn.ColumnName = tableName & "ID" Then
                        If Not thisColumn.ColumnName = tableIdName Then
                            updateComm.Append(thisColumn.ColumnName & " = " & "{" & thisIndex & "}" & " ")
                        Else
                            ' The last column is the key, so it is skipped in SET and the comma
                            ' left by the previous column is removed.
                            updateComm.Remove(updateComm.Length - 2, 2)
                        End If
                        insertComm_values.Append("{" & thisIndex & "})")
                        insertComm.Append(thisColumn.ColumnName & ") VALUES (")
                    Else
                        updateComm.Remove(updateComm.Length - 2, 2)
                        insertComm_values.Remove(insertComm_values.Length - 2, 2)
                        insertComm.Remove(insertComm.Length - 2, 2)
                        insertComm.Append(") VALUES (")
                        insertComm_values.Append(")")
                    End If
                End If
            Next
            ' Example for table Foo_Extra with columns Foo_ExtraID (key), A, B: the insert becomes
            ' "INSERT INTO Foo_Extra (Foo_ExtraID, A, B) VALUES ({0}, {1}, {2})". The update
            ' becomes "UPDATE Foo_Extra SET A = {1}, B = {2}  WHERE Foo_ExtraID = {0}".
            insertComm.Append(insertComm_values)
            updateComm.Append(updateComm_Where)
            Dim InsertRow As DataRow = res.NewRow
            InsertRow("CommandType") = "Insert"
            InsertRow("CommandText") = insertComm.ToString
            res.Rows.Add(InsertRow)
            Dim UpdateRow As DataRow = res.NewRow
            UpdateRow("CommandType") = "Update"
            UpdateRow("CommandText") = updateComm
            res.Rows.Add(UpdateRow)
            Dim DeleteRow As DataRow = res.NewRow
            DeleteRow("CommandType") = "Delete"
            ' The delete template always uses placeholder {0} for the key value.
            DeleteRow("CommandText") = "DELETE FROM " & tableName & " WHERE " & extraFieldTable.PrimaryKey(0).ColumnName & " = {0}"
            res.Rows.Add(DeleteRow)
            Return res
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Signature for handing a freshly loaded DataSet back for a namespace.
    ''' </summary>
    Public Delegate Sub RefreshDataSetDelegate(RootNameSpace As String, newData As DataSet)
#Region "connectionString Events"
    Public Delegate Sub allOfflineEventHandler()
    Public Delegate Sub allOnlineEventHandler()
    Public Delegate Sub connectionStringOfflineEventHandler(connectionString As String)
    Public Delegate Sub connectionStringOnlineEventHandler(connectionString As String)
    Public Delegate Sub dataBaseInitializedEventHandler(ByVal RootNameSpace As String)
    ''' <summary>
    ''' The message is passed ByRef, so a handler can change the structure the raiser sees.
    ''' </summary>
    Public Delegate Sub progressMessageEventEventHandler(ByRef msg As ProgressMessage)
    Public Delegate Sub refreshCompleteEventHandler(ByVal RootNameSpace As String, ByVal tableName As String)
#End Region
#Region "public strctures"
    ''' <summary>
    ''' Progress report with a text and a position, where current counts up toward total.
    ''' </summary>
    Public Structure ProgressMessage
        Public message As String
        Public current As Integer
        Public total As Integer
    End Structure

    ''' <summary>
    ''' Only two distinct values exist: each alias equals Standard (0) or WiWa (1). So a stored
    ''' value cannot tell, e.g., SQLServer from BDE, and ToString gives one name for all aliases of
    ''' a value.
    ''' </summary>
    Public Enum DataBaseType
        Standard
        WiWa
        SQLServerOnline = Standard
        SQLServer = Standard
        BDE = Standard
        MySQLWiCluster = WiWa
        SQLServerWWS = WiWa
    End Enum
#End Region
End Class
End Namespace
