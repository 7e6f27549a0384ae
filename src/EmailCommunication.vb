' Sends one email through an authenticated SMTP server and returns True only when the send
' completes, never throwing. A missing server, address list, user name or Jelszo returns False
' before any connection and logs an information entry on DXO. Every other failure, including
' cancellation through CT, is caught, logged as an error on DXO and also returns False.
Imports System.Net.Mail
Imports System.Threading

Public Class EmailCommunication


    Public Shared Async Function SendEmail(DXO As _BL_GENERICITem_BaseClass, EmailServer As String, SEC___UserName As String, Jelszo As String, EmailAddresses As String, EmailSubject As String, EmailTemplate As String, AttachmentPath As String, CT As CancellationToken) As Task(Of Boolean)
        Dim mess As New MailMessage
        Try

            If EmailServer Is Nothing OrElse EmailAddresses Is Nothing OrElse SEC___UserName Is Nothing OrElse Jelszo Is Nothing Then
                DXO.DXstatus.Add(C_Message.Level.xInformation, "Some required parameters do not exist for sending email, skipping send", C_Message.InteractionLevel.TechnicalSilent)
                Return False
            End If
            Using Client As New SmtpClient(EmailServer)
                With Client
                    ' Port 587 with EnableSsl set makes SmtpClient upgrade the connection with
                    ' STARTTLS before it sends the credentials.
                    .Port = 587
                    .Credentials = New System.Net.NetworkCredential(SEC___UserName, Jelszo)
                    .EnableSsl = True

                End With
                With mess

                    .From = New MailAddress(SEC___UserName)
                    For Each EMA As String In (EmailAddresses.Trim(";"c).Split(";"c).ToList)
                        .To.Add(EMA)
                    Next
                    .Subject = EmailSubject
                    .Body = EmailTemplate
                    If DXC.NZ(AttachmentPath, "").Trim <> "" Then
                        Dim data As New System.Net.Mail.Attachment(AttachmentPath)
                        .Attachments.Add(data)
                    End If
                    ' A body such as "<p>Hi</p>" is sent as HTML, while "Hi <b>x</b>" does not
                    ' start with "<" and goes as plain text.
                    .IsBodyHtml = .Body.Trim.StartsWith("<") And .Body.Trim.EndsWith(">")
                End With
                Await Client.SendMailAsync(mess, CT)
            End Using


        Catch ex As Exception

            Dim MessageText As String = "Cannot Send Email"
            DXO.DXstatus.Add(C_Message.Level.xError, MessageText, ex.ToString, C_Message.InteractionLevel.TechnicalSilent)


            Return False
        Finally
            ' Runs on every path, including the early return, so the message and its attachments
            ' are disposed.
            mess.Dispose()
        End Try
        Return True
    End Function


End Class
