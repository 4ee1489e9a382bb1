' Stand-in for the sound card behind NAudio's winmm and WASAPI classes: a folder of files.
' The folder is $AUDIO_DEVICES, else "devices" beside the program. Capture devices are the WAV
' files in <folder>/in, playback devices the files in <folder>/out. A device's name is its file
' name without extension; names are sorted ordinally, so a name has the same index everywhere.
Namespace NAudio.Wave
    Friend NotInheritable Class AudioDevices
        Private Sub New()
        End Sub

        Public Shared Function Folder() As String
            Dim dir As String = Environment.GetEnvironmentVariable("AUDIO_DEVICES")
            If String.IsNullOrEmpty(dir) Then dir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "devices")
            Return dir
        End Function

        ''' <summary>The device files of "in" (WAV only) or "out" (any extension), sorted by name.</summary>
        Public Shared Function Files(kind As String) As List(Of String)
            Dim dir As String = Path.Combine(Folder(), kind)
            If Not Directory.Exists(dir) Then Return New List(Of String)
            Dim list As List(Of String) = Directory.GetFiles(dir).Where(
                Function(f) Path.GetFileNameWithoutExtension(f) <> "" AndAlso
                    (kind <> "in" OrElse f.EndsWith(".wav", StringComparison.OrdinalIgnoreCase))).ToList()
            list.Sort(Function(a, b) String.CompareOrdinal(Path.GetFileNameWithoutExtension(a), Path.GetFileNameWithoutExtension(b)))
            Return list
        End Function

        Public Shared Function FileAt(kind As String, index As Integer) As String
            Dim list As List(Of String) = Files(kind)
            If index < 0 OrElse index >= list.Count Then
                Throw New ArgumentOutOfRangeException(NameOf(index), $"No {kind} device {index} in {Path.Combine(Folder(), kind)}")
            End If
            Return list(index)
        End Function

        Public Shared Function NameAt(kind As String, index As Integer) As String
            Return Path.GetFileNameWithoutExtension(FileAt(kind, index))
        End Function
    End Class
End Namespace
