' Stand-in for the namespace CrystalDecisions.Shared of the Crystal Reports runtime (IConnectionInfo,
' ExportFormatType, CrystalReportsException). Only the members GalveTo calls are here.

Namespace CrystalDecisions.Shared

    ''' <summary>
    ''' A data source connection of a report. The stand-in keeps the values it is given and lists
    ''' them in the report output.
    ''' </summary>
    Public Interface IConnectionInfo
        Sub SetConnection(server As String, database As String, useIntegratedSecurity As Boolean)
        Sub SetConnection(server As String, database As String, user As String, password As String)
    End Interface

    ''' <summary>
    ''' Target format of ReportDocument.ExportToDisk.
    ''' </summary>
    Public Enum ExportFormatType
        PortableDocFormat
    End Enum

    ''' <summary>
    ''' Raised by the stand-in when a report cannot be loaded, exported or printed.
    ''' </summary>
    Public Class CrystalReportsException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(message As String, innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class

    ''' <summary>
    ''' The connection a loaded report holds. The password is not kept.
    ''' </summary>
    Friend Class ConnectionInfo
        Implements IConnectionInfo

        Friend Property Server As String = ""
        Friend Property Database As String = ""
        Friend Property UserName As String = ""
        Friend Property IntegratedSecurity As Boolean

        Public Sub SetConnection(server As String, database As String, useIntegratedSecurity As Boolean) Implements IConnectionInfo.SetConnection
            Me.Server = server
            Me.Database = database
            Me.IntegratedSecurity = useIntegratedSecurity
            Me.UserName = ""
        End Sub

        Public Sub SetConnection(server As String, database As String, user As String, password As String) Implements IConnectionInfo.SetConnection
            Me.Server = server
            Me.Database = database
            Me.IntegratedSecurity = False
            Me.UserName = user
        End Sub

        Public Overrides Function ToString() As String
            If String.IsNullOrEmpty(Server) AndAlso String.IsNullOrEmpty(Database) Then Return "(wie im Report gespeichert)"
            Return Server & " / " & Database & If(IntegratedSecurity, " (Windows-Anmeldung)", " (Benutzer " & UserName & ")")
        End Function
    End Class

End Namespace
