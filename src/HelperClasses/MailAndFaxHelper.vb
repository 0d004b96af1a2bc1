Imports System.IO
Imports System.Net.Mail

Namespace HelperClasses
    ''' <summary>
    ''' Creates a mail with a document (the PDF of a print) attached. Subject and text come from the
    ''' arguments, else from the user's print relation, else from the document's name. The sender is
    ''' the current user's e-mail address (or the "from" of the mailSettings in GalveTo.exe.config).
    ''' Sent through SMTP (server from the mailSettings) when asked; otherwise saved as an unsent
    ''' .eml draft and opened in the user's mail program.
    ''' </summary>
    Public Class MailAndFaxHelper

        Public Shared Function CreateMail(ByVal filePath As String, ByVal printRelation As PrintRelation, ByVal documentObject As BaseClassData,
                                          ByVal subject As String, ByVal recipient As String, ByVal body As String,
                                          ByVal attachFile As Boolean, ByVal sendViaSMTP As Boolean) As Boolean
            Try
                Dim mail As New MailMessage()
                Dim currentUser As ACLs.Users = ACLs.ACLManager.getCurrentUser(Configs.GalveToConfig.RootNameSpace)
                If Not IsNothing(currentUser) AndAlso Not String.IsNullOrEmpty(currentUser.eMail) Then mail.From = New MailAddress(currentUser.eMail)
                If IsNothing(mail.From) Then
                    LogManager.logInfoMessageBox("Für den Benutzer ist keine E-Mail-Adresse hinterlegt.", "E-Mail erstellen", True, True)
                    Return False
                End If
                ' SmtpClient sends no mail without a recipient, the draft included: without one the
                ' mail goes to the user's own address.
                If Not String.IsNullOrEmpty(recipient) Then
                    mail.To.Add(recipient)
                Else
                    mail.To.Add(mail.From)
                End If

                If String.IsNullOrEmpty(subject) AndAlso Not IsNothing(printRelation) Then subject = printRelation.eMailSubject
                If String.IsNullOrEmpty(subject) AndAlso Not IsNothing(documentObject) Then subject = documentObject.translatedDocumentName
                If String.IsNullOrEmpty(body) AndAlso Not IsNothing(printRelation) Then body = printRelation.eMailMessage
                mail.Subject = If(subject, "")
                mail.Body = If(body, "")
                ' Bodies are HTML (the version info mail breaks its lines with <br />).
                mail.IsBodyHtml = True
                If attachFile AndAlso File.Exists(filePath) Then mail.Attachments.Add(New Attachment(filePath))

                If sendViaSMTP Then
                    Using client As New SmtpClient()
                        client.Send(mail)
                    End Using
                    LogManager.logInfo("E-Mail '" & mail.Subject & "' wurde versendet.", False, True)
                Else
                    ' The pickup folder receives the mail as one .eml file; "X-Unsent" makes the mail
                    ' program open it as a draft to be completed and sent by the user.
                    mail.Headers.Add("X-Unsent", "1")
                    Dim draftFolder As String = Path.Combine(Path.GetTempPath, "GalveTo", "Mail", Guid.NewGuid.ToString)
                    Directory.CreateDirectory(draftFolder)
                    Using client As New SmtpClient() With {.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory, .PickupDirectoryLocation = draftFolder}
                        client.Send(mail)
                    End Using
                    Process.Start(New ProcessStartInfo(Directory.GetFiles(draftFolder, "*.eml").First) With {.UseShellExecute = True})
                End If
                mail.Dispose()
                Return True
            Catch ex As Exception
                LogManager.logError(ex, "Die E-Mail konnte nicht erstellt werden.", True, True)
            End Try
            Return False
        End Function

    End Class
End Namespace
