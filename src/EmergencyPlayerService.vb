Imports System.IO
Imports System.ServiceProcess
Imports System.Threading
Imports log4net
Imports log4net.Appender
Imports log4net.Layout
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' The Windows service: reads settings.json beside the program, creates the units, their TCP
''' control servers and GPIO connections, and stops them again.
''' </summary>
Public Class EmergencyPlayerService
    Inherits ServiceBase

    ''' <summary>
    ''' Built empty here and filled by StartUnits; the sync server, the sync client list and every
    ''' TCP control server are handed this same list, so they see units added after they were
    ''' created.
    ''' </summary>
    Public Units As New List(Of EmergencyPlayerUnit)
    Public LameList As New List(Of PlayerLameClass)
    ''' <summary>
    ''' Replaced from settings.json before any unit is built, so every unit receives the loaded
    ''' settings rather than this empty default.
    ''' </summary>
    Public EmailServerSettings As New EmailSettings
    Public GlobalBlackout As New List(Of AudioBlackOut)
    ''' <summary>
    ''' Keyed by the "address:port" text that GetConnection is called with.
    ''' </summary>
    Private ReadOnly connections As New Dictionary(Of String, TCPConnection)
    Public SyncServer As assetSyncServer
    Public SyncClients As AssetClientList

    Public Sub New()
        ServiceName = "EmergencyPlayerService"
    End Sub

    Public Shared Sub Main()
        ServiceBase.Run(New EmergencyPlayerService)
    End Sub

    Protected Overrides Sub OnStart(args() As String)
        ' mono-service gives the program its folder without the closing separator that the units'
        ' paths (BaseDirectory & "PlayLists\") are written for: put it back.
        If Not AppDomain.CurrentDomain.BaseDirectory.EndsWith(Path.DirectorySeparatorChar) Then
            ' BaseDirectory is read from the domain's setup, so changing ApplicationBase on this
            ' live (not copied) setup object changes what BaseDirectory gives from here on.
            Dim setup As AppDomainSetup = GetType(AppDomain).GetProperty("SetupInformationNoCopy", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(AppDomain.CurrentDomain)
            setup.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory & Path.DirectorySeparatorChar
        End If
        ' Read after the fix above, so it ends with the separator.
        Dim baseDir As String = AppDomain.CurrentDomain.BaseDirectory
        Dim layout As New PatternLayout("%date [%thread] %-5level %logger - %message%newline")
        Dim fileLog As New FileAppender With {.File = Path.Combine(baseDir, "logs", "EmergencyPlayer.log"), .AppendToFile = True, .Layout = layout}
        fileLog.ActivateOptions()
        ' Gives the root logger both the console and the logs file, so loggers without appenders
        ' of their own write to both.
        Config.BasicConfigurator.Configure(New ConsoleAppender With {.Layout = layout}, fileLog)
        logger = LogManager.GetLogger("EmergencyPlayer")
        logger.Info("EmergencyPlayerService starting")
        Try
            StartUnits(baseDir)
        Catch ex As Exception
            logger.Error("EmergencyPlayerService failed to start", ex)
            Throw
        End Try
    End Sub

    Private Sub StartUnits(baseDir As String)
        ' settings.json must exist and parse; otherwise the start fails through the catch in
        ' OnStart.
        Dim settings As JObject = JObject.Parse(File.ReadAllText(Path.Combine(baseDir, "settings.json")))
        If settings("EmailSettings") IsNot Nothing Then EmailServerSettings = settings("EmailSettings").ToObject(Of EmailSettings)()
        If settings("GlobalBlackout") IsNot Nothing Then GlobalBlackout = settings("GlobalBlackout").ToObject(Of List(Of AudioBlackOut))()

        ' Stays Nothing without an "Axia" section; the UpdateAxia handler and the snake-mode step
        ' below then do nothing.
        Dim axia As AxiaGPIO = Nothing
        If settings("Axia") IsNot Nothing Then
            axia = New AxiaGPIO
            axia.AddConnection(GetConnection(CStr(settings("Axia")("address")) & ":" & CStr(settings("Axia")("port"))))
        End If

        Dim syncSettings As JToken = settings("SyncServer")
        If syncSettings IsNot Nothing Then SyncServer = New assetSyncServer(CStr(syncSettings("name")), CBool(syncSettings("secure")), CStr(syncSettings("address")), CInt(syncSettings("port")), CStr(syncSettings("serverid")), logger, Units)
        SyncClients = New AssetClientList(Units, logger)

        ' The "Units" section is required: without it the loop throws and the start fails.
        For Each unitSettings As JObject In settings("Units")
            ' The unit is built with default settings; PopulateObject then overwrites each member
            ' named in the unit's JSON, so members the JSON leaves out keep their defaults.
            Dim unit As New EmergencyPlayerUnit(New EmergencyPlayerSettings, logger, LameList, CInt(unitSettings("playerid")), EmailServerSettings, GlobalBlackout, CStr(unitSettings("EmergencyPlayerUnitGuid")))
            JsonConvert.PopulateObject(unitSettings.ToString(), unit)
            AddHandler unit.UpdateAxia, Sub(msg As String)
                                            ' AxiaConnected records whether the last GPIO line was
                                            ' written.
                                            If axia IsNot Nothing AndAlso axia.useAxia Then axia.AxiaConnected = axia.connection.Send(msg)
                                        End Sub
            ' The connection to each WS server is created the first time a unit sends there, and
            ' then reused.
            AddHandler unit.UpdateWS, Sub(msg As String, wsServer As String) GetConnection(wsServer).Send(msg)
            AddHandler unit.updateAudioAsset, AddressOf HandOnAssetUpdate
            Units.Add(unit)
            ' The handlers are attached first, so anything the unit raises from StartLoad on
            ' reaches them.
            unit.StartLoad()
        Next

        ' An absent "SyncClients" section gives an empty array; a client that is listed must have
        ' "subscriptions".
        For Each clientSettings As JObject In If(settings("SyncClients"), New JArray)
            Dim client As New assetSyncClient(clientSettings, logger)
            For Each subscription In clientSettings("subscriptions")
                client.addNewSub(subscription.ToObject(Of subPair)())
            Next
            SyncClients.AddItem(client)
        Next

        ' Without "ControlPorts" a single server listens on 4010; [4010, 4011] gives two servers
        ' sharing Units.
        Dim controlPorts As IEnumerable(Of Integer) = If(settings("ControlPorts")?.ToObject(Of List(Of Integer))(), New List(Of Integer) From {4010})
        For Each port In controlPorts
            Dim server As New tcpServer(port, Units)
            tcpServer.all_servers.Add(server)
            ' Background threads do not keep the process alive once the service stops.
            Dim listenThread As New Thread(AddressOf server.Listen) With {.IsBackground = True}
            listenThread.Start()
        Next

        ' Runs once, after every unit exists, and only when Axia is configured.
        If axia IsNot Nothing Then Units.ForEach(Sub(unit) unit.UpdateSnakeModeGPO())
        logger.Info("EmergencyPlayerService started with " & Units.Count & " units")
    End Sub

    ''' <summary>
    ''' Subscriptions go to the sync server; other asset updates to each client that subscribes to
    ''' the unit, addressed to the subscription's remote unit.
    ''' </summary>
    Private Sub HandOnAssetUpdate(id As String, asset As Object, args As assetEventArg)
        If args.update = assetEventArg.updateType.subscribe Then
            SyncServer?.addPlayer(asset)
        ElseIf args.update = assetEventArg.updateType.unsubscribe Then
            SyncServer?.sendunsubscriptiontoMaster(id, asset.localunit, asset.remoteunit)
        Else
            ' A snapshot, so the client list may change while updates are sent; a client with two
            ' subscriptions to this unit gets the update twice.
            For Each client In SyncClients.MyList.ToArray()
                For Each subscription In client.subscribtionList.FindAll(Function(pair) pair.localunit = id)
                    client.sendUpdate(New assetUpdateWorker(id, asset, args), subscription.remoteunit)
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' One connection per "address:port", shared by every unit that sends there.
    ''' </summary>
    Private Function GetConnection(server As String) As TCPConnection
        SyncLock connections
            If Not connections.ContainsKey(server) Then
                Dim separator As Integer = server.LastIndexOf(":")
                ' The TCPConnection constructor makes its first connect attempt here, inside the
                ' lock, so other callers wait for it.
                connections(server) = New TCPConnection(server.Substring(0, separator), CInt(server.Substring(separator + 1)))
            End If
            Return connections(server)
        End SyncLock
    End Function

    Protected Overrides Sub OnStop()
        logger.Info("EmergencyPlayerService stopping")
        ' Units are stopped before the connections close, so updates they send while stopping
        ' still have a connection.
        Units.ForEach(Sub(unit) unit.StopUnit())
        SyncLock connections
            For Each connection In connections.Values
                connection.Close()
            Next
        End SyncLock
    End Sub
End Class
