''' <summary>
''' The SMTP server mail goes out through and the groups a unit's EmailGroup names.
''' </summary>
Public Class EmailSettings
    Public Class SmtpServerSettings
        Public server As String = ""
        Public port As Integer = 25
        Public mailfrom As String = ""
    End Class

    Public Server As New SmtpServerSettings
    Public emailGroups As New List(Of EmailGroup)
End Class
