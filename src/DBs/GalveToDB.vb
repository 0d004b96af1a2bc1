Imports GalveTo.Configs

Namespace DBs
    ''' <summary>
    ''' The GalveTo database (RootNameSpace "GalveTo"), found by DataBaseManager.FillDictionaries by
    ''' reflection. Names the tables the screens load and translates table names for the UI.
    ''' </summary>
    Public Class GalveToDB
        Inherits BaseDB
        Implements IDataBase, IObjectDataBase

        ''' <summary>Table names in the database.</summary>
        Public Class TAB
            ''' <summary>
            ''' The constant values are the table names used as keys in tableList and
            ''' tableTranslations and passed to getTable and translateTableName. Mandate is named
            ''' here but has no entry in either list, so translateTableName returns it unchanged.
            ''' </summary>
            Public Const Article As String = "Article"
            Public Const ArticleGroup As String = "ArticleGroup"
            Public Const ArticleTrackingNumber As String = "ArticleTrackingNumber"
            Public Const DefaultSize As String = "DefaultSize"
            Public Const Dictionary As String = "Dictionary"
            Public Const Mandate As String = "Mandate"
            Public Const MaterialType As String = "MaterialType"
            Public Const ObjectType As String = "ObjectType"
            Public Const Plate As String = "Plate"
            Public Const PrintRelation As String = "PrintRelation"
            Public Const Site As String = "Site"
            Public Const State As String = "State"
            Public Const StockLocation As String = "StockLocation"
            Public Const StockRotation As String = "StockRotation"
            Public Const SysOpt As String = "SysOpt"
            Public Const Transport As String = "Transport"
            Public Const UNCPath As String = "UNCPath"
            Public Const Users As String = "Users"
            Public Const UserGroup As String = "UserGroup"
            Public Const ACL As String = "ACL"
            Public Const ACLOperation As String = "ACLOperation"
            Public Const ACLResource As String = "ACLResource"
            Public Const Assignment As String = "Assignment"
            Public Const AssignmentType As String = "AssignmentType"
        End Class

        ''' <summary>Seconds between the background refreshes (read by FillDictionaries).</summary>
        Public Shared Property refreshInterval As Integer = 120

        ''' <summary>
        ''' The flags are set per table. Nineteen tables, from SysOpt through StockLocation, carry
        ''' loadDuringStartup. Ten of them carry RefreshTable: Users, UserGroup, ACL, Assignment,
        ''' PrintRelation, MaterialType, Article, StockLocation, Plate and Transport. Plate and
        ''' Transport are marked for refresh without being loaded at startup. StockRotation alone
        ''' sets doNotSaveInLocalObjectList, and ArticleTrackingNumber sets no flag at all. The list
        ''' is Shared, so every instance and the manager see the same entries.
        ''' </summary>
        Public Shared tableList As New List(Of DataBaseManager.queryStruct) From {
            New DataBaseManager.queryStruct With {.tableName = TAB.SysOpt, .loadDuringStartup = True},
            New DataBaseManager.queryStruct With {.tableName = TAB.Users, .loadDuringStartup = True, .RefreshTable = True},
            New DataBaseManager.queryStruct With {.tableName = TAB.UserGroup, .loadDuringStartup = True, .RefreshTable = True},
            New DataBaseManager.queryStruct With {.tableName = TAB.ACL, .loadDuringStartup = True, .RefreshTable = True},
            New DataBaseManager.queryStruct With {.tableName = TAB.ACLOperation, .loadDuringStartup = True},
            New DataBaseManager.queryStruct With {.tableName = TAB.ACLResource, .loadDuringStartup = True},
            New DataBaseManager.queryStruct With {.tableName = TAB.Assignment, .loadDuringStartup = True, .RefreshTable = True},
            New DataBaseManager.queryStruct With {.tableName = TAB.AssignmentType, .loadDuringStartup = True},
            New DataBaseManager.queryStruct With {.tableName = TAB.ObjectType, .loadDuringStartup = True},
            New DataBaseManager.queryStruct With {.tableName = TAB.State, .loadDuringStartup = True},
            New DataBaseManager.queryStruct With {.tableName = TAB.Site, .loadDuringStartup = True},
            New DataBaseManager.queryStruct With {.tableName = TAB.UNCPath, .loadDuringStartup = True},
            New DataBaseManager.queryStruct With {.tableName = TAB.PrintRelation, .loadDuringStartup = True, .RefreshTable = True},
            New DataBaseManager.queryStruct With {.tableName = TAB.DefaultSize, .loadDuringStartup = True},
            New DataBaseManager.queryStruct With {.tableName = TAB.Dictionary, .loadDuringStartup = True},
            New DataBaseManager.queryStruct With {.tableName = TAB.MaterialType, .loadDuringStartup = True, .RefreshTable = True},
            New DataBaseManager.queryStruct With {.tableName = TAB.ArticleGroup, .loadDuringStartup = True},
            New DataBaseManager.queryStruct With {.tableName = TAB.Article, .loadDuringStartup = True, .RefreshTable = True},
            New DataBaseManager.queryStruct With {.tableName = TAB.StockLocation, .loadDuringStartup = True, .RefreshTable = True},
            New DataBaseManager.queryStruct With {.tableName = TAB.Plate, .RefreshTable = True},
            New DataBaseManager.queryStruct With {.tableName = TAB.Transport, .RefreshTable = True},
            New DataBaseManager.queryStruct With {.tableName = TAB.StockRotation, .doNotSaveInLocalObjectList = True},
            New DataBaseManager.queryStruct With {.tableName = TAB.ArticleTrackingNumber}
        }

        ''' <summary>
        ''' Shared like tableList, and it starts empty; nothing in this class adds to it.
        ''' </summary>
        Public Shared specialQueries As New List(Of DataBaseManager.queryStruct)

        ''' <summary>
        ''' OrdinalIgnoreCase makes lookups case-blind, so "plate" and "PLATE" both give "Platte".
        ''' This map serves only translateTableName and is separate from GermanDictionary. That is
        ''' why MaterialType shows as "Materialtyp" here and as "Materialart" through
        ''' GermanDictionary.translate.
        ''' </summary>
        Private Shared ReadOnly tableTranslations As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {TAB.Article, "Artikel"}, {TAB.ArticleGroup, "Artikelgruppe"}, {TAB.ArticleTrackingNumber, "Artikel-Seriennummer"},
            {TAB.DefaultSize, "Standardmaß"}, {TAB.Dictionary, "Wörterbuch"}, {TAB.MaterialType, "Materialtyp"}, {TAB.ObjectType, "Objekttyp"}, {TAB.Plate, "Platte"},
            {TAB.PrintRelation, "Druckzuordnung"}, {TAB.Site, "Standort"},
            {TAB.State, "Status"}, {TAB.StockLocation, "Lagerort"}, {TAB.StockRotation, "Lagerbewegung"},
            {TAB.SysOpt, "Systemoption"}, {TAB.Transport, "Transport"}, {TAB.UNCPath, "Pfad"},
            {TAB.Users, "Benutzer"}, {TAB.UserGroup, "Benutzergruppe"}, {TAB.ACL, "Berechtigung"},
            {TAB.ACLOperation, "Operation"}, {TAB.ACLResource, "Ressource"}, {TAB.Assignment, "Zuordnung"},
            {TAB.AssignmentType, "Zuordnungstyp"}}

        ''' <summary>
        ''' Empty, because the class keeps no per-instance state apart from the Config initializer.
        ''' Everything else sits in shared fields or in BaseDB.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Comes from the shared GalveToConfig. getTable passes it to DataBaseManager.LoadIfNeeded,
        ''' which ties each load to this database.
        ''' </summary>
        Public Overrides ReadOnly Property RootNameSpace As String Implements IDataBase.RootNameSpace
            Get
                Return GalveToConfig.RootNameSpace
            End Get
        End Property

        ''' <summary>Names the table list of this database in dsData ("TableList_" &amp; TableName).</summary>
        Public ReadOnly Property TableName As String
            Get
                ' Fixed text that does not match any TAB table name. initializeMe uses it in its
                ' log line.
                Return "GalveTo"
            End Get
        End Property

        ''' <summary>Connection strings (ConnectionString, WiWaConnectionString) of this database.</summary>
        Public ReadOnly Property Config As GalveToConfig = New GalveToConfig

        ''' <summary>
        ''' Read from the shared GalveToConfig, not from the instance Config property. As a result,
        ''' every GalveToDB instance writes through the same connection string.
        ''' </summary>
        Protected Overrides ReadOnly Property writeConnectionString As String
            Get
                Return GalveToConfig.ConnectionString
            End Get
        End Property

        ''' <summary>
        ''' The table from dsData, loaded (or, with a filter or paging, read) on demand.
        ''' </summary>
        Public Function getTable(tableName As String, Optional filter As String = "", Optional offset As Integer = 0, Optional fetchNext As Integer = 0) As Object Implements IDataBase.getTable
            ' LoadIfNeeded is asked first, with the filter and paging values passed through. When
            ' it returns Nothing, the table already held in dsData is used instead. For example,
            ' if LoadIfNeeded returns Nothing for "Site" and dsData holds Site, the cached Site
            ' table comes back. If neither source has the table, the result is Nothing. It is
            ' typed Object only because the interface demands it; the value is a DataTable or
            ' Nothing.
            Dim result As DataTable = DataBaseManager.LoadIfNeeded(tableName, RootNameSpace, filter, offset, fetchNext)
            If IsNothing(result) AndAlso dsData.Tables.Contains(tableName) Then result = dsData.Tables(tableName)
            Return result
        End Function

        ''' <summary>
        ''' The empty check must come first, because ContainsKey throws on a Nothing key. Null,
        ''' empty and unknown names come back as given. For example, "article" gives "Artikel",
        ''' while "Mandate" gives "Mandate".
        ''' </summary>
        Public Function translateTableName(tableName As String) As String Implements IObjectDataBase.translateTableName
            If Not String.IsNullOrEmpty(tableName) AndAlso tableTranslations.ContainsKey(tableName) Then Return tableTranslations(tableName)
            Return tableName
        End Function

        ''' <summary>Runs after the startup tables are in dsData.</summary>
        Public Sub initializeMe()
            ' The count is taken from dsData when the method is called, so it covers whatever
            ' tables are there at that moment.
            LogManager.logDebug("Datenbank " & TableName & " initialisiert: " & dsData.Tables.Count & " Tabellen geladen.", True, Nothing)
        End Sub

        Public Function IWriteObject(obj As BaseClassData, Optional useCurrentConn As Boolean = False, Optional updateLocalData As Boolean = True) As Integer? Implements IObjectDataBase.WriteObject
            Return WriteObject(obj, useCurrentConn, updateLocalData)
        End Function

        Public Function IWriteObjects(objList As List(Of BaseClassData), Optional useTransaction As Boolean = True) As Boolean Implements IObjectDataBase.WriteObjects
            Return WriteObjects(objList, useTransaction)
        End Function

        Public Function IDeleteObject(obj As BaseClassData, Optional useCurrentConn As Boolean = False) As Boolean Implements IObjectDataBase.DeleteObject
            Return DeleteObject(obj, useCurrentConn)
        End Function

    End Class
End Namespace
