' Stand-in for NAudio's MMDevice (a WASAPI endpoint): one file of the device folder. ID and
' FriendlyName are both the device's name (the file name without extension).
Namespace NAudio.CoreAudioApi
    Public Class MMDevice
        Friend ReadOnly Property FilePath As String

        Friend Sub New(file As String)
            FilePath = file
        End Sub

        Public ReadOnly Property ID As String
            Get
                Return Path.GetFileNameWithoutExtension(FilePath)
            End Get
        End Property

        Public ReadOnly Property FriendlyName As String
            Get
                Return ID
            End Get
        End Property
    End Class
End Namespace
