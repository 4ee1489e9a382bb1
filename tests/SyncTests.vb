Imports System.Net
Imports EmergencyPlayer

''' <summary>
''' Asset sync with the sync server and sync clients; an HttpListener here stands in for both.
''' </summary>
Public Class SyncTests
    ''' <summary>
    ''' Answers /sync, /subscribe and /getunits with one remote unit, everything else with {}, and
    ''' keeps each request as "path?query body".
    ''' </summary>
    Private Class FakeSyncServer
        Implements IDisposable
        Public ReadOnly Port As Integer = FreePort()
        ''' <summary>
        ''' Filled by the serving thread and read by test code, so every access locks it.
        ''' </summary>
        Public ReadOnly Requests As New List(Of String)
        ''' <summary>
        ''' Sent as the /getunits answer; tests replace it with a non-array or another unit list.
        ''' </summary>
        Public UnitsAnswer As String = "[{""guid"": ""remote-1"", ""name"": ""Remote One""}]"
        ''' <summary>Leaves the next /sync unanswered.</summary>
        Public Hold As Boolean
        Private ReadOnly listener As New HttpListener

        Public Sub New()
            listener.Prefixes.Add("http://127.0.0.1:" & Port & "/")
            listener.Start()
            Dim serve As New Thread(Sub()
                                        Try
                                            While True
                                                ' GetContext blocks for the next request. Once
                                                ' Dispose closes the listener it throws, the empty
                                                ' catch swallows that, and the thread ends.
                                                Dim context = listener.GetContext()
                                                Dim body = New StreamReader(context.Request.InputStream).ReadToEnd()
                                                SyncLock Requests
                                                    ' Recorded before any answer, so WaitFor and Count
                                                    ' also see a held /sync.
                                                    Requests.Add(context.Request.Url.AbsolutePath & context.Request.Url.Query & " " & body)
                                                End SyncLock
                                                ' A held /sync gets no response and is never closed,
                                                ' so its caller keeps waiting. Hold is cleared, so
                                                ' the next /sync is answered.
                                                If Hold AndAlso context.Request.Url.AbsolutePath = "/sync" Then Hold = False : Continue While
                                                ' /getunits gets UnitsAnswer, whose units use the
                                                ' key guid. /sync and /subscribe get a one-unit list
                                                ' keyed id, and every other path gets {}.
                                                Dim answer = If(context.Request.Url.AbsolutePath = "/getunits", UnitsAnswer, If(context.Request.Url.AbsolutePath = "/sync" OrElse context.Request.Url.AbsolutePath = "/subscribe", "[{""id"": ""remote-1"", ""name"": ""Remote One""}]", "{}"))
                                                Dim data = Text.Encoding.UTF8.GetBytes(answer)
                                                context.Response.OutputStream.Write(data, 0, data.Length)
                                                ' Closing the response completes the caller's
                                                ' request.
                                                context.Response.Close()
                                            End While
                                        Catch ex As Exception
                                        End Try
                                    End Sub) With {.IsBackground = True}
            serve.Start()
        End Sub

        Public Function WaitFor(path As String, Optional contains As String = "", Optional seconds As Integer = 5) As String
            Dim found As String = Nothing
            ' Polls every 50 ms until a request starts with path and contains the text. The
            ' default empty contains matches any request with that path.
            WaitUntil(Function()
                          SyncLock Requests
                              found = Requests.FirstOrDefault(Function(r) r.StartsWith(path) AndAlso r.Contains(contains))
                          End SyncLock
                          Return found IsNot Nothing
                      End Function, seconds)
            ' Fails the test, naming the path and text, when nothing matched in time.
            Assert.True(found IsNot Nothing, path & " with " & contains & " arrives")
            Return found
        End Function

        ''' <summary>
        ''' Counts matching requests so far; for example, 2 once a second list pass has arrived.
        ''' </summary>
        Public Function Count(path As String, Optional contains As String = "") As Integer
            SyncLock Requests
                Return Requests.Where(Function(r) r.StartsWith(path) AndAlso r.Contains(contains)).Count()
            End SyncLock
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Closing the listener makes GetContext throw, which stops the serving thread.
            listener.Close()
        End Sub
    End Class

    ''' <summary>
    ''' Runs OnSend once, on the first "Sending List Update" line.
    ''' </summary>
    Private Class SendHook
        Inherits log4net.Appender.AppenderSkeleton
        Public OnSend As Action
        Protected Overrides Sub Append(e As log4net.Core.LoggingEvent)
            ' OnSend is cleared after it runs, so later list updates log without triggering it
            ' again; with no OnSend set, events pass untouched.
            If OnSend IsNot Nothing AndAlso e.RenderedMessage.StartsWith("Sending List Update") Then OnSend.Invoke() : OnSend = Nothing
        End Sub
    End Class

    ''' <summary>
    ''' Handed to the assetSyncServer and assetSyncClient that tests build directly.
    ''' </summary>
    Private ReadOnly log As log4net.ILog = log4net.LogManager.GetLogger("SyncTests")

    Private Function SyncSettings(sync As FakeSyncServer, unit As JObject) As JObject
        Dim settings = TestHost.Settings(FreePort(), unit)
        ' The server and the one peer client both point at the same fake server.
        settings("SyncServer") = JObject.Parse("{""name"": ""sync"", ""secure"": false, ""address"": ""127.0.0.1"", ""port"": " & sync.Port & ", ""serverid"": ""srv-1""}")
        ' The peer subscribes the unit's own guid as localunit to remoteunit far-unit, which later
        ' client requests must carry.
        settings("SyncClients") = JArray.Parse("[{""name"": ""peer"", ""secure"": false, ""address"": ""127.0.0.1"", ""port"": " & sync.Port & ", ""id"": ""peer-1"", ""serverid"": ""srv-1"", ""subscriptions"": [{""localunit"": """ & CStr(unit("EmergencyPlayerUnitGuid")) & """, ""remoteunit"": ""far-unit""}]}]")
        Return settings
    End Function

    <Fact>
    Public Sub StartRegistersWithTheServerAndSubscribesTheSyncedUnit()
        NewDevices(1, 0.5, 440)
        Using sync As New FakeSyncServer
            Dim unit = UnitSettings(NextPlayerId())
            ' Sync is enabled for server srv-1 and remote unit remote-1, the id the fake server
            ' lists.
            unit("syncAssetSettings") = JObject.Parse("{""syncEnabled"": true, ""serverID"": ""srv-1"", ""unitID"": ""remote-1""}")
            Dim service As New TestService(SyncSettings(sync, unit))
            service.Start()
            Try
                sync.WaitFor("/sync")
                sync.WaitFor("/getunits")
                ' The /subscribe body must name the local guid and remote-1, in JSON written
                ' without spaces.
                Assert.Contains("""remoteunit"":""remote-1""", sync.WaitFor("/subscribe", CStr(unit("EmergencyPlayerUnitGuid"))))
                ' The name comes from the name field that /getunits returns for remote-1.
                Assert.True(WaitUntil(Function() service.Units(0).syncAssetSettings._unitIDName = "Remote One", 5))
            Finally
                service.Stop()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ClientsGetTheAssetListAndNewPlaylistFiles()
        NewDevices(1, 0.5, 440)
        Using sync As New FakeSyncServer
            Dim player = NextPlayerId()
            Dim service As New TestService(SyncSettings(sync, UnitSettings(player)))
            ' Created after TestService is built, because its constructor deletes PlayLists.
            Directory.CreateDirectory(PlayListFolder(player))
            service.Start()
            Try
                ' The first asset list for far-unit is awaited before the new file is written.
                sync.WaitFor("/subscribedassetslist", """remoteunit"":""far-unit""")
                WriteWav(Path.Combine(PlayListFolder(player), "jingle.wav"), 44100, 1, 0.5, 800)
                ' The new file must be announced to far-unit in an /assetupdate within 25 s.
                Assert.Contains("""remoteunit"":""far-unit""", sync.WaitFor("/assetupdate", "jingle.wav", 25))
                ' sendAsset is called directly with the local guid, the remote unit and the file
                ' path. The upload request must name far-unit and the PlayLists type.
                service.SyncClients.MyList(0).sendAsset(CStr(service.Units(0).EmergencyPlayerUnitGuid), "far-unit", "1", Path.Combine(PlayListFolder(player), "jingle.wav"), "2")
                sync.WaitFor("/uploadfile?guid=far-unit&type=PlayLists")
            Finally
                service.Stop()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ListPassSkipsAMissingUnitAndHoldsTheClientList()
        NewDevices(1, 0.5, 440)
        Using sync As New FakeSyncServer
            Dim settings = SyncSettings(sync, UnitSettings(NextPlayerId()))
            ' A subscription whose localunit matches no unit goes first, so the pass meets it
            ' before far-unit.
            CType(settings("SyncClients")(0)("subscriptions"), JArray).Insert(0, JObject.Parse("{""localunit"": ""gone"", ""remoteunit"": ""ghost""}"))
            Dim service As New TestService(settings)
            service.Start()
            Try
                sync.WaitFor("/subscribedassetslist", """remoteunit"":""far-unit""")
                Dim hook As New SendHook
                ' Added to the root logger so the hook sees the sync code's log lines.
                CType(log4net.LogManager.GetRepository(), log4net.Repository.Hierarchy.Hierarchy).Root.AddAppender(hook)
                Dim peer = service.SyncClients.MyList(0)
                ' When the pass logs its send, another task removes the peer. Wait(1000) bounds
                ' how long the logging call blocks if that removal has to wait for the pass.
                hook.OnSend = Sub() Tasks.Task.Run(Sub() service.SyncClients.RemoveItem(peer)).Wait(1000)
                service.SyncClients.sendListUpdate()
                ' The list timer must stay enabled after a pass run by hand.
                Assert.True(service.SyncClients.sendListtimer.Enabled)
                ' Two far-unit lists must arrive, one from start-up and one from this pass,
                ' despite the unknown unit and the removal during sending.
                Assert.True(WaitUntil(Function() sync.Count("/subscribedassetslist", "far-unit") = 2, 5))
                ' The removal must still complete, leaving no clients.
                Assert.True(WaitUntil(Function() service.SyncClients.count = 0, 5))
            Finally
                service.Stop()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ServerRetriesABadUnitListAndKeepsOneListOnReconnect()
        ' sync answers {} to /getunits, which is not an array; other lists only remote-2.
        Using sync As New FakeSyncServer With {.UnitsAnswer = "{}"}, other As New FakeSyncServer With {.UnitsAnswer = "[{""guid"": ""remote-2""}]"}
            ' Built directly with an empty unit list; it contacts the server on its own, as the
            ' wait for /getunits shows.
            Dim server As New assetSyncServer("sync", False, "127.0.0.1", sync.Port, "srv-1", log, New List(Of EmergencyPlayerUnit))
            sync.WaitFor("/getunits")
            ' After the bad first answer, a retry must fetch a valid list within 15 s.
            sync.UnitsAnswer = "[{""guid"": ""remote-1""}]"
            Assert.True(WaitUntil(Function() server.units.Count = 1, 15))
            ' Repointing the port must replace the list, not extend it: remote-2 appears and the
            ' count stays 1.
            server.port = CStr(other.Port)
            Assert.True(WaitUntil(Function() server.units.Exists(Function(u) u.id = "remote-2"), 5))
            Assert.Equal(1, server.units.Count)
            ' Stopped so the heartbeat no longer reaches the fake servers once they are disposed.
            server.heartBeattimer.Stop()
        End Using
    End Sub

    <Fact>
    Public Sub SecureServerConnectsOnceWithItsId()
        Dim memory As New log4net.Appender.MemoryAppender
        ' Puts a MemoryAppender on the root logger so the constructor's log lines can be counted.
        log4net.Config.BasicConfigurator.Configure(memory)
        Using sync As New FakeSyncServer
            Dim server As New assetSyncServer("sync", True, "127.0.0.1", sync.Port, "srv-1", log, New List(Of EmergencyPlayerUnit))
            ' Counted right after construction: the secure connect must be attempted exactly once.
            Dim attempts = memory.GetEvents().Count(Function(e) e.RenderedMessage.Contains("[tryConnect] Attempting"))
            ' Switches to plain HTTP, the only protocol the fake server speaks, so a later attempt
            ' can reach /sync.
            server._secure = False
            Assert.Equal(1, attempts)
            ' The /sync body must carry serverid srv-1.
            sync.WaitFor("/sync", """serverid"":""srv-1""", 15)
            server.heartBeattimer.Stop()
        End Using
    End Sub

    <Fact>
    Public Sub ClientRetriesAfterATimedOutConnect()
        ' Hold leaves the first /sync unanswered.
        Using sync As New FakeSyncServer With {.Hold = True}
            Dim client As New assetSyncClient("peer", False, "127.0.0.1", sync.Port, "srv-1", log, "peer-1")
            sync.WaitFor("/sync")
            ' Cancelling the pending request ends the unanswered connect the way a timeout would.
            client.client.CancelPendingRequests()
            ' A second /sync within 15 s shows the client tried again.
            Assert.True(WaitUntil(Function() sync.Count("/sync") = 2, 15))
            ' Stopping the heartbeat ends further requests before the fake server is disposed.
            client.heartBeattimer.Stop()
        End Using
    End Sub
End Class
