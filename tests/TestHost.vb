Imports System.Text
Imports EmergencyPlayer

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The service as mono-service runs it: settings.json beside the program, then OnStart and OnStop.
''' </summary>
Public Class TestService
    Inherits EmergencyPlayerService

    Public Sub New(settings As JObject)
        log4net.LogManager.ResetConfiguration()
        For Each folder In {"PlayLists", "StationID"}
            If Directory.Exists(Path.Combine(TestHost.BaseDir, folder)) Then Directory.Delete(Path.Combine(TestHost.BaseDir, folder), True)
        Next
        File.WriteAllText(Path.Combine(TestHost.BaseDir, "settings.json"), settings.ToString())
    End Sub

    Public Sub Start()
        OnStart(New String() {})
        log4net.LogManager.GetRepository().Threshold = log4net.Core.Level.Info
    End Sub

    Public Sub [Stop]()
        OnStop()
    End Sub
End Class

''' <summary>
''' A control-protocol client that keeps everything the server sends.
''' </summary>
Public Class LineClient
    Implements IDisposable
    Private client As TcpClient
    Private ReadOnly received As New StringBuilder

    Public Sub New(port As Integer)
        ' The control port opens on its own thread just after the start returns.
        WaitUntil(Function()
                      Try
                          client = New TcpClient("127.0.0.1", port)
                          Return True
                      Catch ex As SocketException
                          Return False
                      End Try
                  End Function, 5)
        Dim reader As New Thread(Sub()
                                     Dim buffer(4095) As Byte
                                     Try
                                         Dim n As Integer = client.GetStream().Read(buffer, 0, buffer.Length)
                                         While n > 0
                                             SyncLock received
                                                 received.Append(Encoding.ASCII.GetString(buffer, 0, n))
                                             End SyncLock
                                             n = client.GetStream().Read(buffer, 0, buffer.Length)
                                         End While
                                     Catch ex As Exception
                                     End Try
                                 End Sub) With {.IsBackground = True}
        reader.Start()
    End Sub

    Public ReadOnly Property Text As String
        Get
            SyncLock received
                Return received.ToString()
            End SyncLock
        End Get
    End Property

    Public Sub Send(line As String)
        Dim data = Encoding.ASCII.GetBytes(line & vbCrLf)
        client.GetStream().Write(data, 0, data.Length)
        Thread.Sleep(150)
    End Sub

    ''' <summary>
    ''' Sends a line and waits for expected to appear in what arrives after it.
    ''' </summary>
    Public Function SendAndWait(line As String, expected As String, Optional seconds As Integer = 5) As String
        Dim start As Integer = Text.Length
        Send(line)
        Return WaitFor(expected, seconds, start)
    End Function

    Public Function WaitFor(expected As String, Optional seconds As Integer = 5, Optional from As Integer = 0) As String
        TestHost.WaitUntil(Function() Text.IndexOf(expected, from) >= 0, seconds)
        Return Text.Substring(from)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        client.Close()
    End Sub
End Class

Public Module TestHost
    Private _nextPlayer As Integer = 0

    Public ReadOnly Property BaseDir As String
        Get
            Return AppDomain.CurrentDomain.BaseDirectory
        End Get
    End Property

    Public Function FreePort() As Integer
        Dim listener As New TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    ''' <summary>
    ''' A new player id for each unit, so units stopped by earlier tests never answer for it.
    ''' </summary>
    Public Function NextPlayerId() As Integer
        _nextPlayer += 1
        Return _nextPlayer
    End Function

    Public Function WaitUntil(condition As Func(Of Boolean), seconds As Double) As Boolean
        Dim deadline = Date.Now.AddSeconds(seconds)
        While Date.Now < deadline
            If condition() Then Return True
            Thread.Sleep(50)
        End While
        Return condition()
    End Function

    ''' <summary>
    ''' Writes a 16-bit stereo WAV of segments (seconds, amplitude, Hz); amplitude 0 is silence.
    ''' </summary>
    Public Sub WriteWav(file As String, rate As Integer, ParamArray segments As Double())
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Using writer As New WaveFileWriter(file, New WaveFormat(rate, 16, 2))
            For s = 0 To segments.Length - 1 Step 3
                For n = 0 To CInt(segments(s) * rate) - 1
                    Dim sample = CSng(segments(s + 1) * Math.Sin(2 * Math.PI * segments(s + 2) * n / rate))
                    writer.WriteSample(sample)
                    writer.WriteSample(sample)
                Next
            Next
        End Using
    End Sub

    ''' <summary>
    ''' A device folder for the stand-in sound card: the capture file in/in1.wav and the playback
    ''' file out/out1.wav. Returns the playback file.
    ''' </summary>
    Public Function NewDevices(ParamArray inputSegments As Double()) As String
        Dim folder = Path.Combine(Path.GetTempPath(), "epdevices_" & Guid.NewGuid.ToString("N"))
        WriteWav(Path.Combine(folder, "in", "in1.wav"), 48000, inputSegments)
        Directory.CreateDirectory(Path.Combine(folder, "out"))
        File.WriteAllBytes(Path.Combine(folder, "out", "out1.wav"), New Byte() {})
        Environment.SetEnvironmentVariable("AUDIO_DEVICES", folder)
        Return Path.Combine(folder, "out", "out1.wav")
    End Function

    Public Function PlayListFolder(playerid As Integer) As String
        Return Path.Combine(BaseDir, "PlayLists", "Player_" & playerid)
    End Function

    Public Function UnitSettings(playerid As Integer, Optional name As String = Nothing) As JObject
        Return New JObject From {
            {"playerid", playerid},
            {"EmergencyPlayerUnitName", If(name, "Unit" & playerid)},
            {"EmergencyPlayerUnitGuid", Guid.NewGuid.ToString},
            {"WaveInDeviceID", "in1"},
            {"WaveOutDeviceID", "out1"},
            {"SilenceTimeout", 1},
            {"StationIDFrequency", 0},
            {"ShuffleMode", False}
        }
    End Function

    Public Function Settings(controlPort As Integer, ParamArray units As JObject()) As JObject
        Return New JObject From {{"ControlPorts", New JArray(controlPort)}, {"Units", New JArray(units)}}
    End Function

    ''' <summary>
    ''' A listener standing in for the Axia node, named in settings as the node to send to.
    ''' </summary>
    Public Function AxiaNode(settings As JObject) As TcpListener
        Dim node As New TcpListener(Net.IPAddress.Loopback, 0)
        node.Start()
        settings("Axia") = New JObject From {{"address", "127.0.0.1"}, {"port", CType(node.LocalEndpoint, Net.IPEndPoint).Port}}
        Return node
    End Function

    ''' <summary>
    ''' Reads what the node's one connection gets until done says it is enough (or times out).
    ''' </summary>
    Public Function ReadNodeUntil(node As TcpListener, done As Func(Of String, Boolean)) As String
        Dim received As New System.Text.StringBuilder
        Dim buffer(1023) As Byte
        Using connection = node.AcceptTcpClient()
            connection.ReceiveTimeout = 8000
            While Not done(received.ToString())
                received.Append(System.Text.Encoding.ASCII.GetString(buffer, 0, connection.GetStream().Read(buffer, 0, buffer.Length)))
            End While
        End Using
        Return received.ToString()
    End Function

    ''' <summary>
    ''' The peaks of the playback file in 100 ms windows, read while the device may still write it.
    ''' </summary>
    Public Function OutputPeaks(file As String) As List(Of Single)
        Dim peaks As New List(Of Single)
        Using stream As New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), reader As New WaveFileReader(stream)
            Dim samples = reader.ToSampleProvider()
            Dim window(reader.WaveFormat.SampleRate * reader.WaveFormat.Channels \ 10 - 1) As Single
            While samples.Read(window, 0, window.Length) = window.Length
                peaks.Add(window.Max(Function(x) Math.Abs(x)))
            End While
        End Using
        Return peaks
    End Function
End Module
