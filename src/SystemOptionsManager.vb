Imports GalveTo.Configs
Imports GalveTo.DBs

''' <summary>
''' System options from table SysOpt (columns Name, Value); an option without a row keeps its default.
''' </summary>
Public Class SystemOptionsManager

    ''' <summary>Value of the SysOpt row with this name, or Nothing.</summary>
    Public Shared Function getOption(optionName As String, Optional RootNameSpace As String = "") As String
        Try
            ' An empty or missing namespace falls back to the configured RootNameSpace.
            If String.IsNullOrEmpty(RootNameSpace) Then RootNameSpace = GalveToConfig.RootNameSpace
            ' The SysOpt table is fetched on every call, and this class caches nothing, so each
            ' property read goes back to the table.
            Dim tab As DataTable = CType(DataBaseManager.DataBase(RootNameSpace).getTable(GalveToDB.TAB.SysOpt), DataTable)
            ' No table, or no Name column, gives Nothing, which the typed getters turn into their
            ' defaults.
            If IsNothing(tab) OrElse Not tab.Columns.Contains("Name") Then Return Nothing
            ' Single quotes are doubled, so a name containing one still matches as a literal in
            ' the Select expression. With duplicate names the first row wins.
            Dim row As DataRow = tab.Select("Name = '" & optionName.Replace("'", "''") & "'").FirstOrDefault
            If IsNothing(row) OrElse IsDBNull(row("Value")) Then Return Nothing
            Return CStr(row("Value"))
        Catch ex As Exception
            ' Any failure is logged at debug level and ends as Nothing, so a read error falls back
            ' to the caller's default.
            LogManager.logDebug("Systemoption " & optionName & " nicht lesbar: " & ex.Message, True, Nothing)
        End Try
        Return Nothing
    End Function

    Private Shared Function getBoolean(optionName As String, defaultValue As Boolean) As Boolean
        Dim result As Boolean
        ' Boolean.TryParse accepts true or false in any case. Nothing fails here and falls through
        ' to the next check.
        If Boolean.TryParse(getOption(optionName), result) Then Return result
        Dim number As Integer
        ' Integers also count: 0 is False and any other integer is True. For example "1" gives
        ' True, while "yes" gives the default.
        If Integer.TryParse(getOption(optionName), number) Then Return number <> 0
        Return defaultValue
    End Function

    Private Shared Function getKey(optionName As String, defaultValue As Key) As Key
        Dim result As Key
        ' Key names are matched ignoring case, so "f3" gives Key.F3. A missing option fails the
        ' parse and keeps the default.
        If [Enum].TryParse(Of Key)(getOption(optionName), True, result) Then Return result
        Return defaultValue
    End Function

    Private Shared Function getString(optionName As String, defaultValue As String) As String
        Dim result As String = getOption(optionName)
        ' Only a missing row or a NULL value brings the default. An empty stored value is returned
        ' as it is.
        Return If(IsNothing(result), defaultValue, result)
    End Function

    Public Shared ReadOnly Property isACLEnabled As Boolean
        Get
            Return getBoolean("isACLEnabled", True)
        End Get
    End Property

    Public Shared ReadOnly Property HideFooterButtons As Boolean
        Get
            Return getBoolean("HideFooterButtons", False)
        End Get
    End Property

    Public Shared ReadOnly Property SaveKey As Key
        Get
            Return getKey("SaveKey", Key.S)
        End Get
    End Property

    Public Shared ReadOnly Property SearchKey As Key
        Get
            Return getKey("SearchKey", Key.F3)
        End Get
    End Property

    Public Shared ReadOnly Property ArticleInfoKey As Key
        Get
            Return getKey("ArticleInfoKey", Key.F4)
        End Get
    End Property

    Public Shared ReadOnly Property DefaultPDFPrinter As String
        Get
            Return getString("DefaultPDFPrinter", "")
        End Get
    End Property

    ''' <summary>Folder for created PDF files, ending with a backslash.</summary>
    Public Shared ReadOnly Property DefaultPDFFolder As String
        Get
            Dim folder As String = getString("DefaultPDFFolder", IO.Path.GetTempPath)
            ' A trailing backslash is added only when missing: C:\PDF becomes C:\PDF\.
            Return If(folder.EndsWith("\"), folder, folder & "\")
        End Get
    End Property

    Public Shared ReadOnly Property MailAddressVELNEVIA As String
        Get
            Return getString("MailAddressVELNEVIA", "")
        End Get
    End Property

    Public Shared ReadOnly Property SystemMessage As String
        Get
            Return getString("SystemMessage", "")
        End Get
    End Property

    Public Shared ReadOnly Property SystemMessageHistory As String
        Get
            Return getString("SystemMessageHistory", "")
        End Get
    End Property

    ''' <summary>Report file of a document when no print relation names one (option DefaultReport_&lt;name&gt;);
    ''' without the option the transport reports use the placeholder Reports\Transport.rpt shipped beside the program.</summary>
    Public Shared Function GetDefaultReport(documentName As RBPrint.ReportName) As String
        ' Report names beginning with Transport default to Reports\Transport.rpt under the
        ' program's base directory. Every other name defaults to Nothing.
        Dim shippedReport As String = If(documentName.ToString.StartsWith("Transport"), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Reports", "Transport.rpt"), Nothing)
        ' The option name is DefaultReport_ followed by the enum member's name.
        Return getString("DefaultReport_" & documentName.ToString, shippedReport)
    End Function

End Class
