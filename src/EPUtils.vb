Option Compare Text

Public Class EPUnits
    Public name As String
    Public id As String
End Class

Public Class subPair
    Public localunit As String
    Public remoteunit As String

End Class

Public Class assetUpdateWorker
    Public id As String
    Public sender As Object
    Public args As assetEventArg

    Sub New(id As String, sender As Object, args As System.EventArgs)
        Me.id = id
        Me.sender = sender
        ' The EventArgs parameter is narrowed to assetEventArg at run time, so callers must pass
        ' an assetEventArg or Nothing; any other EventArgs throws InvalidCastException.
        Me.args = args
    End Sub
End Class

Public Class assetRequestWorker

    Public id As String
    Public sender As Object
    Public args As assetEventArg

    Sub New(id As String, sender As Object, args As System.EventArgs)
        Me.id = id
        Me.sender = sender
        ' The EventArgs parameter is narrowed to assetEventArg at run time, so callers must pass
        ' an assetEventArg or Nothing; any other EventArgs throws InvalidCastException.
        Me.args = args
    End Sub
End Class

Public Class syncAssetSettings
    Public _syncEnabled As Boolean = False
    Public Property syncEnabled As Boolean
        Get
            Return _syncEnabled
        End Get
        Set(value As Boolean)
            'Set to false, if we are disabled we can reset server info.
            If value = False Then
                ' This clears the backing fields directly, so turning sync off never raises
                ' reSyncRequired, even when a server or unit was set.
                _serverID = ""
                _unitID = ""
                _unitIDName = ""
            End If

            _syncEnabled = value
        End Set
    End Property
    Public audioAssets As Boolean = False
    Public stationIDAssets As Boolean = False

    ''' <summary>
    ''' Writing _serverID or _unitID directly bypasses the change check and the reSyncRequired
    ''' event.
    ''' </summary>
    Public _serverID As String = ""
    Public Property serverID As String
        Get
            Return _serverID
        End Get
        Set(value As String)
            ' Under Option Compare Text, a change in letter case alone is not a change, so the
            ' event is not raised and the old casing is kept.
            If value <> _serverID Then
                ' reSyncRequired is raised before _serverID changes, so handlers that read
                ' serverID still see the old value.
                RaiseEvent reSyncRequired()
                _serverID = value
            End If
        End Set
    End Property

    Public _unitIDName As String = ""
    Public _unitID As String = ""
    Public Property unitID As String
        Get
            Return _unitID
        End Get
        Set(value As String)
            If value <> _unitID Then
                ' reSyncRequired is raised before _unitID changes, so handlers that read unitID
                ' still see the old value.
                RaiseEvent reSyncRequired()
                _unitID = value
            End If
        End Set
    End Property

    Public _deleteAssets As Boolean = False

    ''' <summary>
    ''' This is raised only by the serverID and unitID setters, and only when the value actually
    ''' changes.
    ''' </summary>
    Public Event reSyncRequired()

End Class
#Region "Axia Classes"
Public Class AxiaControl

    '***
    '*
    '*  By default when pin (or button) is pulled LOW axia will send the following strings to the player
    '*
    '*  AUTO                 if _pin1 is set to AUTO
    '*  MANUAL               if _pin1 is set to MANUAL
    '*  PLAY                 if _pin2 is set to PLAY
    '*  NEXT or PREV         if _pin3 is set to NEXT or PREV
    '*  STOP or RETURN       if _pin4 is set to STOP or RETURN
    '*
    '*  By enabling SNAKE mode AUTO, MANUAL and STOP are inverted.
    '*  When pin is in an open state (non-grounded) the controller will send the following strings
    '*  INVAUTO, INVMANUAL, INVSTOP or INVRETURN
    '*
    '*  When SNAKE mode is active and pin IS grounded the following strings will be sent
    '*  AUTO, MANUAL, STOP or RETURN. So make sure the player buttons plugged into these pins have
    '*  are return-on-release type of push-button.
    '*
    '*  We also add an ID and a GUID to each controller in case there are multiple controllers to
    '*  the same port.
    '*
    '***

    '***
    '*  Button modes
    Public Enum ControlType
        ''' <summary>
        ''' none is 0, the default for every pin, and means no action is mapped.
        ''' </summary>
        none
        auto
        manual
        play
        [next]
        prev
        [stop]
        [return]
    End Enum

    Public _port As Integer = 0
    Public Property Port() As Integer
        Get
            Return _port
        End Get
        Set(ByVal value As Integer)
            _port = value
        End Set
    End Property

    Public _pin1 As ControlType = ControlType.none
    Public Property Pin1() As ControlType
        Get
            Return _pin1
        End Get
        Set(ByVal value As ControlType)
            _pin1 = value
        End Set
    End Property

    Public _pin2 As ControlType = ControlType.none
    Public Property Pin2() As ControlType
        Get
            Return _pin2
        End Get
        Set(ByVal value As ControlType)
            _pin2 = value
        End Set
    End Property

    Public _pin3 As ControlType = ControlType.none
    Public Property Pin3() As ControlType
        Get
            Return _pin3
        End Get
        Set(ByVal value As ControlType)
            _pin3 = value
        End Set
    End Property

    Public _pin4 As ControlType = ControlType.none
    Public Property Pin4() As ControlType
        Get
            Return _pin4
        End Get
        Set(ByVal value As ControlType)
            _pin4 = value
        End Set
    End Property

    Public _pin5 As ControlType = ControlType.none
    Public Property Pin5() As ControlType
        Get
            Return _pin5
        End Get
        Set(ByVal value As ControlType)
            _pin5 = value
        End Set
    End Property
    Public snakeMode As String = ""

    ' we force port when declaring new object.
    Public guid As System.Guid = Nothing
    ' allow for unique ID (currently a GUID). Will allow for multiple controllers
    ' per player port, even if same action (such as async controllers)
    Public id As String = System.Guid.NewGuid.ToString()

    '* also, class won't initialize without port
    Public Sub New(ByVal port As Integer)
        Me._port = port
        ' guid and id are generated separately, so they never hold the same value.
        Me.guid = System.Guid.NewGuid()

    End Sub

End Class

''' <summary>
''' This declares its own id, which hides AxiaControl.id. Each instance therefore holds two
''' different GUID strings, and code holding it as an AxiaControl reads the base one. Control is
''' stored apart from Pin1 to Pin5.
''' </summary>
Public Class WSControl
    Inherits AxiaControl

    Public _server As String = ""
    Public Property Server() As String
        Get
            Return _server
        End Get
        Set(ByVal value As String)
            _server = value
        End Set
    End Property

    Public type As AxiaControl.ControlType = AxiaControl.ControlType.none
    Public Property Control() As AxiaControl.ControlType
        Get
            Return type
        End Get
        Set(ByVal value As AxiaControl.ControlType)
            type = value
        End Set
    End Property

    ' we force port when declaring new object.
    Public id As String = System.Guid.NewGuid.ToString()

    ' also, class won't initialize without port
    Public Sub New(ByVal port As Integer)
        MyBase.New(port)
    End Sub

End Class


Public Class AxiaStatus

    '***
    '*
    '*  Status for each mode (used for feedback)
    '*
    '*  AUTO or SILENT
    '*
    '*  We also add an ID and a GUID to each controller in case there are multiple controllers to
    '*  the same port.
    '*
    '***

    '***
    '*  Player status
    Public Enum Status
        ''' <summary>
        ''' none is 0, the default for every pin, and means no state is reported.
        ''' </summary>
        none
        auto
        manual
        inputsilent
        outputsilent
        bothsilent
        blackoutactive
        playeractive
        stopped
        audioeventactive
    End Enum

    ''' <summary>
    ''' Entries follow the declaration order of Status, so the entry at index n describes the Status
    ''' whose value is n.
    ''' </summary>
    Public Shared description() As String = {"none", "auto", "manual", "input silent", "output silent", "both silent", "blackout active", "playeractive", "player stopped", "audio event active"}

    Public _port As Integer = 0
    Public Property Port() As Integer
        Get
            Return _port
        End Get
        Set(ByVal value As Integer)
            _port = value
        End Set
    End Property

    Public _pin1 As Status = Status.none
    Public Property Pin1() As Status
        Get
            Return _pin1
        End Get
        Set(ByVal value As Status)
            _pin1 = value
        End Set
    End Property

    Public _pin2 As Status = Status.none
    Public Property Pin2() As Status
        Get
            Return _pin2
        End Get
        Set(ByVal value As Status)
            _pin2 = value
        End Set
    End Property

    Public _pin3 As Status = Status.none
    Public Property Pin3() As Status
        Get
            Return _pin3
        End Get
        Set(ByVal value As Status)
            _pin3 = value
        End Set
    End Property

    Public _pin4 As Status = Status.none
    Public Property Pin4() As Status
        Get
            Return _pin4
        End Get
        Set(ByVal value As Status)
            _pin4 = value
        End Set
    End Property

    Public _pin5 As Status = Status.none
    Public Property Pin5() As Status
        Get
            Return _pin5
        End Get
        Set(ByVal value As Status)
            _pin5 = value
        End Set
    End Property


    ' we force port when declaring new object.
    Public guid As System.Guid
    ' allow for unique ID (currently a GUID). Will allow for multiple controllers
    ' per player port, even if same action (such as async controllers)
    Public id As String = System.Guid.NewGuid.ToString()

    Public Sub New(ByVal port As Integer)
        Me._port = port
        Me.guid = System.Guid.NewGuid()

    End Sub

End Class

''' <summary>
''' This declares its own id, which hides AxiaStatus.id. Each instance therefore holds two different
''' GUID strings, and code holding it as an AxiaStatus reads the base one. StatusObj is stored apart
''' from Pin1 to Pin5.
''' </summary>
Public Class WSStatus
    Inherits AxiaStatus

    Public _server As String = ""
    Public Property Server() As String
        Get
            Return _server
        End Get
        Set(ByVal value As String)
            _server = value
        End Set
    End Property

    Public type As AxiaStatus.Status = AxiaStatus.Status.none
    Public Property StatusObj() As AxiaStatus.Status
        Get
            Return type
        End Get
        Set(ByVal value As AxiaStatus.Status)
            type = value
        End Set
    End Property

    ' we force port when declaring new object.
    Public id As String = System.Guid.NewGuid.ToString()

    ' also, class won't initialize without port
    Public Sub New(ByVal port As Integer)
        MyBase.New(port)
    End Sub

End Class

#End Region
