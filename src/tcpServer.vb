' Accepts TCP connections on one port and hands each one to a tcpControl, along with the shared
' list of EmergencyPlayerUnit. It relays each session's WebsocketSend messages through its own
' event. Listen blocks its caller in an accept loop. When that loop ends, Listen raises
' RestartService. ClearPort stops the listener and calls RestartServer, which builds a new
' listener on the current port and re-enters Listen on the same thread. Each instance logs to its
' own log4net file appender.
Imports System
Imports System.Net.Sockets
Imports System.Net
Imports log4net
Imports EmberLib.Glow
Imports BerLib
Imports Newtonsoft.Json
Imports System.Security.Cryptography
Imports System.Collections.Concurrent

Public Class tcpServer
    Public Shared all_servers As New List(Of tcpServer)
    Public port As Integer
    Private listener As TcpListener
    Public stop_server As Boolean = False
    Public DelayUnits As List(Of EmergencyPlayerUnit)
    Public Event RaiseFailure(ByVal port As Integer)
    Public Event WebsocketSend(ByVal str As String)
    Public Event RestartService()

    Sub New(port As Integer, units As List(Of EmergencyPlayerUnit))
        Me.port = port
        Me.DelayUnits = units
        ' id is a field initialised with a new GUID before this body runs, so each instance gets
        ' its own logger and appender names.
        log = LogManager.GetLogger("TCPControlAppender" + id)
        log4net.Config.BasicConfigurator.Configure()
        Logger4net.SetLevel("TCPControlAppender" + id, "INFO")
        ' A new log file is created under logs\tcpcontrol, named by port and start time.
        Dim appender As log4net.Appender.IAppender = Logger4net.CreateFileAppender("TCPControlAppender_" + id, AppDomain.CurrentDomain.BaseDirectory & "\logs\tcpcontrol\tcpcontrolserver_" & port & "_" + DateTime.Now.ToString("yyyy-MM-dd_HH-mm-ss") + ".log")
        Logger4net.AddAppender2(log, appender)
        listener = New TcpListener(IPAddress.Any, port)
    End Sub

    Public Sub ChangePort(ByVal port As Integer)
        Me.port = port
        ClearPort()
    End Sub


    ''' <summary>
    ''' Counts the shared list across every instance, not this server's connections.
    ''' </summary>
    Public ReadOnly Property ListenerCount As Integer
        Get
            Return all_servers.Count
        End Get
    End Property
    Public listenbool As Boolean = False
    Public EPLicence As Licence
    Public datalogger As ILog
    Public log As ILog
    Public id As String = System.Guid.NewGuid.ToString
    Public Sub Listen()
        Try
            ' The flag is set before Start and reset if Start throws, so a failed start skips the
            ' accept loop but still reaches RestartService.
            listenbool = True
            listener.Start()
        Catch ex As Exception
            log.Error("[TCP CONTROL] Listener Start Port Failure - " & ex.ToString)
            listenbool = False
            RaiseEvent RaiseFailure(port)
        End Try
        Try
            While listenbool = True
                ' AcceptTcpClient blocks until a client connects; each client gets its own started
                ' tcpControl, which shares DelayUnits and this server's log.
                Dim tcpcontrol As New tcpControl(listener.AcceptTcpClient(), DelayUnits, port, log)
                AddHandler tcpcontrol.WebsocketSend, Sub(str As String)
                                                         RaiseEvent WebsocketSend(str)
                                                     End Sub
                tcpcontrol.Start()
            End While
        Catch ex As Exception
            log.Error("[TCP CONTROL] Port Failure - " & ex.ToString)
            RaiseEvent RaiseFailure(port)
        End Try
        RaiseEvent RestartService()
    End Sub

    Public Sub ClearPort()
        Try
            ' Clearing the flag before Stop ends the accept loop, so the old Listen call exits
            ' once its pending accept throws.
            listenbool = False
            listener.Stop()
            listener = Nothing
            ' RestartServer calls Listen, so this call does not return while the new listener
            ' runs.
            RestartServer()
        Catch ex As Exception
            log.Error("[TCP CONTROL] Close Port Failure - " & ex.ToString)
        End Try
    End Sub

    Public Sub RestartServer()
        Try
            listener = New TcpListener(IPAddress.Any, port)
            Me.Listen()
        Catch ex As Exception
            log.Error("[TCP CONTROL] Restart Port Failure - " & ex.ToString)

        End Try
    End Sub

    Public Sub StopListening()
        If Not listener Is Nothing Then
            listener.Stop()
            ' Release the listener
            listener.Stop()
            ' Closes the underlying socket; the listener is not restarted afterwards.
            listener.Server.Close()
            listener = Nothing
        End If
    End Sub

End Class
