Option Explicit On
Imports System.Configuration
Imports GalveTo.DBs.DataBaseManager

Imports System.Data
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Mime.MediaTypeNames
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Markup
Imports System.Xml.Serialization

Namespace DBs
Partial Public Class DataBaseManager



#Region "QueryCreations"
    ''' <summary>
    ''' Generates an optimized SQL Server Query by the given datastruct scheme
    ''' </summary>
    ''' <param name="listItem"></param>
    ''' <param name="doPredefinedQuery"></param>
    ''' <param name="additionalWhere"></param>
    ''' <returns></returns>
    Private Shared Function BuildSQLServerQuery(RootNameSpace As String, listItem As queryStruct, doPredefinedQuery As Boolean, Optional additionalWhere As String = "", Optional offset As Integer = 0, Optional fetchNext As Integer = 0, Optional useModifyTimeInsteadOfID As Boolean = False) As String
        'Fallback if No ModifyTime Column is Present
        Dim hasModifyTimeColumn As Boolean = If(Not IsNothing(DBDictionary(RootNameSpace).dsdata), DBDictionary(RootNameSpace).dsdata.Tables.Contains(listItem.dataSetTableName) AndAlso DBDictionary(RootNameSpace).dsdata.Tables(listItem.dataSetTableName).Columns.Contains("ModifyTime"), False)
        ' hasModifyTimeColumn is False when dsdata is Nothing, when the table is not cached, or
        ' when it has no ModifyTime column. In those cases the ModifyTime request is dropped, so
        ' no branch below orders by a column that the cached schema lacks.
        If (Not hasModifyTimeColumn) Then
            useModifyTimeInsteadOfID = False
        End If

        'Fallback if database doesn't have An ID column
        Dim hasItemID As Boolean = True

        ' The ID column is found as tableName followed by "ID", so a tableName of "Order" needs a
        ' cached "OrderID" column. Without it, the ID-ordered OFFSET/FETCH clauses below are left
        ' off, because SQL Server accepts OFFSET/FETCH only after an ORDER BY.
        Dim hasIDColumn As Boolean = If(Not IsNothing(DBDictionary(RootNameSpace).dsdata), DBDictionary(RootNameSpace).dsdata.Tables.Contains(listItem.dataSetTableName) AndAlso DBDictionary(RootNameSpace).dsdata.Tables(listItem.dataSetTableName).Columns.Contains(listItem.tableName & "ID"), False)
        If Not hasIDColumn Then
            'disable Paging
            hasItemID = False
        End If


        ' The predefined query is used only when it is asked for and listItem.query is set.
        ' additionalWhere, with its "*" to "%" replacement, applies only to the generated SELECT *
        ' in the Else branch.
        If doPredefinedQuery AndAlso Not IsNothing(listItem.query) Then
            Dim query = listItem.query
            If fetchNext > 0 Then
                ' An existing ORDER BY is kept when ordering by ID, and paging is appended after
                ' it. Only for ModifyTime is everything from the first "ORDER BY" cut off and
                ' replaced.
                If listItem.query.Contains("ORDER BY") Then
                    If useModifyTimeInsteadOfID Then
                        'Remove Orderby trailing statement
                        query = query.Substring(0, query.IndexOf("ORDER BY"))
                        query = query & " ORDER BY " & listItem.tableName & ".ModifyTime DESC"
                    End If

                    ' With offset 100 and fetchNext 50, this appends " OFFSET 100 ROWS  FETCH Next
                    ' 50 ROWS ONLY".
                    query = query & " OFFSET " & offset & " ROWS  FETCH Next " & fetchNext & " ROWS ONLY"

                Else
                    ' generate ORder By
                    If useModifyTimeInsteadOfID Then
                        query = listItem.query & " ORDER BY " & listItem.tableName & ".ModifyTime DESC OFFSET " & offset & " ROWS  FETCH Next " & fetchNext & " ROWS ONLY"
                    Else
                        ' Without an ID column, the predefined query is returned with no ORDER BY
                        ' and no paging, so fetchNext has no effect on it.
                        query = listItem.query & If(Not hasItemID, "", " ORDER BY " & listItem.tableName & "ID DESC OFFSET " & offset & " ROWS  FETCH Next " & fetchNext & " ROWS ONLY")
                    End If
                End If

            Else
                ' Without paging, loadTopItems limits the rows by rewriting the text "SELECT" to
                ' "SELECT TOP (n)". String.Replace does this for every occurrence in the query.
                ' When ModifyTime ordering is requested, n is 50 and not loadTopItems.
                Try
                    If Not IsNothing(listItem.loadTopItems) AndAlso listItem.loadTopItems > 0 Then
                        query = listItem.query.Replace("SELECT", "SELECT TOP (" & If(Not useModifyTimeInsteadOfID, listItem.loadTopItems, 50) & ")")
                    End If

                    If useModifyTimeInsteadOfID Then
                        ' The ModifyTime view is capped at 50 rows when the text "TOP" does not
                        ' appear anywhere in the query yet.
                        If Not query.Contains("TOP") Then
                            query = query.Replace("SELECT", "SELECT TOP (50) ")
                        End If

                        ' ModifyTime ordering replaces the query's own ORDER BY only when the text
                        ' " AS " does not appear in it. Queries that contain " AS " keep their
                        ' ordering unchanged.
                        If Not query.Contains(" AS ") Then
                            If query.IndexOf("ORDER BY") > 0 Then
                                'Remove Orderby trailing statement
                                query = query.Substring(0, query.IndexOf("ORDER BY"))
                            End If
                            query = query & " ORDER BY " & listItem.tableName & ".ModifyTime DESC"
                        End If
                    End If

                Catch ex As Exception
                    ' The error is logged and the query as built up to the failing step is still
                    ' returned.
                    logError(ex, "Error setting TOP " & If(Not useModifyTimeInsteadOfID, listItem.loadTopItems, 50) & " FROM table " & listItem.tableName & ". ", True, True)
                End Try
            End If


            Return query
        Else
            ' additionalWhere is a ready fragment such as " WHERE Name LIKE 'Ab*'". Every "*" in
            ' it becomes "%", which gives " WHERE Name LIKE 'Ab%'", so filters can use "*" as the
            ' LIKE wildcard.
            If fetchNext > 0 Then

                If useModifyTimeInsteadOfID Then
                    Return "SELECT * FROM " & listItem.databaseScheme.ToString & "." & listItem.tableName & " " & additionalWhere.Replace("*", "%") & " ORDER BY " & listItem.tableName & ".ModifyTime DESC OFFSET " & offset & " ROWS  FETCH Next " & fetchNext & " ROWS ONLY"
                End If


                ' With databaseScheme "dbo", tableName "Order", offset 0 and fetchNext 20, the
                ' result is "SELECT * FROM dbo.Order <where> ORDER BY OrderID DESC OFFSET 0 ROWS
                ' FETCH Next 20 ROWS ONLY".
                Return "SELECT * FROM " & listItem.databaseScheme.ToString & "." & listItem.tableName & " " & additionalWhere.Replace("*", "%") & If(Not hasItemID, "", " ORDER BY " & listItem.tableName & "ID DESC OFFSET " & offset & " ROWS  FETCH Next " & fetchNext & " ROWS ONLY")
            Else
                Dim query As String = "SELECT * FROM " & listItem.databaseScheme.ToString & "."
                Try
                    If Not IsNothing(listItem.loadTopItems) AndAlso listItem.loadTopItems > 0 Then
                        ' Without paging, loadTopItems caps the row count. When ModifyTime is
                        ' requested the cap is 50, and no ORDER BY is added on this path.
                        query = "SELECT TOP (" & If(Not useModifyTimeInsteadOfID, listItem.loadTopItems, 50) & ") * FROM " & listItem.databaseScheme.ToString & "."
                    End If
                Catch ex As Exception
                    logError(ex, "Error setting Top " & If(Not useModifyTimeInsteadOfID, listItem.loadTopItems, 50) & " from Table " & listItem.tableName & ". ", True, True)
                End Try

                ' The fragment follows the table name directly, so it must bring its own WHERE
                ' keyword.
                Return query & listItem.tableName & " " & additionalWhere.Replace("*", "%")
            End If
        End If
    End Function

    ''' <summary>
    ''' returns the Filename for the XML Database
    ''' </summary>
    ''' <param name="RootNameSpace"></param>
    ''' <returns></returns>
    Private Shared Function GetDBFilePath(RootNameSpace As String) As String
        ' When LOCALDB_PATH is unset, the error is logged and Nothing is returned, so callers must
        ' handle a Nothing path.
        If String.IsNullOrEmpty(LOCALDB_PATH) Then

            logError(Nothing, "Es ist kein Pfad zur Konfigurationsdatei bekannt!", True, True)
            Return Nothing
        End If
        ' A separator is added only when the configured path lacks one at its end. For example,
        ' "C:\Data" and "Main" give "C:\Data\Main.xml".
        If LOCALDB_PATH.EndsWith("\") Or LOCALDB_PATH.EndsWith("/") Then
            Return LOCALDB_PATH & RootNameSpace & ".xml"
        End If
        Return LOCALDB_PATH & "\" & RootNameSpace & ".xml"
    End Function

    ''' <summary>
    ''' Returns the Path to the SQL Folder.
    ''' CAUTION : 50 ADDITIONAL CHARACTERS OF LENGHT MUST BE AVAILABLE FOR SQL FILENAMES!
    ''' If SQL-FILE PATH IS TOO LONG, NO SQL FILES MAY BE LOADED !!
    ''' </summary>
    ''' <param name="RootNameSpace"></param>
    ''' <returns></returns>
    Public Shared Function GetSQLFilePath(RootNameSpace As String, SQLType As String) As String
        ' When SQLFILES_PATH is unset, the error is logged and Nothing is returned.
        If String.IsNullOrEmpty(SQLFILES_PATH) Then
            logError(Nothing, "Es ist kein Pfad zur SQL Datei bekannt!", True, True)
            Return Nothing
        End If
        Dim Path As String
        If SQLFILES_PATH.EndsWith("\") Or SQLFILES_PATH.EndsWith("/") Then
            ' The result is a folder for each RootNameSpace and SQLType, with no trailing
            ' separator. For example, "C:\Sql", "Main" and "Update" give "C:\Sql\Main\Update", and
            ' callers then append the file name.
            Path = SQLFILES_PATH & RootNameSpace & "\" & SQLType
        Else
            Path = SQLFILES_PATH & "\" & RootNameSpace & "\" & SQLType
        End If
        Return Path
    End Function

    ''' <summary>
    ''' returns the Filename for the XML Database
    ''' </summary>
    ''' <param name="RootNameSpace"></param>
    ''' <returns></returns>
    Private Shared Function GetOfflineQueryDBPath(RootNameSpace As String, type As QueryType) As String
        If String.IsNullOrEmpty(LOCALDB_PATH) Then
            logError(Nothing, "Es ist kein Pfad zur Offlinedatei bekannt!", True, True)
            Return Nothing
        End If
        If LOCALDB_PATH.EndsWith("\") Or LOCALDB_PATH.EndsWith("/") Then
            ' The name of the QueryType member goes into the file name, which gives one offline
            ' file for each namespace and type, of the form Main_<type name>.xml.
            Return LOCALDB_PATH & RootNameSpace & "_" & type.ToString & ".xml"
        End If
        Return LOCALDB_PATH & "\" & RootNameSpace & "_" & type.ToString & ".xml"
    End Function

    ''' <summary>
    ''' returns the Filename for the XML Database
    ''' </summary>
    ''' <param name="RootNameSpace"></param>
    ''' <returns></returns>
    Private Shared Function GetSchemaFilePath(RootNameSpace As String) As String
        If String.IsNullOrEmpty(LOCALDB_PATH) Then
            logError(Nothing, "Es ist kein Pfad zur Konfigurationsdatei bekannt!", True, True)
            Return Nothing
        End If
        If LOCALDB_PATH.EndsWith("\") Or LOCALDB_PATH.EndsWith("/") Then
            ' The schema file sits next to the data file as <RootNameSpace>_Schema.xml.
            Return LOCALDB_PATH & RootNameSpace & "_Schema.xml"
        End If
        Return LOCALDB_PATH & "\" & RootNameSpace & "_Schema.xml"
    End Function

    ''' <summary>
    ''' Loads the Tables into DataSetTable if not already existing
    ''' </summary>
    ''' <param name="tableName"></param>
    ''' <param name="Filter"></param>
    Friend Shared Function LoadIfNeeded(tableName As String, RootNameSpace As String, Optional Filter As String = "", Optional Offset As Integer = 0, Optional FetchNext As Integer = 0) As DataTable
        ' Either connection string is enough to load. When both are empty, an empty DataTable is
        ' returned without running any query.
        Dim ConnectionString As String = DBDictionary(RootNameSpace).Config.ConnectionString
        Dim WiWaConnectionString As String = DBDictionary(RootNameSpace).Config.WiWaConnectionString
        If String.IsNullOrEmpty(ConnectionString) And String.IsNullOrEmpty(WiWaConnectionString) Then
            Return New DataTable
        End If

        Dim tmpWhere As String = ""
        If Filter <> "" Then
            tmpWhere = " WHERE " & Filter
        End If
        Dim CurrentDataTable As New DataTable
        ' If the table is already cached with rows and the call is not paged, a filter drops the
        ' cached table so that it is reloaded with the filter. With no filter, Nothing is
        ' returned, which means no load was needed. Paged calls always query.
        If DBDictionary(RootNameSpace).dsData.Tables.Contains(tableName) AndAlso DBDictionary(RootNameSpace).dsData.Tables(tableName).Rows.Count > 0 And FetchNext <= 0 Then
            If Filter <> "" Then
                DBDictionary(RootNameSpace).dsData.Tables.Remove(tableName)
            Else
                Return Nothing
            End If
        End If

        Dim tmpTableStruct As queryStruct = FindInQueryStructs(RootNameSpace, tableName)

        Dim tmpType As DataBaseType
        ' A found struct that has no database type gets its type from FindInTableList, looked up
        ' by table name alone.
        If Not IsNothing(tmpTableStruct) AndAlso IsNothing(tmpTableStruct.dataBaseType) Then
            tmpType = FindInTableList(RootNameSpace, New queryStruct With {.tableName = tableName})
        Else
            tmpType = tmpTableStruct.dataBaseType
        End If
        ' A struct with both names empty counts as not found, and a minimal struct with tableName
        ' under both names is used instead.
        If String.IsNullOrEmpty(tmpTableStruct.tableName) And String.IsNullOrEmpty(tmpTableStruct.dataSetTableName) Then
            tmpTableStruct = New queryStruct With {.tableName = tableName, .dataSetTableName = tableName, .dataBaseType = tmpType}
        Else
            tmpTableStruct.dataBaseType = tmpType
        End If

        ' Whichever name is set fills in the other one.
        If String.IsNullOrEmpty(tmpTableStruct.dataSetTableName) Then
            tmpTableStruct.dataSetTableName = tmpTableStruct.tableName
        ElseIf String.IsNullOrEmpty(tmpTableStruct.tableName) Then
            tmpTableStruct.tableName = tmpTableStruct.dataSetTableName
        End If
        ' Each connection string falls back to the other, so both database types can load when
        ' only one string is configured.
        If String.IsNullOrEmpty(ConnectionString) Then ConnectionString = WiWaConnectionString
        If String.IsNullOrEmpty(WiWaConnectionString) Then WiWaConnectionString = ConnectionString

        If ProgressMessagesEnabled Then
            RaiseEvent progressMessageEvent(New ProgressMessage With {.message = "Lade Tabelle " & translateTableName(tableName, "") & " nach...", .current = 0, .total = 0})
        End If

        Dim Result As DataSet = Nothing
        ' Only a paged call gets a fresh DataSet. Otherwise Result stays Nothing, and the table is
        ' read back from dsData at the end.
        If FetchNext > 0 Then
            Result = New DataSet
        End If

        ' With no predefined query, a generated SELECT with tmpWhere is used. A connection string
        ' that starts with "Provider" is handled through BuildAccessQuery, which is passed no
        ' offset or fetch arguments.
        If String.IsNullOrEmpty(tmpTableStruct.query) Then
            If tmpTableStruct.dataBaseType = DataBaseType.SQLServer Then
                If ConnectionString.StartsWith("Provider") Then
                    DBtoDataSet(BuildAccessQuery(RootNameSpace, tmpTableStruct, False, tmpWhere), tableName, RootNameSpace, ConnectionString, Result, True, IsolationLevel.ReadCommitted)
                Else
                    DBtoDataSet(BuildSQLServerQuery(RootNameSpace, tmpTableStruct, False, tmpWhere, Offset, FetchNext), tableName, RootNameSpace, ConnectionString, Result, True, IsolationLevel.ReadCommitted)
                End If
            ElseIf tmpTableStruct.dataBaseType = DataBaseType.SQLServerWWS Then
                If WiWaConnectionString.StartsWith("Provider") Then
                    DBtoDataSet(BuildAccessQuery(RootNameSpace, tmpTableStruct, False, tmpWhere), tableName, RootNameSpace, WiWaConnectionString, Result, True, IsolationLevel.ReadCommitted)
                Else
                    DBtoDataSet(BuildSQLServerQuery(RootNameSpace, tmpTableStruct, False, tmpWhere, Offset, FetchNext), tableName, RootNameSpace, WiWaConnectionString, Result, True, IsolationLevel.ReadCommitted)
                End If
            Else
                ' A table of unknown database type with no query is logged, and Nothing is
                ' returned.
                logError(Nothing, "Could Not load Table " & tableName & ". It was Not found In any table listing.", True, True)
                Return Nothing
            End If
        Else
            If tmpTableStruct.dataBaseType = DataBaseType.SQLServer Then
                If ConnectionString.StartsWith("Provider") Then
                    DBtoDataSet(BuildAccessQuery(RootNameSpace, tmpTableStruct, True, tmpWhere), tableName, RootNameSpace, ConnectionString, Result, True, IsolationLevel.ReadCommitted)
                Else
                    DBtoDataSet(BuildSQLServerQuery(RootNameSpace, tmpTableStruct, True, tmpWhere, Offset, FetchNext), tableName, RootNameSpace, ConnectionString, Result, True, IsolationLevel.ReadCommitted)
                End If
            ElseIf tmpTableStruct.dataBaseType = DataBaseType.SQLServerWWS Then
                If WiWaConnectionString.StartsWith("Provider") Then
                    DBtoDataSet(BuildAccessQuery(RootNameSpace, tmpTableStruct, True, tmpWhere), tableName, RootNameSpace, WiWaConnectionString, Result, True, IsolationLevel.ReadCommitted)
                Else
                    DBtoDataSet(BuildSQLServerQuery(RootNameSpace, tmpTableStruct, True, tmpWhere, Offset, FetchNext), tableName, RootNameSpace, WiWaConnectionString, Result, True, IsolationLevel.ReadCommitted)
                End If
            Else
                ' With a predefined query but an unknown type, the problem is only logged, and the
                ' method falls through to return any cached table.
                logError(Nothing, "Table " & tableName & " was Not found In any DataBase", True, True)
            End If
        End If

        'Make AutoLoad if not already happend
        If (Not IsNothing(Result)) AndAlso Result.Tables.Contains(tableName) Then
            ' A paged call returns the page's own table from Result rather than the cached table.
            Return Result.Tables.Item(tableName)
        Else
            ' An unpaged call returns the cached table when dsData holds it, and Nothing
            ' otherwise.
            If Not IsNothing(DBDictionary(RootNameSpace).dsData) AndAlso DBDictionary(RootNameSpace).dsData.Tables.Contains(tableName) Then
                Return DBDictionary(RootNameSpace).dsData.Tables(tableName)
            End If
            Return Nothing
        End If
        '"Changing the State of Loading Tables" is done by Main DB Module
    End Function


#End Region

End Class

End Namespace
