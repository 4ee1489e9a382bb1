Imports EmergencyPlayer

''' <summary>
''' Manual playback, segue points, blackouts, audio events, output silence, the folder scan and
''' asset deletion, each through the started service.
''' </summary>
Public Class JobTests
    ''' <summary>
    ''' Walks manual control through PLAY, NEXT, PREV, STOP and LIVE, checking the unit's state
    ''' after each reply.
    ''' </summary>
    <Fact>
    Public Sub ManualControlPlaysSkipsGoesBackStopsAndReturnsLive()
        Dim output = NewDevices(1, 0.8, 440)
        Dim port = FreePort()
        Dim player = NextPlayerId()
        Dim service As New TestService(Settings(port, UnitSettings(player)))
        ' Two tracks are written before Start, so they are already on disk when the unit begins.
        For Each name In {"a", "b"}
            WriteWav(Path.Combine(PlayListFolder(player), name & ".wav"), 44100, 20, 0.2, 1000)
        Next
        service.Start()
        Dim unit = service.Units(0)
        Try
            Using client As New LineClient(port)
                client.SendAndWait("LOGIN user", "USER LOGGED IN")
                ' In the starting AUTO mode, CONTROL=STOP is refused; the CONTROL=MANUAL that
                ' follows is what allows the later commands.
                Assert.Contains("ERROR IN COMMAND", client.SendAndWait("SET PLAYER_" & player & ".CONTROL=STOP", "ERROR"))
                client.SendAndWait("SET PLAYER_" & player & ".CONTROL=MANUAL", "MANUAL_LIVE")
                client.SendAndWait("SET PLAYER_" & player & ".CONTROL=PLAY", "PLAYERSTATE=MANUAL_PLAY")
                Dim first = unit.nowPlaying.Name
                Thread.Sleep(1500)
                ' Only the last five output peaks are checked, so peaks from before PLAY and the
                ' 1.5 s lead-in do not count.
                Dim peaks = OutputPeaks(output)
                Assert.All(peaks.Skip(peaks.Count - 5), Sub(p) Assert.InRange(p, 0.15F, 0.3F))
                client.SendAndWait("SET PLAYER_" & player & ".CONTROL=NEXT", "PLAYERSTATE=MANUAL_PLAY")
                Dim second = unit.nowPlaying.Name
                ' With two tracks, NEXT must move to the other one, and PREV must come back to the
                ' first.
                Assert.NotEqual(first, second)
                client.SendAndWait("SET PLAYER_" & player & ".CONTROL=PREV", "PLAYERSTATE=MANUAL_PLAY")
                Assert.Equal(first, unit.nowPlaying.Name)
                client.SendAndWait("SET PLAYER_" & player & ".CONTROL=STOP", "PLAYERSTATE=MANUAL_STOPPED")
                ' STOP empties playerList, so no player is kept loaded while the unit is in
                ' MANUAL_STOPPED.
                Assert.Empty(unit.playerList)
                client.SendAndWait("SET PLAYER_" & player & ".CONTROL=LIVE", "PLAYERSTATE=MANUAL_LIVE")
                Assert.Equal(EmergencyPlayerUnit.Player_State.MANUAL_LIVE, unit.PlayerState)
            End Using
        Finally
            service.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' A segue point written in each track's .json sidecar makes the unit load the next track while
    ''' the first fades.
    ''' </summary>
    <Fact>
    Public Sub SeguePointLoadsTheNextTrackWhileTheFirstFades()
        NewDevices(1, 0.5, 440)
        Dim port = FreePort()
        Dim player = NextPlayerId()
        Dim service As New TestService(Settings(port, UnitSettings(player)))
        Dim tracks As New List(Of String)
        For Each name In {"a", "b"}
            Dim track = Path.Combine(PlayListFolder(player), name & ".wav")
            WriteWav(track, 44100, 4, 0.3, 500)
            ' One second into the track: 44100 frames of 4 source bytes.
            File.WriteAllText(Path.ChangeExtension(track, ".json"), "{""segue"": ""176400"", ""markerid"": """"}")
            tracks.Add(Path.GetFullPath(track))
        Next
        service.Start()
        Try
            Using client As New LineClient(port)
                client.SendAndWait("LOGIN user", "USER LOGGED IN")
                client.SendAndWait("SET PLAYER_" & player & ".CONTROL=MANUAL", "MANUAL_LIVE")
                client.SendAndWait("SET PLAYER_" & player & ".CONTROL=PLAY", "MANUAL_PLAY")
            End Using
            ' playerList is read after the client is closed, so the segue is expected to go ahead
            ' without any further commands.
            Dim players = service.Units(0).playerList
            ' Polls for up to 5 until a second player exists; the first must by then have started
            ' its fade.
            Assert.True(WaitUntil(Function() players.Count >= 2, 5), "the segue loads a second track")
            Assert.True(players(0).hasStartedFade)
            ' The test does not fix which track plays first, so each player is checked only for
            ' membership in tracks and for being different from the other.
            Assert.Contains(players(0).FileName, tracks)
            Assert.Contains(players(1).FileName, tracks)
            Assert.NotEqual(players(0).FileName, players(1).FileName)
        Finally
            service.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' The folder's only file is not audio, and after PLAY the unit must still answer commands.
    ''' </summary>
    <Fact>
    Public Sub PlayWithOnlyUnreadableFilesKeepsTheUnitAnswering()
        NewDevices(1, 0.8, 440)
        Dim port = FreePort()
        Dim player = NextPlayerId()
        Dim service As New TestService(Settings(port, UnitSettings(player)))
        Directory.CreateDirectory(PlayListFolder(player))
        File.WriteAllText(Path.Combine(PlayListFolder(player), "broken.wav"), "not a wave file")
        service.Start()
        Try
            Using client As New LineClient(port)
                client.SendAndWait("LOGIN user", "USER LOGGED IN")
                client.SendAndWait("SET PLAYER_" & player & ".CONTROL=MANUAL", "MANUAL_LIVE")
                client.SendAndWait("SET PLAYER_" & player & ".CONTROL=PLAY", "MANUAL_PLAY")
                ' A longer wait of 30 gives the unit time to fail on the broken file before it
                ' answers; the name expected is Unit followed by the player id.
                Assert.Contains("NAME=Unit" & player, client.SendAndWait("GET EmergencyPlayerUnits", "END", 30))
            End Using
        Finally
            service.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' Runs twice: once with the blackout set on the unit as AudioBlackOut, once with it set
    ''' service-wide as GlobalBlackout.
    ''' </summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub BlackoutHoldsTheFallbackBack(globalBlackout As Boolean)
        ' Live for three seconds, then silent; the blackout begins after two.
        NewDevices(3, 0.8, 440, 10, 0, 0)
        Dim port = FreePort()
        Dim player = NextPlayerId()
        ' The window opens 2 s from now and lasts an hour; times use the sortable "s" format,
        ' which has no time zone.
        Dim blackout = JArray.Parse("[{""name"": ""Works"", ""starttime"": """ & Date.Now.AddSeconds(2).ToString("s") & """, ""endtime"": """ & Date.Now.AddHours(1).ToString("s") & """}]")
        Dim unit = UnitSettings(player)
        Dim settings = TestHost.Settings(port, unit)
        If globalBlackout Then settings("GlobalBlackout") = blackout Else unit("AudioBlackOut") = blackout
        ' The edited unit is put back into Units, so the change is in the settings even if
        ' Settings stored a copy of it.
        settings("Units")(0) = unit
        Dim service As New TestService(settings)
        WriteWav(Path.Combine(PlayListFolder(player), "track.wav"), 44100, 5, 0.2, 1000)
        service.Start()
        Using client As New LineClient(port)
            ' The client first waits for the blackout flag, then waits up to 5 for the unit's
            ' state to become AUTO_BLACKOUT.
            client.WaitFor("PLAYER_" & player & ".AUDIOBLACKOUT=TRUE")
            client.WaitFor("PLAYER_" & player & ".PLAYERSTATE=AUTO_BLACKOUT", 5)
            ' After half a second the unit must still be blacked out with no players, so the track
            ' written for the fallback never starts.
            Thread.Sleep(500)
            Assert.Equal(EmergencyPlayerUnit.Player_State.AUTO_BLACKOUT, service.Units(0).PlayerState)
            Assert.Empty(service.Units(0).playerList)
        End Using
        service.Stop()
    End Sub

    ''' <summary>
    ''' An audio event starting 2 s from now must switch the unit from live input to playing the
    ''' folder's track.
    ''' </summary>
    <Fact>
    Public Sub AudioEventPlaysATrackOverLiveInput()
        NewDevices(1, 0.8, 440)
        Dim port = FreePort()
        Dim player = NextPlayerId()
        Dim unit = UnitSettings(player)
        unit("AudioPlayEvent") = JArray.Parse("[{""Name"": ""News"", ""StartTime"": """ & Date.Now.AddSeconds(2).ToString("s") & """, ""EndTime"": """ & Date.Now.AddHours(1).ToString("s") & """}]")
        Dim service As New TestService(Settings(port, unit))
        WriteWav(Path.Combine(PlayListFolder(player), "track.wav"), 44100, 10, 0.2, 1000)
        service.Start()
        Using client As New LineClient(port)
            ' By the time AUDIOEVENT=TRUE arrives, the PLAYERSTATE=AUDIO_EVENT line must already
            ' be in the text the client has gathered.
            client.WaitFor("PLAYER_" & player & ".AUDIOEVENT=TRUE")
            Assert.Contains("PLAYER_" & player & ".PLAYERSTATE=AUDIO_EVENT", client.Text)
            Assert.NotEmpty(service.Units(0).playerList)
            ' The event's own status moves to Running once playback starts.
            Assert.Equal(AudioPlayEvent.Mode.Running, service.Units(0).AudioPlayEvent(0).Status)
        End Using
        service.Stop()
    End Sub

    ''' <summary>
    ''' Silence on the output must set GPI pin 1 of port 9 and then clear it again, as reported to
    ''' the node.
    ''' </summary>
    <Fact>
    Public Sub OutputSilenceSetsAndClearsTheGpiPin()
        NewDevices(1, 0.8, 440, 3, 0, 0)
        Dim unit = UnitSettings(NextPlayerId())
        unit("SilenceTimeout") = 2
        ' Port 9 maps its Pin1 to outputsilent, the only pin this test configures.
        unit("StatusPorts") = JArray.Parse("[{""Port"": 9, ""Pin1"": ""outputsilent""}]")
        Dim settings = TestHost.Settings(FreePort(), unit)
        ' The node is built from the same settings before the service exists, so it is listening
        ' when the service starts.
        Dim node = AxiaNode(settings)
        Dim service As New TestService(settings)
        service.Start()
        Try
            ' Reads until a Lxxxx line is followed by a Hxxxx line, which means the pin was set
            ' and then cleared.
            Dim received = ReadNodeUntil(node, Function(text) text.Contains("GPI 9 Lxxxx") AndAlso text.IndexOf("GPI 9 Hxxxx", text.IndexOf("GPI 9 Lxxxx")) > 0)
            Assert.True(received.LastIndexOf("GPI 9 Hxxxx") > received.IndexOf("GPI 9 Lxxxx"), "the pin is set, then cleared")
        Finally
            service.Stop()
            node.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' Files added after Start must be picked up by the folder scan, described in .json and
    ''' .data.json sidecars, and dropped from the playlist when deleted.
    ''' </summary>
    <Fact>
    Public Sub ScannedFilesJoinThePlaylistWithTheirMetadataAndLeaveItWhenDeleted()
        NewDevices(1, 0.8, 440)
        Dim player = NextPlayerId()
        Dim service As New TestService(Settings(FreePort(), UnitSettings(player)))
        Directory.CreateDirectory(PlayListFolder(player))
        service.Start()
        Try
            Dim wav = Path.Combine(PlayListFolder(player), "speech.wav")
            Dim mp3 = Path.Combine(PlayListFolder(player), "tone.mp3")
            WriteWav(wav, 22050, 2, 0.5, 300)
            File.Copy(Path.Combine(BaseDir, "data", "tone.mp3"), mp3)
            Dim playlist = service.Units(0).EmergencyPlayList
            ' Waits for up to 30 until both files are in the playlist and each has its .data.json
            ' written.
            Assert.True(WaitUntil(Function() playlist.count = 2 AndAlso File.Exists(Path.ChangeExtension(mp3, ".data.json")) AndAlso File.Exists(Path.ChangeExtension(wav, ".data.json")), 30), "both files are scanned")
            Dim wavInfo = JObject.Parse(File.ReadAllText(Path.ChangeExtension(wav, ".json")))
            Assert.Equal(22050, CInt(wavInfo("sample_rate")))
            Assert.Equal(2, CInt(wavInfo("channels")))
            Assert.Equal(44100, CInt(wavInfo("length")))
            Dim mp3Info = JObject.Parse(File.ReadAllText(Path.ChangeExtension(mp3, ".json")))
            Assert.Equal(22050, CInt(mp3Info("sample_rate")))
            Assert.Equal(1, CInt(mp3Info("channels")))
            Assert.NotEmpty(JObject.Parse(File.ReadAllText(Path.ChangeExtension(mp3, ".data.json")))("waveform_data"))
            ' Deleting the MP3 must take it out of the playlist within 15, leaving the WAV as
            ' track 0.
            File.Delete(mp3)
            Assert.True(WaitUntil(Function() playlist.count = 1, 15), "the deleted file leaves the playlist")
            Assert.Equal(Path.GetFullPath(wav), playlist.getTrack(0))
            ' A scan that finds no PlayLists folder leaves scanning on for when it is back.
            Directory.Delete(Path.Combine(BaseDir, "PlayLists"), True)
            ' Waits long enough for a scan to run while the PlayLists folder is missing, before
            ' the new file is written.
            Thread.Sleep(11000)
            WriteWav(Path.Combine(PlayListFolder(player), "back.wav"), 22050, 1, 0.5, 300)
            Assert.True(WaitUntil(Function() playlist.count = 1 AndAlso playlist.getTrack(0).EndsWith("back.wav"), 15), "the scan goes on")
        Finally
            service.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' processAssetDelete keeps only the listed names and removes every other track together with
    ''' its .json sidecar.
    ''' </summary>
    <Fact>
    Public Sub AssetDeletionRemovesFilesNotInTheList()
        NewDevices(1, 0.8, 440)
        Dim player = NextPlayerId()
        Dim service As New TestService(Settings(FreePort(), UnitSettings(player)))
        For Each name In {"keep", "drop"}
            WriteWav(Path.Combine(PlayListFolder(player), name & ".wav"), 44100, 1, 0.2, 1000)
            File.WriteAllText(Path.Combine(PlayListFolder(player), name & ".json"), "{}")
        Next
        service.Start()
        Try
            ' Only element (1,0) is filled, with the name to keep; element (0,0) stays Nothing.
            Dim entry(1, 0) As String
            entry(1, 0) = "keep.wav"
            service.Units(0).processAssetDelete(New List(Of String(,)) From {entry})
            Dim playlist = service.Units(0).EmergencyPlayList
            Assert.True(WaitUntil(Function() playlist.count = 1, 5), "the dropped file leaves the playlist")
            ' The unlisted track and its sidecar are both deleted, and the listed track stays as
            ' the playlist's only entry.
            Assert.False(File.Exists(Path.Combine(PlayListFolder(player), "drop.wav")))
            Assert.False(File.Exists(Path.Combine(PlayListFolder(player), "drop.json")))
            Assert.True(File.Exists(Path.Combine(PlayListFolder(player), "keep.wav")))
            Assert.EndsWith("keep.wav", playlist.getTrack(0))
        Finally
            service.Stop()
        End Try
    End Sub
End Class
