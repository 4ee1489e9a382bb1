''' <summary>
''' Generic class to control GPIO Pins via Node/Pin Value
''' Currently: Axia (using the Node branches as Modules/Addressess)
''' Building: Telos Minx (TCP)
'''
''' Success(?) in controlling a TCP enabled Volume Controller GPIO Input/Output GPIO's
''' connected on the axia and passed through .
''' Change from Input/Output dict to just generic value setting
'''
''' GPIO Class to handle control connection to the Axia/TCP media node.
''' Each GPIO instance will have it's own connection to the network.
''' Each GPIO instance has the ability to check if the connection is up
''' Each GPIO instance has the ability to send commands as pre-configured "Actions"
''' Each GPIO instance will handle the general connection and polling of data
''' Use a class "GPIOControl" to add and use each GPIO connection
''' Use a class "Action" to add and use the actions to get or send to the GPIO
''' </summary>
Public Class AxiaGPIO
    Public ngpo As Integer = 0
    Public ngpi As Integer = 0

    Public nsrc As String = ""
    Public ndst As String = ""

    Public devn As String = ""
    Public sysv As String = ""
    Public lwrp As String = ""
    Public _axiaconnected As Object = False
    Public Property connectCounter As Integer
        Set(value As Integer)
            ' Each assignment adds the given value to the running count rather than replacing it,
            ' so setting 0 leaves the count unchanged and cannot reset it.
            _connectCounter += value
            ' With connectMax at 10, the eleventh added attempt of 1 disables the node and
            ' restarts the count at 0, so re-enabling useAxia allows another full round.
            If _connectCounter > connectMax Then
                useAxia = False
                _connectCounter = 0
            End If
        End Set
        Get
            Return _connectCounter
        End Get
    End Property
    Public guid As Guid = Guid.NewGuid
    Public useAxia As Boolean = True
    Private _connectCounter As Integer = 0
    Public connectMax As Integer = 10

    ''' <summary>
    ''' Writes the same field as the connection property setter.
    ''' </summary>
    Public Sub AddConnection(ByRef tcpconnection As TCPConnection)
        _connection = tcpconnection
    End Sub

    ''' <summary>
    ''' Only clears the reported device details; the connection, attempt count and useAxia stay as
    ''' they are.
    ''' </summary>
    Public Sub ClearStatus()
        ngpo = 0
        ngpi = 0

        nsrc = ""
        ndst = ""

        devn = ""
        sysv = ""
        lwrp = ""
    End Sub

    Public _connection As TCPConnection
    ''' <summary>
    ''' A reference to the TCP Connection Object handling the control connection and initializing the 
    ''' (TotalCache - Latest Value subscription)
    ''' </summary>
    ''' <returns></returns>
    Public Property connection As TCPConnection
        Set(value As TCPConnection)
            _connection = value
        End Set
        Get
            Return _connection
        End Get
    End Property

    Public Property AxiaConnected As Boolean
        Set(value As Boolean)
            _axiaconnected = value
        End Set
        Get
            Return _axiaconnected
        End Get
    End Property

End Class
