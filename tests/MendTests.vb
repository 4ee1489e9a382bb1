Imports EmergencyPlayer

''' <summary>
''' Jobs that first-commit slips had broken: segue points and closing a control port.
''' </summary>
Public Class MendTests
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
            Dim players = service.Units(0).playerList
            Assert.True(WaitUntil(Function() players.Count >= 2, 5), "the segue loads a second track")
            Assert.True(players(0).hasStartedFade)
            Assert.Contains(players(0).FileName, tracks)
            Assert.Contains(players(1).FileName, tracks)
            Assert.NotEqual(players(0).FileName, players(1).FileName)
        Finally
            service.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub DeletingAControlPortClosesItAndAnUnknownPortFails()
        NewDevices(1, 0.5, 440)
        Dim port = FreePort(), second = FreePort(), unused = FreePort()
        Dim player = NextPlayerId()
        Dim settings = TestHost.Settings(port, UnitSettings(player))
        settings("ControlPorts") = New JArray(port, second)
        Dim service As New TestService(settings)
        service.Start()
        Try
            Using client As New LineClient(port)
                client.SendAndWait("LOGIN user", "USER LOGGED IN")
                Assert.Contains("STATUS TCPCONTROLPORT " & second & " DELETED", client.SendAndWait("DEL PLAYER_" & player & ".TCPCONTROLPORT=" & second, "TCPCONTROLPORT"))
                Assert.Throws(Of SocketException)(Function() New TcpClient("127.0.0.1", second))
                Assert.Contains("STATUS TCPCONTROLPORT " & unused & " DEL FAILED", client.SendAndWait("DEL PLAYER_" & player & ".TCPCONTROLPORT=" & unused, "TCPCONTROLPORT"))
            End Using
        Finally
            service.Stop()
        End Try
    End Sub
End Class
