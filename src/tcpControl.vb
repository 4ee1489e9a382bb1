Option Compare Text
Imports System.Net.Sockets
Imports System.Net
Imports System.Text
Imports log4net
Imports Newtonsoft.Json.Linq

''' <summary>
''' Each instance serves one accepted TcpClient. It reads text commands asynchronously, splits them
''' into lines, and dispatches each line to handlers that act on the shared EmergencyPlayerUnit list
''' it was given. Replies go back on the same socket. The shared collections register every live
''' instance under its remote endpoint text, so the shared broadcast and the purge and disconnect
''' methods can reach all of them. The constructor registers the instance, and Start must then be
''' called to announce the connection and begin reading.
''' </summary>
Public Class tcpControl

    ''' <summary>
    ''' Keyed by the remote endpoint string, such as address:port, with the instance as the value.
    ''' Hashtable.Add throws on a duplicate key, so a second instance with the same endpoint text
    ''' fails in the constructor before it reaches the list.
    ''' </summary>
    Public Shared AllConnectedClients As New Hashtable
    ''' <summary>
    ''' Same instances as the Hashtable, kept as a list so callers can walk them by index. The
    ''' constructor and ReceiveMessage change both collections while holding a lock on this list.
    ''' </summary>
    Public Shared AllConnectedClientList As New List(Of tcpControl)
    Private _client As TcpClient
    ''' <summary>
    ''' Allocated in Start and reused by every BeginRead, so only the first bytesRead bytes are
    ''' meaningful in each callback.
    ''' </summary>
    Private data As Byte()
    ''' <summary>
    ''' Because the field is Shared, every instance locks the same object in ProcessMessage, so only
    ''' one command line from any client is processed at a time.
    ''' </summary>
    Public Shared wait_aSec As String = "" 'utilisé pour empecher de repondre pendant le traitement d'un mot clef

    ''' <summary>
    ''' These events are Shared, so a handler receives the endpoint string of every client that
    ''' connects or disconnects, whichever instance raised it.
    ''' </summary>
    Public Shared Event whocon(whoConnected As String)
    Public Shared Event whodiscon(whoDisconnected As String)

    ''' <summary>
    ''' Carries JSON text that reports the listening port and how many clients are connected.
    ''' </summary>
    Public Event WebsocketSend(str As String)

    Public messageReceived As String
    Public whoDisconnected As String
    Public whoConnected As String
    ''' <summary>
    ''' Set only by "LOGIN user" and never cleared here. It gates SET, ADD, DEL, SUB and UNSUB, but
    ''' not GET.
    ''' </summary>
    Public whologgedin As Boolean

    Public whologgedin_dst As Boolean 'utilisé pour la souscription à player/status dst=x
    Public whologgedin_src As Boolean 'utilisé pour la souscription à player/status src=x
    ''' <summary>
    ''' Becomes True once any non-empty line arrives and is never reset in this class.
    ''' </summary>
    Public is_crlf As Boolean

    Public EmergencyPlayerUnits As List(Of EmergencyPlayerUnit)
    Private _clientIP As String
    Public id As String = Guid.NewGuid().ToString()
    Public port As Integer
    Public EPLicence As Licence
    Public datalogger As log4net.ILog

    Public log As log4net.ILog

    ''' <summary>
    ''' Initializes a new instance of the <see cref="tcpControl"/> class.
    ''' </summary>
    ''' <param name="client">The client.</param>
    Public Sub New(ByVal client As TcpClient, units As List(Of EmergencyPlayerUnit), port As Integer, ByVal log As log4net.ILog)
        Me.port = port
        EmergencyPlayerUnits = units
        Me.log = log

        _client = client
        ' The endpoint text becomes this client's identity. It is the Hashtable key and the value
        ' compared on removal, and whoConnected holds the same text for
        ' disconnectConnected4010Client.
        _clientIP = client.Client.RemoteEndPoint.ToString()
        ' Registers the instance in both collections under the same lock that ReceiveMessage takes
        ' to unregister it.
        SyncLock AllConnectedClientList
            AllConnectedClients.Add(_clientIP, Me)
            AllConnectedClientList.Add(Me)
        End SyncLock
        whoConnected = _clientIP
        whologgedin = False
    End Sub

    ''' <summary>
    ''' Starts this instance.
    ''' </summary>
    Public Sub Start()
        ' whocon is raised before the first read, so handlers learn of the client before any
        ' command can arrive.
        RaiseEvent whocon(whoConnected)

        ' bdsControl holds a JSON string, not a nested object, so the quotes are escaped when the
        ' array is serialized. The string carries the port, a fixed GUID string and the current
        ' count. For example, port 5000 with two clients registered gives "connectedclients":2.
        Dim port_info = New JArray From {
            New JObject(New JProperty("bdsControl", "{""port"":" & port & ", ""guid"":""4a4afd61-c991-4beb-a18c-c6fdec3117f0"",""connectedclients"":" & AllConnectedClientList.Count & "}"))
        }
        RaiseEvent WebsocketSend(port_info.ToString)

        data = New Byte(_client.ReceiveBufferSize - 1) {}
        ' Starts the read loop. Each ReceiveMessage call issues the next BeginRead, so only one
        ' read is outstanding at a time.
        _client.GetStream.BeginRead(data, 0, _client.ReceiveBufferSize, AddressOf ReceiveMessage, Nothing)
    End Sub

    ''' <summary>
    ''' Receives the message.
    ''' </summary>
    ''' <param name="ar">The ar.</param>
    Public Sub ReceiveMessage(ByVal ar As IAsyncResult)
        ' Runs as the BeginRead callback. Any exception that escapes the inner handlers lands in
        ' the outer Catch, which ends the read loop silently without re-arming it.
        Try
            ' A socket that is no longer connected returns here without EndRead or a new
            ' BeginRead, which ends the loop for this client.
            If Not _client.Connected Then
                Return
            End If
            Dim bytesRead As Integer
            ' Locks the stream object that SendMessage also locks, so EndRead and writes from
            ' other threads do not overlap.
            SyncLock _client.GetStream
                Try
                    ' When an IOException occurs, bytesRead stays 0 and the code below treats the
                    ' client as closed.
                    bytesRead = _client.GetStream.EndRead(ar)
                Catch ex As System.IO.IOException
                    ' A failed read, such as a reset connection, ends the client as a closed one does.
                End Try
            End SyncLock
            ' Zero bytes means the peer closed the connection, or the read failed above.
            If bytesRead < 1 Then
                _client.Close()
                ' Removes the client by key, then scans the list for the first entry with the same
                ' endpoint and removes only that one.
                SyncLock AllConnectedClientList
                    AllConnectedClients.Remove(_clientIP)
                    whoDisconnected = _clientIP
                    For j = 0 To AllConnectedClientList.Count - 1
                        If AllConnectedClientList.Item(j)._clientIP = _clientIP Then
                            AllConnectedClientList.RemoveAt(j)
                            Exit For
                        End If
                    Next
                End SyncLock
                ' _clientIP is cleared only after both removals, because the scan above compares
                ' against it.
                _clientIP = Nothing
                RaiseEvent whodiscon(whoDisconnected)
                ' The count is taken after removal. With three clients connected, the one leaving
                ' reports 2.
                Dim port_info = New JArray From {
                    New JObject(New JProperty("bdsControl", "{""port"":" & port & ", ""guid"":""4a4afd61-c991-4beb-a18c-c6fdec3117f0"",""connectedclients"":" & AllConnectedClientList.Count & "}"))
                }
                RaiseEvent WebsocketSend(port_info.ToString)
                Return
            End If
            ' Each chunk is decoded on its own, so a command that arrives split across two reads
            ' is handled as two partial lines.
            log.Info("[TCP CONTROL RX]:" & System.Text.Encoding.UTF8.GetString(data, 0, bytesRead))

            ' Lines split on CRLF, and any stray CR or LF is then removed. "LOGIN user" CRLF "GET
            ' EmergencyPlayerUnits" CRLF yields those two lines plus a trailing empty piece, which
            ' ProcessMessage ignores. "A" LF "B" becomes the single line "AB".
            For Each str As String In Split(System.Text.Encoding.UTF8.GetString(data, 0, bytesRead), vbCrLf)
                str = str.Replace(vbCr, "")
                str = str.Replace(vbLf, "")
                If str <> "" Then
                    is_crlf = True
                End If
                Try
                    Dim ip As IPAddress = CType(_client.Client.LocalEndPoint, System.Net.IPEndPoint).Address
                    ' Exceptions are swallowed per line, so one failing line does not stop the
                    ' remaining lines in the chunk.
                    ProcessMessage(str, _clientIP, ip.ToString())
                Catch ex As Exception
                End Try


            Next


            SyncLock _client.GetStream
                ' Re-arms the read only while the socket is still connected, holding the same
                ' stream lock used for EndRead.
                If _client.Connected Then
                    _client.GetStream.BeginRead(data, 0, _client.ReceiveBufferSize, AddressOf ReceiveMessage, Nothing)
                End If
            End SyncLock



        Catch se As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Sends the message.
    ''' </summary>
    ''' <param name="message">The message.</param>
    Public Sub SendMessage(ByVal message As String)
        ' Sends the text exactly as given, so callers append the CRLF terminator themselves. Write
        ' errors are swallowed and the caller gets no indication of failure.
        Try
            ' Uses the same lock object as ReceiveMessage, so replies are not interleaved with
            ' EndRead or with each other.
            SyncLock _client.GetStream

                Dim stream As NetworkStream = _client.GetStream()
                Dim msg As Byte() = System.Text.Encoding.UTF8.GetBytes(message)
                If _client.Connected Then
                    log.Info("[TCP CONTROL TX] - " + _client.Client.RemoteEndPoint.ToString() + " - " + System.Text.Encoding.UTF8.GetString(msg, 0, msg.Length))
                    stream.Write(msg, 0, msg.Length)
                    stream.Flush()
                End If
            End SyncLock
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' cleanup 4010 client connections
    ''' </summary>

    Public Sub purgeConnected4010Client()
        ' Closes every registered socket, removes each from the Hashtable and raises whodiscon
        ' once per client, then empties the list in one step. whoDisconnected on the calling
        ' instance ends up holding the last client's endpoint.
        For I = 0 To AllConnectedClientList.Count - 1
            Dim client As tcpControl = AllConnectedClientList.Item(I)

            Try
                client._client.Close()
                AllConnectedClients.Remove(client._clientIP)
                whoDisconnected = client._clientIP
                RaiseEvent whodiscon(whoDisconnected)
            Catch ex As Exception

            End Try

        Next
        AllConnectedClientList.Clear()
    End Sub

    ''' <summary>
    ''' disconnect 4010 client connection
    ''' </summary>

    Public Sub disconnectConnected4010Client(ip As String, port As String)
        ' Matches whoConnected, which is set once in the constructor, against ip & ":" & port. The
        ' caller must pass the text exactly as RemoteEndPoint formats it; for IPv6 that includes
        ' the square brackets around the address.
        For I = 0 To AllConnectedClientList.Count - 1
            Dim client As tcpControl = AllConnectedClientList.Item(I)

            If client.whoConnected = ip & ":" & port Then

                client._client.Close()
                AllConnectedClients.Remove(ip & ":" & port)
                AllConnectedClientList.RemoveAt(I)
                whoDisconnected = ip & ":" & port
                RaiseEvent whodiscon(whoDisconnected)
                ' Leaving right after RemoveAt keeps the shifted indexes from being read. Only the
                ' first matching client is disconnected.
                Exit For
            End If

        Next
    End Sub

    ''' <summary>
    ''' Broadcasts the message.
    ''' </summary>
    ''' <param name="msg">The MSG.</param>
    Public Shared Sub broadcastmessage(ByVal msg As String, Optional subclass As String = "")
        ' Shared, so it works without an instance. With no subclass given, it writes msg to every
        ' connected client. Each client has its own Try, so a failure on one socket does not stop
        ' delivery to the others.
        For i As Integer = 0 To AllConnectedClientList.Count - 1
            Try

                Dim reef_client As tcpControl = AllConnectedClientList.Item(i)

                ' subclass names a public property looked up by reflection. Its value is converted
                ' with CBool, and only clients where it is True enter this branch.
                If subclass <> "" And reef_client.GetType.GetProperty(subclass) IsNot Nothing Then
                    If CBool(reef_client.GetType.GetProperty(subclass).GetValue(reef_client)) Then
                        Dim client = reef_client._client

                        Dim stn As String
                        ' The station key is the first character after the prefix. For "SUB
                        ' PLAYER_1002.X", stripping "SUB PLAYER_" leaves "1002.X" and Left gives
                        ' "1".
                        stn = msg.Replace("SUB PLAYER_", "")
                        stn = Left(stn, 1)

                        Dim sid_to_use As Object

                        sid_to_use = Nothing
                        If sid_to_use IsNot Nothing Then
                            If sid_to_use.contains(stn) Then
                                Dim stream As NetworkStream = client.GetStream()
                                Dim str2 As Byte() = System.Text.Encoding.UTF8.GetBytes(msg)

                                reef_client.log.Info("[TCP CONTROL TX] - " + reef_client._client.Client.RemoteEndPoint.ToString() + " - " + System.Text.Encoding.UTF8.GetString(str2, 0, str2.Length))
                                stream.Write(str2, 0, str2.Length)
                                stream.Flush()


                            End If

                        End If

                    End If

                Else
                    Dim client = reef_client._client

                    ' Unlike SendMessage, this path writes directly to the stream and does not log
                    ' the message.
                    If (client.Connected) Then
                        Dim stream As NetworkStream = client.GetStream()
                        Dim str2 As Byte() = System.Text.Encoding.UTF8.GetBytes(msg)

                        stream.Write(str2, 0, str2.Length)
                        stream.Flush()

                    End If


                End If
            Catch ex As Exception

            End Try

        Next

    End Sub

    ''' <summary>
    ''' Processes the message.
    ''' </summary>
    ''' <param name="str">The STR.</param>
    Public Sub ProcessMessage(ByVal str As String, ByVal theIP As String, ip As String)
        ' Option Compare Text makes the = and Select Case comparisons in this class
        ' case-insensitive, so "login USER" logs in. String.Replace, Contains and IndexOf used by
        ' the handlers are still case-sensitive.
        Try

            Dim sArray() As String
            ' Splits on single spaces, so a double space produces an empty token. The keyword
            ' check uses only the first token, and the handlers re-parse the whole line.
            sArray = Split(str, " ")
            ' Holds the shared lock for the entire dispatch, including the reply, so commands from
            ' all clients run one after another.
            SyncLock wait_aSec

                ' An empty line, such as the trailing piece after the final CRLF, gets no reply at
                ' all.
                If sArray(0) = "" Then
                ElseIf sArray(0) = "LOGIN" Then
                    If sArray.Count > 1 Then
                        If sArray(1) = "user" Then
                            ' Any other LOGIN argument leaves the flag as it was. A client that is
                            ' already logged in still gets "USER LOGGED IN".
                            whologgedin = True
                        End If
                    End If

                    If whologgedin = True Then
                        SendMessage("USER LOGGED IN" & vbCrLf)
                    Else
                        SendMessage("ERROR IN COMMAND - NOT LOGGED IN" & vbCrLf)
                    End If


                ElseIf sArray(0) = "SET" Then
                    If whologgedin = True Then
                        If Not process_set_messages(str) Then
                            SendMessage("ERROR IN COMMAND" & vbCrLf)
                        End If
                    Else
                        SendMessage("ERROR IN COMMAND - NOT LOGGED IN" & vbCrLf)
                    End If


                ElseIf sArray(0) = "ADD" Then
                    If whologgedin = True Then
                        If Not process_add_messages(str) Then
                            SendMessage("ERROR IN COMMAND" & vbCrLf)
                        End If
                    Else
                        SendMessage("ERROR IN COMMAND - NOT LOGGED IN" & vbCrLf)
                    End If

                ElseIf sArray(0) = "DEL" Then
                    If whologgedin = True Then
                        If Not process_del_messages(str) Then
                            SendMessage("ERROR IN COMMAND" & vbCrLf)
                        End If
                    Else
                        SendMessage("ERROR IN COMMAND - NOT LOGGED IN" & vbCrLf)
                    End If

                ElseIf sArray(0) = "GET" Then
                    ' The whole line is compared, case-insensitively, so extra text after the
                    ' keyword falls through to process_get_messages.
                    If str = "GET EmergencyPlayerUnits" Then
                        SendEmergencyPlayerUnits()
                    ElseIf Not process_get_messages(str) Then
                        SendMessage("ERROR IN COMMAND" & vbCrLf)
                    End If

                ElseIf sArray(0) = "SUB" Then
                    If whologgedin = True Then
                        If Not process_sub_messages(str) Then
                            SendMessage("ERROR IN COMMAND" & vbCrLf)
                        End If
                    Else
                        SendMessage("ERROR IN COMMAND - NOT LOGGED IN" & vbCrLf)
                    End If


                ElseIf sArray(0) = "UNSUB" Then
                    If whologgedin = True Then
                        If Not process_unsub_messages(str) Then
                            SendMessage("ERROR IN COMMAND" & vbCrLf)
                        End If
                    Else
                        SendMessage("ERROR IN COMMAND - NOT LOGGED IN" & vbCrLf)
                    End If

                Else

                    SendMessage("ERROR IN COMMAND" & vbCrLf)


                End If
            End SyncLock


        Catch ex As Exception
            ' Exceptions from the handlers become the generic error reply. For example, an unknown
            ' PLAYERMODE name makes Enum.Parse throw.
            SendMessage("ERROR IN COMMAND" & vbCrLf)
        End Try
    End Sub

    ''' <summary>
    ''' Stops the server.
    ''' </summary>
    Public Sub stop_server()

        ' Closes the socket and removes only the Hashtable entry. The list entry stays in place.
        _client.Close()

        AllConnectedClients.Remove(_clientIP)

    End Sub

    Private Function GetDelayUnit(str As String) As EmergencyPlayerUnit
        Dim delay_em_loc As String
        ' Takes the text between "PLAYER_" and the first ".". For "SET
        ' PLAYER_1002.WAVEINDEVICE=3", IndexOf("PLAYER_") is 4, so Mid starts at 12. The first "."
        ' is at 15, so the length is 15 - 11 = 4, which gives "1002". Because Mid runs outside the
        ' Try, a negative length throws into ProcessMessage's handler.
        delay_em_loc = Mid(str, str.IndexOf("PLAYER_") + 8, str.IndexOf(".") - (str.IndexOf("PLAYER_") + 7))

        Try
            ' CDbl makes "01002" match id 1002. A non-numeric id throws, is caught here, and
            ' results in Nothing.
            Dim foundunit As EmergencyPlayerUnit = EmergencyPlayerUnits.Find(Function(x) x.playerid = CDbl(delay_em_loc))
            If foundunit IsNot Nothing Then
                Return foundunit
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Private Function process_del_messages(str As String) As Boolean
        Dim bRetOK As Boolean = False

        Dim unit As EmergencyPlayerUnit = GetDelayUnit(str)
        Dim delayplayer As String

        ' Strips the prefix rebuilt from the unit's own id. For example, "DEL
        ' PLAYER_1002.TCPCONTROLPORT=5000,5001" leaves "TCPCONTROLPORT=5000,5001". A prefix
        ' written differently, such as in lowercase, is not removed.
        delayplayer = str.Replace("DEL PLAYER_" & unit.playerid & ".", "").Trim
        Dim command As String
        If delayplayer.Contains("=") Then
            command = Left(delayplayer, delayplayer.IndexOf("=")).Trim
        Else
            command = delayplayer
        End If

        If command = "TCPCONTROLPORT" Then
            ' The value after TCPCONTROLPORT is split on commas, and each port is handled in order
            ' with its own STATUS reply.
            Dim ports() As String = Split(Helpers.GetSetState(delayplayer, "TCPCONTROLPORT"), ",")

            For i As Integer = 0 To ports.Count - 1


                    ' CInt throws on a non-numeric port, which aborts the ports after it and
                    ' produces the generic error reply.
                    If unit.DeleteTcpControlPort(CInt(ports(i).Trim())) Then

                        SendMessage("STATUS TCPCONTROLPORT " & ports(i) & " DELETED" & vbCrLf)
                    Else
                        SendMessage("STATUS TCPCONTROLPORT " & ports(i) & " DEL FAILED" & vbCrLf)

                    End If

            Next


            ' True whenever the command was recognised, even if every delete failed. Per-port
            ' results are reported only in the STATUS lines.
            bRetOK = True
        End If

        If bRetOK Then
            Return True
        End If

        Return False


    End Function

    Private Function process_add_messages(str As String) As Boolean
        Dim bRetOK As Boolean = False

        Dim unit As EmergencyPlayerUnit = GetDelayUnit(str)

        ' An unknown or unparsable player id makes ProcessMessage reply "ERROR IN COMMAND".
        If unit Is Nothing Then
            Return False

        End If
        Dim delayplayer As String

        delayplayer = str.Replace("ADD PLAYER_" & unit.playerid & ".", "").Trim
        Dim command As String
        If delayplayer.Contains("=") Then
            command = Left(delayplayer, delayplayer.IndexOf("=")).Trim
        Else
            command = delayplayer
        End If


        If bRetOK Then
            Return True
        End If

        Return False
    End Function


    ''' <summary>
    ''' Uses the same id extraction and lookup as GetDelayUnit. This one serves SET.
    ''' </summary>
    Private Function GetEmergencyPlayerUnit(str As String) As EmergencyPlayerUnit
        Dim delay_em_loc As String
        delay_em_loc = Mid(str, str.IndexOf("PLAYER_") + 8, str.IndexOf(".") - (str.IndexOf("PLAYER_") + 7))

        Try
            Dim foundunit As EmergencyPlayerUnit = EmergencyPlayerUnits.Find(Function(x) x.playerid = CDbl(delay_em_loc))
            If foundunit IsNot Nothing Then
                Return foundunit
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Private Function process_set_messages(str As String) As Boolean
        Dim bRetOK As Boolean = False

        Dim unit As EmergencyPlayerUnit = GetEmergencyPlayerUnit(str)

        If unit Is Nothing Then
            Return False

        End If

        Dim delayplayer As String

        ' After the prefix is stripped, "SET PLAYER_1002.WAVEINDEVICE=3" becomes "WAVEINDEVICE=3".
        delayplayer = str.Replace("SET PLAYER_" & unit.playerid & ".", "").Trim
        'STATUS PLAYER_1002.WAVEINDEVICE=3

        Dim parts() As String

        ' Several settings can be sent at once, such as "CONTROL=MANUAL,CONTROL=NEXT", and they
        ' are applied left to right. The second one sees the mode set by the first.
        parts = Split(delayplayer, ",")

        Dim commands(parts.Count) As String
        For i As Integer = 0 To parts.Count - 1
            Dim command As String
            If parts(i).Contains("=") Then
                command = Left(parts(i), parts(i).IndexOf("=")).Trim
            Else
                ' A part without "=" is used untrimmed, so " OPENDEVICES" after a comma and space
                ' does not match any case.
                command = parts(i)
            End If

            ' Unrecognised names are skipped silently. The result is True if at least one part
            ' took effect.
            Select Case command
                Case "OPENDEVICES"
                        unit.OpenAudioDevices()
                        bRetOK = True
                Case "WAVEINDEVICE"
                    unit.WaveInDevice = Helpers.GetSetState(parts(i), "WAVEINDEVICE")
                    bRetOK = True
                Case "WAVEOUTDEVICE"
                    unit.WaveOutDevice = Helpers.GetSetState(parts(i), "WAVEOUTDEVICE")
                    bRetOK = True
                Case "PLAYERMODE"
                    ' Enum.Parse without the ignoreCase flag needs the exact member name. A wrong
                    ' name throws and is reported by ProcessMessage.
                    unit.PlayerMode = System.Enum.Parse(GetType(EmergencyPlayerMode.Mode), Helpers.GetSetState(parts(i), "PLAYERMODE"))
                    bRetOK = True


                Case "CONTROL"
                    Select Case Helpers.GetSetState(parts(i), "CONTROL")
                        Case "AUTO"
                            unit.PlayerMode = EmergencyPlayerMode.Mode.AUTO
                            bRetOK = True
                        Case "MANUAL"
                            unit.PlayerMode = EmergencyPlayerMode.Mode.MANUAL
                            bRetOK = True
                        Case "PLAY"
                            unit.StartManualPlayer(EmergencyPlayerUnit.Player_State.MANUAL_PLAY, False)
                            bRetOK = True
                        Case "LIVE"
                            ' LIVE, STOP, NEXT and PREV act only in MANUAL mode. In any other mode
                            ' they leave bRetOK unchanged, so if nothing else matched the client
                            ' gets "ERROR IN COMMAND".
                            If unit.PlayerMode = EmergencyPlayerMode.Mode.MANUAL Then
                                unit.ReturnLiveManualPlayer()
                                bRetOK = True
                            End If

                        Case "STOP"
                            If unit.PlayerMode = EmergencyPlayerMode.Mode.MANUAL Then
                                unit.StopManualPlayer()
                                bRetOK = True
                            End If
                        Case "NEXT"
                            If unit.PlayerMode = EmergencyPlayerMode.Mode.MANUAL Then
                                unit.NextManualPlayer()
                                bRetOK = True
                            End If
                        Case "PREV"
                            If unit.PlayerMode = EmergencyPlayerMode.Mode.MANUAL Then
                                unit.PreviousManualPlayer()
                                bRetOK = True
                            End If


                    End Select

            End Select


        Next

        If bRetOK Then
            Return True
        End If

        Return False
    End Function


    Private Sub SendEmergencyPlayerUnits()
        ' With two units the reply reads STATUS, BEGIN, "ID=1002 NAME=..." for each unit, then
        ' END, each on its own CRLF-separated line. An empty list sends only BEGIN and END.
        Dim sMsg As String = vbCrLf & "BEGIN" & vbCrLf
        For i As Integer = 0 To EmergencyPlayerUnits.Count - 1

            sMsg = sMsg & "ID=" & EmergencyPlayerUnits.Item(i).playerid & " NAME=" & EmergencyPlayerUnits.Item(i).EmergencyPlayerUnitName & vbCrLf

        Next

        sMsg = sMsg & "END"
        SendMessage("STATUS" & sMsg & vbCrLf)

    End Sub
    Private Function process_get_messages(str As String) As Boolean
        Dim bRetOK As Boolean = False

        Dim unit As EmergencyPlayerUnit = GetDelayUnit(str)

        If unit Is Nothing Then
            Return False

        End If

        Dim delayplayer As String

        delayplayer = str.Replace("GET PLAYER_" & unit.playerid & ".", "").Trim
        'STATUS PLAYER_1002.WAVEINDEVICE=3

        Dim parts() As String

        parts = Split(delayplayer, ",")

        ' One slot per comma-separated part, plus one spare. A slot stays empty when its part is
        ' not a known name.
        Dim commands(parts.Count) As String
        For i As Integer = 0 To parts.Count - 1
            Dim command As String
            ' Parts are trimmed and matched whole, so a GET part must be a bare name, not
            ' name=value.
            command = parts(i).Trim

            Select Case command
                Case "WAVEINDEVICE"

                    Dim res As String = vbCrLf & "BEGIN" & vbCrLf

                    Dim arr = unit.GetWaveInDevices()
                    For idx As Integer = 0 To arr.Count - 1
                        If arr IsNot Nothing Then

                            ' The device index in the list is reported as the ID. That same number
                            ' is what a later SET WAVEINDEVICE would carry.
                            res = res & "ID=" & idx.ToString & " NAME=" & arr(idx).FriendlyName & vbCrLf
                        End If

                    Next

                    res = res & "END"
                    commands(i) = res
                    bRetOK = True
                Case "WAVEOUTDEVICE"

                    Dim res As String = vbCrLf & "BEGIN" & vbCrLf

                    Dim arr = unit.GetWaveOutDevices()
                    For idx As Integer = 0 To arr.Count - 1
                        If arr IsNot Nothing Then

                            res = res & "ID=" & idx.ToString & " NAME=" & arr(idx).FriendlyName & vbCrLf
                        End If

                    Next

                    res = res & "END"
                    commands(i) = res
                    bRetOK = True



            End Select


        Next

        Dim result As String = ""

        ' Joins the filled slots with commas and upper-cases them, device names included. If the
        ' first part is unknown, the result starts with a comma: "FOO,WAVEINDEVICE" yields "STATUS
        ' PLAYER_1002.," followed by the list.
        If parts.Count > 0 Then
            For n As Integer = 0 To parts.Count - 1
                If commands(n) <> "" Then
                    If n = 0 Then
                        result = commands(n).ToUpper
                    Else
                        result = result & "," & commands(n).ToUpper
                    End If
                End If
            Next
        End If
        If result <> "" Then
            ' No reply is sent here when nothing matched. In that case the False return makes
            ' ProcessMessage send the error reply instead.
            SendMessage("STATUS PLAYER_" & unit.playerid & "." & result & vbCrLf)
        End If

        If bRetOK Then
            Return True
        End If

        Return False
    End Function

    Private Function process_sub_messages(str As String) As Boolean
        Dim bRetOK As Boolean = False

        Dim unit As EmergencyPlayerUnit = GetDelayUnit(str)

        ' An unknown player id returns False, and ProcessMessage replies "ERROR IN COMMAND".
        If unit Is Nothing Then
            Return False

        End If

        Dim delayplayer As String

        ' Strips the prefix built from the matched unit's id, the same way as in SET and GET.
        delayplayer = str.Replace("SUB PLAYER_" & unit.playerid & ".", "").Trim
        'STATUS PLAYER_1002.WAVEINDEVICE=3

        Dim parts() As String

        ' The parts are split and trimmed like GET, and the same comma-joined reply is assembled
        ' from any filled slots.
        parts = Split(delayplayer, ",")

        Dim commands(parts.Count) As String
        For i As Integer = 0 To parts.Count - 1
            Dim command As String
            command = parts(i).Trim

            Select Case command
                Case ""


            End Select


        Next

        Dim result As String = ""

        If parts.Count > 0 Then
            For n As Integer = 0 To parts.Count - 1
                If commands(n) <> "" Then
                    If n = 0 Then
                        result = commands(n).ToUpper
                    Else
                        result = result & "," & commands(n).ToUpper
                    End If
                End If
            Next
        End If
        If result <> "" Then
            SendMessage("SUB PLAYER_" & unit.playerid & "." & result & vbCrLf)
        End If

        If bRetOK Then
            Return True
        End If

        Return False
    End Function


    Private Function process_unsub_messages(str As String) As Boolean
        Dim bRetOK As Boolean = False

        Dim unit As EmergencyPlayerUnit = GetDelayUnit(str)

        ' An unknown player id returns False, and ProcessMessage replies "ERROR IN COMMAND".
        If unit Is Nothing Then
            Return False

        End If

        Dim delayplayer As String

        delayplayer = str.Replace("UNSUB PLAYER_" & unit.playerid & ".", "").Trim
        'STATUS PLAYER_1002.WAVEINDEVICE=3

        Dim parts() As String

        ' The text left after the UNSUB prefix is split on commas, following the same pattern as
        ' SUB.
        parts = Split(delayplayer, ",")

        Dim commands(parts.Count) As String
        For i As Integer = 0 To parts.Count - 1
            Dim command As String
            command = parts(i).Trim

            Select Case command
                Case ""


            End Select


        Next

        Dim result As String = ""

        If parts.Count > 0 Then
            For n As Integer = 0 To parts.Count - 1
                If commands(n) <> "" Then
                    If n = 0 Then
                        result = commands(n).ToUpper
                    Else
                        result = result & "," & commands(n).ToUpper
                    End If
                End If
            Next
        End If
        If result <> "" Then
            SendMessage("SUB PLAYER_" & unit.playerid & "." & result & vbCrLf)
        End If

        If bRetOK Then
            Return True
        End If

        Return False
    End Function

End Class
