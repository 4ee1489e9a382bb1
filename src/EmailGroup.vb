''' <summary>
''' A named set of recipients; address may hold several, separated by commas.
''' </summary>
Public Class EmailGroup
    Public _guid As String = System.Guid.NewGuid.ToString
    Public address As String = ""
End Class
