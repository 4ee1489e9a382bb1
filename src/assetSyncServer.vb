' Tracks one remote asset sync server and keeps its connection state and unit lists current over
' HTTP. The constructor stores the settings, calls tryConnect and starts a five-minute heartbeat
' timer. tryConnect posts this object to /sync and then replaces units from /getunits, retrying
' every ten seconds until it succeeds. heartBeat and sendSubscriptiontoMaster post this object and
' copy the returned names onto the caller's sync-enabled units. Every request that succeeds resets
' heartBeatCounter and sets serverOnlineStatus, status and lastUpdate. Text comparison makes = and
' <> on strings case-insensitive here, so the address setter treats "Host" and "host" as the same
' value.
Option Compare Text

Imports System
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Threading.Tasks
Imports Newtonsoft.Json

Imports System.Console
Imports System.Threading
Imports Newtonsoft.Json.Linq
Imports System.Web
Imports log4net

Public Class assetSyncServer
    Public id As String = System.Guid.NewGuid.ToString()
    Public _secure As Boolean = False
    Public _address As String = ""
    ''' <summary>
    ''' Kept as Integer, while the port property exposes it as String and converts with CInt, which
    ''' throws on non-numeric text.
    ''' </summary>
    Public _port As Integer = 80
    Public status As Boolean = False
    Public lastUpdate As DateTime = Nothing
    Public serverid As String = ""
    Public name As String = ""
    Public units As New List(Of EPUnits)

    ' Heartbeat timer, fires every five minutes
    Public heartBeattimer As New Timers.Timer
    ''' <summary>
    ''' Counts consecutive failed heartbeats. With the check counter &gt; 2, the third failure in a
    ''' row (0→1→2→3) is the first one that sets serverOnlineStatus False.
    ''' </summary>
    Public heartBeatCounter As Integer = 0

    Public serverOnlineStatus As Boolean = False

    ' Client ID
    Public playerid As New List(Of subPair)

    ''' <summary>
    ''' The three fields marked JsonIgnore are left out when Me is serialized as a request body. The
    ''' other public fields and properties make up what /sync and /subscribe receive.
    ''' </summary>
    <JsonIgnoreAttribute>
    Public client As New System.Net.Http.HttpClient

    <JsonIgnoreAttribute>
    Public logger As ILog

    <JsonIgnoreAttribute>
    Public epunits As List(Of EmergencyPlayerUnit)


    ''' <summary>
    ''' epunits keeps a reference to the caller's list, so the _unitIDName values written later show
    ''' up in the caller's objects. tryConnect is an Async Sub, so the constructor goes on at its
    ''' first Await, before any connection result is known.
    ''' </summary>
    Public Sub New(name As String, secure As Boolean, address As String, port As Integer, serverid As String, log As log4net.ILog, ByRef units As List(Of EmergencyPlayerUnit), Optional id As String = Nothing)
        epunits = units
        Me.logger = log
        Me._port = port
        Me.name = name
        Me._address = address
        Me._secure = secure
        If Not id Is Nothing Then
            Me.id = id
        End If

        Me.serverid = serverid
        tryConnect()

        AddHandler heartBeattimer.Elapsed, Sub(sender As Object, e As Timers.ElapsedEventArgs) heartBeat()
        ' 300000 ms is five minutes. The first heartbeat therefore fires five minutes after
        ' construction.
        heartBeattimer.Interval = 300000
        heartBeattimer.Enabled = True
        heartBeattimer.Start()
    End Sub

    Public Property address As String
        Get
            Return _address
        End Get
        Set(value As String)
            ' Reconnects only when the value really changes. Because comparison is text-based, a
            ' change of case alone skips the reconnect, but the next assignment still stores the
            ' new casing.
            If value <> _address Then
                _address = value
                status = False
                tryConnect()
            End If
            _address = value
        End Set
    End Property

    Public Property port As String
        Get
            Return _port
        End Get
        Set(value As String)

            If value <> _port Then
                _port = CInt(value)
                status = False
                tryConnect()
            End If
            _port = CInt(value)
        End Set
    End Property

    Public Property secure As Boolean
        Get
            Return _secure
        End Get
        Set(value As Boolean)
            If value <> _secure Then
                _secure = value
                status = False
                tryConnect()
            End If
            _secure = value
        End Set
    End Property

    ''' <summary>
    ''' The whole object, including the extended playerid list, is posted to /subscribe.
    ''' </summary>
    Public Sub addPlayer(pair As subPair)
        playerid.Add(pair)
        sendSubscriptiontoMaster()
    End Sub


    ''' <summary>
    ''' Posts the current state, including the playerid list as it stands, to /subscribe.
    ''' </summary>
    Public Sub removePlayer(id As String)

        sendSubscriptiontoMaster()
    End Sub

    Public ReadOnly Property fullAddress As String
        Get
            Return If(secure, "https://", "http://") & address & ":" & port
        End Get
    End Property

    ''' <summary>
    ''' Fire-and-forget: callers cannot await it, and failures are only logged. The response body is
    ''' not read. A success still resets the heartbeat counters, just like a heartbeat would.
    ''' </summary>
    Public Async Sub requestAsset(remoteunit As String, remoteplayerid As String, asset As String, type As assetEventArg)
        Try
            Dim postJson As String = JsonConvert.SerializeObject(New With {
                .playerid = remoteplayerid,
                .asset = asset,
                .type = type,
                .remoteunit = remoteunit
            })

            Dim res As HttpResponseMessage
            Dim content As New StringContent(postJson, Encoding.UTF8, "application/json")
            res = Await client.PostAsync(fullAddress & "/requestasset", content)
            res.Headers.Add("Connection", "close")
            res.EnsureSuccessStatusCode()
            heartBeatCounter = 0
            serverOnlineStatus = True
            status = True
            lastUpdate = Date.Now
            logger.Info("Asset Sync Server - [requestAsset] Established Connection to " & Me.fullAddress & " Request Asset from " & name & " Asset name " & asset)

        Catch ex As Exception
            logger.Info("Asset Sync Server - [requestAsset] Failed to Establish Connection to " & Me.fullAddress)
        End Try
    End Sub

    ''' <summary>
    ''' For each sync-enabled local unit, this finds the first response entry whose "id" matches
    ''' unitID with case-sensitive String.Equals and copies its "name". For example, unitID "A1"
    ''' with [{"id":"A1","name":"Truck"}] gives _unitIDName "Truck". Units without a match keep
    ''' their old name.
    ''' </summary>
    Public Async Sub sendSubscriptiontoMaster()

        Try
            Dim postJson As String = JsonConvert.SerializeObject(Me)
            Dim res As HttpResponseMessage
            Dim content As New StringContent(postJson, Encoding.UTF8, "application/json")
            res = Await client.PostAsync(fullAddress & "/subscribe", content)
            res.EnsureSuccessStatusCode()
            Dim responseBody = Await res.Content.ReadAsStringAsync()
            Dim jres = Newtonsoft.Json.Linq.JArray.Parse(responseBody)

            For x As Integer = 0 To epunits.Count - 1
                If epunits(x).syncAssetSettings.syncEnabled Then
                    For xx As Integer = 0 To jres.Count() - 1
                        If String.Equals(epunits(x).syncAssetSettings.unitID, CStr(jres(xx)("id"))) Then
                            epunits(x).syncAssetSettings._unitIDName = CStr(jres(xx)("name"))
                            Exit For
                        End If
                    Next
                End If
            Next

            heartBeatCounter = 0
            serverOnlineStatus = True
            status = True
            lastUpdate = Date.Now
            logger.Info("Asset Sync Server - [Subscription] Established Connection to " & Me.fullAddress)
        Catch ex As Exception
            logger.Info("Asset Sync Server - [Subscription] Failed to Establish Connection to " & Me.fullAddress)
        End Try
    End Sub

    ''' <summary>
    ''' The body names the server and both units. Nothing from the response is read beyond its
    ''' status code.
    ''' </summary>
    Public Async Sub sendunsubscriptiontoMaster(_serverid As String, thisunit As String, thatunit As String)

        Try
            Dim postJson As String = JsonConvert.SerializeObject(New With {
                .serverid = _serverid,
                .localunit = thisunit,
                .remoteunit = thatunit
            })
            Dim res As HttpResponseMessage
            Dim content As New StringContent(postJson, Encoding.UTF8, "application/json")
            res = Await client.PostAsync(fullAddress & "/unsubscribe", content)
            res.EnsureSuccessStatusCode()
            heartBeatCounter = 0
            serverOnlineStatus = True
            status = True
            lastUpdate = Date.Now
            logger.Info("Asset Sync Server - [Subscription] Established Connection to " & Me.fullAddress)
        Catch ex As Exception
            logger.Info("Asset Sync Server - [Subscription] Failed to Establish Connection to " & Me.fullAddress)
        End Try

    End Sub

    ''' <summary>
    ''' The timer is stopped before the first Await, so a slow request cannot overlap the next tick.
    ''' It is restarted only at the end, which makes the next beat come five minutes after this one
    ''' finishes.
    ''' </summary>
    Public Async Sub heartBeat()
        heartBeattimer.Stop()
        Try
            logger.Info("Asset Sync Server - [HeartBeat] Attemping Connection to - " & fullAddress)
            Try
                Dim postJson As String = JsonConvert.SerializeObject(Me)

                Dim res As HttpResponseMessage
                Dim content As New StringContent(postJson, Encoding.UTF8, "application/json")
                res = Await client.PostAsync(fullAddress & "/sync", content)
                res.EnsureSuccessStatusCode()
                Dim responseBody = Await res.Content.ReadAsStringAsync()

                Dim jres = Newtonsoft.Json.Linq.JArray.Parse(responseBody)

                ' Applies the same id-to-name mapping as sendSubscriptiontoMaster, this time using
                ' the /sync response.
                For x As Integer = 0 To epunits.Count - 1
                    If epunits(x).syncAssetSettings.syncEnabled Then
                        For xx As Integer = 0 To jres.Count() - 1
                            If String.Equals(epunits(x).syncAssetSettings.unitID, CStr(jres(xx)("id"))) Then
                                epunits(x).syncAssetSettings._unitIDName = CStr(jres(xx)("name"))
                                Exit For
                            End If
                        Next
                    End If
                Next

                heartBeatCounter = 0
                serverOnlineStatus = True
                status = True
                lastUpdate = Date.Now
                logger.Info("Asset Sync Server - [HeartBeat] Established Connection to " & Me.fullAddress)
            Catch ex As HttpRequestException
                ' Both catch branches count the failure the same way. The offline state is set
                ' only after three failures in a row.
                heartBeatCounter += 1
                If heartBeatCounter > 2 Then
                    serverOnlineStatus = False
                    logger.Info("Asset Sync Server - [HeartBeat] Failed to Establish Connection to " & Me.fullAddress)
                End If
            Catch ex As Exception
                heartBeatCounter += 1
                If heartBeatCounter > 2 Then
                    serverOnlineStatus = False
                    logger.Info("Asset Sync Server - [HeartBeat] Failed to Establish Connection to " & Me.fullAddress)
                End If
            End Try
        Catch ex As Exception
        End Try

        heartBeattimer.Start()
    End Sub

    ''' <summary>
    ''' Success needs both the /sync post and the /getunits read. If /getunits fails after /sync
    ''' worked, the catch sets status False and schedules a retry, while serverOnlineStatus stays
    ''' True.
    ''' </summary>
    Public Async Sub tryConnect()

        Try
            logger.Info("Asset Sync Server - [tryConnect] Attempting to Connect to " & Me.fullAddress)

            Dim postJson As String = JsonConvert.SerializeObject(Me)

            Dim res As HttpResponseMessage
            Dim content As New StringContent(postJson, Encoding.UTF8, "application/json")
            res = Await client.PostAsync(fullAddress & "/sync", content)
            res.EnsureSuccessStatusCode()
            logger.Info("Asset Sync Server -   [tryConnect] Established Connection to " & Me.fullAddress)
            serverOnlineStatus = True
            heartBeatCounter = 0
            status = True
            lastUpdate = Date.Now

            Dim res2 As HttpResponseMessage
            ' This status code is not checked, so an error body only fails once it does not parse
            ' as a JSON array.
            res2 = Await client.GetAsync(fullAddress & "/getunits")
            Dim responseBody = Await res2.Content.ReadAsStringAsync()
            ' A JSON object or null here makes the cast fail, which leads into the retry path.
            Dim jres = CType(JsonConvert.DeserializeObject(responseBody), Newtonsoft.Json.Linq.JArray)

            ' Each successful connect replaces the list with the server's current one.
            SyncLock units
                units.Clear()
                For x As Integer = 0 To jres.Children.Count() - 1
                    ' The server's "guid" field becomes EPUnits.id, and "name" becomes
                    ' EPUnits.name.
                    units.Add(New EPUnits With {.id = CStr(jres(x)("guid")), .name = CStr(jres(x)("name"))})
                Next
            End SyncLock
        Catch ex As Exception
            status = False
            logger.Info("Asset Sync Server - [tryConnect] Failed to Establish Connection to " & Me.fullAddress & " Attemping Retry")
            ' The retry is not awaited. tryConnect calls itself again after 10000 ms, and it keeps
            ' doing so until a connection succeeds.
            Execute(AddressOf tryConnect, 10000)
        End Try

    End Sub

    ''' <summary>
    ''' Waits the given delay and then runs the action on whatever thread the continuation resumes
    ''' on.
    ''' </summary>
    Async Function Execute(action As Action, timeoutInMilliseconds As Integer) As Task
        Await Task.Delay(timeoutInMilliseconds)
        action()
    End Function

End Class
