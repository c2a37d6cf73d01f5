' Stand-in for the AddEmailLib SMTP component (a COM component that can't be had here). It has
' only the members that the send page uses and really sends, handing the work to MailKit.
Imports System.Net
Imports MailKit.Net.Smtp
Imports MailKit.Security
Imports MimeKit

Public Class SmtpMailClass

    Public SmtpServer As String
    Public SmtpPort As Int32
    Public SmtpSSL As Boolean = False
    Public SmtpUsername As String
    Public SmtpPassword As String
    Public SmtpSPA As Boolean = False

    ' Sends one plain-text message. Returns 0 when it was sent; otherwise the server's reply code
    ' where it gave one, else 1, with the failure's text in errMsg.
    Public Function SimpleSend(ByVal from As String, ByVal [to] As String, ByVal subject As String, _
            ByVal message As String, ByRef errMsg As String) As Int32
        errMsg = ""
        Try
            Dim mail As New MimeMessage()
            mail.From.Add(MailboxAddress.Parse(from))
            mail.To.Add(MailboxAddress.Parse([to]))
            mail.Subject = subject
            mail.Body = New TextPart("plain") With {.Text = message}

            ' SSL means an encrypted connection: SSL on connect on port 465, STARTTLS on others.
            Dim options As SecureSocketOptions = SecureSocketOptions.None
            If (SmtpSSL) Then
                options = If(SmtpPort = 465, SecureSocketOptions.SslOnConnect, SecureSocketOptions.StartTls)
            End If

            Using client As New SmtpClient()
                client.Connect(SmtpServer, SmtpPort, options)
                Dim credentials As New NetworkCredential(SmtpUsername, SmtpPassword)
                If (SmtpSPA) Then
                    client.Authenticate(New SaslMechanismNtlm(credentials))
                ElseIf (Not String.IsNullOrEmpty(SmtpUsername)) Then
                    client.Authenticate(credentials)
                End If
                client.Send(mail)
                client.Disconnect(True)
            End Using
            Return 0
        Catch ex As SmtpCommandException
            errMsg = ex.Message
            Return CInt(ex.StatusCode)
        Catch ex As Exception
            errMsg = ex.Message
            Return 1
        End Try
    End Function

End Class
