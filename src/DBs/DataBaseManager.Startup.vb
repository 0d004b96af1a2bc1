' Sets up foreign-key relations in the shared DataSet that DBDictionary holds for one root
' namespace, and starts that namespace's configured special queries and table list. SetDBRelation
' reads the constraint list from up to two connection strings on its first call and caches it in
' dsData; later calls reuse that cache. On each call it adds DataRelations for one table, but only
' for partners already in dsData. The two startup helpers pass the namespace's own specialQueries
' or tableList to DoSpecialQueries or DoTableList.
Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports CrystalDecisions
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Data.SqlClient

Namespace DBs
Partial Public Class DataBaseManager


    ''' <summary>
    ''' Builds DataRelations for loadedQueryStruct.tableName from the cached constraint rows,
    ''' fetching and caching those rows first if dsData lacks "ConstraintList". Every failure is
    ''' logged rather than thrown.
    ''' </summary>
    Private Shared Sub SetDBRelation(RootNameSpace As String, loadedQueryStruct As queryStruct)
        Try
            If Not DBDictionary(RootNameSpace).dsData.Tables.Contains("ConstraintList") Then
                ' add variables for Constraints handling
                Dim ConstraintTable_TG1 As New DataTable
                ' Both tables start as empty, unnamed DataTables, so an empty connection string
                ' leaves its table empty instead of Nothing.
                Dim ConstraintTable_TG2 As New DataTable
                Try
                    Dim ConnectionString As String = DBDictionary(RootNameSpace).Config.ConnectionString
                    Dim WiWaConnectionString As String = DBDictionary(RootNameSpace).Config.WiWaConnectionString
                    If Not String.IsNullOrEmpty(ConnectionString) Then
                        ConstraintTable_TG1 = getConstraints(ConnectionString) 'Get Constraints
                    End If
                    If Not String.IsNullOrEmpty(WiWaConnectionString) Then
                        ConstraintTable_TG2 = getConstraints(WiWaConnectionString) 'Get Constraints
                    End If
                Catch ex As Exception
                    LogManager.logError(ex, "Error trying to set relations '" & RootNameSpace & "'. ", True, True)
                End Try
                Try
                    If Not IsNothing(ConstraintTable_TG1) And Not IsNothing(ConstraintTable_TG2) Then
                        ' add Constraint tables to dsData object
                        ConstraintTable_TG2.Merge(ConstraintTable_TG1)
                        If ConstraintTable_TG2.TableName = "" Then
                            ConstraintTable_TG2.TableName = ConstraintTable_TG1.TableName
                        End If
                        ' A copy is added so the cached table is separate from the local one; if a
                        ' table of that name already exists, the new rows are merged into it.
                        If Not DBDictionary(RootNameSpace).dsData.Tables.Contains(ConstraintTable_TG2.TableName) Then
                            DBDictionary(RootNameSpace).dsData.Tables.Add(ConstraintTable_TG2.Copy)
                        Else
                            DBDictionary(RootNameSpace).dsData.Tables(ConstraintTable_TG2.TableName).Merge(ConstraintTable_TG2)
                        End If
                    ElseIf IsNothing(ConstraintTable_TG1) And Not IsNothing(ConstraintTable_TG2) AndAlso ConstraintTable_TG2.TableName <> "" Then
                        If Not DBDictionary(RootNameSpace).dsData.Tables.Contains(ConstraintTable_TG2.TableName) Then
                            DBDictionary(RootNameSpace).dsData.Tables.Add(ConstraintTable_TG2.Copy)
                        Else
                            DBDictionary(RootNameSpace).dsData.Tables(ConstraintTable_TG2.TableName).Merge(ConstraintTable_TG2)
                        End If
                    ElseIf Not IsNothing(ConstraintTable_TG1) And IsNothing(ConstraintTable_TG2) Then
                        ' add Constraint tables to dsData object
                        If Not DBDictionary(RootNameSpace).dsData.Tables.Contains(ConstraintTable_TG1.TableName) Then
                            DBDictionary(RootNameSpace).dsData.Tables.Add(ConstraintTable_TG1.Copy)
                        Else
                            DBDictionary(RootNameSpace).dsData.Tables(ConstraintTable_TG1.TableName).Merge(ConstraintTable_TG1)
                        End If
                    End If
                Catch ex As Exception
                    LogManager.logError(ex, "Error while merging constraint tables to dsData Object. ", True, True)
                End Try
            End If
            If DBDictionary(RootNameSpace).dsData.Tables.Contains("ConstraintList") Then

                Try


                    ' create a DataRelation
                    For Each row As DataRow In DBDictionary(RootNameSpace).dsData.Tables("ConstraintList").Select("FK_TABLE_NAME = '" & loadedQueryStruct.tableName & "' OR PK_TABLE_NAME = '" & loadedQueryStruct.tableName & "'")
                        ' A relation name already in dsData is skipped, because adding a duplicate
                        ' name to Relations throws.
                        If DBDictionary(RootNameSpace).dsData.Relations.Contains(row("FK_CONSTRAINT_NAME")) Then
                            Continue For
                        End If
                        If DBDictionary(RootNameSpace).dsData.Tables.Contains(row("PK_TABLE_NAME")) Then
                            If DBDictionary(RootNameSpace).dsData.Tables.Contains(row("FK_TABLE_NAME")) Then
                                ' Both the parent and child columns must already be present. A
                                ' relation skipped here can be added on a later call for the
                                ' partner table, because the constraint rows stay cached.
                                Dim CheckForExistingRelation As Boolean = (DBDictionary(RootNameSpace).dsData.Tables(row("PK_TABLE_NAME")).Columns.Contains(row("PK_COLUMN_NAME")) _
                        And DBDictionary(RootNameSpace).dsData.Tables(row("FK_TABLE_NAME")).Columns.Contains(row("FK_COLUMN_NAME")))
                                If CheckForExistingRelation Then
                                    Try
                                        ' Relations.Add with a name and two columns also creates
                                        ' the matching unique and foreign-key constraints. A
                                        ' failure for one row does not stop the remaining rows.
                                        DBDictionary(RootNameSpace).dsData.Relations.Add(row("FK_CONSTRAINT_NAME"),
                                                                    DBDictionary(RootNameSpace).dsData.Tables(row("PK_TABLE_NAME")).Columns(row("PK_COLUMN_NAME")),
                                                                    DBDictionary(RootNameSpace).dsData.Tables(row("FK_TABLE_NAME")).Columns(row("FK_COLUMN_NAME")))
                                    Catch ex As Exception

                                    End Try
                                End If
                            End If
                        End If
                    Next
                Catch ex As Exception
                    LogManager.logError(ex, "Relations could not be set. ", True, True)
                End Try

            End If

        Catch ex As Exception
            LogManager.logError(ex, "Relations could not be set. ", True, True)

        End Try
    End Sub

    ''' <summary>
    ''' Runs the namespace's own specialQueries list; createLocal is passed through unchanged.
    ''' </summary>
    Private Shared Sub DoSpecialQueriesAtStartup(RootNameSpace As String, Optional createLocal As Boolean = False)
        DoSpecialQueries(RootNameSpace, DBDictionary(RootNameSpace).specialQueries, createLocal, Nothing, False, False)
    End Sub
    ''' <summary>
    ''' Runs the namespace's own tableList in the same way, with createLocal passed through.
    ''' </summary>
    Private Shared Sub DoTableListAtStartup(RootNameSpace As String, Optional createLocal As Boolean = False)
        DoTableList(RootNameSpace, DBDictionary(RootNameSpace).tableList, createLocal, Nothing, False, False)
    End Sub

End Class


End Namespace
