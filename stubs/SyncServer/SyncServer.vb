' Stand-in for the asset sync server that src/assetSyncServer.vb and src/assetSyncClient.vb talk
' to over HTTP, for local runs and tests. It answers every path they call, one request after
' another, and prints one line per request to stdout.
'   SyncServer.exe <port> <units.json>    units.json: [{"guid": "...", "name": "..."}, ...]

Module SyncServer

    Private units As JArray

    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: SyncServer.exe <port> <units.json>")
            Return 2
        End If
        units = JArray.Parse(File.ReadAllText(args(1)))
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & CInt(args(0)) & "/")
        listener.Start()
        Log("SyncServer listening on http://127.0.0.1:" & CInt(args(0)) & "/ with " & units.Count & " unit(s)")
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Try
                Handle(ctx)
            Catch ex As Exception
                Log("error: " & ex.Message)
            Finally
                ctx.Response.Close()
            End Try
        Loop
    End Function

    Private Sub Handle(ctx As HttpListenerContext)
        Dim req As HttpListenerRequest = ctx.Request
        Dim body As New MemoryStream()
        If req.HasEntityBody Then req.InputStream.CopyTo(body)
        Dim path As String = req.Url.AbsolutePath
        Log(req.HttpMethod & " " & path & " " & If(req.Url.Query = "", "-", req.Url.Query) & " " & Describe(req, body.ToArray()))

        Dim status As Integer = 200
        Dim answer As String = ""
        Select Case req.HttpMethod & " " & path
            Case "POST /sync", "POST /subscribe"
                Dim list As New JArray()
                For Each u As JToken In units
                    list.Add(New JObject(New JProperty("id", u("guid")), New JProperty("name", u("name"))))
                Next
                answer = list.ToString(Newtonsoft.Json.Formatting.None)
            Case "GET /getunits"
                answer = units.ToString(Newtonsoft.Json.Formatting.None)
            Case "POST /unsubscribe", "POST /requestasset", "POST /assetupdate",
                 "POST /subscribedassetslist", "POST /uploadfile"
                answer = "{}"
            Case Else
                status = 404
                answer = "not found"
        End Select

        Dim bytes As Byte() = Encoding.UTF8.GetBytes(answer)
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = If(status = 200, "application/json", "text/plain") & "; charset=utf-8"
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
    End Sub

    ' Text bodies (JSON, text, form fields) up to 300 characters on one line; anything else by size.
    Private Function Describe(req As HttpListenerRequest, data As Byte()) As String
        If data.Length = 0 Then Return "(no body)"
        Dim type As String = If(req.ContentType, "").ToLowerInvariant()
        If Not (type = "" OrElse type.Contains("json") OrElse type.StartsWith("text/") OrElse type.Contains("urlencoded")) Then
            Return "(" & If(type = "", "", type.Split(";"c)(0) & ", ") & data.Length & " bytes)"
        End If
        Dim text As String = If(req.ContentEncoding, Encoding.UTF8).GetString(data).Replace(vbCr, " ").Replace(vbLf, " ")
        Return If(text.Length > 300, text.Substring(0, 300) & "... (" & data.Length & " bytes)", text)
    End Function

    Private Sub Log(line As String)
        Console.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff") & " " & line)
        Console.Out.Flush()
    End Sub

End Module
