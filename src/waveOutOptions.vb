''' <summary>
''' Pairs an output device's display name with its identifier string.
''' </summary>
Public Class WaveOutOptions
    Public FriendlyName As String
    Public ID As String
End Class
