Imports System.Text
Imports EmergencyPlayer

''' <summary>
''' The service's start and what it joins: units, control ports, the Axia node and mail, and the
''' audio chain the units build (delay buffer, mixer inputs, output tap).
''' </summary>
Public Class StartTests
    ''' <summary>
    ''' Two units start from one settings file. The control port must list both by name. After Stop,
    ''' the port must refuse connections and the stopped units' timers must not begin a scheduled
    ''' event.
    ''' </summary>
    <Fact>
    Public Sub StartServesBothUnitsAndStopFreesThePort()
        ' Writes one second of a 0.5 tone at 440 Hz as the capture input. The playback path it
        ' returns is not needed here.
        NewDevices(1, 0.5, 440)
        Dim port = FreePort()
        ' An audio event due after the stop: the stopped unit's timers must not start it.
        Dim due = Date.Now.AddSeconds(4)
        Dim north = UnitSettings(NextPlayerId(), "North")
        ' The schedule must be set before TestService is built, because its constructor writes
        ' settings.json from this object. The times use the sortable "s" format, which is local
        ' time with no offset.
        north("AudioPlayEvent") = JArray.Parse("[{""Name"": ""News"", ""StartTime"": """ & due.ToString("s") & """, ""EndTime"": """ & due.AddHours(1).ToString("s") & """}]")
        Dim service As New TestService(Settings(port, north, UnitSettings(NextPlayerId(), "South")))
        service.Start()
        Using client As New LineClient(port)
            ' Reads what arrives until END; both unit names must be in that reply.
            Dim units = client.SendAndWait("GET EmergencyPlayerUnits", "END")
            Assert.Contains("NAME=North", units)
            Assert.Contains("NAME=South", units)
        End Using
        service.Stop()
        ' After Stop, a connect to the freed port must throw SocketException.
        Assert.Throws(Of SocketException)(Function() New TcpClient("127.0.0.1", port))
        ' Polls until 1.5 s past the event's start, for at most 10 s. By then any timer still
        ' running would have had time to begin the event.
        WaitUntil(Function() Date.Now > due.AddSeconds(1.5), 10)
        ' The unit must still be AUTO_IDLE, so the event did not start after the stop.
        Assert.Equal(EmergencyPlayerUnit.Player_State.AUTO_IDLE, service.Units(0).PlayerState)
    End Sub

    <Fact>
    Public Sub WasapiOutputOpensTheStoredEndpointId()
        Dim output = NewDevices(1, 0.5, 440)
        Dim unit = UnitSettings(NextPlayerId())
        ' Adds WaveOutMode 1 to the unit's settings, placed ahead of WaveOutDeviceID.
        unit.Property("WaveOutDeviceID").AddBeforeSelf(New JProperty("WaveOutMode", 1))
        Dim service As New TestService(Settings(FreePort(), unit))
        service.Start()
        Try
            ' Opening the output must leave the stored id as "out1".
            Assert.Equal("out1", service.Units(0).WaveOutDeviceID)
            Thread.Sleep(1500)
            ' After 1.5 s, some 100 ms window of the playback file must peak above 0.4, near the
            ' 0.5 input tone.
            Assert.Contains(OutputPeaks(output), Function(p) p > 0.4)
        Finally
            service.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub TheOutputTapHandsOnTheBytesReadFromTheOffset()
        ' ReadFully False lets Read return only the 4 buffered bytes instead of padding the 8
        ' requested with silence.
        Dim source As New BufferedWaveProvider(New WaveFormat(48000, 16, 2)) With {.ReadFully = False}
        source.AddSamples(New Byte() {1, 2, 3, 4}, 0, 4)
        Dim tap As New PostStreamingProvider(source)
        Dim handed As Byte() = Nothing
        ' The handler copies from the start of e.Buffer. It therefore sees 1, 2, 3, 4 only if the
        ' tap hands on a buffer that begins at the bytes just read, not the caller's array, whose
        ' first four bytes are zero.
        AddHandler tap.DataAvailable, Sub(sender, e) handed = e.Buffer.Take(e.BytesRecorded).ToArray()
        ' Asks for 8 bytes at offset 4 of a 12-byte array; only the 4 buffered bytes come back.
        Assert.Equal(4, tap.Read(New Byte(11) {}, 4, 8))
        Assert.Equal(New Byte() {1, 2, 3, 4}, handed)
    End Sub

    <Fact>
    Public Sub AWaveInputMixesAsFloatSamples()
        ' One 16-bit stereo frame: 0.5 left, -0.5 right.
        Dim pcm As New BufferedWaveProvider(New WaveFormat(48000, 16, 2))
        pcm.AddSamples(New Byte() {0, 64, 0, 192}, 0, 4)
        ' MixingSampleProvider mixes only IEEE float inputs, so mixerInput must present the 16-bit
        ' PCM provider as float samples.
        Dim mixer As New SampleProviders.MixingSampleProvider({New mixerInput(pcm, mixerInput.inputType.asset)})
        Dim output(3) As Byte
        ' The float mix is converted back to 16-bit; 4 bytes is exactly one stereo frame.
        Assert.Equal(4, New SampleProviders.SampleToWaveProvider16(mixer).Read(output, 0, 4))
        ' SampleToWaveProvider16 scales by 32767 and truncates. So 0.5 gives 16383.5, stored as
        ' 16383, and -0.5 gives -16383.
        Assert.Equal({16383S, -16383S}, {BitConverter.ToInt16(output, 0), BitConverter.ToInt16(output, 2)})
    End Sub

    <Fact>
    Public Sub DumpingTheDelayKeepsLessThanTheOffset()
        Dim format As New WaveFormat(48000, 16, 2)
        Dim delay As New DelayBuffer(format, 200)
        ' 100 ms held, under the 200 ms kept: nothing is skipped.
        delay.AddSamples(New Byte(19199) {}, 0, 19200)
        ' At 48000 Hz, 16-bit stereo, one second is 192000 bytes. The 19200 bytes added are
        ' therefore 100 ms, below the 38400 bytes of the 200 ms offset, and the dump must leave
        ' all of them.
        delay.DumpTime(format, 1000, 5000)
        Assert.Equal(19200, delay.BufferedBytes)
    End Sub

    <Fact>
    Public Sub SilentInputPlaysThePlaylistUntilTheInputReturns()
        ' Tone at 0.8, four seconds of silence, tone again; the track is a quieter tone at 0.2.
        Dim output = NewDevices(2, 0.8, 440, 4, 0, 0, 4, 0.8, 440)
        Dim port = FreePort()
        Dim player = NextPlayerId()
        Dim service As New TestService(Settings(port, UnitSettings(player)))
        ' Written after TestService is built, because its constructor deletes the PlayLists
        ' folder. The 10 s track at 0.2 and 1000 Hz runs longer than the 4 s gap in the input.
        WriteWav(Path.Combine(PlayListFolder(player), "track.wav"), 44100, 10, 0.2, 1000)
        service.Start()
        Try
            Using client As New LineClient(port)
                ' With SilenceTimeout 1 from UnitSettings, the silent stretch must bring the
                ' AUTO_PLAY state line within 10 s.
                client.WaitFor("PLAYER_" & player & ".PLAYERSTATE=AUTO_PLAY", 10)
                Assert.Equal(EmergencyPlayerUnit.Player_State.AUTO_PLAY, service.Units(0).PlayerState)
                ' AUTO_IDLE is searched for only in text received after this point, so an idle
                ' line sent before playback cannot satisfy the wait.
                Dim afterPlay = client.Text.Length
                client.WaitFor("PLAYER_" & player & ".PLAYERSTATE=AUTO_IDLE", 10, afterPlay)
                Assert.Equal(EmergencyPlayerUnit.Player_State.AUTO_IDLE, service.Units(0).PlayerState)
            End Using
            Dim peaks = OutputPeaks(output)
            ' The first window above 0.7 marks the input tone.
            Dim firstTone = peaks.FindIndex(Function(p) p > 0.7)
            Assert.True(firstTone >= 0, "the input tone reaches the output")
            ' A later window between 0.15 and 0.3 matches the 0.2 track level, showing the track
            ' reached the output after the input did.
            Assert.Contains(peaks.Skip(firstTone), Function(p) p > 0.15 AndAlso p < 0.3)
        Finally
            service.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub ModeChangeSendsTheGpiLineToTheAxiaNode()
        NewDevices(1, 0.5, 440)
        Dim port = FreePort()
        Dim player = NextPlayerId()
        Dim unit = UnitSettings(player)
        ' Status port 7 with Pin2 set to manual. The GPI line expected below has L in the second
        ' of its five pin places.
        unit("StatusPorts") = JArray.Parse("[{""Port"": 7, ""Pin2"": ""manual""}]")
        ' Qualified because VB names ignore case, so the local settings would otherwise collide
        ' with the module function.
        Dim settings = TestHost.Settings(port, unit)
        ' AxiaNode writes the Axia entry into settings, so it must run before TestService writes
        ' settings.json.
        Dim node = AxiaNode(settings)
        Dim service As New TestService(settings)
        service.Start()
        Try
            Using client As New LineClient(port)
                ' The login is confirmed before the mode command is sent.
                client.SendAndWait("LOGIN user", "USER LOGGED IN")
                client.SendAndWait("SET PLAYER_" & player & ".CONTROL=MANUAL", "MODE=MANUAL")
            End Using
            ' ReadNodeUntil accepts the service's connection and reads until the exact
            ' CRLF-terminated GPI line appears; its 8 s read timeout throws otherwise.
            Assert.Contains("GPI 7 xLxxx" & vbCrLf, ReadNodeUntil(node, Function(text) text.Contains("GPI 7 xLxxx" & vbCrLf)))
        Finally
            service.Stop()
            node.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub ModeChangeMailsTheUnitsEmailGroup()
        NewDevices(1, 0.5, 440)
        ' Port 0 lets the system pick a free port. The listener starts before the service, so the
        ' service's connection waits in the queue until ReceiveMail accepts it.
        Dim smtp As New TcpListener(Net.IPAddress.Loopback, 0)
        smtp.Start()
        Dim port = FreePort()
        Dim player = NextPlayerId()
        Dim unit = UnitSettings(player, "U" & player)
        unit("EmailGroup") = "group-1"
        Dim settings = TestHost.Settings(port, unit)
        ' Set before TestService writes settings.json. The unit's EmailGroup matches the group's
        ' _guid, whose address is onair@localhost.
        settings("EmailSettings") = JObject.Parse("{""Server"": {""server"": ""127.0.0.1"", ""port"": " & CType(smtp.LocalEndpoint, Net.IPEndPoint).Port & ", ""mailfrom"": ""player@localhost""}, ""emailGroups"": [{""_guid"": ""group-1"", ""address"": ""onair@localhost""}]}")
        Dim service As New TestService(settings)
        service.Start()
        Try
            Using client As New LineClient(port)
                client.SendAndWait("LOGIN user", "USER LOGGED IN")
                ' Send does not wait for a reply; ReceiveMail below blocks until the service
                ' connects.
                client.Send("SET PLAYER_" & player & ".PLAYERMODE=MANUAL")
            End Using
            Dim mail = ReceiveMail(smtp)
            Assert.Contains("RCPT TO:<onair@localhost>", mail)
            ' The subject carries the unit name, U plus the player id, and the new mode.
            Assert.Contains("Subject: Emergency Player - U" & player & " Mode Change:MANUAL", mail)
        Finally
            service.Stop()
            smtp.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' Just enough SMTP to take one message; gives the whole conversation.
    ''' </summary>
    Private Function ReceiveMail(smtp As TcpListener) As String
        Dim conversation As New StringBuilder
        ' AutoFlush sends each reply at once, and NewLine is CRLF because SMTP lines end that way.
        Using connection = smtp.AcceptTcpClient(), stream = connection.GetStream(), reader As New StreamReader(stream), writer As New StreamWriter(stream) With {.AutoFlush = True, .NewLine = vbCrLf}
            ' A stalled client makes ReadLine throw after 10 s rather than hang the test.
            connection.ReceiveTimeout = 10000
            ' The server speaks first, with the 220 greeting.
            writer.WriteLine("220 localhost ESMTP")
            Dim line = reader.ReadLine()
            ' ReadLine returns Nothing when the client closes, which also ends the loop.
            While line IsNot Nothing
                conversation.AppendLine(line)
                If line.StartsWith("EHLO") Then
                    writer.WriteLine("250 localhost")
                ElseIf line = "DATA" Then
                    writer.WriteLine("354 go ahead")
                    ' After 354, every message line, headers included, is recorded until the lone
                    ' dot that ends DATA.
                    Do
                        line = reader.ReadLine()
                        conversation.AppendLine(line)
                    Loop Until line = "."
                    writer.WriteLine("250 queued")
                ElseIf line = "QUIT" Then
                    writer.WriteLine("221 bye")
                    Exit While
                Else
                    ' Any other command, such as MAIL FROM or RCPT TO, is accepted with 250 OK.
                    writer.WriteLine("250 OK")
                End If
                line = reader.ReadLine()
            End While
        End Using
        ' The transcript holds only the client's lines, not the replies.
        Return conversation.ToString()
    End Function
End Class
