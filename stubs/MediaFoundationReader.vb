' Stand-in for NAudio's MediaFoundationReader (Windows Media Foundation decoding): chooses a
' reader by the file's content, not its name: RIFF/WAVE -> WaveFileReader, FORM/AIFF ->
' AiffFileReader, MP3 (ID3 tag or frame sync) -> Mp3FileReader (NLayer), FLAC -> decoded by
' Debian's flac (or sox) program into memory, then WaveFileReader. Anything else is refused.
Namespace NAudio.Wave
    Public Class MediaFoundationReader
        Inherits WaveStream

        Private ReadOnly _inner As WaveStream

        Public Sub New(file As String)
            Dim head(11) As Byte
            Using stream As FileStream = IO.File.OpenRead(file)
                stream.Read(head, 0, head.Length)
            End Using
            Dim tag As String = Encoding.ASCII.GetString(head, 0, 4)
            Dim form As String = Encoding.ASCII.GetString(head, 8, 4)
            If tag = "RIFF" AndAlso form = "WAVE" Then
                _inner = ToPcm(New WaveFileReader(file))
            ElseIf tag = "FORM" AndAlso (form = "AIFF" OrElse form = "AIFC") Then
                _inner = New AiffFileReader(file)
            ElseIf tag = "fLaC" Then
                _inner = ToPcm(New WaveFileReader(New MemoryStream(DecodeFlac(file))))
            ElseIf tag.StartsWith("ID3") OrElse (head(0) = &HFF AndAlso (head(1) And &HE0) = &HE0) Then
                _inner = New Mp3FileReader(file)
            Else
                Throw New NotSupportedException("Unknown audio file format: " & file)
            End If
        End Sub

        ' Media Foundation gives PCM or float: other WAV encodings go through the ACM stand-in.
        Private Shared Function ToPcm(wav As WaveFileReader) As WaveStream
            If wav.WaveFormat.Encoding = WaveFormatEncoding.Pcm OrElse wav.WaveFormat.Encoding = WaveFormatEncoding.IeeeFloat Then Return wav
            Try
                Return WaveFormatConversionStream.CreatePcmStream(wav)
            Catch
                wav.Dispose()
                Throw
            End Try
        End Function

        ' Decodes a FLAC file to WAV bytes with flac, or with sox when flac is not installed.
        Private Shared Function DecodeFlac(file As String) As Byte()
            Dim temp As String = Path.GetTempFileName()
            Try
                Dim run As Func(Of String, String, Boolean) =
                    Function(program, args)
                        Try
                            Using p As Process = Process.Start(New ProcessStartInfo(program, args) With {.UseShellExecute = False})
                                p.WaitForExit()
                                Return p.ExitCode = 0
                            End Using
                        Catch ex As ComponentModel.Win32Exception
                            Return False ' program not installed
                        End Try
                    End Function
                Dim quoted As String = """" & file & """"
                If Not run("flac", $"-d -s -f -o ""{temp}"" {quoted}") AndAlso Not run("sox", $"{quoted} -t wav ""{temp}""") Then
                    Throw New NotSupportedException("Could not decode FLAC (flac or sox needed): " & file)
                End If
                Return IO.File.ReadAllBytes(temp)
            Finally
                IO.File.Delete(temp)
            End Try
        End Function

        Public Overrides ReadOnly Property WaveFormat As WaveFormat
            Get
                Return _inner.WaveFormat
            End Get
        End Property

        Public Overrides ReadOnly Property Length As Long
            Get
                Return _inner.Length
            End Get
        End Property

        Public Overrides Property Position As Long
            Get
                Return _inner.Position
            End Get
            Set(value As Long)
                _inner.Position = value
            End Set
        End Property

        Public Overrides Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer
            Return _inner.Read(buffer, offset, count)
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then _inner.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class
End Namespace
