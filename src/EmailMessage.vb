Imports MimeKit

''' <summary>
''' One notification: the smtp:// address of the server (port kept) and the MIME message that
''' SendEmailThread hands to MailKit's SmtpClient.
''' </summary>
Public Class EmailMessage
    Public server As Uri
    Public msg As MimeMessage

    Public Sub New(server As String, port As Integer, mailto As String, mailfrom As String, body As String, subject As String)
        Me.server = New Uri("smtp://" & server & ":" & port)
        msg = New MimeMessage()
        msg.From.Add(MailboxAddress.Parse(mailfrom))
        msg.To.AddRange(InternetAddressList.Parse(mailto))
        msg.Subject = subject
        msg.Body = New TextPart("plain") With {.Text = body}
    End Sub
End Class
