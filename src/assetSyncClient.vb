' Keeps one remote asset-sync server registered and reachable, and pushes asset updates,
' subscription lists and files to it over HTTP. Construction builds the base address from the
' secure flag, address and port, then starts tryConnect and a five-minute heartbeat timer. Both
' post this whole object to /sync as JSON. Every send except sendAsset shares the
' heartBeatCounter, serverOnlineStatus, status and lastUpdate fields with them, and resets them on
' success. All network calls are Async Sub, so callers cannot await them, and failures only reach
' the log.
Option Compare Text

Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json
Imports System.Threading.Tasks
Imports System.Timers

''' <summary>
''' Every public field except the two marked JsonIgnore is serialized into the /sync body, so adding
''' a public field changes what the server receives.
''' </summary>
Public Class assetSyncClient
    Public name As String = ""
    ''' <summary>
    ''' Gets a fresh GUID unless a constructor overwrites it with a supplied or stored id.
    ''' </summary>
    Public id As String = Guid.NewGuid.ToString
    Public secure As Boolean = False
    Public address As String = ""
    Public port As Integer = 80
    Public status As Boolean = False
    Public lastUpdate As Date = Date.MinValue
    Public serverid As String = ""
    Public heartBeattimer As New Timers.Timer
    ''' <summary>
    ''' Counts consecutive heartbeat failures, and a successful send resets it. After the third
    ''' failure in a row (3 &gt; 2), serverOnlineStatus turns False.
    ''' </summary>
    Public heartBeatCounter As Integer = 0
    Public serverOnlineStatus As Boolean = False
    Public subscribtionList As New List(Of EmergencyPlayer.subPair)
    <JsonIgnore()> Public client As New HttpClient
    <JsonIgnore()> Public logger As log4net.ILog

    ''' <summary>
    ''' The logger is assigned first because tryConnect logs immediately. The address fields must be
    ''' set before BaseAddress is built, since fullAddress reads them.
    ''' </summary>
    Sub New(name As String, secure As Boolean, address As String, port As Integer, serverid As String, log As log4net.ILog, Optional id As String = Nothing)
        Me.logger = log
        Me.port = port
        Me.name = name
        Me.address = address
        Me.secure = secure
        If Not id Is Nothing Then
            Me.id = id
        End If
        Me.serverid = serverid
        client.BaseAddress = New Uri(Me.fullAddress)
        tryConnect()
        AddHandler heartBeattimer.Elapsed, Sub() heartBeat()
        ' 300000 ms is five minutes between heartbeats. Setting Enabled to True already starts the
        ' timer, so the following Start call has no further effect.
        heartBeattimer.Interval = 300000
        heartBeattimer.Enabled = True
        heartBeattimer.Start()
    End Sub

    ''' <summary>
    ''' Rebuilds a client from a stored JSON object by late-bound key lookup. Each of port, name,
    ''' address, secure, id and serverid must be present and convertible to the field's type.
    ''' </summary>
    Sub New(json As Object, log As log4net.ILog)
        Me.logger = log
        Me.port = json("port")
        Me.name = json("name")
        Me.address = json("address")
        Me.secure = json("secure")
        Me.id = json("id")
        Me.serverid = json("serverid")
        client.BaseAddress = New Uri(Me.fullAddress)
        tryConnect()
        AddHandler heartBeattimer.Elapsed, Sub() heartBeat()
        heartBeattimer.Interval = 300000
        heartBeattimer.Enabled = True
        heartBeattimer.Start()
    End Sub

    ReadOnly Property fullAddress As String
        Get
            Return If(secure, "https://", "http://") & address & ":" & port
        End Get
    End Property

    ''' <summary>
    ''' The list is serialized with the object, so subscriptions added here reach the server on the
    ''' next /sync post.
    ''' </summary>
    Sub addNewSub(id As EmergencyPlayer.subPair)
        subscribtionList.Add(id)
    End Sub

    Sub RemoveSub(id As EmergencyPlayer.subPair)
        ' List.Remove uses the element type's equality and removes only the first match. It does
        ' nothing if the pair is absent.
        subscribtionList.Remove(id)
    End Sub

    Async Sub heartBeat()
        ' Stopping the timer before the first Await keeps overlapping ticks from starting while a
        ' post is still outstanding. Start at the end resumes the timer whether the post succeeded
        ' or failed.
        heartBeattimer.Stop()
        Try
            logger.Info("Asset Sync Client - [HeartBeat] Attemping Connection to - " & Me.fullAddress)
            Dim postJson As String = JsonConvert.SerializeObject(Me)
            Dim content As New StringContent(postJson, System.Text.Encoding.UTF8, "application/json")
            ' This relative URI resolves against BaseAddress, which the constructor set.
            Dim response As HttpResponseMessage = Await client.PostAsync("/sync", content)
            response.EnsureSuccessStatusCode()
            heartBeatCounter = 0
            serverOnlineStatus = True
            status = True
            lastUpdate = DateTime.Now
            logger.Info("Asset Sync Client - [HeartBeat] Established Connection to " & Me.fullAddress)
        Catch ex As HttpRequestException
            ' A failure never sets status to False here. Only tryConnect's failure path clears it.
            heartBeatCounter += 1
            If heartBeatCounter > 2 Then
                serverOnlineStatus = False
                logger.Info("Asset Sync Client - [HeartBeat] Failed to Establish Connection to " & Me.fullAddress)
            End If
        Catch ex As Exception
            heartBeatCounter += 1
            If heartBeatCounter > 2 Then
                serverOnlineStatus = False
                logger.Info("Asset Sync Client - [HeartBeat] Failed to Establish Connection to " & Me.fullAddress)
            End If
        End Try
        heartBeattimer.Start()
    End Sub

    Async Sub sendUpdate(obj As Object, _remoteunit As String)
        Try
            ' The object is late-bound, so it must expose id, sender and args members. If any is
            ' missing, the exception is caught below and only logged.
            Dim postJson As String = JsonConvert.SerializeObject(New With {.id = obj.id, .sender = obj.sender, .args = obj.args, .remoteunit = _remoteunit})
            Dim content As New StringContent(postJson, System.Text.Encoding.UTF8, "application/json")
            ' An absolute URI is passed here, so BaseAddress plays no part in this request.
            Dim response As HttpResponseMessage = Await client.PostAsync(Me.fullAddress & "/assetupdate", content)
            response.EnsureSuccessStatusCode()
            heartBeatCounter = 0
            serverOnlineStatus = True
            status = True
            lastUpdate = DateTime.Now
            logger.Info("Asset Sync Client - [sendUpdate] Established Connection to " & Me.fullAddress & "Asset:")
        Catch ex As HttpRequestException
            logger.Info("Asset Sync Client - [sendUpdate] Failed to Establish Connection to " & Me.fullAddress)
        Catch ex As Exception
            logger.Info("Asset Sync Client - [sendUpdate] Failed to Establish Connection to " & Me.fullAddress)
        End Try
    End Sub

    Async Sub sendList(obj As Object, _remoteunit As String, _localunit As String)
        Try
            ' The obj argument is serialized as-is under the assets property, alongside both unit
            ' ids.
            Dim postJson As String = JsonConvert.SerializeObject(New With {.assets = obj, .remoteunit = _remoteunit, .localunit = _localunit})
            Dim content As New StringContent(postJson, System.Text.Encoding.UTF8, "application/json")
            Dim response As HttpResponseMessage = Await client.PostAsync(Me.fullAddress & "/subscribedassetslist", content)
            response.EnsureSuccessStatusCode()
            heartBeatCounter = 0
            serverOnlineStatus = True
            status = True
            lastUpdate = DateTime.Now
            logger.Info("Asset Sync Client - [sendList] Established Connection to " & Me.fullAddress & "Asset:")
        Catch ex As HttpRequestException
            logger.Info("Asset Sync Client - [sendList] Failed to Establish Connection to " & Me.fullAddress)
        Catch ex As Exception
            logger.Info("Asset Sync Client - [sendList] Failed to Establish Connection to " & Me.fullAddress)
        End Try
    End Sub

    Async Sub sendAsset(localunit As String, remoteunit As String, type As String, asset As String, assettype As String)
        Dim typeName As String = ""
        ' The FileInfo is built before the Try block so that the catch handlers can still log
        ' FI.Name.
        Dim FI As IO.FileInfo = New IO.FileInfo(asset)
        Try
            If IO.File.Exists(asset) Then

                ' CInt throws for non-numeric text, and that exception is caught below. For type
                ' "0", the file uploaded is the .json sibling of the asset, not the asset itself.
                ' For example, clip.mp3 becomes clip.json. No request is sent if that sibling file
                ' does not exist.
                If CInt(type) = 0 Then

                    Dim jsonFilename As String = IO.Path.ChangeExtension(FI.FullName, ".json")

                    If IO.File.Exists(jsonFilename) Then
                        ' Any assettype other than "1" or "2" leaves typeName empty, so the query
                        ' string ends with "type=".
                        If assettype = "1" Then
                            typeName = "StationID"
                        ElseIf assettype = "2" Then
                            typeName = "PlayLists"
                        End If
                        Dim jsonFile As IO.FileInfo = New IO.FileInfo(jsonFilename)
                        Dim jsonForm As MultipartFormDataContent = New MultipartFormDataContent()
                        Dim jsonContent As StreamContent = New StreamContent(IO.File.Open(jsonFilename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read))
                        jsonContent.Headers.Add("Content-Type", "application/json")
                        ' The name and filename values are wrapped in literal double quotes before
                        ' they are placed in the header.
                        jsonContent.Headers.ContentDisposition = New Headers.ContentDispositionHeaderValue("form-data") With {.Name = """" & jsonFile.Name & """", .FileName = """" & jsonFile.Name & """"}
                        jsonForm.Add(jsonContent)
                        Dim response As HttpResponseMessage = Await client.PostAsync(Me.fullAddress & "/uploadfile?guid=" & remoteunit & "&type=" & typeName, jsonForm)
                        logger.Info("Asset Sync Client - [sendAsset] Attempting to Send Asset " & jsonFile.Name & " to " & Me.fullAddress & " from: " & localunit & " to: " & remoteunit)
                        response.EnsureSuccessStatusCode()
                        logger.Info("Asset Sync Client -   [sendAsset] Successfully Sent Asset " & jsonFile.Name & " to to " & Me.fullAddress & " from: " & localunit & " to: " & remoteunit)
                    End If
                Else
                    If assettype = "1" Then
                        typeName = "StationID"
                    ElseIf assettype = "2" Then
                        typeName = "PlayLists"
                    End If
                    Dim form As MultipartFormDataContent = New MultipartFormDataContent()
                    Dim fileContent As StreamContent = New StreamContent(IO.File.Open(asset, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read))
                    fileContent.Headers.ContentDisposition = New Headers.ContentDispositionHeaderValue("form-data") With {.Name = """" & FI.Name & """", .FileName = """" & FI.Name & """"}
                    ' The Content-Type for the asset comes from the file's extension via
                    ' Helpers.getMIMETypes.
                    fileContent.Headers.Add("Content-Type", Helpers.getMIMETypes(FI.Extension))
                    form.Add(fileContent)
                    Dim response As HttpResponseMessage = Await client.PostAsync(Me.fullAddress & "/uploadfile?guid=" & remoteunit & "&type=" & typeName, form)
                    ' This "Attempting" entry is logged only after PostAsync has already returned.
                    logger.Info("Asset Sync Client - [sendAsset] Attempting to Send Asset " & FI.Name & " to " & Me.fullAddress & " from: " & localunit & " to: " & remoteunit)
                    response.EnsureSuccessStatusCode()
                    logger.Info("Asset Sync Client -   [sendAsset] Successfully Sent Asset " & FI.Name & " to to " & Me.fullAddress & " from: " & localunit & " to: " & remoteunit)
                End If
            End If
        Catch ex As HttpRequestException
            logger.Info("Asset Sync Client - [sendAsset] Failed to send Asset " & FI.Name & "  to " & Me.fullAddress & " Attemping Retry")
        Catch ex As Exception
            logger.Info("Asset Sync Client - [sendAsset] Failed to send Asset " & FI.Name & "  to " & Me.fullAddress & " Attemping Retry")
        End Try
    End Sub

    ''' <summary>
    ''' A failure, a timed-out request included, schedules a retry, every 10 seconds, until one
    ''' succeeds.
    ''' </summary>
    Async Sub tryConnect()
        Try
            logger.Info("Asset Sync Client - [tryConnect] Attempting to Connect to " & Me.fullAddress)
            ' Uses the same payload and relative /sync route as heartBeat, so a successful connect
            ' and a successful heartbeat leave the state fields identical.
            Dim postJson As String = JsonConvert.SerializeObject(Me)
            Dim content As New StringContent(postJson, System.Text.Encoding.UTF8, "application/json")
            Dim response As HttpResponseMessage = Await client.PostAsync("/sync", content)
            response.EnsureSuccessStatusCode()
            logger.Info("Asset Sync Client -   [tryConnect] Established Connection to " & Me.fullAddress)
            serverOnlineStatus = True
            heartBeatCounter = 0
            status = True
            lastUpdate = DateTime.Now
        Catch ex As Exception
            status = False
            logger.Info("Asset Sync Client - [tryConnect] Failed to Establish Connection to " & Me.fullAddress & " Attemping Retry")
            ' The task from Execute is not awaited, so this method returns at once, and the next
            ' attempt runs after the delay as a separate call.
            Me.Execute(AddressOf Me.tryConnect, 10000)
        End Try
    End Sub

    ''' <summary>
    ''' Waits the given number of milliseconds, then invokes the action. When the action is an Async
    ''' Sub, the returned task completes once that action reaches its first Await, not when its work
    ''' finishes.
    ''' </summary>
    Public Async Function Execute(ByVal action As System.Action, ByVal timeoutInMilliseconds As Integer) As Task
        Await Task.Delay(timeoutInMilliseconds)
        action.Invoke()
    End Function

End Class
