Imports MimeKit

''' <summary>
''' A notification carrying up to two files; a file that does not exist is left out.
''' </summary>
Public Class EmailMessagewithAttachment
    Inherits EmailMessage

    Public Sub New(server As String, port As Integer, mailto As String, mailfrom As String, body As String, subject As String, file As String, file2 As String)
        MyBase.New(server, port, mailto, mailfrom, body, subject)
        Dim builder As New BodyBuilder With {.TextBody = body}
        For Each attachment In {file, file2}
            If Not String.IsNullOrEmpty(attachment) AndAlso System.IO.File.Exists(attachment) Then builder.Attachments.Add(attachment)
        Next
        msg.Body = builder.ToMessageBody()
    End Sub
End Class
