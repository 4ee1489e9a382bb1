Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' The control connection to an Axia node (or a WS server): sends lines, reads and drops what the
''' node answers, and reconnects every five seconds while the node is away.
''' </summary>
Public Class TCPConnection
    Public address As String
    Public port As Integer
    Private _client As TcpClient
    Private _connected As Boolean = False
    Private ReadOnly _lock As New Object
    Private ReadOnly reconnectTimer As New System.Timers.Timer(5000)

    Public Sub New(address As String, port As Integer)
        Me.address = address
        Me.port = port
        ' The timer runs for the connection's whole life; while connected, Connect returns at
        ' once.
        AddHandler reconnectTimer.Elapsed, Sub() Connect()
        reconnectTimer.Start()
        ' The first attempt is synchronous and blocks the constructor's caller until it connects
        ' or fails.
        Connect()
    End Sub

    Public ReadOnly Property Connected As Boolean
        Get
            Return _connected
        End Get
    End Property

    Public Sub Connect()
        SyncLock _lock
            ' The lock and this check keep the timer and Send from opening two sockets at once.
            If _connected Then Return
            Try
                _client = New TcpClient()
                _client.Connect(address, port)
                _connected = True
                logger.Info("TCPConnection - Connected to " & address & ":" & port)
                Dim reader As New Thread(AddressOf ReadUntilClosed) With {.IsBackground = True}
                reader.Start(_client)
            Catch ex As Exception
                logger.Debug("TCPConnection - Connect to " & address & ":" & port & " failed: " & ex.Message)
            End Try
        End SyncLock
    End Sub

    Private Sub ReadUntilClosed(client As Object)
        Dim buffer(1023) As Byte
        Try
            ' Read gives 0 when the node closes the socket and throws on a reset; either way the
            ' connection is dropped.
            While client.GetStream().Read(buffer, 0, buffer.Length) > 0
            End While
        Catch ex As Exception
        End Try
        Drop(client)
    End Sub

    Private Sub Drop(client As TcpClient)
        SyncLock _lock
            ' Only the current socket clears _connected, so an older socket's reader ending late
            ' does not mark a newer connection lost.
            If client Is _client AndAlso _connected Then
                _connected = False
                logger.Info("TCPConnection - Lost " & address & ":" & port)
            End If
            client.Close()
        End SyncLock
    End Sub

    Public Function Send(line As String) As Boolean
        ' Reconnects at once rather than waiting for the next timer tick.
        If Not _connected Then Connect()
        ' Kept locally, so a failure drops the socket that was written to even if Connect has
        ' since replaced _client.
        Dim client As TcpClient = _client
        Try
            If _connected Then
                ' Sent exactly as given, with no line ending added; non-ASCII characters become
                ' "?".
                Dim data As Byte() = System.Text.Encoding.ASCII.GetBytes(line)
                client.GetStream().Write(data, 0, data.Length)
                Return True
            End If
        Catch ex As Exception
            Drop(client)
        End Try
        Return False
    End Function

    Public Sub Close()
        ' Stopped first so the timer cannot reconnect after the drop.
        reconnectTimer.Stop()
        If _client IsNot Nothing Then Drop(_client)
    End Sub
End Class
