Imports EmergencyPlayer

''' <summary>
''' The TCP control protocol, through tcpServer as the start joins it to the units.
''' </summary>
Public Class ControlTests
    ''' <summary>
    ''' One client logs in and drives the first unit, while a second connection never logs in and
    ''' only listens.
    ''' </summary>
    <Fact>
    Public Sub ControlClientListsUnitsDevicesAndSetsModeWithStatusBroadcast()
        NewDevices(1, 0.5, 440)
        Dim port = FreePort()
        Dim first = NextPlayerId(), second = NextPlayerId()
        Dim service As New TestService(Settings(port, UnitSettings(first, "Studio A"), UnitSettings(second, "Studio B")))
        service.Start()
        Try
            ' The listener sends nothing, so its receipt of MODE=MANUAL shows that status lines
            ' also reach a client that never logged in.
            Using operatorClient As New LineClient(port), listener As New LineClient(port)
                Assert.Contains("USER LOGGED IN", operatorClient.SendAndWait("LOGIN user", "USER LOGGED IN"))
                Dim units = operatorClient.SendAndWait("GET EmergencyPlayerUnits", "END")
                Assert.Contains("ID=" & first & " NAME=Studio A", units)
                Assert.Contains("ID=" & second & " NAME=Studio B", units)
                ' Expected text is exact: the STATUS line, then BEGIN, the single capture device
                ' ID=0 NAME=IN1, then END, each joined by CRLF.
                Assert.Contains("STATUS PLAYER_" & first & "." & vbCrLf & "BEGIN" & vbCrLf & "ID=0 NAME=IN1" & vbCrLf & "END", operatorClient.SendAndWait("GET PLAYER_" & first & ".WAVEINDEVICE", "END"))
                ' The reply is awaited up to PLAYERSTATE=MANUAL_LIVE, and the mode status must
                ' already be in that same text.
                Dim reply = operatorClient.SendAndWait("SET PLAYER_" & first & ".PLAYERMODE=MANUAL", "PLAYERSTATE=MANUAL_LIVE")
                Assert.Contains("STATUS PLAYER_" & first & ".MODE=MANUAL", reply)
                Assert.Contains("STATUS PLAYER_" & first & ".MODE=MANUAL", listener.WaitFor("MODE=MANUAL"))
                ' Units(0) and Units(1) are taken in the order the unit settings were given, so
                ' only the addressed first unit may leave AUTO.
                Assert.Equal(EmergencyPlayerMode.Mode.MANUAL, service.Units(0).PlayerMode)
                Assert.Equal(EmergencyPlayerMode.Mode.AUTO, service.Units(1).PlayerMode)
            End Using
        Finally
            service.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' Each refusal must come back as an error line and must leave the unit's state untouched.
    ''' </summary>
    <Fact>
    Public Sub ControlClientGetsErrorRepliesForRefusedCommands()
        NewDevices(1, 0.5, 440)
        Dim port = FreePort()
        Dim player = NextPlayerId()
        Dim service As New TestService(Settings(port, UnitSettings(player)))
        service.Start()
        Try
            Using client As New LineClient(port)
                ' Before any LOGIN, a SET is refused as NOT LOGGED IN, and the next line confirms
                ' the mode stayed AUTO.
                Assert.Contains("ERROR IN COMMAND - NOT LOGGED IN", client.SendAndWait("SET PLAYER_" & player & ".PLAYERMODE=MANUAL", "ERROR"))
                Assert.Equal(EmergencyPlayerMode.Mode.AUTO, service.Units(0).PlayerMode)
                ' LOGIN without a user name is refused with the same text, and the SET that
                ' follows shows the session is still not logged in.
                Assert.Contains("ERROR IN COMMAND - NOT LOGGED IN", client.SendAndWait("LOGIN", "ERROR"))
                Assert.Contains("ERROR IN COMMAND - NOT LOGGED IN", client.SendAndWait("SET PLAYER_" & player & ".PLAYERMODE=MANUAL", "ERROR"))
                client.SendAndWait("LOGIN user", "USER LOGGED IN")
                ' Once logged in, an unknown command, player 999 and an unknown mode value each
                ' still get ERROR IN COMMAND.
                Assert.Contains("ERROR IN COMMAND", client.SendAndWait("PLAY NOW", "ERROR"))
                Assert.Contains("ERROR IN COMMAND", client.SendAndWait("SET PLAYER_999.PLAYERMODE=MANUAL", "ERROR"))
                Assert.Contains("ERROR IN COMMAND", client.SendAndWait("SET PLAYER_" & player & ".PLAYERMODE=SOMETIMES", "ERROR"))
            End Using
        Finally
            service.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' The tcpControl client lists and the whodiscon event are shared on the type, so this test
    ''' reads them directly.
    ''' </summary>
    <Fact>
    Public Sub PurgedClientsLeaveTheSharedListsAndAreReportedByTheirOwnAddress()
        NewDevices(1, 0.5, 440)
        Dim port = FreePort()
        Dim service As New TestService(Settings(port, UnitSettings(NextPlayerId())))
        service.Start()
        Dim reported As New List(Of String)
        ' Every name reported through whodiscon is recorded; the handler is removed in Finally so
        ' later tests do not append to this list.
        Dim onDisconnect As tcpControl.whodisconEventHandler = Sub(who) reported.Add(who)
        AddHandler tcpControl.whodiscon, onDisconnect
        Try
            Using first As New LineClient(port), second As New LineClient(port)
                ' Polls for up to 5 until both connections are registered; the count of 2 assumes
                ' no other clients remain in the shared list.
                Assert.True(WaitUntil(Function() tcpControl.AllConnectedClientList.Count = 2, 5))
                ' Names are copied before the purge because the purge empties the list they are
                ' read from.
                Dim names = tcpControl.AllConnectedClientList.Select(Function(c) c.whoConnected).ToList()
                ' Purging through the first entry alone must empty both lists and report both
                ' names, in the same order as the list.
                tcpControl.AllConnectedClientList(0).purgeConnected4010Client()
                Assert.Equal(0, tcpControl.AllConnectedClients.Count)
                Assert.Empty(tcpControl.AllConnectedClientList)
                Assert.Equal(names, reported)
            End Using
        Finally
            RemoveHandler tcpControl.whodiscon, onDisconnect
            service.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' Deleting a control port must close its listener, and deleting a port that was never opened
    ''' must fail.
    ''' </summary>
    <Fact>
    Public Sub DeletingAControlPortClosesItAndAnUnknownPortFails()
        NewDevices(1, 0.5, 440)
        Dim port = FreePort(), second = FreePort(), unused = FreePort()
        Dim player = NextPlayerId()
        Dim settings = TestHost.Settings(port, UnitSettings(player))
        ' Both configured ports come from FreePort; the third port, unused, never appears in the
        ' settings.
        settings("ControlPorts") = New JArray(port, second)
        Dim service As New TestService(settings)
        service.Start()
        Try
            Using client As New LineClient(port)
                client.SendAndWait("LOGIN user", "USER LOGGED IN")
                ' The port is deleted through a PLAYER_ address, but the reply names only the
                ' port.
                Assert.Contains("STATUS TCPCONTROLPORT " & second & " DELETED", client.SendAndWait("DEL PLAYER_" & player & ".TCPCONTROLPORT=" & second, "TCPCONTROLPORT"))
                ' Connecting to the deleted port must throw, which shows its listener is closed
                ' and not merely forgotten.
                Assert.Throws(Of SocketException)(Function() New TcpClient("127.0.0.1", second))
                ' A port that was never opened gives DEL FAILED instead of ERROR IN COMMAND.
                Assert.Contains("STATUS TCPCONTROLPORT " & unused & " DEL FAILED", client.SendAndWait("DEL PLAYER_" & player & ".TCPCONTROLPORT=" & unused, "TCPCONTROLPORT"))
            End Using
        Finally
            service.Stop()
        End Try
    End Sub
End Class
