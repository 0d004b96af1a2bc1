Imports System.Data.SqlClient
Imports System.Reflection
Imports GalveTo.DBs

''' <summary>
''' Base of the database classes in GalveTo.DBs (e.g. GalveToDB). Holds the cached tables (dsData),
''' the offline queues and the object writer: INSERT, UPDATE and DELETE of a record's table
''' (key "&lt;Table&gt;ID") from the record's properties that match the table's columns, values as
''' parameters, audit columns filled, the new ID returned and the rows in dsData kept in step.
''' Lives outside GalveTo.DBs, so FillDictionaries does not take it for a database class.
''' </summary>
Public MustInherit Class BaseDB

    Public MustOverride ReadOnly Property RootNameSpace As String
    ''' <summary>Connection string the object writer uses.</summary>
    Protected MustOverride ReadOnly Property writeConnectionString As String

    Public Property dsData As New DataSet

    Public Property writeOfflineData As New DataSet
    Public Property updateOfflineData As New DataSet
    Public Property deleteOfflineData As New DataSet
    Public Property extraFieldOfflineQueries As New DataSet
    Public Property dictionaryOfflineQueries As New DataSet

    ''' <summary>Columns filled by the writer itself, never from record properties.</summary>
    Public Shared ReadOnly auditColumns As String() = {"CreateTime", "ModifyTime", "CreatedBy", "ModifiedBy"}

    Private _currentConn As SqlConnection
    Private _currentTrans As SqlTransaction

#Region "Build commands (no server needed)"

    ''' <summary>
    ''' Value of the record property named like the column (case ignored); Nothing when the record
    ''' has no such property or it holds no plain value (lists, other records).
    ''' </summary>
    Public Shared Function getPropertyValue(obj As Object, columnName As String, ByRef found As Boolean) As Object
        found = False
        For Each pi As PropertyInfo In obj.GetType.GetProperties(BindingFlags.Public Or BindingFlags.Instance)
            If pi.CanRead AndAlso pi.GetIndexParameters.Length = 0 AndAlso String.Equals(pi.Name, columnName, StringComparison.OrdinalIgnoreCase) Then
                Dim t As Type = If(Nullable.GetUnderlyingType(pi.PropertyType), pi.PropertyType)
                If Not (t.IsPrimitive OrElse t.IsEnum OrElse t Is GetType(String) OrElse t Is GetType(Decimal) OrElse t Is GetType(Date) OrElse t Is GetType(Guid) OrElse t Is GetType(Byte())) Then Return Nothing
                found = True
                Dim value As Object = pi.GetValue(obj, Nothing)
                If IsNothing(value) Then Return DBNull.Value
                If t.IsEnum Then Return Convert.ChangeType(value, [Enum].GetUnderlyingType(t))
                ' The records keep Date.MinValue for an unknown date.
                If t Is GetType(Date) AndAlso CDate(value) = Date.MinValue Then Return DBNull.Value
                Return value
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' INSERT of the record into scheme.table; the columns come from tableLayout (a DataTable with
    ''' the table's columns). The statement ends with SELECT SCOPE_IDENTITY() for the new ID.
    ''' </summary>
    Public Shared Function BuildInsertCommand(obj As BaseClassData, tableLayout As DataTable, Optional scheme As String = "[dbo]", Optional userName As String = Nothing, Optional timeStamp As Date? = Nothing) As SqlCommand
        Dim cmd As New SqlCommand
        Dim cols As List(Of String) = addColumnParameters(cmd, obj, tableLayout, True, userName, timeStamp)
        cmd.CommandText = "INSERT INTO " & scheme & "." & obj.tableName & " (" & String.Join(", ", cols) & ") VALUES (" &
                      String.Join(", ", cols.Select(Function(c) "@" & c)) & "); SELECT SCOPE_IDENTITY();"
        Return cmd
    End Function

    ''' <summary>
    ''' UPDATE of the record's row (WHERE &lt;Table&gt;ID = @&lt;Table&gt;ID); CreateTime and CreatedBy stay.
    ''' </summary>
    Public Shared Function BuildUpdateCommand(obj As BaseClassData, tableLayout As DataTable, Optional scheme As String = "[dbo]", Optional userName As String = Nothing, Optional timeStamp As Date? = Nothing) As SqlCommand
        Dim cmd As New SqlCommand
        Dim keyColumn As String = obj.tableName & "ID"
        Dim sets As IEnumerable(Of String) = addColumnParameters(cmd, obj, tableLayout, False, userName, timeStamp).Select(Function(c) c & " = @" & c)
        cmd.Parameters.AddWithValue("@" & keyColumn, obj.ID.Value)
        cmd.CommandText = "UPDATE " & scheme & "." & obj.tableName & " SET " & String.Join(", ", sets) & " WHERE " & keyColumn & " = @" & keyColumn
        Return cmd
    End Function

    ''' <summary>
    ''' Adds a parameter for each column of the table but the key that has an audit value or a property of the
    ''' record, and returns those column names in table order.
    ''' </summary>
    Private Shared Function addColumnParameters(cmd As SqlCommand, obj As BaseClassData, tableLayout As DataTable, isInsert As Boolean, userName As String, timeStamp As Date?) As List(Of String)
        Dim keyColumn As String = obj.tableName & "ID"
        Dim cols As New List(Of String)
        For Each col As DataColumn In tableLayout.Columns
            If col.ColumnName.Equals(keyColumn, StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim value As Object = getAuditValue(col.ColumnName, isInsert, userName, timeStamp)
            If IsNothing(value) Then
                If auditColumns.Contains(col.ColumnName, StringComparer.OrdinalIgnoreCase) Then Continue For
                Dim found As Boolean
                value = getPropertyValue(obj, col.ColumnName, found)
                If Not found Then Continue For
            End If
            cols.Add(col.ColumnName)
            cmd.Parameters.AddWithValue("@" & col.ColumnName, value)
        Next
        Return cols
    End Function

    Public Shared Function BuildDeleteCommand(obj As BaseClassData, Optional scheme As String = "[dbo]") As SqlCommand
        Dim keyColumn As String = obj.tableName & "ID"
        Dim cmd As New SqlCommand("DELETE FROM " & scheme & "." & obj.tableName & " WHERE " & keyColumn & " = @" & keyColumn)
        cmd.Parameters.AddWithValue("@" & keyColumn, obj.ID.Value)
        Return cmd
    End Function

    ''' <summary>CreateTime/CreatedBy on insert, ModifyTime/ModifiedBy always; Nothing for other columns.</summary>
    Private Shared Function getAuditValue(columnName As String, isInsert As Boolean, userName As String, timeStamp As Date?) As Object
        Dim user As String = If(userName, Environment.UserName)
        Dim now As Date = If(timeStamp, Date.Now)
        Select Case columnName.ToUpper
            Case "MODIFYTIME" : Return now
            Case "MODIFIEDBY" : Return user
            Case "CREATETIME" : If isInsert Then Return now
            Case "CREATEDBY" : If isInsert Then Return user
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' The command the writer would send for this record (insert without ID, update with ID, delete
    ''' when deleteIt), built from the table layout in dsData (loaded on demand).
    ''' </summary>
    Public Function getWriteCommand(obj As BaseClassData, Optional deleteIt As Boolean = False) As SqlCommand
        Dim scheme As String = CStr(DataBaseManager.getDBScheme(obj.tableName, RootNameSpace))
        If deleteIt Then Return BuildDeleteCommand(obj, scheme)
        Dim layout As DataTable = getTableLayout(obj.tableName, scheme)
        If IsNothing(layout) Then Return Nothing
        If obj.ID.HasValue Then
            Return BuildUpdateCommand(obj, layout, scheme)
        Else
            Return BuildInsertCommand(obj, layout, scheme)
        End If
    End Function

    ''' <summary>The table from dsData, else its columns read with SELECT TOP 0 (no rows enter dsData).</summary>
    Protected Function getTableLayout(tableName As String, scheme As String) As DataTable
        If dsData.Tables.Contains(tableName) Then Return dsData.Tables(tableName)
        Dim layout As New DataSet
        DataBaseManager.DBtoDataSet("SELECT TOP 0 * FROM " & scheme & "." & tableName, tableName, RootNameSpace, writeConnectionString, layout)
        If layout.Tables.Contains(tableName) Then Return layout.Tables(tableName)
        ' Offline the table comes from the snapshot into dsData.
        If dsData.Tables.Contains(tableName) Then Return dsData.Tables(tableName)
        Return Nothing
    End Function

#End Region

#Region "Write"

    ''' <summary>Writes the record; returns its (new) ID, or Nothing when the write failed.</summary>
    Public Function writeThatObject(obj As BaseClassData, Optional useCurrentConn As Boolean = False) As Integer?
        Return writeIt(obj, useCurrentConn, True)
    End Function

    ''' <summary>Writes the record; returns 1 (one record written), or Nothing when the write failed.</summary>
    Public Function WriteObject(obj As BaseClassData, Optional useCurrentConn As Boolean = False, Optional updateLocalData As Boolean = True) As Integer?
        Return If(writeIt(obj, useCurrentConn, updateLocalData).HasValue, 1, CType(Nothing, Integer?))
    End Function

    Private Function writeIt(obj As BaseClassData, useCurrentConn As Boolean, updateLocalData As Boolean) As Integer?
        If IsNothing(obj) Then Return Nothing
        Dim cmd As SqlCommand = Nothing
        Try
            cmd = getWriteCommand(obj)
            If IsNothing(cmd) Then
                LogManager.logError(Nothing, "Tabelle " & obj.tableName & " wurde nicht gefunden, " & obj.translatedDocumentName & " kann nicht gespeichert werden.", True, True)
                Return Nothing
            End If
            Dim newID As Integer?
            If useCurrentConn AndAlso Not IsNothing(_currentConn) Then
                newID = executeWrite(obj, cmd, _currentConn, _currentTrans)
            Else
                Using conn As New SqlConnection(writeConnectionString)
                    conn.Open()
                    Dim trans As SqlTransaction = conn.BeginTransaction(IsolationLevel.ReadCommitted)
                    Try
                        newID = executeWrite(obj, cmd, conn, trans)
                        trans.Commit()
                    Catch
                        trans.Rollback()
                        Throw
                    End Try
                End Using
            End If
            If updateLocalData Then updateLocalRow(obj, cmd, newID)
            obj.AcceptChanges()
            Return newID
        Catch ex As Exception
            LogManager.logError(ex, "Fehler beim Schreiben von " & obj.tableName & ": " & If(IsNothing(cmd), "", cmd.CommandText), True, True)
        End Try
        Return Nothing
    End Function

    Private Function executeWrite(obj As BaseClassData, cmd As SqlCommand, conn As SqlConnection, trans As SqlTransaction) As Integer?
        cmd.Connection = conn
        cmd.Transaction = trans
        Dim newID As Integer
        If obj.ID.HasValue Then
            cmd.ExecuteNonQuery()
            newID = obj.ID.Value
        Else
            newID = CInt(cmd.ExecuteScalar())
            setKey(obj, newID)
        End If
        ' The extra fields ("<Table>_Extra", key "<Table>_ExtraID" = the record's ID) go in the same transaction.
        If obj.extraFieldTableAvailable AndAlso Not IsNothing(obj.extraFieldRow) Then
            obj.extraFieldRow.EndEdit()
            Dim extraRow As DataRow = obj.extraFieldRow.Row
            extraRow(extraRow.Table.TableName & "ID") = newID
            DataBaseManager.SaveExtraFields(extraRow, obj.tableName, New SqlCommand With {.Connection = conn, .Transaction = trans}, RootNameSpace)
        End If
        Return newID
    End Function

    ''' <summary>Writes the new ID into the record's key property (or its backing field).</summary>
    Public Shared Sub setKey(obj As BaseClassData, newID As Integer)
        Dim keyName As String = obj.tableName & "ID"
        Dim pi As PropertyInfo = obj.GetType.GetProperties(BindingFlags.Public Or BindingFlags.Instance).FirstOrDefault(Function(p) p.CanWrite AndAlso p.GetIndexParameters.Length = 0 AndAlso String.Equals(p.Name, keyName, StringComparison.OrdinalIgnoreCase))
        If Not IsNothing(pi) Then
            pi.SetValue(obj, newID, Nothing)
            Return
        End If
        Dim t As Type = obj.GetType
        While Not IsNothing(t)
            Dim fi As FieldInfo = t.GetField("_" & keyName, BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.IgnoreCase Or BindingFlags.DeclaredOnly)
            If Not IsNothing(fi) Then
                fi.SetValue(obj, newID)
                Return
            End If
            t = t.BaseType
        End While
    End Sub

    ''' <summary>Puts the written values into the cached row of dsData (adds the row for a new record).</summary>
    Protected Sub updateLocalRow(obj As BaseClassData, cmd As SqlCommand, ID As Integer?)
        If Not ID.HasValue OrElse Not dsData.Tables.Contains(obj.tableName) Then Return
        Dim tab As DataTable = dsData.Tables(obj.tableName)
        Dim keyColumn As String = obj.tableName & "ID"
        If Not tab.Columns.Contains(keyColumn) Then Return
        Try
            Dim row As DataRow = tab.Select(keyColumn & " = " & ID.Value).FirstOrDefault
            Dim isNew As Boolean = IsNothing(row)
            If isNew Then row = tab.NewRow
            For Each p As SqlParameter In cmd.Parameters
                Dim colName As String = p.ParameterName.TrimStart("@"c)
                If tab.Columns.Contains(colName) AndAlso Not tab.Columns(colName).ReadOnly AndAlso Not colName.Equals(keyColumn, StringComparison.OrdinalIgnoreCase) Then row(colName) = If(IsNothing(p.Value), DBNull.Value, p.Value)
            Next
            If isNew Then
                row(keyColumn) = ID.Value
                tab.Rows.Add(row)
            End If
            row.AcceptChanges()
        Catch ex As Exception
            ' The record is written; only the cached row could not follow.
            LogManager.logError(ex, "Zwischenspeicher von " & obj.tableName & " " & ID & " nicht aktualisiert.", True, False)
        End Try
    End Sub

    Public Function WriteObjects(objList As List(Of BaseClassData), Optional useTransaction As Boolean = True) As Boolean
        If IsNothing(objList) OrElse objList.Count = 0 Then Return False
        If Not useTransaction Then
            Return objList.All(Function(o) writeIt(o, False, True).HasValue)
        End If
        Dim cmds As New List(Of KeyValuePair(Of BaseClassData, SqlCommand))
        Try
            Using conn As New SqlConnection(writeConnectionString)
                conn.Open()
                _currentConn = conn
                _currentTrans = conn.BeginTransaction(IsolationLevel.ReadCommitted)
                Try
                    Dim IDs As New List(Of Integer?)
                    For Each obj As BaseClassData In objList
                        Dim cmd As SqlCommand = getWriteCommand(obj)
                        If IsNothing(cmd) Then Throw New Exception("Tabelle " & obj.tableName & " wurde nicht gefunden.")
                        IDs.Add(executeWrite(obj, cmd, conn, _currentTrans))
                        cmds.Add(New KeyValuePair(Of BaseClassData, SqlCommand)(obj, cmd))
                    Next
                    _currentTrans.Commit()
                    For i As Integer = 0 To cmds.Count - 1
                        updateLocalRow(cmds(i).Key, cmds(i).Value, IDs(i))
                        cmds(i).Key.AcceptChanges()
                    Next
                    Return True
                Catch
                    _currentTrans.Rollback()
                    ' IDs given inside the rolled-back transaction do not exist.
                    For Each kv In cmds
                        If kv.Value.CommandText.StartsWith("INSERT") Then setKeyToNothing(kv.Key)
                    Next
                    Throw
                End Try
            End Using
        Catch ex As Exception
            LogManager.logError(ex, "Fehler beim Schreiben von " & objList.Count & " Objekten.", True, True)
        Finally
            _currentConn = Nothing
            _currentTrans = Nothing
        End Try
        Return False
    End Function

    Private Shared Sub setKeyToNothing(obj As BaseClassData)
        Dim keyName As String = obj.tableName & "ID"
        Dim pi As PropertyInfo = obj.GetType.GetProperties(BindingFlags.Public Or BindingFlags.Instance).FirstOrDefault(Function(p) p.CanWrite AndAlso p.GetIndexParameters.Length = 0 AndAlso String.Equals(p.Name, keyName, StringComparison.OrdinalIgnoreCase))
        If Not IsNothing(pi) Then pi.SetValue(obj, Nothing, Nothing)
    End Sub

    Public Function DeleteObject(obj As BaseClassData, Optional useCurrentConn As Boolean = False) As Boolean
        If IsNothing(obj) OrElse Not obj.ID.HasValue Then Return False
        Dim cmd As SqlCommand = getWriteCommand(obj, True)
        Try
            Dim affected As Integer
            If useCurrentConn AndAlso Not IsNothing(_currentConn) Then
                cmd.Connection = _currentConn
                cmd.Transaction = _currentTrans
                affected = cmd.ExecuteNonQuery()
            Else
                Using conn As New SqlConnection(writeConnectionString)
                    conn.Open()
                    cmd.Connection = conn
                    affected = cmd.ExecuteNonQuery()
                End Using
            End If
            If dsData.Tables.Contains(obj.tableName) AndAlso dsData.Tables(obj.tableName).Columns.Contains(obj.tableName & "ID") Then
                For Each row As DataRow In dsData.Tables(obj.tableName).Select(obj.tableName & "ID = " & obj.ID.Value)
                    dsData.Tables(obj.tableName).Rows.Remove(row)
                Next
            End If
            Return affected > 0
        Catch ex As Exception
            LogManager.logError(ex, "Fehler beim Löschen von " & obj.tableName & " " & obj.ID, True, True)
        End Try
        Return False
    End Function

#End Region

End Class
