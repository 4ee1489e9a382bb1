' Runs one emergency player unit. Captured input passes through a delay buffer into a mixer and
' plays on an output device, and when the input stays silent the unit mixes in tracks from a
' per-player playlist folder. A 250 ms timer re-reads the blackout and audio-event schedules and
' tracks input silence. The PlayerState, PlayerMode, BlackOut, AudioEvent and AudioInFailed
' setters each broadcast a STATUS line to TCP clients and fan the change out to Axia GPIO,
' websocket and Ember events. A 10 s timer scans the playlist folder, queues waveform analysis for
' files without a JSON sidecar on a one-thread pool, and keeps EmergencyPlayList matched to the
' disk. The constructor loads the lists and starts the timers, StartLoad then opens the audio
' chain, and StopUnit tears everything down; Option Compare Text makes every string = and <> in
' this file ignore case.
Option Compare Text
Imports EmberLib
Imports NAudio.Wave

Imports NAudio.CoreAudioApi
Imports System.Threading

Imports NAudio.Wave.SampleProviders
Imports System.ServiceProcess
Imports HtmlAgilityPack
Imports MailKit.Net.Smtp
Imports MailKit
Imports System.IO
Imports Newtonsoft.Json
Imports System.Threading.Thread
Imports EmberLib.Glow
Imports NAudio.Dsp
Imports System.Drawing
Imports WaveFormRendererLib
Imports System.Timers
Imports Newtonsoft.Json.Linq

Public Class EmergencyPlayerUnit

    ''' <summary>
    ''' Appears in the per-player folder names (Player_N under PlayLists and StationID), in every
    ''' STATUS line and in every log prefix, so two units sharing one number would share folders.
    ''' </summary>
    Public playerid As Integer

#Region "NAUDIO"
    ''' <summary>
    ''' Created by CreateWaveIn; its DataAvailable handler feeds the delay buffer, the meters, the
    ''' live LAME stream and the pre-delay encoder.
    ''' </summary>
    Dim _waveIn As WaveInEvent
    ''' <summary>
    ''' Holds either a WaveOutEvent or a WasapiOut depending on _waveOutputMode, so calls on it such
    ''' as Init, Play and Dispose are resolved at run time.
    ''' </summary>
    Dim _waveOut As Object
    ''' <summary>
    ''' The first input added to it is the main (live or silence) path. File players are added as
    ''' further inputs, so a MixerInputs count of 1 means no file is playing.
    ''' </summary>
    Private _mixer As EmergencyMixingProvider
    ''' <summary>
    ''' Receives captured bytes in waveIn_DataAvailable unless stoprecording is set, and feeds
    ''' sampleChannel.
    ''' </summary>
    Private bufferedWaveProvider As DelayBuffer
    Private sampleChannel As SampleChannel
    Private _postdelaymeter As SampleChannel
    Private _predelaymeter As SampleChannel
    Public _audioModeProvider As audioModeProvider
    ''' <summary>
    ''' waveIn_DataAvailable adds one stereo frame per Add call; its MaximumCalculated event updates
    ''' inLeftDB and inRightDB.
    ''' </summary>
    Private sampleA As SampleAggregator
    ''' <summary>
    ''' The most recent player created by LoadEmergencyPlayer; the same object is also held in
    ''' playerList, which owns disposal.
    ''' </summary>
    Private emerg_reader As EmergencyFilePlayer
    ''' <summary>
    ''' Every EmergencyFilePlayer created for playback. ClearOldMixerChannels disposes the ones that
    ''' reached end of file, and StopEmergencyPlayer disposes all of them.
    ''' </summary>
    Public playerList As New List(Of EmergencyFilePlayer)
#End Region
    ''' <summary>
    ''' Each SendMail or SendMailWithAttachment call overwrites this with its new thread, so it
    ''' refers only to the latest send.
    ''' </summary>
    Public mailSend As Thread

#Region "Events"

    ''' <summary>
    ''' Carries Axia command lines built by SetStandardAxiaPorts ("GPI ...") and UpdateSnakeModeGPO
    ''' ("CFG GPO ...").
    ''' </summary>
    Public Event UpdateAxia(ByVal msg As String)
    ''' <summary>
    ''' Carries "&lt;SLIO:port|LVL:n&gt;" lines together with the server each websocket status port
    ''' belongs to.
    ''' </summary>
    Public Event UpdateWS(ByVal msg As String, ByVal server As String)
    ''' <summary>
    ''' Raised with this unit's playerid, the AxiaStatus.Status value as the control number, and its
    ''' new state.
    ''' </summary>
    Public Event UpdateEmber(ByVal unit As Integer, ByVal control As Integer, value As Boolean)
    Public Event updateAudioAsset(ByVal id As String, ByVal asset As Object, ByVal args As assetEventArg)
    ''' <summary>
    ''' Reports analysis progress for one file: "Analysing" when queued, "UpdateAudioData" after the
    ''' metadata JSON, "Completed" after the waveform data.
    ''' </summary>
    Public Event assetUpdate(id As String, asset As String, state As String)
    Public Event updateNowPlaying(ByVal id As String, ByVal track As String, ext As String)

#End Region

#Region "Properties"

    ''' <summary>
    ''' Its tick handler only tests bufferedWaveProvider and takes no action.
    ''' </summary>
    Dim loadTimer As New System.Timers.Timer
    ''' <summary>
    ''' Fires once about 1 s after construction, because UpdateAxiaGPIOLamps stops it on its first
    ''' tick.
    ''' </summary>
    Dim axiagpiotimer As New System.Timers.Timer
    ''' <summary>
    ''' Drives ScanAndProcessDirectory every 10 s; the handler stops and restarts it so scans never
    ''' overlap.
    ''' </summary>
    Dim AudioAnalyseTimer As New System.Timers.Timer
    ''' <summary>
    ''' A new GUID for each instance unless the constructor receives an id. It tags assets and
    ''' events and selects this unit's LIVE entry in LameList.
    ''' </summary>
    Public EmergencyPlayerUnitGuid As String = System.Guid.NewGuid.ToString
    Public EmergencyPlayerUnitName As String = ""
    ''' <summary>
    ''' Per-unit schedule windows; CheckAudioBlackOut and GetAudioBlackOutName also consult
    ''' GlobalBlackout.
    ''' </summary>
    Public AudioBlackOut As New List(Of AudioBlackOut)
    ''' <summary>
    ''' Schedule windows read by CheckAudioEvent, which also writes their Status.
    ''' </summary>
    Public AudioPlayEvent As New List(Of AudioPlayEvent)
    Public EmergencyPlayList As audioAssetList = New audioAssetList
    Public StationdIDList As audioAssetList = New audioAssetList
    ''' <summary>
    ''' Next index for sequential playback. GetNextTrack wraps it to 0 after the last track, and it
    ''' resets to 0 when input audio returns in auto mode.
    ''' </summary>
    Dim _playlistCounter As Integer = 0

    Dim _shuffle As Boolean = True
    Dim _stationIDfile As String = ""
    ''' <summary>
    ''' Number of playlist tracks between station IDs; 0 turns station IDs off. Example: with 3, a
    ''' silence start sets the counter to 0, so the sequence is ID, track, track, track, ID.
    ''' </summary>
    Dim _stationIDfrequency = 3
    ''' <summary>
    ''' Counts down once per playlist track in GetNextTrack; when it reaches 0 the next call returns
    ''' a station ID and reloads the counter from _stationIDfrequency.
    ''' </summary>
    Dim _stationIDfrequencyCounter = 3
    ''' <summary>
    ''' Runs waveform analysis and asset deletion jobs. The constructor limits it to one thread, so
    ''' those jobs run one after another.
    ''' </summary>
    Private ReadOnly waveWriter As MyThreadPool = New MyThreadPool
#Region "Control"

    Public WSControlPorts As New List(Of WSControl)
    Public WSStatusPorts As New List(Of WSStatus)
    Public ControlPorts As New List(Of AxiaControl)
    Public StatusPorts As New List(Of AxiaStatus)

#End Region
    ''' <summary>
    ''' Set by LoadEmergencyPlayer and cleared when PlayerState becomes MANUAL_STOPPED.
    ''' </summary>
    Public nowPlaying As FileInfo = Nothing
    ''' <summary>
    ''' Silence threshold in dB for SilenceDetect, and the lower bound passed to the meter
    ''' conversion.
    ''' </summary>
    Private _minDB As Double = -80
    Public MaxDb As Double = 0
    ''' <summary>
    ''' Seconds a silence must last before the input or output is treated as failed.
    ''' </summary>
    Private _silenceTimeOut As Integer = 10
    Private _returnTimeOut As Integer = 0
    Public _waveinDeviceID As String = ""
    Public _waveinDeviceIndex As Integer = -1
    Public _waveoutDeviceID As String = ""
    Public _waveoutDeviceIndex As Integer = -1
    Dim _wasapiLatencyMS As Integer = 50
    ''' <summary>
    ''' 48 kHz, 16-bit, stereo, so each frame is 4 bytes: the frame loop in waveIn_DataAvailable
    ''' steps by 4 for this reason.
    ''' </summary>
    Dim _globalWaveFormat As WaveFormat = New WaveFormat(48000, 16, 2)
    ''' <summary>
    ''' True while auto mode is playing files because the input went silent; cleared when audio
    ''' returns or a blackout halts playback.
    ''' </summary>
    Private _emergencyplayerstate As Boolean = False
    ''' <summary>
    ''' Raised by PostDelayMeter after output silence in passthrough mode; cleared when output audio
    ''' returns or audioMode is set to playeronly.
    ''' </summary>
    Public AudioOutFailed As Boolean = False
    Public _audioInFailed As Boolean = False
    Public _waveOutputMode As WaveOutputMode = WaveOutputMode.WAVEOUT
    Public websocket As Integer

    Public _silenceDetectMode As SilenceMode = SilenceMode.LandR
    ''' <summary>
    ''' Read directly by the timer and mixer callbacks; the PlayerMode setter writes it only after
    ''' its side effects have run.
    ''' </summary>
    Dim _mode As EmergencyPlayerMode.Mode = EmergencyPlayerMode.Mode.AUTO

    ''' <summary>
    ''' JsonIgnore keeps this field out of the JSON that Newtonsoft.Json produces for the unit; the
    ''' same applies to the other JsonIgnore fields below.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnoreAttribute>
    Public smtpClient As SmtpClient

#End Region

#Region "Enums"

    Enum WaveOutputMode
        WAVEOUT = 0
        WASAPI = 1
        ASIO = 2
    End Enum

    ''' <summary>
    ''' Chooses which channels must fall below MinDB for SilenceDetect to report silence: both,
    ''' either, only left, or only right. None never reports silence.
    ''' </summary>
    Enum SilenceMode
        LandR = 0
        LorR = 1
        L = 2
        R = 3
        None = 4
    End Enum

#End Region

#Region "Silence Detection"
    ''' <summary>
    ''' Meter readings in dB from Helpers.GetMeterValue; they start at -80 to match the default
    ''' _minDB.
    ''' </summary>
    Public outLeftDB As Integer = -80
    Public outRightDB As Integer = -80
    Public inLeftDB As Integer = -80
    Public inRightDB As Integer = -80
    Public _blackout As Boolean = False
    ''' <summary>
    ''' While True, captured audio is not written into the delay buffer, so the main mixer input
    ''' carries no live sound. Manual playback sets it, and auto return or manual return to live
    ''' clears it.
    ''' </summary>
    Dim stoprecording As Boolean = False
    Dim counter As Integer = 0
    ''' <summary>
    ''' Mark that a silence run has begun; the timestamps below record when the run was last
    ''' restarted.
    ''' </summary>
    Dim isSilentIN As Boolean = False
    Dim isSilentOUT As Boolean = False
    Dim _silentTimeStampIN As Date
    Dim _silentTimeStampOUT As Date

#End Region

#Region "Audio Modes"

    ''' <summary>
    ''' In playeronly the main mixer input is a silence source; in passthrough it is the captured
    ''' input. The value is also passed to _audioModeProvider.mode.
    ''' </summary>
    Public Enum Player_Mode
        playeronly = 0
        passthrough = 1
    End Enum

    ''' <summary>
    ''' AUTO_* states come from the automatic logic and MANUAL_* states from manual commands. The
    ''' PlayerState setter maps AUDIO_EVENT to neither auto nor manual.
    ''' </summary>
    Public Enum Player_State
        AUTO_IDLE = 0
        AUTO_PLAY = 1
        MANUAL_STOPPED = 2
        MANUAL_PLAY = 3
        MANUAL_LIVE = 4
        AUTO_BLACKOUT = 5
        MANUAL_BLACKOUT = 6
        AUDIO_EVENT = 7
    End Enum

#End Region

#Region "HTTP Streaming"
    Public _PlayerState As Player_State = Player_State.AUTO_IDLE


#End Region

    <Newtonsoft.Json.JsonIgnoreAttribute>
    Public LameList As List(Of PlayerLameClass)
    Public Event SaveSettings()
    <Newtonsoft.Json.JsonIgnoreAttribute>
    Public PlayedList As Dictionary(Of String, String) = New Dictionary(Of String, String)

    ''' <summary>
    ''' History of loaded tracks used by Previous; LoadEmergencyPlayer appends to it for every load
    ''' that is not a previous-track request.
    ''' </summary>
    Public AssetTrackList As PlayedQueue = New PlayedQueue(100)
    Public EmailServerSettings As EmailSettings
    ''' <summary>
    ''' Holds the _guid of a group in EmailServerSettings.emailGroups; SendMail looks the group up
    ''' by this value.
    ''' </summary>
    Private _emailgroup As String = ""
    <Newtonsoft.Json.JsonIgnoreAttribute>
    Public EPLicence As Licence
    ''' <summary>
    ''' Passthrough by default, so OpenAudioDevices builds the capture path unless settings change
    ''' it.
    ''' </summary>
    Public _audioMode As Player_Mode = Player_Mode.passthrough

#Region "Properties"

    ''' <summary>
    ''' Polls every 250 ms; OnAudioCheckTimer stops it on entry and restarts it in Finally.
    ''' </summary>
    Private audioCheckTimer As System.Timers.Timer
    Public syncAssetSettings As syncAssetSettings = New syncAssetSettings
    Public defaultStationID As String = ""

    <Newtonsoft.Json.JsonIgnoreAttribute>
    Public logger As log4net.ILog
    ''' <summary>
    ''' The same list object the owner passed in, so blackout windows added by the owner are seen
    ''' here without copying.
    ''' </summary>
    Public GlobalBlackout As List(Of AudioBlackOut)
    Private _audioevent As Boolean
    ''' <summary>
    ''' The getter and setter use the Player_Mode numbers (0 playeronly, 1 passthrough).
    ''' </summary>
    Public Property audioMode As Integer
        Get
            Return _audioMode
        End Get
        Set(ByVal value As Integer)
            ' Makes PostDelayMeter start a fresh output-silence run under the new mode.
            isSilentOUT = False
            _audioMode = value
            If _audioModeProvider IsNot Nothing Then
                _audioModeProvider.mode = value
            End If
            ' PostDelayMeter only raises AudioOutFailed in passthrough, so switching to playeronly
            ' clears it here.
            If _audioMode = 0 Then
                AudioOutFailed = False
            End If

        End Set
    End Property

    ''' <summary>
    ''' Set by OnAudioCheckTimer on every 250 ms tick, True after the silence timeout and False
    ''' while audio is present.
    ''' </summary>
    Public Property AudioInFailed As Boolean
        Get
            Return _audioInFailed
        End Get
        Set(value As Boolean)
            ' Only a change is broadcast and reported as inputsilent, so the repeated tick sets do
            ' not repeat those messages.
            If value <> _audioInFailed Then
                Dim msgaudioinfail As String = "STATUS " & "PLAYER_" & playerid & ".AUDIOINFAILED=" & value.ToString.ToUpper & vbCrLf
                tcpControl.broadcastmessage(msgaudioinfail, "")
                GetAxiaMessage(StatusPorts, AxiaStatus.Status.inputsilent, value)
                GetWSMessage(WSStatusPorts, AxiaStatus.Status.inputsilent, value)
                GetEmberMessage(AxiaStatus.Status.inputsilent, value)
            End If
            _audioInFailed = value

            ' Unlike inputsilent, the bothsilent state is re-sent on every set, including sets
            ' with no change.
            If _audioInFailed And AudioOutFailed Then
                GetAxiaMessage(StatusPorts, AxiaStatus.Status.bothsilent, True)
                GetWSMessage(WSStatusPorts, AxiaStatus.Status.bothsilent, True)
                GetEmberMessage(AxiaStatus.Status.bothsilent, True)

            Else
                GetAxiaMessage(StatusPorts, AxiaStatus.Status.bothsilent, False)
                GetWSMessage(WSStatusPorts, AxiaStatus.Status.bothsilent, False)
                GetEmberMessage(AxiaStatus.Status.bothsilent, False)

            End If

        End Set
    End Property

    ''' <summary>
    ''' Set on every tick in auto mode from CheckAudioEvent.
    ''' </summary>
    Public Property AudioEvent As Boolean
        Get
            Return _audioevent
        End Get
        Set(value As Boolean)
            ' A change triggers handling, and so does a True while auto playback is not running. A
            ' False with no change does nothing.
            Dim trigger As Boolean = False
            If _audioevent <> value Then trigger = True
            If value And Not emergencyplayerstate Then trigger = True
            If trigger Then


                Dim eventname As String = GetAudioEventName()
                If value Then

                    'PlayerStart
                    If _audioevent = False Then
                        ' PlayerState must be AUDIO_EVENT before the call, because that is what
                        ' satisfies StartManualPlayer's guard in any mode. Inside,
                        ' StartManualPlayer sets AudioEvent to False while _audioevent is still
                        ' False, so that nested set triggers nothing.
                        PlayerState = Player_State.AUDIO_EVENT
                        StartManualPlayer(Player_State.AUDIO_EVENT, True)
                        SendMail("Emergency Player - " & EmergencyPlayerUnitName & " Audio Play Event Start: " & eventname, Helpers.BuildBlackOutNotificationBody("Start " & eventname, EmergencyPlayerUnitName, websocket))
                        logger.info("Player_" & playerid & " Audio Event Start :" & eventname)
                        Dim msg As String = "STATUS " & "PLAYER_" & playerid & ".AUDIOEVENT=" & "TRUE" & vbCrLf
                        tcpControl.broadcastmessage(msg, "")
                        GetAxiaMessage(StatusPorts, AxiaStatus.Status.audioeventactive, True)
                        GetWSMessage(WSStatusPorts, AxiaStatus.Status.audioeventactive, True)
                        GetEmberMessage(AxiaStatus.Status.audioeventactive, True)
                    End If
                Else
                    'PlayerStop
                    If _mode = EmergencyPlayerMode.Mode.AUTO Then
                        stoprecording = False
                        StopEmergencyPlayer()
                        PlayerState = Player_State.AUTO_IDLE
                    End If
                    StopEmergencyPlayer()
                    GetAxiaMessage(StatusPorts, AxiaStatus.Status.audioeventactive, False)
                    GetWSMessage(WSStatusPorts, AxiaStatus.Status.audioeventactive, False)
                    GetEmberMessage(AxiaStatus.Status.audioeventactive, False)
                    SendMail("Emergency Player - " & EmergencyPlayerUnitName & " Audio Event Stop", Helpers.BuildBlackOutNotificationBody("Audio Event Stop", EmergencyPlayerUnitName, websocket))
                    logger.info("Player_" & playerid & " Audio Event Stop")
                    Dim msg As String = "STATUS " & "PLAYER_" & playerid & ".AUDIOEVENT=" & "FALSE" & vbCrLf
                    tcpControl.broadcastmessage(msg, "")
                End If
                ' The field is written last, so nested setter calls made above still see the old
                ' value.
                If _audioevent <> value Then
                    _audioevent = value
                End If

            End If
        End Set
    End Property

    Public Property BlackOut As Boolean
        Get
            Return _blackout
        End Get
        Set(value As Boolean)
            ' Mail, log and status messages go out only on a change; the tick that keeps setting
            ' the same value sends nothing.
            If _blackout <> value Then
                If value Then
                    ' The name is read while the window is active, so the start mail and log can
                    ' name the blackout.
                    Dim name As String = GetAudioBlackOutName()
                    SendMail("Emergency Player - " & EmergencyPlayerUnitName & " Audio Blackout Start: " & name, Helpers.BuildBlackOutNotificationBody("Start " & name, EmergencyPlayerUnitName, websocket))
                    logger.info("Player_" & playerid & " Audio Blackout Start :" & name)
                    Dim msgparam As String = "STATUS " & "PLAYER_" & playerid & ".AUDIOBLACKOUT=" & value.ToString.ToUpper & vbCrLf
                    tcpControl.broadcastmessage(msgparam, "")
                    GetAxiaMessage(StatusPorts, AxiaStatus.Status.blackoutactive, True)
                    GetWSMessage(WSStatusPorts, AxiaStatus.Status.blackoutactive, True)
                    GetEmberMessage(AxiaStatus.Status.auto, True)

                Else
                    GetAxiaMessage(StatusPorts, AxiaStatus.Status.blackoutactive, False)
                    GetWSMessage(WSStatusPorts, AxiaStatus.Status.blackoutactive, False)
                    GetEmberMessage(AxiaStatus.Status.auto, False)

                    Dim name As String = GetAudioBlackOutName()
                    SendMail("Emergency Player - " & EmergencyPlayerUnitName & " Audio Blackout Stop", Helpers.BuildBlackOutNotificationBody("Audio Blackout Stop", EmergencyPlayerUnitName, websocket))
                    logger.info("Player_" & playerid & " Audio Blackout Stop")
                    Dim msgparam As String = "STATUS " & "PLAYER_" & playerid & ".AUDIOBLACKOUT=" & value.ToString.ToUpper & vbCrLf
                    tcpControl.broadcastmessage(msgparam, "")


                End If
            End If
            ' Stored on every set, changed or not.
            _blackout = value

        End Set
    End Property
    ''' <summary>
    ''' Accepts only the _guid of an existing group (matched without regard to case) and stores that
    ''' group's own spelling. An unknown value leaves the previous group in place, and
    ''' EmailServerSettings must already be set.
    ''' </summary>
    Public Property EmailGroup As String
        Get
            Return _emailgroup
        End Get
        Set(value As String)
            Dim email As EmailGroup = EmailServerSettings.emailGroups.Find(Function(x) x._guid = value)
            If email IsNot Nothing Then
                _emailgroup = email._guid
            End If

        End Set
    End Property

    ''' <summary>
    ''' Sends one "CFG GPO &lt;port&gt; SRCA:"&lt;snakeMode&gt;"" line per control port, in list
    ''' order.
    ''' </summary>
    Public Sub UpdateSnakeModeGPO()
        For ctlcounter = 0 To ControlPorts.Count - 1
            RaiseEvent UpdateAxia("CFG GPO " & ControlPorts(ctlcounter)._port & " SRCA:" & Chr(34) & ControlPorts(ctlcounter).snakeMode & Chr(34) & vbCrLf)
        Next
    End Sub


    ''' <summary>
    ''' Every set, even to the same value, logs and broadcasts the state and re-sends the manual,
    ''' auto, playeractive and stopped outputs.
    ''' </summary>
    Public Property PlayerState As Player_State
        Get
            Return _PlayerState
        End Get
        Set(value As Player_State)
            _PlayerState = value
            logger.debug("Player_" & playerid & " PlayerState Changed: " & [Enum].GetName(GetType(Player_State), value))
            Dim param As String = "STATUS " & "PLAYER_" & playerid & ".PLAYERSTATE=" & [Enum].GetName(GetType(Player_State), value) & vbCrLf
            tcpControl.broadcastmessage(param, "")

            ' MANUAL_STOPPED, MANUAL_PLAY, MANUAL_LIVE and MANUAL_BLACKOUT count as manual;
            ' AUDIO_EVENT is neither manual nor auto, so both outputs go False.
            If value = Player_State.MANUAL_STOPPED Or value = Player_State.MANUAL_PLAY Or value = Player_State.MANUAL_LIVE Or value = Player_State.MANUAL_BLACKOUT Then
                GetAxiaMessage(StatusPorts, AxiaStatus.Status.manual, True)
                GetWSMessage(WSStatusPorts, AxiaStatus.Status.manual, True)
                GetEmberMessage(AxiaStatus.Status.manual, True)

            Else
                GetAxiaMessage(StatusPorts, AxiaStatus.Status.manual, False)
                GetWSMessage(WSStatusPorts, AxiaStatus.Status.manual, False)
                GetEmberMessage(AxiaStatus.Status.manual, False)

            End If
            If value = Player_State.AUTO_BLACKOUT Or value = Player_State.AUTO_IDLE Or value = Player_State.AUTO_PLAY Then
                GetAxiaMessage(StatusPorts, AxiaStatus.Status.auto, True)
                GetWSMessage(WSStatusPorts, AxiaStatus.Status.auto, True)
                GetEmberMessage(AxiaStatus.Status.auto, True)

            Else
                GetAxiaMessage(StatusPorts, AxiaStatus.Status.auto, False)
                GetWSMessage(WSStatusPorts, AxiaStatus.Status.auto, False)
                GetEmberMessage(AxiaStatus.Status.auto, False)

            End If
            ' Only AUTO_PLAY and MANUAL_PLAY count as playing.
            If value = Player_State.AUTO_PLAY Or value = Player_State.MANUAL_PLAY Then

                GetAxiaMessage(StatusPorts, AxiaStatus.Status.playeractive, True)
                GetWSMessage(WSStatusPorts, AxiaStatus.Status.playeractive, True)
                GetEmberMessage(AxiaStatus.Status.playeractive, True)

            Else

                GetAxiaMessage(StatusPorts, AxiaStatus.Status.playeractive, False)
                GetWSMessage(WSStatusPorts, AxiaStatus.Status.playeractive, False)
                GetEmberMessage(AxiaStatus.Status.playeractive, False)

            End If
            If value = Player_State.MANUAL_STOPPED Then
                GetAxiaMessage(StatusPorts, AxiaStatus.Status.stopped, True)
                GetWSMessage(WSStatusPorts, AxiaStatus.Status.stopped, True)
                GetEmberMessage(AxiaStatus.Status.stopped, True)
                ' Stopping by hand also clears the now-playing file.
                nowPlaying = Nothing
            Else
                GetAxiaMessage(StatusPorts, AxiaStatus.Status.stopped, False)
                GetWSMessage(WSStatusPorts, AxiaStatus.Status.stopped, False)
                GetEmberMessage(AxiaStatus.Status.stopped, False)
            End If

        End Set
    End Property

    Public Property emergencyplayerstate As Boolean
        Get
            Return _emergencyplayerstate
        End Get
        Set(value As Boolean)
            _emergencyplayerstate = value
        End Set
    End Property

    ''' <summary>
    ''' A value of 0 turns station IDs off in GetNextTrack; setting it does not reset the running
    ''' countdown.
    ''' </summary>
    Public Property StationIDFrequency As Integer
        Get
            Return _stationIDfrequency
        End Get
        Set(value As Integer)
            _stationIDfrequency = value
            logger.info("Player_" & playerid & " Station ID Frequency Changed to: " & value)
        End Set
    End Property

    ''' <summary>
    ''' Every set sends a mail, a log line and a STATUS broadcast, even when the mode does not
    ''' change.
    ''' </summary>
    Public Property PlayerMode As EmergencyPlayerMode.Mode
        Get
            Return _mode
        End Get
        Set(value As EmergencyPlayerMode.Mode)
            ' All the steps below run before _mode is assigned at the end of the setter.
            ' StopEmergencyPlayer and StartEmergencyPlayer called here therefore still see the old
            ' mode.
            SendMail("Emergency Player - " & EmergencyPlayerUnitName & " Mode Change:" & [Enum].GetName(GetType(EmergencyPlayerMode.Mode), value), Helpers.BuildNotificationBody([Enum].GetName(GetType(EmergencyPlayerMode.Mode), value), EmergencyPlayerUnitName, websocket))
            logger.info("Player_" & playerid & " Mode Change:" & [Enum].GetName(GetType(EmergencyPlayerMode.Mode), value))
            Dim msgMode As String = "STATUS " & "PLAYER_" & playerid & ".MODE=" & [Enum].GetName(GetType(EmergencyPlayerMode.Mode), value) & vbCrLf
            tcpControl.broadcastmessage(msgMode, "")

            ' Switching to AUTO re-evaluates the schedules. If the input already failed, playback
            ' starts only when no blackout or event is active and the mixer holds just its main
            ' input.
            If value = EmergencyPlayerMode.Mode.AUTO Then
                GetAxiaMessage(StatusPorts, AxiaStatus.Status.auto, True)
                GetWSMessage(WSStatusPorts, AxiaStatus.Status.auto, True)
                GetEmberMessage(AxiaStatus.Status.auto, True)
                GetAxiaMessage(StatusPorts, AxiaStatus.Status.manual, False)
                GetWSMessage(WSStatusPorts, AxiaStatus.Status.manual, False)
                GetEmberMessage(AxiaStatus.Status.manual, False)
                ' An audio event keeps live input blocked; otherwise recording into the delay
                ' buffer resumes.
                If PlayerState <> Player_State.AUDIO_EVENT Then stoprecording = False

                If AudioInFailed Then
                    If CheckAudioBlackOut() = False And CheckAudioEvent() = False Then
                        If (_mixer.MixerInputs.Count = 1) Then

                            PlayerState = Player_State.AUTO_PLAY
                            StartEmergencyPlayer()
                        End If
                    ElseIf CheckAudioEvent() Then
                        AudioEvent = True
                    Else
                        logger.Info("Player_" & playerid & " Mode Change to Auto, Audio Silent but Currently In BlackOut")
                    End If
                Else
                    If CheckAudioEvent() Then
                        logger.Info("Player_" & playerid & " Mode Change to Auto, Currently in Audio Event")
                        AudioEvent = True
                    ElseIf CheckAudioBlackOut() Then
                        logger.Info("Player_" & playerid & " Mode Change to Auto, Currently in Audio Black Out")
                        PlayerState = Player_State.AUTO_BLACKOUT
                    Else
                        logger.Info("Player_" & playerid & " Mode Change to Auto, Audio Not Failed, No Blackout Event and no Audio Event")
                        tcpControl.broadcastmessage("STATUS " & "PLAYER_" & playerid & ".INPUTFAIL=FALSE" & vbCrLf, "")
                        ' Example: MANUAL to AUTO with input audio present. _mode is still MANUAL
                        ' here, so StopEmergencyPlayer removes every file input before the state
                        ' becomes AUTO_IDLE.
                        StopEmergencyPlayer()
                        PlayerState = Player_State.AUTO_IDLE
                    End If

                End If
            ElseIf value = EmergencyPlayerMode.Mode.MANUAL Then
                GetAxiaMessage(StatusPorts, AxiaStatus.Status.auto, False)
                GetWSMessage(WSStatusPorts, AxiaStatus.Status.auto, False)
                GetEmberMessage(AxiaStatus.Status.auto, False)
                GetAxiaMessage(StatusPorts, AxiaStatus.Status.manual, True)
                GetWSMessage(WSStatusPorts, AxiaStatus.Status.manual, True)
                GetEmberMessage(AxiaStatus.Status.manual, True)


                ' Playback carries over as MANUAL_PLAY and idle becomes MANUAL_LIVE; any other
                ' state is kept unchanged.
                If PlayerState = Player_State.AUTO_PLAY Then
                    PlayerState = Player_State.MANUAL_PLAY
                ElseIf PlayerState = Player_State.AUTO_IDLE Then
                    PlayerState = Player_State.MANUAL_LIVE
                End If
            End If


            _mode = value
        End Set
    End Property

    Public Property ShuffleMode As Boolean
        Get
            Return _shuffle
        End Get
        Set(value As Boolean)
            _shuffle = value
        End Set
    End Property

    Public Property StationIDFile As String
        Get
            Return _stationIDfile
        End Get
        Set(value As String)
            _stationIDfile = value
        End Set
    End Property
    ''' <summary>
    ''' Exposed as Integer over a Double field, so whole dB values are set and read.
    ''' </summary>
    Public Property MinDB As Integer
        Get
            Return _minDB
        End Get
        Set(value As Integer)
            _minDB = value
        End Set
    End Property
    ''' <summary>
    ''' Shared by the input check in OnAudioCheckTimer and the output check in PostDelayMeter.
    ''' </summary>
    Public Property SilenceTimeout As Integer
        Get
            Return _silenceTimeOut
        End Get
        Set(value As Integer)
            _silenceTimeOut = value
        End Set
    End Property

    Public Property ReturnTimeout As Integer
        Get
            Return _returnTimeOut
        End Get
        Set(value As Integer)
            _returnTimeOut = value
        End Set
    End Property

    Public Property SilenceDetectMode As SilenceMode
        Get
            Return _silenceDetectMode
        End Get
        Set(value As SilenceMode)
            _silenceDetectMode = value
        End Set
    End Property

#End Region


    ''' <summary>
    ''' The three shared lists and the email settings are the caller's own objects, so later changes
    ''' by the owner are seen here. A non-Nothing id replaces the generated GUID.
    ''' </summary>
    Sub New(ByVal settings As EmergencyPlayerSettings, ByVal logger As log4net.ILog, ByRef lamelist As List(Of PlayerLameClass), ByVal playerid As Integer, ByRef email As EmailSettings, ByRef globalblackout As List(Of AudioBlackOut), Optional ByVal id As String = Nothing)

        If id IsNot Nothing Then EmergencyPlayerUnitGuid = id
        Me.playerid = playerid
        Me.LameList = lamelist

        ' Assigned before LoadPlayList, which writes debug lines through it.
        Me.logger = logger
        Me.EmailServerSettings = email
        Me.GlobalBlackout = globalblackout


        ' Sets playListLoaded when it finishes, so the first folder scan can add new files.
        LoadPlayList()
        ' With a single worker, waveform analysis and asset deletion never run at the same time.
        waveWriter.MaxThreads = 1
        waveWriter.IdleTimeThreshold = 30

        ' The timers start here, before StartLoad opens the audio devices. An exception in
        ' OnAudioCheckTimer before then is caught and logged, and the timer restarts.
        AddHandler axiagpiotimer.Elapsed, AddressOf UpdateAxiaGPIOLamps
        axiagpiotimer.Interval = 1000
        axiagpiotimer.Enabled = True
        axiagpiotimer.Start()
        AddHandler AudioAnalyseTimer.Elapsed, AddressOf ScanAndProcessDirectory
        AudioAnalyseTimer.Interval = 10000
        AudioAnalyseTimer.Enabled = True
        AudioAnalyseTimer.Start()
        audioCheckTimer = New System.Timers.Timer(250)
        AddHandler audioCheckTimer.Elapsed, AddressOf OnAudioCheckTimer
        audioCheckTimer.AutoReset = True
        audioCheckTimer.Start()

    End Sub
    ''' <summary>
    ''' Stopping the timer first makes this run only once.
    ''' </summary>
    Private Sub UpdateAxiaGPIOLamps()
        axiagpiotimer.Stop()
        Dim gpiolampsUpdate As New Thread(AddressOf UpdateAxiaGPIOLamps2)
        gpiolampsUpdate.Start()

    End Sub

    ''' <summary>
    ''' Main control loop. In auto mode it refreshes BlackOut and AudioEvent from the schedules,
    ''' then runs the input-silence state machine that starts, halts or ends auto playback. Stopping
    ''' the timer on entry and restarting it in Finally means ticks never overlap and an exception
    ''' never ends polling.
    ''' </summary>
    Private Sub OnAudioCheckTimer(sender As Object, e As ElapsedEventArgs)
        audioCheckTimer.Stop()
        Try
            If _mode = EmergencyPlayerMode.Mode.AUTO Then
                If CheckAudioBlackOut() Then
                    BlackOut = True
                Else
                    BlackOut = False
                End If

                If CheckAudioEvent() Then
                    AudioEvent = True
                Else
                    AudioEvent = False
                End If


            End If

            If SilenceDetect(inLeftDB, inRightDB, _silenceDetectMode) Then
                ' The first silent tick only records the start time. Later silent ticks compare
                ' the elapsed time with _silenceTimeOut. Example: timeout 10, silence first seen
                ' at 12:00:00.000, then the first tick at or after 12:00:10.000 acts.
                If (isSilentIN) Then

                    If (Date.Now - _silentTimeStampIN).TotalSeconds >= _silenceTimeOut Then
                        ' Not yet playing: start auto playback, or with a blackout active only
                        ' mark AUTO_BLACKOUT. Already playing: halt if a blackout has begun.
                        If emergencyplayerstate = False Then
                            If BlackOut = False AndAlso _mode = EmergencyPlayerMode.Mode.AUTO AndAlso _PlayerState <> Player_State.AUDIO_EVENT Then
                                'normal Player
                                logger.info($"Player_{ playerid} Input Silence Detection Timeout")
                                SendMail($"Emergency Player - {EmergencyPlayerUnitName} Silence Detected", Helpers.BuildOffAirBody(Date.Now.ToString("dd/MM/yyyy HH:mm:ss.fff"), EmergencyPlayerUnitName, websocket))
                                PlayerState = Player_State.AUTO_PLAY
                                ' A counter of 0 makes the first track a station ID when IDs exist
                                ' and the frequency is non-zero.
                                _stationIDfrequencyCounter = 0
                                StartEmergencyPlayer()
                                ' Set after StartEmergencyPlayer, so ClearOldMixerChannels in that
                                ' call still sees auto mode not playing and removes leftover file
                                ' inputs.
                                emergencyplayerstate = True
                            ElseIf (BlackOut = True) AndAlso PlayerState <> Player_State.MANUAL_BLACKOUT AndAlso PlayerState <> Player_State.AUTO_BLACKOUT AndAlso PlayerState <> Player_State.AUDIO_EVENT Then
                                PlayerState = Player_State.AUTO_BLACKOUT
                                logger.info($"Player_{ playerid} Input Silence Detection Timeout - AUDIO BLACKOUT")
                                SendMail($"Emergency Player - {EmergencyPlayerUnitName} Silence Detected in AUDIO BLACKOUT", Helpers.BuildOffAirBody(Date.Now.ToString("dd/MM/yyyy HH:mm:ss.fff"), EmergencyPlayerUnitName, websocket))
                            End If
                        ElseIf (BlackOut = True) AndAlso (emergencyplayerstate = True) Then
                            'Stopping Player Due to blackout
                            If ((_mode = EmergencyPlayerMode.Mode.AUTO) AndAlso PlayerState <> Player_State.AUTO_BLACKOUT AndAlso PlayerState <> Player_State.MANUAL_BLACKOUT) Then
                                logger.Info($"Player_{ playerid} Halted due to Audio Blackout")
                                ' The off-air time is the whole seconds since the silence run
                                ' began, rounded down.
                                SendMail($"Emergency Player - {EmergencyPlayerUnitName} Audio Halted due to Audio BlackOut", Helpers.BuildReturnBody(PlayedList, Math.Floor((Date.Now - _silentTimeStampIN).TotalSeconds), EmergencyPlayerUnitName, websocket))
                                PlayerState = Player_State.AUTO_BLACKOUT
                                StopEmergencyPlayer()
                                emergencyplayerstate = False
                                ' Cleared after the mail, so each mail lists only the tracks from
                                ' one outage.
                                PlayedList.Clear()

                            End If
                        End If
                        ' Re-asserted on every tick after the timeout; the setter reports
                        ' inputsilent only on the change.
                        AudioInFailed = True
                    End If
                Else
                    'Detected Silence Reset and start timer
                    logger.Info($"Player_{playerid} Input Silence Detected")
                    isSilentIN = True
                    _silentTimeStampIN = Date.Now
                End If
            Else
                ' Audio came back while auto playback was running: mail the played list, stop the
                ' files and reset the playlist position.
                If (emergencyplayerstate = True) AndAlso (_mode = EmergencyPlayerMode.Mode.AUTO) Then
                    logger.Info($"Player_{playerid} Input Audio Return")
                    logger.Info($"Player_{playerid} Total Time Off Air: {(Date.Now - _silentTimeStampIN).TotalSeconds} seconds")
                    SendMail($"Emergency Player - {EmergencyPlayerUnitName} Audio Returned", Helpers.BuildReturnBody(PlayedList, Math.Floor((Date.Now - _silentTimeStampIN).TotalSeconds), EmergencyPlayerUnitName, websocket))
                    PlayerState = Player_State.AUTO_IDLE
                    StopEmergencyPlayer()
                    emergencyplayerstate = False
                    PlayedList.Clear()
                    _playlistCounter = 0
                    ' This is the only place the input silence flag is cleared. In other cases the
                    ' next silence is timed from the timestamp refreshed below.
                    isSilentIN = False
                ElseIf (_mode = EmergencyPlayerMode.Mode.MANUAL) AndAlso (PlayerState = Player_State.MANUAL_PLAY) Then
                    ' Manual playback keeps live input out of the delay buffer even when audio is
                    ' present.
                    stoprecording = True

                End If
                AudioInFailed = False
                ' Refreshed on every tick with audio, so any later silence is timed from the last
                ' tick that heard audio.
                _silentTimeStampIN = Date.Now
            End If


        Catch ex As Exception
            logger.Error($"Player_{playerid} OnAudioCheckTimer Exception: {ex.Message}", ex)
        Finally
            audioCheckTimer.Start()
        End Try
    End Sub
    Private Sub UpdateAxiaGPIOLamps2()


    End Sub
    Public Property WasapiLatency As Integer
        Get
            Return _wasapiLatencyMS
        End Get
        Set(value As Integer)
            _wasapiLatencyMS = value
        End Set
    End Property

    Public Property WaveOutMode As WaveOutputMode
        Get
            Return _waveOutputMode
        End Get
        Set(value As WaveOutputMode)
            _waveOutputMode = value
        End Set
    End Property
    ''' <summary>
    ''' The getter returns the WaveIn index converted to String. The setter takes a product name,
    ''' finds its WaveIn index (ignoring case), stores the name, and broadcasts only when a device
    ''' matched.
    ''' </summary>
    Public Property WaveInDevice As String
        Get
            Return _waveinDeviceIndex
        End Get
        Set(value As String)
            _waveinDeviceIndex = GetWaveInDeviceIndex(value)
            _waveinDeviceID = value
            If _waveinDeviceIndex > -1 Then
                tcpControl.broadcastmessage("STATUS " & "PLAYER_" & playerid & ".WAVEINDEVICE=" & GetWaveInDevices()(_waveinDeviceIndex).FriendlyName & vbCrLf, "")
                logger.info("Player_" & playerid & "WaveIn Device Changed: " & GetWaveInDevices()(_waveinDeviceIndex).FriendlyName)

            End If

        End Set
    End Property

    ''' <summary>
    ''' Setting it is the same as setting WaveInDevice with a product name.
    ''' </summary>
    Public Property WaveInDeviceID As String
        Get
            Return _waveinDeviceID
        End Get
        Set(value As String)
            WaveInDevice = value

        End Set
    End Property

    ''' <summary>
    ''' The getter returns the index. In WASAPI mode the value is used as a number indexing the
    ''' active render endpoints and that endpoint's ID is stored; in WAVEOUT mode the product name
    ''' itself is stored. GetWaveOutDeviceIndex then returns -1 in any mode but WAVEOUT, so only
    ''' WAVEOUT broadcasts here.
    ''' </summary>
    Public Property WaveOutDevice As String
        Get
            Return _waveoutDeviceIndex
        End Get
        Set(value As String)
            If _waveOutputMode = WaveOutputMode.WASAPI Then
                Dim devices As List(Of MMDevice) = New MMDeviceEnumerator().EnumerateAudioEndPoints(DataFlow.Render, DeviceState.Active).ToList
                _waveoutDeviceID = devices(value).ID
            ElseIf _waveOutputMode = WaveOutputMode.WAVEOUT Then
                _waveoutDeviceID = value
            End If
            _waveoutDeviceIndex = GetWaveOutDeviceIndex(value)

            If _waveoutDeviceIndex > -1 Then
                tcpControl.broadcastmessage("STATUS " & "PLAYER_" & playerid & ".WAVEOUTDEVICE=" & GetWaveOutDevices()(_waveoutDeviceIndex).FriendlyName & vbCrLf, "")
                logger.info("Player_" & playerid & "WaveOut Device Changed: " & GetWaveOutDevices()(_waveoutDeviceIndex).FriendlyName)
            End If

        End Set
    End Property

    Public Property WaveOutDeviceID As String
        Get
            Return _waveoutDeviceID
        End Get
        Set(value As String)
            ' In WASAPI mode the value is the stored endpoint ID, not an index: its index is looked
            ' up among the render endpoints.
            If _waveOutputMode = WaveOutputMode.WASAPI Then
                _waveoutDeviceID = value
                LoadWaveOutDevices()
            Else
                WaveOutDevice = value
            End If

        End Set
    End Property

    ''' <summary>
    ''' Each folder is created under the application base directory; CreateDirectory does nothing
    ''' for a folder that exists, and failures are logged at debug level without being rethrown.
    ''' </summary>
    Public Sub CheckFolders()
        If Not System.IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "PlayLists\" & "Player_" & playerid) Then
            Try
                My.Computer.FileSystem.CreateDirectory(AppDomain.CurrentDomain.BaseDirectory & "\PlayLists\" & "Player_" & playerid)
            Catch ex As Exception
                logger.Debug(ex.ToString)
            End Try

        End If
        If Not System.IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "StationID\" & "Player_" & playerid) Then
            Try
                My.Computer.FileSystem.CreateDirectory(AppDomain.CurrentDomain.BaseDirectory & "\StationID\" & "Player_" & playerid)
            Catch ex As Exception
                logger.Debug(ex.ToString)
            End Try

        End If

    End Sub
    ''' <summary>
    ''' Must follow the constructor. The encoders are created before OpenAudioDevices because the
    ''' capture and output callbacks feed them, and device indexes are resolved from stored IDs
    ''' before the devices open.
    ''' </summary>
    Public Sub StartLoad()



        CheckFolders()

        ' Playlist changes are forwarded as updateAudioAsset events tagged with this unit's GUID.
        AddHandler EmergencyPlayList.listChanged, Sub(sender As Object, args As assetEventArg) RaiseEvent updateAudioAsset(EmergencyPlayerUnitGuid, sender, args)
        AddHandler syncAssetSettings.reSyncRequired, Sub()

                                                     End Sub
        AddHandler loadTimer.Elapsed, AddressOf loadTimer_Tick
        loadTimer.Interval = 500
        loadTimer.Enabled = True
        loadTimer.Start()

        predelayencoder = New webencoder(_globalWaveFormat, LAMEPreset.V9, 128)
        postdelayencoder = New webencoder(_globalWaveFormat, LAMEPreset.V9, 128)
        LoadWasapiDevicesCombo()
        LoadWaveOutDevices()

        OpenAudioDevices()
        ' A subscription is sent only when sync is on and both the server and remote unit IDs are
        ' non-empty.
        If syncAssetSettings.syncEnabled = True And syncAssetSettings.serverID <> "" And syncAssetSettings.unitID <> "" Then
            sendAssetSubscription(EmergencyPlayerUnitGuid, syncAssetSettings.unitID)
        End If

    End Sub
    ''' <summary>
    ''' Addressed to the sync server's ID, with a subPair linking this unit to the remote unit it
    ''' follows.
    ''' </summary>
    Public Sub sendAssetSubscription(ByVal localid As String, ByVal remoteid As String)
        Dim pair As New subPair
        pair.localunit = localid
        pair.remoteunit = remoteid
        RaiseEvent updateAudioAsset(syncAssetSettings.serverID, pair, New assetEventArg(assetEventArg.updateType.subscribe, assetEventArg.assetType.none, Nothing))
    End Sub
    ''' <summary>
    ''' Drops Nothing entries from the shared server list, then returns a new list sorted by port.
    ''' </summary>
    Public Function GetTcpControlPorts() As List(Of tcpServer)

        tcpServer.all_servers.RemoveAll(Function(item) item Is Nothing)
        Return tcpServer.all_servers.OrderBy(Function(x) x.port).ToList


    End Function
    Public Sub LoadWebsockets()


    End Sub

    ''' <summary>
    ''' Timers stop first so no handler starts during teardown, then the worker pool, the audio
    ''' devices and the servers. tcpServer.all_servers is reached through the type, so every listed
    ''' server is stopped, not only this unit's.
    ''' </summary>
    Public Sub StopUnit()
        axiagpiotimer.Stop()
        axiagpiotimer.Dispose()
        loadTimer.Stop()
        loadTimer.Dispose()
        audioCheckTimer.Stop()
        audioCheckTimer.Dispose()
        AudioAnalyseTimer.Stop()
        AudioAnalyseTimer.Dispose()
        waveWriter.Shutdown()
        CleanupDevices()
        CleanUpDataServer()
        CleanUpTcpServers()
    End Sub

    ''' <summary>
    ''' Deletion runs on the same single-thread pool as waveform analysis, so it never overlaps an
    ''' analysis job.
    ''' </summary>
    Public Sub processAssetDelete(ByVal assetList As List(Of String(,)))
        Dim item = New With {.asset = assetList}

        waveWriter.QueueWork(item, AddressOf queuedAssetDeletion)

    End Sub

    ''' <summary>
    ''' Element (1,0) of each array is a file name to keep. Every non-.json file in the player
    ''' folder whose name is not in that set is deleted together with its .json, and removed from
    ''' the playlist.
    ''' </summary>
    Public Sub queuedAssetDeletion(ByVal obj As Object)
        Dim NewfileList As New List(Of String)
        Dim OldfileList As New List(Of String)
        Dim assetList = obj.asset
        For counter = 0 To assetList.count - 1
            NewfileList.Add(assetList(counter)(1, 0))
        Next


        'get files
        Dim fileEntries As String() = Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory & "PlayLists\" & "Player_" & playerid)
        ' .data.json waveform files also end in .json, so they are neither listed nor deleted
        ' here.
        Dim fileEntriesFilter = fileEntries.Where(Function(name) Not name.EndsWith(".json")).ToList
        For filecount = 0 To fileEntriesFilter.Count - 1
            ' The name after the last separator, whichever form the path is in. Example: C:\a\b.wav gives b.wav.
            OldfileList.Add(System.IO.Path.GetFileName(fileEntriesFilter(filecount)))
        Next
        ' Except compares names exactly, including case. Example: folder a.wav and b.wav with
        ' names {a.wav} deletes b.wav and b.json.
        Dim missingAsset = OldfileList.Except(NewfileList)
        For x = 0 To missingAsset.Count - 1
            If System.IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "PlayLists\" & "Player_" & playerid & "\" & missingAsset(x)) Then
                System.IO.File.Delete(AppDomain.CurrentDomain.BaseDirectory & "PlayLists\" & "Player_" & playerid & "\" & missingAsset(x))
            End If
            ' Example: b.wav becomes b, so the metadata file removed is b.json. A name with no dot stays whole.
            Dim local As String = System.IO.Path.GetFileNameWithoutExtension(missingAsset(x))
            If System.IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "PlayLists\" & "Player_" & playerid & "\" & local & ".json") Then
                System.IO.File.Delete(AppDomain.CurrentDomain.BaseDirectory & "PlayLists\" & "Player_" & playerid & "\" & local & ".json")
            End If

            ' Playlist entries are keyed by full path, so the path is normalised before the
            ' lookup.
            Dim oldasset As audioAsset = EmergencyPlayList.findAsset(System.IO.Path.GetFullPath(AppDomain.CurrentDomain.BaseDirectory & "PlayLists\" & "Player_" & playerid & "\" & missingAsset(x)))
            If oldasset IsNot Nothing Then
                SyncLock EmergencyPlayList
                    EmergencyPlayList.RemoveItem(oldasset)
                End SyncLock
            End If

        Next
    End Sub
    ''' <summary>
    ''' The timer is stopped during the scan so that scans never overlap, and restarted in Finally,
    ''' so a missing PlayLists folder or a failed scan does not end scanning.
    ''' </summary>
    Private Sub ScanAndProcessDirectory()
        ' Stopping first means a slow scan is never overlapped by the next tick.
        AudioAnalyseTimer.Stop()
        Try
            Dim playlistsRoot As String = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "PlayLists")
            If Not Directory.Exists(playlistsRoot) Then
                EmergencyPlayer.logger.Debug($"[{Me.EmergencyPlayerUnitName}] PlayLists directory does not exist: {playlistsRoot}")
                Return
            End If

            ' Matches only this unit's Player_N folder inside PlayLists.
            Dim playerFolders As String() = Directory.GetDirectories(playlistsRoot, "Player_" & playerid)
            For Each playerFolder As String In playerFolders
                If System.IO.Path.GetFileName(playerFolder).ToLower() = "_temp" Then
                    EmergencyPlayer.logger.Debug($"[{Me.EmergencyPlayerUnitName}] Skipping _temp folder: {playerFolder}")
                    Continue For
                End If

                EmergencyPlayer.logger.Debug($"[{Me.EmergencyPlayerUnitName}] Scanning folder: {playerFolder}")
                ProcessAudioFiles(playerFolder)
            Next
        Finally
            AudioAnalyseTimer.Start()
        End Try
    End Sub
    ''' <summary>
    ''' Queues analysis for each .wav, .mp3 or .flac without a .json sidecar and adds new files to
    ''' the playlist once it is loaded. It then drops playlist entries not found in this scan and
    ''' deletes their JSON.
    ''' </summary>
    Private Sub ProcessAudioFiles(ByVal folderPath As String)
        Dim supportedExtensions As String() = {".wav", ".mp3", ".flac"}
        Dim activeFiles As New HashSet(Of String)()

        For Each filePath In Directory.GetFiles(folderPath)
            ' Lowercased so .WAV and .wav are both accepted.
            Dim ext = System.IO.Path.GetExtension(filePath).ToLower()
            If supportedExtensions.Contains(ext) Then
                Dim jsonPath = System.IO.Path.ChangeExtension(filePath, ".json")

                If Not File.Exists(jsonPath) Then
                    Dim assetType As assetEventArg.assetType = assetEventArg.assetType.playlists

                    Try
                        EmergencyPlayer.logger.Debug($"[{Me.EmergencyPlayerUnitName}] JSON missing, generating for: {filePath}")
                        analyseWaveFile(filePath, assetType)
                        ' Reported after queuing; a file already in the queue is skipped inside
                        ' analyseWaveFile but still reported here.
                        RaiseEvent assetUpdate(playerid, filePath, "Analysing")
                    Catch ex As Exception
                        EmergencyPlayer.logger.Error($"[{Me.EmergencyPlayerUnitName}] Error generating JSON for {filePath}: {ex.Message}")
                    End Try
                End If

                activeFiles.Add(filePath)

                ' Files found before LoadPlayList finishes are not added here; that load picks
                ' them up.
                If EmergencyPlayList.findAsset(filePath) Is Nothing AndAlso playListLoaded Then
                    EmergencyPlayList.AddItem(New audioAsset(filePath, Me.EmergencyPlayerUnitGuid, assetEventArg.assetType.playlists))
                    EmergencyPlayer.logger.Debug($"[{Me.EmergencyPlayerUnitName}] Added to playlist: {System.IO.Path.GetFileName(filePath)}")
                End If
            End If
        Next

        ' --- Remove stale assets not on disk ---
        Dim assetstoRemove As New List(Of audioAsset)
        ' Stale entries are collected first and removed in a second loop, so the asset list is not
        ' changed while it is being enumerated. Entries with other extensions, which LoadPlayList
        ' also loads, are never in activeFiles and are dropped here.
        For Each asset In EmergencyPlayList.AssetList
            If Not activeFiles.Contains(asset.name) Then
                assetstoRemove.Add(asset)
            End If
        Next

        For Each stale In assetstoRemove
            EmergencyPlayList.RemoveItem(stale)
            EmergencyPlayer.logger.Debug($"[{Me.EmergencyPlayerUnitName}] Removed stale asset: {System.IO.Path.GetFileName(stale.name)}")

            ' Delete associated JSON
            Dim jsonPath = System.IO.Path.ChangeExtension(stale.name, ".json")
            If File.Exists(jsonPath) Then
                File.Delete(jsonPath)
                EmergencyPlayer.logger.Debug($"[{Me.EmergencyPlayerUnitName}] Deleted JSON file: {jsonPath}")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Paths queued or under analysis. A path is added when queued and removed in the analysis
    ''' Finally, so one file is never queued twice.
    ''' </summary>
    Public ReadOnly queuedWaveJobs As New HashSet(Of String)
    Private ReadOnly queuedWaveJobsLock As New Object()
    ''' <summary>
    ''' Set at the end of LoadPlayList; until then scans do not add files to the playlist.
    ''' </summary>
    Public playListLoaded As Boolean = False
    ''' <summary>
    ''' The set is updated inside the lock, and the work is queued after the lock is released.
    ''' </summary>
    Public Sub analyseWaveFile(ByVal file As String, ByVal type As assetEventArg.assetType)
        SyncLock queuedWaveJobsLock

            If queuedWaveJobs.Contains(file) Then
                EmergencyPlayer.logger.Debug($"[{Me.EmergencyPlayerUnitName}] Skipped re-queuing (already queued): {file}")
                Return
            End If
            queuedWaveJobs.Add(file)

        End SyncLock

        EmergencyPlayer.logger.Debug($"[{Me.EmergencyPlayerUnitName}] Queued waveform analysis for: {file}")
        waveWriter.QueueWork(New With {.obj = file, .type = type}, AddressOf analyseWaveFile)
    End Sub

    ''' <summary>
    ''' Runs on the worker pool. It copies the file to _temp, writes &lt;name&gt;.json metadata and
    ''' &lt;name&gt;.data.json min/max peaks, raises progress events, and then releases the path
    ''' from the queued set.
    ''' </summary>
    Public Sub analyseWaveFile(ByVal obj As Object)
        Dim fileData As List(Of Single) = New List(Of Single)
        Dim file As String = obj.obj.ToString
        Dim pf = New FileInfo(file)
        Dim jsonData As String = System.IO.Path.Combine(pf.DirectoryName, System.IO.Path.GetFileNameWithoutExtension(pf.Name) & ".json")
        Dim fileDataJson = System.IO.Path.Combine(pf.DirectoryName, System.IO.Path.GetFileNameWithoutExtension(pf.Name) & ".data.json")

        ' Create temporary working directory
        Dim tempDir = System.IO.Path.Combine(pf.DirectoryName, "_temp")
        Directory.CreateDirectory(tempDir)
        Dim tempFilePath = System.IO.Path.Combine(tempDir, System.IO.Path.GetFileNameWithoutExtension(pf.Name) & ".tmpa")

        Try
            Try
                ' Opened with read, write and delete sharing so other writers are not blocked; a
                ' lock that still prevents reading raises IOException and ends this job.
                Using fs = New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete, 4096, FileOptions.SequentialScan)
                    Using tempFs = New FileStream(tempFilePath, FileMode.Create, FileAccess.Write, FileShare.None)
                        fs.CopyTo(tempFs)
                    End Using
                End Using
            Catch ioEx As IOException
                EmergencyPlayer.logger.Warn($"[{EmergencyPlayerUnitName}] File in use, re-queuing: {file}. Reason: {ioEx.Message}")
                RequeueFileForAnalysis(file, obj)
                Return
            End Try

            ' Optional GC to reduce lock artifacts
            GC.Collect()
            GC.WaitForPendingFinalizers()

            EmergencyPlayer.logger.Debug($"[{EmergencyPlayerUnitName}] Copied to _temp for analysis: {tempFilePath}")

            ' AudioFileReader delivers 32-bit float samples, so BitsPerSample here is 32 and
            ' bytesPerSample is 4.
            Using reader As New AudioFileReader(tempFilePath)
                Dim bytesPerSample As Integer = reader.WaveFormat.BitsPerSample / 8
                ' Counts samples across all channels. Example: 10 s of 48 kHz stereo is 3,840,000
                ' bytes, which gives 960,000 samples.
                Dim sampleCount As Double = reader.Length / bytesPerSample
                Dim pixelsPerPeak As Integer = 512
                'metadata
                If IO.File.Exists(file) Then

                    Dim metadata As New JObject(New JProperty("version", "2"), New JProperty("filename", pf.Name),
                                     New JProperty("channels", reader.WaveFormat.Channels),
                                     New JProperty("sample_rate", reader.WaveFormat.SampleRate),
                                     New JProperty("samples_per_pixel", pixelsPerPeak),
                                     New JProperty("bits", reader.WaveFormat.BitsPerSample),
                                     New JProperty("markerid", ""),
                                     New JProperty("segue", ""),
                                     New JProperty("length", reader.Length / 2 / bytesPerSample),
                                     New JProperty("data_sidecar", System.IO.Path.GetFileName(fileDataJson)))
                    IO.File.WriteAllText(jsonData, JsonConvert.SerializeObject(metadata, Formatting.Indented))
                    RaiseEvent assetUpdate(playerid, file, "UpdateAudioData")
                    EmergencyPlayer.logger.Debug($"[{EmergencyPlayerUnitName}] Wrote metadata JSON: {jsonData}")
                Else
                    EmergencyPlayer.logger.Warn($"[{EmergencyPlayerUnitName}] Skipped writing JSON. Original asset no longer exists: {file}")
                End If


                Dim peakProvider = New MaxPeakProvider()

                peakProvider.Init(reader, pixelsPerPeak)
                ' A Double bound, so the loop runs to the whole part inclusive. Example: 960,000 /
                ' 512 = 1875 gives 1876 peaks, which is 3752 values stored as min,max pairs.
                For n = 0 To sampleCount / pixelsPerPeak
                    Dim peak = peakProvider.GetNextPeak

                    fileData.Add(+peak.Min)
                    fileData.Add(+peak.Max)

                Next


            End Using

            'Write Waveform_data

            Dim waveform = New JObject(New JProperty("filename", pf.Name), New JProperty("waveform_data", JArray.FromObject(fileData)))
            IO.File.WriteAllText(fileDataJson, JsonConvert.SerializeObject(waveform, Formatting.None))
            EmergencyPlayer.logger.Debug($"[{EmergencyPlayerUnitName}] Wrote waveform data to: {fileDataJson}")

            RaiseEvent assetUpdate(playerid, file, "Completed")
            ' Tells listeners the asset's metadata changed, using the asset type given when the
            ' job was queued.
            RaiseEvent updateAudioAsset(Me.EmergencyPlayerUnitGuid, New audioAsset(file, Me.EmergencyPlayerUnitGuid, obj.type), New assetEventArg(assetEventArg.updateType.metadata, obj.type, Nothing))
            EmergencyPlayer.logger.Debug($"[{Me.EmergencyPlayerUnitName}] Raised updateAudioAsset for: {pf.Name}")
        Catch ex As Exception
            EmergencyPlayer.logger.Error($"[{EmergencyPlayerUnitName}] Error analyzing {file}: {ex.Message}")
        Finally
            ' Clean up _temp folder
            Try
                If System.IO.File.Exists(tempFilePath) Then
                    System.IO.File.Delete(tempFilePath)
                End If
            Catch cleanupEx As Exception
                EmergencyPlayer.logger.Warn($"[{EmergencyPlayerUnitName}] Could not delete temp file {tempFilePath}: {cleanupEx.Message}")
            End Try
            ' Removing the path lets a later scan queue the file again if no JSON was written.
            SyncLock queuedWaveJobsLock
                queuedWaveJobs.Remove(file)
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Queues the job only when the path is not already recorded as queued.
    ''' </summary>
    Private Sub RequeueFileForAnalysis(ByVal filePath As String, ByVal obj As Object)
        SyncLock queuedWaveJobsLock
            If Not queuedWaveJobs.Contains(filePath) Then
                queuedWaveJobs.Add(filePath)
                waveWriter.QueueWork(obj, AddressOf analyseWaveFile)
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' And binds tighter than Or, so the guard reads (MANUAL and not MANUAL_PLAY) or AUDIO_EVENT.
    ''' Example: MANUAL while already MANUAL_PLAY is ignored unless an audio event is active.
    ''' </summary>
    Public Sub StartManualPlayer(Optional ByVal _PlayerState As Player_State = Player_State.MANUAL_PLAY, Optional ByVal manualqueue As Boolean = False)

        If PlayerMode = EmergencyPlayerMode.Mode.MANUAL And (Not PlayerState = Player_State.MANUAL_PLAY) Or PlayerState = Player_State.AUDIO_EVENT Then
            logger.info("Player_" & playerid & " Manual Start Player")
            PlayerState = _PlayerState
            AudioEvent = False
            ' Blocks live input so only file playback reaches the mixer's main path quietly.
            stoprecording = True
            StartEmergencyPlayer(manualqueue)
        End If
    End Sub


    ''' <summary>
    ''' Only in manual mode; StopEmergencyPlayer removes every file input because _mode is MANUAL,
    ''' and input recording resumes.
    ''' </summary>
    Public Sub ReturnLiveManualPlayer()
        If PlayerMode = EmergencyPlayerMode.Mode.MANUAL Then
            logger.info("Player_" & playerid & " Manual Return to Live")
            PlayerState = Player_State.MANUAL_LIVE
            stoprecording = False
            AudioEvent = False
            StopEmergencyPlayer()
        End If

    End Sub

    Public Sub StopManualPlayer()
        If PlayerMode = EmergencyPlayerMode.Mode.MANUAL Then
            logger.info("Player_" & playerid & " Manual Stop Player")
            ' Live input stays blocked, so the output goes quiet rather than returning to live.
            stoprecording = True
            PlayerState = Player_State.MANUAL_STOPPED
            AudioEvent = False
            StopEmergencyPlayer()
        End If
    End Sub

    Public Sub NextManualPlayer()
        If PlayerMode = EmergencyPlayerMode.Mode.MANUAL Then
            logger.info("Player_" & playerid & " Manual Next")
            PlayerState = Player_State.MANUAL_PLAY
            stoprecording = True
            ' manualqueue makes ClearOldMixerChannels remove every file input and dispose every
            ' player, so the new track replaces the current one.
            StartEmergencyPlayer(True)


        End If
    End Sub

    Public Sub PreviousManualPlayer()
        If PlayerMode = EmergencyPlayerMode.Mode.MANUAL Then
            logger.info("Player_" & playerid & " Manual Previous")
            PlayerState = Player_State.MANUAL_PLAY
            stoprecording = True
            ' The second argument makes LoadEmergencyPlayer take the track from GetPrevTrack.
            StartEmergencyPlayer(True, True)


        End If
    End Sub

    ''' <summary>
    ''' Stops and removes the first server on that port; returns False when none listens there.
    ''' </summary>
    Public Function DeleteTcpControlPort(ByVal port As Integer) As Boolean

        Dim x As tcpServer = tcpServer.all_servers.Find(Function(xa) xa.port = port)
        If x IsNot Nothing Then
            x.stop_server = True
            x.StopListening()
            tcpServer.all_servers.Remove(x)
            Return True
        End If
        Return False
    End Function
    Public Sub CleanUpTcpServers()
        Try
            ' Walks backwards so RemoveAt does not shift entries still to be visited; Nothing
            ' entries are just removed.
            For counter As Integer = tcpServer.all_servers.Count - 1 To 0 Step -1
                If tcpServer.all_servers(counter) IsNot Nothing Then
                    tcpServer.all_servers(counter).stop_server = True
                    tcpServer.all_servers(counter).StopListening()
                    tcpServer.all_servers.RemoveAt(counter)
                Else
                    tcpServer.all_servers.RemoveAt(counter)
                End If


            Next

        Catch ex As Exception
            logger.Error("Player_" & playerid & ex.ToString)
        End Try

    End Sub

#Region "Audio Path"


#Region "Sample Aggregator"

    ''' <summary>
    ''' The aggregator is rebuilt each time the devices open, because CleanupDevices drops it.
    ''' </summary>
    Private Function CreateSampleAggregator() As Boolean
        logger.Debug("Player_" & playerid & " CreateSampleAggregator")
        Try
            sampleA = New SampleAggregator
            sampleA.NotificationCount = 4800
            AddHandler sampleA.MaximumCalculated, AddressOf updateInputMeters
        Catch ex As Exception
            logger.Error("Player_" & playerid & "Failed to Create SampleAggregator " & ex.ToString)
            Return False
        End Try
        Return True
    End Function
#End Region

#Region "Setup & Stop Audio Devices"
    ''' <summary>
    ''' Sets _waveinDeviceIndex to the position of the stored ID among active capture endpoints;
    ''' with no match the index is left as it was.
    ''' </summary>
    Private Sub LoadWasapiDevicesCombo()
        Dim devices As List(Of MMDevice) = New MMDeviceEnumerator().EnumerateAudioEndPoints(DataFlow.Capture, DeviceState.Active).ToList

        ''WaveIn Devices
        For counter = 0 To devices.Count - 1
            If devices(counter).ID = _waveinDeviceID Then
                _waveinDeviceIndex = counter
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' No declared return type, so callers receive Object and read FriendlyName on its items at run
    ''' time. ID is the WaveIn device number.
    ''' </summary>
    Public Function GetWaveInDevices()
        Dim devicelist As List(Of WaveOutOptions) = New List(Of WaveOutOptions)
        For n = 0 To WaveIn.DeviceCount - 1
            Dim capabilities As WaveInCapabilities = WaveIn.GetCapabilities(n)
            devicelist.Add(New WaveOutOptions With {.FriendlyName = capabilities.ProductName, .ID = n})
        Next
        Return devicelist
    End Function
    ''' <summary>
    ''' Returns the first WaveIn number whose product name equals str, ignoring case, or -1.
    ''' </summary>
    Public Function GetWaveInDeviceIndex(ByVal str As String) As Integer
        Dim index As Integer = -1
        For n = 0 To WaveIn.DeviceCount - 1
            Dim capabilities As WaveInCapabilities = WaveIn.GetCapabilities(n)
            If capabilities.ProductName = str Then

                Return n
            End If
        Next
        Return index
    End Function

    '***** WaveOut Devices
    Public Function GetWaveOutDeviceIndex(ByVal str As String) As Integer
        Dim index As Integer = -1
        If _waveOutputMode = WaveOutputMode.WAVEOUT Then


            For counter = 0 To WaveOut.DeviceCount - 1
                Dim capabilities As WaveOutCapabilities = WaveOut.GetCapabilities(counter)
                If capabilities.ProductName = str Then
                    Return counter
                End If
            Next
            Return index

        ElseIf _waveOutputMode = WaveOutputMode.WASAPI Then

        End If
        Return index
    End Function

    ''' <summary>
    ''' WAVEOUT gives WaveOutOptions and WASAPI gives MMDevice items; both have FriendlyName, which
    ''' WaveOutDevice reads at run time. Other modes return Nothing.
    ''' </summary>
    Public Function GetWaveOutDevices()
        If _waveOutputMode = WaveOutputMode.WAVEOUT Then
            Dim devicelist As List(Of WaveOutOptions) = New List(Of WaveOutOptions)
            For n = 0 To WaveOut.DeviceCount - 1
                Dim capabilities As WaveOutCapabilities = WaveOut.GetCapabilities(n)
                devicelist.Add(New WaveOutOptions With {.FriendlyName = capabilities.ProductName, .ID = n})
            Next
            Return devicelist
        ElseIf _waveOutputMode = WaveOutputMode.WASAPI Then
            Dim devices As List(Of MMDevice) = New MMDeviceEnumerator().EnumerateAudioEndPoints(DataFlow.Render, DeviceState.Active).ToList

            Return devices

        End If
    End Function
    ''' <summary>
    ''' Resolves _waveoutDeviceIndex from the stored endpoint ID among active render endpoints; with
    ''' no match the index is left as it was.
    ''' </summary>
    Private Sub LoadWaveOutDevices()
        Dim devices As List(Of MMDevice) = New MMDeviceEnumerator().EnumerateAudioEndPoints(DataFlow.Render, DeviceState.Active).ToList


        For counter = 0 To devices.Count - 1
            If devices(counter).ID = _waveoutDeviceID Then
                _waveoutDeviceIndex = counter

                Exit For
            End If
        Next
    End Sub
    'create wavein

    Private Function CreateWaveIn(device As Integer) As Boolean
        logger.Debug("Player_" & playerid & " CreateWaveInAggregator")
        If device = -1 Then
            Return False
        End If
        Try
            _waveIn = New WaveInEvent()
            _waveIn.WaveFormat = _globalWaveFormat
            _waveIn.DeviceNumber = device


            AddHandler _waveIn.DataAvailable, AddressOf waveIn_DataAvailable
        Catch ex As Exception
            logger.Error("Player_" & playerid & " Failed to Open WaveIn with ID=" & device & " " & ex.ToString)
            Return False
        End Try
        Return True
    End Function
    Private Function CreateBufferedWaveProvider(format As WaveFormat) As Boolean
        logger.Debug("Player_" & playerid & " CreateBufferedWaveProvider")
        Try
            ' The same 200 and 300 ms settings are used for the playeronly path in
            ' OpenAudioDevices.
            bufferedWaveProvider = New DelayBuffer(format, 200)
            bufferedWaveProvider.DiscardOnBufferOverflow = True
            bufferedWaveProvider.BufferDuration = TimeSpan.FromMilliseconds(300)
            AddHandler bufferedWaveProvider.BufferEmpty, AddressOf BufferEmpty
        Catch ex As Exception
            logger.Error("Player_" & playerid & " Failed to Create Buffered Wave Provider " & ex.ToString)
            Return False
        End Try

        Return True
    End Function
    Private Function CreateSampleChannel(bufferedWaveProvider As DelayBuffer) As Boolean
        logger.Debug("Player_" & playerid & " CreateSampleBuffer")
        Try
            sampleChannel = New SampleChannel(bufferedWaveProvider)
        Catch ex As Exception
            logger.Error("Player_" & playerid & " Failed to Create Sample Channel " & ex.ToString)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The Integer audioMode converts to Boolean here: 0 (playeronly) gives False and 1
    ''' (passthrough) gives True.
    ''' </summary>
    Private Function CreateAudioModeProvider(ByVal mode As Boolean) As Boolean
        logger.Debug("Player_" & playerid & " CreateAudioModeProvider")
        Try
            _audioModeProvider = New audioModeProvider(sampleChannel)
            _audioModeProvider.mode = mode
        Catch ex As Exception
            logger.Error("Player_" & playerid & "Failed to Create Audio Provider Channel " & ex.ToString)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Mixes as 48 kHz stereo float. The main input is added first and is the one input that
    ''' ClearOldMixerChannels and StopEmergencyPlayer never remove.
    ''' </summary>
    Private Function CreateMixerChannel() As Boolean
        logger.Debug("Player_" & playerid & " CreateMixerChannel")
        Try
            _mixer = New EmergencyMixingProvider(WaveFormat.CreateIeeeFloatWaveFormat(48000, 2))


            AddHandler _mixer.MixerInputEnded, AddressOf MixerInputRemoved
            _mixer.AddMixerInput(New mixerInput(_audioModeProvider, mixerInput.inputType.maininput))

        Catch ex As Exception
            logger.Error("Player_" & playerid & "Failed to Create Mixer Channel " & ex.ToString)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' When a file or station ID input ends during AUTO_PLAY or MANUAL_PLAY, ended players are
    ''' cleared and another track is loaded, so playback keeps going. And binds tighter than Or:
    ''' (playing and AUTO) or MANUAL.
    ''' </summary>
    Private Sub MixerInputRemoved(sender As Object, args As SampleProviderEventArgs)
        logger.Debug("Player_" & playerid & " Mixer Input Removed")

        If emergencyplayerstate And _mode = EmergencyPlayerMode.Mode.AUTO Or _mode = EmergencyPlayerMode.Mode.MANUAL Then

            If PlayerState = Player_State.AUTO_PLAY Or PlayerState = Player_State.MANUAL_PLAY Then
                Dim mInput As mixerInput = TryCast(args.sample, mixerInput)

                If mInput IsNot Nothing Then
                    If mInput.assettype <> mixerInput.inputType.maininput Then

                        ClearOldMixerChannels()
                        LoadEmergencyPlayer()

                    End If

                End If

            End If


        End If


    End Sub
    Private Function CreateWasapiOut(ByVal device As Integer) As Boolean

        If device = -1 Then
            Return False
        End If

        Try
            Dim devices As List(Of MMDevice) = New MMDeviceEnumerator().EnumerateAudioEndPoints(DataFlow.Render, DeviceState.Active).ToList
            _waveOut = New WasapiOut(devices(device), AudioClientShareMode.Exclusive, False, 100)
            _waveOut.Init(_postdelaymeter)
        Catch
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' WAVEOUT uses the index as a device number. WASAPI uses it as a position among active render
    ''' endpoints, opened exclusive with _wasapiLatencyMS. Both play the post-delay meter converted
    ''' back to a wave provider.
    ''' </summary>
    Private Function CreateWaveOut(device As Integer) As Boolean
        logger.Debug("Player_" & playerid & " CreateWaveOut")
        If device = -1 Then
            Return False
        End If
        Try
            Dim devices As List(Of MMDevice) = New MMDeviceEnumerator().EnumerateAudioEndPoints(DataFlow.Render, DeviceState.Active).ToList
            If _waveOutputMode = WaveOutputMode.WAVEOUT Then
                _waveOut = New WaveOutEvent()
                _waveOut.DeviceNumber = device
                AddHandler TryCast(_waveOut, WaveOutEvent).PlaybackStopped, AddressOf PlayBackStopped
            ElseIf _waveOutputMode = WaveOutputMode.WASAPI Then
                _waveOut = New WasapiOut(devices(device), AudioClientShareMode.Exclusive, False, _wasapiLatencyMS)
            ElseIf _waveOutputMode = WaveOutputMode.ASIO Then

            End If
            _waveOut.Init(_postdelaymeter.ToWaveProvider())
        Catch ex As Exception
            logger.Error("Player_" & playerid & " CreateWaveOutFailed " & ex.ToString)
            Return False
        End Try
        Return True
    End Function
    Public Sub PlayBackStopped()

    End Sub

    ''' <summary>
    ''' Chain: mixer, then 16-bit conversion, then PostStreamingProvider (which feeds the post-delay
    ''' encoder), then the meter SampleChannel that the output device plays. The meter therefore
    ''' measures exactly what is sent to the device.
    ''' </summary>
    Public Function CreatePostDelayMeter() As Boolean
        logger.Debug("Player_" & playerid & " CreatePostDelayMeter")
        Try

            Dim txstream = New PostStreamingProvider(New NAudio.Wave.SampleProviders.SampleToWaveProvider16(Me._mixer))

            AddHandler txstream.DataAvailable, AddressOf waveout_DataAvailable

            _postdelaymeter = New SampleChannel(txstream)

            AddHandler _postdelaymeter.PreVolumeMeter, AddressOf PostDelayMeter

        Catch ex As Exception
            logger.Error("Player_" & playerid & " Create Post Delay Meter Failed " & ex.ToString)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Called from the output path; postdelayencoder must already exist, which StartLoad ensures
    ''' before opening devices.
    ''' </summary>
    Private Sub waveout_DataAvailable(sender As Object, e As WaveInEventArgs)
        postdelayencoder.AddSamples(New Object, New WaveInEventArgs(e.Buffer, e.BytesRecorded))
    End Sub
    ''' <summary>
    ''' Runs per capture block. It feeds the delay buffer (unless blocked), the first matching LIVE
    ''' stream, the input meters one frame at a time, and the pre-delay encoder.
    ''' </summary>
    Private Sub waveIn_DataAvailable(sender As Object, e As WaveInEventArgs)
        If (Not stoprecording) Then
            If (bufferedWaveProvider IsNot Nothing) Then
                bufferedWaveProvider.AddSamples(e.Buffer, 0, e.BytesRecorded)
            End If
        End If

        For y = 0 To LameList.Count - 1
            ' The GUID comparison ignores case under Option Compare Text; the loop stops at the
            ' first match.
            If LameList(y).guid = EmergencyPlayerUnitGuid.ToString And LameList(y)._streamtype = PlayerLameClass.StreamType.LIVE Then
                LameList(y).lame.BroadcastData(e.Buffer, e.BytesRecorded)
                Exit For
            End If
        Next


        Dim audioBuffer As Byte() = e.Buffer
        Dim bytesRecorded As UInteger = e.BytesRecorded

        'Create Short
        For index As Integer = 0 To e.BytesRecorded - 1 Step 4
            Dim left As Short = (CShort(audioBuffer(index + 1)) << 8) Or audioBuffer(index)
            Dim right As Integer = (CShort(audioBuffer(index + 3)) << 8) Or audioBuffer(index + 2)
            'convert short to float
            Dim leftf As Single = CSng(left) / 32768.0F
            Dim rightf As Single = CSng(right) / 32768.0F

            If sampleA Is Nothing Then
                'If the SampleAggregator = nothing create it
                CreateSampleAggregator()

            End If
            'Add values to SampleAggregator
            sampleA.Add(leftf, rightf)

        Next

        ' With 16-bit format the block is copied unchanged. For 32-bit float the conversion halves
        ' the byte count, for example 1920 bytes become 960.
        Dim convbuffer(e.BytesRecorded - 1) As Byte
        Dim convbr As Integer = 0
        If _globalWaveFormat.BitsPerSample = 32 Then

            ccsAsio.Convertors.FloattoWave16(e.Buffer, convbuffer, 0, e.BytesRecorded)
            convbr = e.BytesRecorded / 2
        ElseIf _globalWaveFormat.BitsPerSample = 16 Then
            Array.Copy(e.Buffer, convbuffer, e.BytesRecorded)
            convbr = e.BytesRecorded
        End If
        If predelayencoder IsNot Nothing Then
            predelayencoder.AddSamples(sender, New WaveInEventArgs(convbuffer, convbr))
        End If


    End Sub

    'Create Meters
    Private Sub updateInputMeters(sender As Object, e As MaxSampleEventArgs)

        inLeftDB = Helpers.GetMeterValue(e.MaxSampleLeft, MinDB, MaxDb)
        inRightDB = Helpers.GetMeterValue(e.MaxSampleRight, MinDB, MaxDb)


    End Sub


    ''' <summary>
    ''' Releases capture, output and the buffer and drops the chain references so OpenAudioDevices
    ''' can rebuild. The mixer and the file players are not disposed here.
    ''' </summary>
    Private Sub CleanupDevices()
        If (_waveIn IsNot Nothing) Then
            _waveIn.Dispose()
            _waveIn = Nothing
        End If
        If (_waveOut IsNot Nothing) Then
            _waveOut.Dispose()
            _waveOut = Nothing
        End If
        If (bufferedWaveProvider IsNot Nothing) Then
            bufferedWaveProvider.ClearBuffer()
            bufferedWaveProvider = Nothing
        End If
        If (_predelaymeter) IsNot Nothing Then
            _predelaymeter = Nothing
        End If
        If (_postdelaymeter) IsNot Nothing Then
            _postdelaymeter = Nothing
        End If
        If (sampleA IsNot Nothing) Then

            sampleA = Nothing
        End If
        If (sampleChannel) IsNot Nothing Then
            sampleChannel = Nothing
        End If
        If (emerg_reader) IsNot Nothing Then
            emerg_reader = Nothing
        End If


    End Sub


    Private Sub CleanUpDataServer()
        ' Backwards loops so each RemoveAt leaves earlier indexes in place; every connected
        ' control client is stopped as well.
        For counter As Integer = tcpServer.all_servers.Count - 1 To 0 Step -1
            If tcpServer.all_servers(counter) IsNot Nothing Then
                tcpServer.all_servers(counter).stop_server = True
                tcpServer.all_servers(counter).StopListening()

            End If
            tcpServer.all_servers.RemoveAt(counter)
        Next
        For counter As Integer = tcpControl.AllConnectedClientList.Count - 1 To 0 Step -1
            tcpControl.AllConnectedClientList.Item(counter).stop_server()
            tcpControl.AllConnectedClientList.RemoveAt(counter)

        Next

    End Sub
#End Region
    Private Sub loadTimer_Tick(sender As Object, e As EventArgs)

        If (bufferedWaveProvider IsNot Nothing) Then
        End If
    End Sub
#End Region

#Region "Silence Detection"

    ''' <summary>
    ''' Runs for each block on the output path with linear peak values. It meters them in dB and
    ''' drives the output-silence state: first silent block, timeout in passthrough, and return.
    ''' </summary>
    Private Sub PostDelayMeter(sender As Object, e As NAudio.Wave.SampleProviders.StreamVolumeEventArgs)


        outLeftDB = Helpers.GetMeterValue(e.MaxSampleValues(0), MinDB, MaxDb)
        outRightDB = Helpers.GetMeterValue(e.MaxSampleValues(1), MinDB, MaxDb)

        If SilenceDetect(e.MaxSampleValues(0), e.MaxSampleValues(1), _silenceDetectMode) Then
            ' A silent block after the first compares elapsed time; failure is declared once per
            ' silence run, and only in passthrough.
            If (isSilentOUT) Then
                ' amplitude value is still == 0 , so we can check time difference. 
                'And audio return only if variables(audioOutFailed) are set and timeout value reached 
                If (Date.Now - _silentTimeStampOUT).TotalSeconds >= _silenceTimeOut AndAlso AudioOutFailed = False And _audioMode = Player_Mode.passthrough Then

                    AudioOutFailed = True
                    GetAxiaMessage(StatusPorts, AxiaStatus.Status.outputsilent, True)
                    GetWSMessage(WSStatusPorts, AxiaStatus.Status.outputsilent, True)
                    GetEmberMessage(AxiaStatus.Status.outputsilent, True)

                    If _audioInFailed And AudioOutFailed Then
                        GetAxiaMessage(StatusPorts, AxiaStatus.Status.bothsilent, True)
                        GetWSMessage(WSStatusPorts, AxiaStatus.Status.bothsilent, True)
                        GetEmberMessage(AxiaStatus.Status.bothsilent, True)

                    Else
                        GetAxiaMessage(StatusPorts, AxiaStatus.Status.bothsilent, False)
                        GetWSMessage(WSStatusPorts, AxiaStatus.Status.bothsilent, False)
                        GetEmberMessage(AxiaStatus.Status.bothsilent, False)

                    End If

                End If
            Else
                'Start Timer Set the Flag
                isSilentOUT = True

                GetAxiaMessage(StatusPorts, AxiaStatus.Status.outputsilent, False)
                GetWSMessage(WSStatusPorts, AxiaStatus.Status.outputsilent, False)
                GetEmberMessage(AxiaStatus.Status.outputsilent, False)
                If _audioInFailed And AudioOutFailed Then
                    GetAxiaMessage(StatusPorts, AxiaStatus.Status.bothsilent, True)
                    GetWSMessage(WSStatusPorts, AxiaStatus.Status.bothsilent, True)
                    GetEmberMessage(AxiaStatus.Status.bothsilent, True)

                Else
                    GetAxiaMessage(StatusPorts, AxiaStatus.Status.bothsilent, False)
                    GetWSMessage(WSStatusPorts, AxiaStatus.Status.bothsilent, False)
                    GetEmberMessage(AxiaStatus.Status.bothsilent, False)

                End If
                ' Marks the start of this silence run; the flag stays set until audio returns
                ' while failed, or audioMode is set.
                _silentTimeStampOUT = DateTime.Now
                logger.info("Player_" & playerid & " - " & "Output Silence Detected")
            End If
        Else
            ''If timeout reached and flag set, prepare for audio return message
            If AudioOutFailed And (_audioMode = Player_Mode.passthrough) Then
                GetAxiaMessage(StatusPorts, AxiaStatus.Status.outputsilent, False)
                GetWSMessage(WSStatusPorts, AxiaStatus.Status.outputsilent, False)
                GetEmberMessage(AxiaStatus.Status.outputsilent, False)
                If _audioInFailed And AudioOutFailed Then
                    GetAxiaMessage(StatusPorts, AxiaStatus.Status.bothsilent, True)
                    GetWSMessage(WSStatusPorts, AxiaStatus.Status.bothsilent, True)
                    GetEmberMessage(AxiaStatus.Status.bothsilent, True)

                Else
                    GetAxiaMessage(StatusPorts, AxiaStatus.Status.bothsilent, False)
                    GetWSMessage(WSStatusPorts, AxiaStatus.Status.bothsilent, False)
                    GetEmberMessage(AxiaStatus.Status.bothsilent, False)

                End If
                isSilentOUT = False
                AudioOutFailed = False
                logger.Info("Player_" & playerid & " - " & "Output Audio Return")
            End If
            ' Refreshed on every loud block, so a new silence run is timed from the last block
            ' with audio.
            _silentTimeStampOUT = DateTime.Now
        End If

    End Sub
    ''' <summary>
    ''' Converts the absolute amplitude to dB; 0 gives negative infinity, which is below any
    ''' threshold.
    ''' </summary>
    Private Function IsSilence(amplitude As Single, threshold As SByte) As Boolean
        Return (20 * Math.Log10(Math.Abs(amplitude)) < threshold)
    End Function
    'Silence Function
    Public Function GetSilenceDuration(ByVal reader As Byte(), _count As Integer, Optional silenceThreshold As SByte = -40) As TimeSpan
        Dim silentSamples As Integer = 0
        Dim endReached As Boolean = False
        Dim startReached As Boolean = False
        Dim samplebuffer(_waveIn.WaveFormat.SampleRate * 4 - 1) As Single

        'read 4 seconds worth of audio samples.

        While Not endReached AndAlso Not startReached
            'read from the start
            Dim readsize As Integer = _count

            If (_count = 0) Then startReached = True

            For i As Integer = 0 To readsize - 1
                If IsSilence(reader(i), silenceThreshold) Then
                    silentSamples += 1
                Else
                    'found a "loud" sample, reset the counter for silent samples
                    silentSamples = 0
                End If
            Next
            endReached = True


        End While
        Return TimeSpan.FromMilliseconds(silentSamples / _waveIn.WaveFormat.Channels / _waveIn.WaveFormat.SampleRate * 1000)
    End Function
    Public Enum SilenceLocation
        Start
        [End]
    End Enum
    ''' <summary>
    ''' Converts each value to dB and compares it with MinDB using a strict less-than. Example with
    ''' MinDB -80: 0.0001 gives exactly -80, which is not silent; 0.00005 gives about -86, which is
    ''' silent; 0 is always silent.
    ''' </summary>
    Public Function SilenceDetect(ByVal left As Double, ByVal right As Double, ByVal mode As SilenceMode) As Boolean
        If (mode = SilenceMode.None) Then Return False
        Dim dBleft As Double = 20 * Math.Log10(left)
        Dim dBright As Double = 20 * Math.Log10(right)

        If mode = SilenceMode.LandR Then
            If dBleft < MinDB And dBright < MinDB Then
                Return True

            Else
                Return False
            End If
        ElseIf mode = SilenceMode.LorR Then
            If dBleft < MinDB Or dBright < MinDB Then
                Return True

            Else
                Return False
            End If
        ElseIf mode = SilenceMode.L Then


            If dBleft < MinDB Then
                Return True

            Else
                Return False
            End If
        ElseIf mode = SilenceMode.R Then
            If dBright < MinDB Then
                Return True

            Else
                Return False
            End If
        End If
        Return False
    End Function
#End Region

#Region "SMTPClient"
    ''' <summary>
    ''' Does nothing when no settings exist or the stored group is not found. Sending runs on its
    ''' own thread, so timer and setter callers never wait for SMTP.
    ''' </summary>
    Public Sub SendMail(ByVal subject As String, Optional ByVal msgbody As String = "")
        If EmailServerSettings IsNot Nothing Then
            Dim mailGroup As EmailGroup = Me.EmailServerSettings.emailGroups.Find(Function(x) x._guid = Me.EmailGroup)

            If mailGroup IsNot Nothing Then
                Dim message As New EmailMessage(Me.EmailServerSettings.Server.server, Me.EmailServerSettings.Server.port, mailGroup.address, Me.EmailServerSettings.Server.mailfrom, msgbody, subject)
                mailSend = New Thread(New ParameterizedThreadStart(AddressOf SendEmailThread))
                mailSend.Start(message)
            End If
        End If


    End Sub

    Public Sub SendMailWithAttachment(ByVal subject As String, ByVal file As String, ByVal file2 As String, Optional ByVal msgbody As String = "")
        If EmailServerSettings IsNot Nothing Then
            Dim mailGroup As EmailGroup = Me.EmailServerSettings.emailGroups.Find(Function(x) x._guid = Me.EmailGroup)

            If mailGroup IsNot Nothing Then
                Dim message As New EmailMessagewithAttachment(Me.EmailServerSettings.Server.server, Me.EmailServerSettings.Server.port, mailGroup.address, Me.EmailServerSettings.Server.mailfrom, msgbody, subject, file, file2)
                mailSend = New Thread(New ParameterizedThreadStart(AddressOf SendEmailThread))
                mailSend.Start(message)
            End If

        End If
    End Sub
    ''' <summary>
    ''' The message object is read at run time through its server and msg members. The certificate
    ''' is accepted only when SslPolicyErrors is None, and failures are logged at debug level
    ''' without being rethrown.
    ''' </summary>
    Public Sub SendEmailThread(ByVal msg As Object)

        Dim client As New SmtpClient
        Try
            client.ServerCertificateValidationCallback =
            Function(se As Object,
         cert As System.Security.Cryptography.X509Certificates.X509Certificate,
         chain As System.Security.Cryptography.X509Certificates.X509Chain,
         sslerror As System.Net.Security.SslPolicyErrors) sslerror = System.Net.Security.SslPolicyErrors.None
            client.Connect(msg.server)
            client.Send(msg.msg)
            client.Disconnect(True)
        Catch ex As Exception
            logger.Debug("DelayUnit_" & playerid & " " & ex.ToString)
        End Try
        client.Dispose()
    End Sub
#End Region

#Region "ICON Control"


#End Region

#Region "Auto Mode"

    ''' <summary>
    ''' Rebuilds the audio chain from scratch. Passthrough goes capture, DelayBuffer, SampleChannel,
    ''' mode provider, mixer, post-delay meter, output; playeronly replaces capture with a silence
    ''' source. Each step runs only if the one before succeeded, and any failure cleans up and
    ''' returns False.
    ''' </summary>
    Public Function OpenAudioDevices() As Boolean
        Dim OpenDevices As Boolean = False


        CleanupDevices()
        CreateSampleAggregator()
        If _audioMode = Player_Mode.playeronly Then
            ' A silence source at the global format stands in for capture, so the mixer's main
            ' input still delivers a signal.
            Dim audiostream As ISampleProvider = New SilenceProvider(_globalWaveFormat).ToSampleProvider()


            bufferedWaveProvider = New DelayBuffer(_globalWaveFormat, 200) With {.DiscardOnBufferOverflow = True, .BufferDuration = TimeSpan.FromMilliseconds(300)}
            sampleChannel = New SampleChannel(audiostream.ToWaveProvider16())
            CreateAudioModeProvider(True)
            If CreateMixerChannel() Then
                If CreatePostDelayMeter() Then
                    If CreateWaveOut(_waveoutDeviceIndex) Then
                        _waveOut.Play()
                        OpenDevices = True
                    End If
                End If
            End If
        Else
            If CreateWaveIn(_waveinDeviceIndex) Then
                If CreateBufferedWaveProvider(_globalWaveFormat) Then
                    If CreateSampleChannel(bufferedWaveProvider) Then
                        If CreateAudioModeProvider(audioMode) Then
                            If CreateMixerChannel() Then
                                If CreatePostDelayMeter() Then
                                    If CreateWaveOut(_waveoutDeviceIndex) Then
                                        OpenDevices = True
                                        ' Recording starts only once the whole chain exists, so
                                        ' capture callbacks never find a missing buffer.
                                        _waveIn.StartRecording()
                                        _waveOut.Play()
                                    End If
                                End If
                            End If

                        End If
                    End If
                End If
            End If
        End If

        If Not OpenDevices Then
            CleanupDevices()
            logger.Error("Player_" & playerid & " Failed to Open Audio Devices")
            Return False
        End If
        Return True


    End Function
    Private Sub button1_Click(sender As Object, e As EventArgs)
        OpenAudioDevices()
    End Sub
    Sub BufferEmpty()
        Console.WriteLine("Buffer Empty")
    End Sub


    ''' <summary>
    ''' Only windows whose start date is today are checked, so a window starting yesterday is not
    ''' matched after midnight. The unit's own list wins, and a global match is prefixed with
    ''' "Global BlackOut ".
    ''' </summary>
    Public Function GetAudioBlackOutName() As String
        Dim currentDate As Date = Date.Now
        ' Converting through text drops fractions of a second, for example 12:00:05.750 becomes
        ' 12:00:05; both window bounds are inclusive.
        Dim currentTime As Date = currentDate.ToString
        Dim i As Object = Nothing
        i = Me.AudioBlackOut.FindAll(Function(x) (x.starttime.Date = Date.Now.Date))

        If Not i Is Nothing Then
            For counter = 0 To i.count - 1
                If currentTime >= (i(counter).starttime) And currentTime <= i(counter).endtime Then
                    Return i(counter).name
                End If
            Next

        End If
        i = GlobalBlackout.FindAll(Function(x) (x.starttime.Date = Date.Now.Date))

        If Not i Is Nothing Then
            For counter = 0 To i.count - 1
                If currentTime >= (i(counter).starttime) And currentTime <= i(counter).endtime Then
                    Return "Global BlackOut " & i(counter).name
                End If
            Next

        End If
        Return ""
    End Function

    ''' <summary>
    ''' Same matching as GetAudioBlackOutName, but only over this unit's events; returns "" when
    ''' none is active.
    ''' </summary>
    Public Function GetAudioEventName() As String
        Dim currentDate As Date = Date.Now
        Dim currentTime As Date = currentDate.ToString
        Dim i As Object = Nothing
        i = Me.AudioPlayEvent.FindAll(Function(x) (x.StartTime.Date = Date.Now.Date))

        If Not i Is Nothing Then
            For counter = 0 To i.count - 1
                If currentTime >= (i(counter).starttime) And currentTime <= i(counter).endtime Then
                    Return i(counter).name
                End If
            Next

        End If

        Return ""
    End Function

    ''' <summary>
    ''' True when today's current time is inside any window that started today, checking the unit's
    ''' windows first and then the global ones.
    ''' </summary>
    Public Function CheckAudioBlackOut() As Boolean
        Dim currentDate As Date = Date.Now
        Dim currentTime As Date = currentDate.ToString
        Dim i As Object = Nothing
        i = Me.AudioBlackOut.FindAll(Function(x) (x.starttime.Date = Date.Now.Date))

        If Not i Is Nothing Then
            For counter = 0 To i.count - 1
                If currentTime >= (i(counter).starttime) And currentTime <= i(counter).endtime Then
                    Return True
                End If
            Next

        End If
        i = GlobalBlackout.FindAll(Function(x) (x.starttime.Date = Date.Now.Date))

        If Not i Is Nothing Then
            For counter = 0 To i.count - 1
                If currentTime >= (i(counter).starttime) And currentTime <= i(counter).endtime Then
                    Return True
                End If
            Next

        End If
        Return False
    End Function
    ''' <summary>
    ''' Besides the result, it marks the first active event Running. Running events met before that
    ''' match and now outside their window are marked Stopped; the loop returns at the first match,
    ''' so later entries wait for a later call.
    ''' </summary>
    Public Function CheckAudioEvent() As Boolean
        Dim currentDate As Date = Date.Now
        Dim currentTime As Date = currentDate.ToString
        Dim i As List(Of AudioPlayEvent) = Me.AudioPlayEvent.FindAll(Function(x) (x.StartTime.Date = Date.Now.Date))

        If Not i Is Nothing Then
            For counter = 0 To i.Count - 1
                If currentTime >= (i(counter).StartTime) And currentTime <= i(counter).endtime Then
                    i(counter).Status = Global.EmergencyPlayer.AudioPlayEvent.Mode.Running
                    Return True
                Else
                    If i(counter).Status = Global.EmergencyPlayer.AudioPlayEvent.Mode.Running And (currentTime < i(counter).StartTime Or currentTime > i(counter).EndTime) Then
                        i(counter).Status = Global.EmergencyPlayer.AudioPlayEvent.Mode.Stopped
                    End If
                End If

            Next

        End If

        Return False
    End Function
    Public Sub requestAsset(ByVal obj As Object)


    End Sub
    ''' <summary>
    ''' Clearing runs first, so ended or replaced inputs are gone before a new track is added.
    ''' </summary>
    Private Sub StartEmergencyPlayer(Optional ByVal manualqueue As Boolean = False, Optional ByVal prev As Boolean = False)
        logger.info("Player_" & playerid & " Start Emergency Player")
        ClearOldMixerChannels(manualqueue)
        LoadEmergencyPlayer(prev)


    End Sub
    ''' <summary>
    ''' Removes every non-main input when the mixer holds more than the main input and one of these
    ''' holds: a manual queue, MANUAL_STOPPED, or auto mode not yet playing. It then disposes
    ''' players that reached end of file, or all players for a manual queue. Errors are logged at
    ''' debug level.
    ''' </summary>
    Private Sub ClearOldMixerChannels(Optional ByVal manualqueue As Boolean = False)
        Try


            If (_mixer.MixerInputs.Count > 1) Then
                If manualqueue Or PlayerState = Player_State.MANUAL_STOPPED Or (Not emergencyplayerstate And _mode = EmergencyPlayerMode.Mode.AUTO) Then
                    ' Walks backwards so each removal leaves the indexes still to visit unchanged.
                    For reader = _mixer.MixerInputs.Count() - 1 To 0 Step -1
                        Dim peekChannel As mixerInput = TryCast(_mixer.MixerInputs.ElementAtOrDefault(reader), mixerInput)



                        If (Not peekChannel.assettype = mixerInput.inputType.maininput) Then
                            _mixer.RemoveMixerInput(_mixer.MixerInputs.ElementAtOrDefault(reader))

                        End If

                    Next
                End If
            End If
            Dim rList As New List(Of EmergencyFilePlayer)
            For x = 0 To playerList.Count - 1
                If playerList(x).endOfFile Or manualqueue Then

                    rList.Add(playerList(x))
                End If
            Next
            rList.ForEach(Sub(x)
                              x.Dispose()
                              playerList.Remove(x)
                          End Sub)

            rList.Clear()

        Catch ex As Exception
            logger.debug("Player_" & playerid & " Failed to Clear Old Mixer Channels " & ex.ToString)
        End Try


    End Sub
    ''' <summary>
    ''' Does nothing for an empty playlist or when the mixer already holds 3 inputs (the main input
    ''' plus two files).
    ''' </summary>
    Private Sub LoadEmergencyPlayer(Optional ByVal prev As Boolean = False, Optional ByVal tries As Integer = 1)
        If EmergencyPlayList.count = 0 Then
            logger.Warn("Player_" & playerid & " Emergency playlist is empty. Cannot load emergency player.")
            Return
        End If

        logger.debug("Player_" & playerid & " Load Emergency Player")

        If _mixer.MixerInputs.Count >= 3 Then
            logger.Warn("Player_" & playerid & " Mixer already has 3 or more inputs. Skipping emergency load.")
            Return
        End If

        Try
            emerg_reader = New EmergencyFilePlayer(EmergencyPlayerUnitName)
            playerList.Add(emerg_reader)
            ' A marker in the file mixes in a station ID, and a segue point starts the next track
            ' alongside this one.
            AddHandler emerg_reader.MarkerID, AddressOf loadMarkerID
            AddHandler emerg_reader.Segue, AddressOf loadNextTrack

            Dim _track As String
            If prev AndAlso playerList.Count > 0 Then
                _track = GetPrevTrack()
                logger.debug("Player_" & playerid & " Selected previous track: " & _track)
            Else
                _track = GetNextTrack()
                logger.debug("Player_" & playerid & " Selected next track: " & _track)
            End If

            If String.IsNullOrEmpty(_track) Then
                logger.Error("Player_" & playerid & " Track selection returned null or empty.")
                Return
            End If

            ' The last piece is the file name. Example: C:\x\PlayLists\Player_1\song.mp3 gives
            ' song.mp3.
            Dim strArr As String() = _track.Split("\")
            logger.debug("Player_" & playerid & " Loading Track " & _track)
            If emerg_reader.CreateReaderStream(_track) Then

                ' Previous-track loads are not appended, so pressing Previous again walks further
                ' back in the history.
                If Not prev Then
                    AssetTrackList.Enqueue(New Dictionary(Of String, String) From {
                        {"Track", _track},
                        {"Time", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss.fff tt")}
                    })

                End If
                PlayedList.Add(DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss.fff tt"), strArr(strArr.Length - 1))
                emerg_reader.Start()

                ' Resampled to the global format before mixing, so files of any rate fit the 48
                ' kHz mixer.
                Dim sampleRateConversion As New SampleRateConvertor(emerg_reader, _globalWaveFormat, "emergencyplayer")
                _mixer.AddMixerInput(New mixerInput(sampleRateConversion, mixerInput.inputType.asset))

                Dim asset As New FileInfo(_track)
                nowPlaying = asset
                RaiseEvent updateNowPlaying(EmergencyPlayerUnitGuid, asset.Name, asset.Extension)
            ElseIf tries < EmergencyPlayList.count Then
                logger.warn("Player_" & playerid & " Failed to create reader stream for track: " & _track & ". Retrying...")
                ' The retry asks for the next track, even when the previous one was requested. It
                ' gives up after as many tries as the playlist holds tracks.
                LoadEmergencyPlayer(False, tries + 1) ' Optional: Retry
            End If
        Catch ex As Exception
            logger.Error("Player_" & playerid & " Exception occurred in LoadEmergencyPlayer: " & ex.Message, ex)
        End Try
    End Sub


    ''' <summary>
    ''' Segue handler. It adds the next track as another asset input without removing the current
    ''' one, so the two overlap. It updates the now-playing event but not nowPlaying, AssetTrackList
    ''' or PlayedList.
    ''' </summary>
    Public Sub loadNextTrack()
        logger.debug("Player_" & playerid & " LoadNextTrack invoked.")

        Dim _track As String = GetNextTrack()

        If String.IsNullOrEmpty(_track) Then
            logger.Error("Player_" & playerid & " GetNextTrack returned null or empty.")
            Return
        End If
        Dim strArr As String() = _track.Split("\")
        logger.debug("Player_" & playerid & " Loading next track: " & _track)
        Try

            Dim reader As New EmergencyFilePlayer(EmergencyPlayerUnitName)
            playerList.Add(reader)
            AddHandler reader.MarkerID, AddressOf loadMarkerID
            AddHandler reader.Segue, AddressOf loadNextTrack
            If reader.CreateReaderStream(_track) Then
                logger.debug("Player_" & playerid & " Successfully created reader stream for: " & _track)
                reader.Start()
                Dim sampleRateConversion As New SampleRateConvertor(reader, _globalWaveFormat, "marker")
                _mixer.AddMixerInput(New mixerInput(sampleRateConversion, mixerInput.inputType.asset))
            Else
                logger.warn("Player_" & playerid & " Failed to create reader stream for: " & _track)
                Return
            End If

            Dim asset As New FileInfo(_track)

            RaiseEvent updateNowPlaying(EmergencyPlayerUnitGuid, asset.Name, asset.Extension)
        Catch ex As Exception
            logger.Error("Player_" & playerid & " Exception in loadNextTrack: " & ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Picks a random station ID, then replaces it with the one whose file name matches asset
    ''' (ignoring case) when asset is non-empty and found. The result is mixed in as an id input
    ''' over whatever is playing.
    ''' </summary>
    Public Sub loadMarkerID(ByVal asset As String)

        Dim _track As String
        Dim rand As New Random()
        _track = StationdIDList.getTrack(rand.Next(0, StationdIDList.count))
        If asset <> "" Then
            Dim stationID = StationdIDList.AssetList.Find(Function(x) x.fileInfo.Name = asset)
            If stationID IsNot Nothing Then
                _track = stationID.fileInfo.ToString

            Else
                logger.info("Player_" & playerid & " Couldnt Load StationID  " & asset)

            End If
        End If
        Dim sIdReader As New EmergencyFilePlayer(EmergencyPlayerUnitName)
        playerList.Add(sIdReader)

        If sIdReader.CreateReaderStream(_track) Then
            sIdReader.Start()



            Dim sampleRateConversion = New SampleRateConvertor(sIdReader, _globalWaveFormat, "marker")
            _mixer.AddMixerInput(New mixerInput(sampleRateConversion, mixerInput.inputType.id))
        End If


    End Sub
    ''' <summary>
    ''' Creates the folders if needed and loads every non-.json file by full path into both lists
    ''' without raising change events. playListLoaded is set last so folder scans add files only
    ''' after this load.
    ''' </summary>
    Private Sub LoadPlayList()
        If Not Directory.Exists(AppDomain.CurrentDomain.BaseDirectory & "PlayLists\" & "Player_" & playerid) Then
            Directory.CreateDirectory(AppDomain.CurrentDomain.BaseDirectory & "PlayLists\" & "Player_" & playerid)

        End If
        If Not Directory.Exists(AppDomain.CurrentDomain.BaseDirectory & "\StationID\" & "Player_" & playerid) Then
            Directory.CreateDirectory(AppDomain.CurrentDomain.BaseDirectory & "\StationID\" & "Player_" & playerid)

        End If
        'get files
        Dim fileEntries As String() = Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory & "PlayLists\" & "Player_" & playerid)
        Dim fileEntriesFilter = fileEntries.Where(Function(name) Not name.EndsWith(".json")).ToList
        For counter = 0 To fileEntriesFilter.Count - 1
            EmergencyPlayList.AddItemNoUpdate(New audioAsset(System.IO.Path.GetFullPath(fileEntriesFilter(counter)), Me.EmergencyPlayerUnitGuid, assetEventArg.assetType.playlists))
        Next
        logger.Debug("Player_" & playerid & " Loading PlayList  " & JsonConvert.SerializeObject(EmergencyPlayList).ToString)

        'StationIDs
        Dim fileEntriesStationID = Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory & "StationID\" & "Player_" & playerid)
        Dim fileEntriesStationIDFilter = fileEntriesStationID.Where(Function(name) Not name.EndsWith(".json")).ToList
        For counter = 0 To fileEntriesStationIDFilter.Count - 1
            StationdIDList.AddItemNoUpdate(New audioAsset(System.IO.Path.GetFullPath(fileEntriesStationIDFilter(counter)), Me.EmergencyPlayerUnitGuid, assetEventArg.assetType.stationid))
        Next
        logger.Debug("Player_" & playerid & " Loading StationID List  " & JsonConvert.SerializeObject(StationdIDList).ToString)
        playListLoaded = True
    End Sub
    ''' <summary>
    ''' The last history entry is the current track, so it is removed and the new last entry is
    ''' returned. Example: [A,B,C] with C playing returns B and leaves [A,B]. With fewer than 2
    ''' entries it falls back to the next track.
    ''' </summary>
    Private Function GetPrevTrack() As String
        If AssetTrackList.Count < 2 Then
            ' No track available before the current one
            logger.Warn("Player_" & playerid & " No previous track available (AssetTrackList count: " & AssetTrackList.Count & ").")
            Return GetNextTrack()
        End If
        AssetTrackList.RemoveAt(AssetTrackList.Count - 1)
        logger.Info("Player_" & playerid & " Removed current track from AssetTrackList (new count: " & AssetTrackList.Count & ").")

        Dim prevEntry = AssetTrackList.Last()
        Dim prevTrack As String = prevEntry("Track")
        Dim timestamp As String = prevEntry("Time")
        logger.Info("Player_" & playerid & " Loading previous track: " & prevTrack & " (added at: " & timestamp & ").")
        Return prevTrack
    End Function

    Private Function GetNextTrack() As String
        Dim currentIndex As Integer = _playlistCounter

        ' Station ID override
        If _stationIDfrequencyCounter = 0 AndAlso _stationIDfrequency <> 0 AndAlso StationdIDList.count <> 0 AndAlso _mode <> EmergencyPlayerMode.Mode.MANUAL Then
            Dim rand As New Random()
            Dim stationID As String = StationdIDList.getTrack(rand.Next(0, StationdIDList.count))
            logger.Info("Player_" & playerid & " Selected Station ID track: " & stationID)
            _stationIDfrequencyCounter = _stationIDfrequency

            Return stationID
        End If
        If EmergencyPlayList.count = 0 Then
            logger.Error("Player_" & playerid & " EmergencyPlayList is empty. Cannot select next track.")
            Return ""
        ElseIf _shuffle Then
            Dim rand As New Random()
            Dim randtrack As String = EmergencyPlayList.getTrack(rand.Next(0, EmergencyPlayList.count))
            logger.Info("Player_" & playerid & " Shuffled and selected track: " & randtrack)
            _stationIDfrequencyCounter -= 1

            Return randtrack
        Else
            ' Sequential playback
            Dim currentTrack As String = EmergencyPlayList.getTrack(currentIndex)
            logger.Info("Player_" & playerid & " Selected track in order: " & currentTrack & " (index: " & currentIndex & ")")
            If _playlistCounter = EmergencyPlayList.count - 1 Then
                _playlistCounter = 0
                logger.Debug("Player_" & playerid & " Playlist counter wrapped to 0.")
            Else
                _playlistCounter += 1
                logger.Debug("Player_" & playerid & " Incremented playlist counter to " & _playlistCounter)
            End If
            _stationIDfrequencyCounter -= 1

            Return currentTrack
        End If

    End Function


    ''' <summary>
    ''' Removes file inputs when manual, auto playing, in an audio event or in auto blackout. It
    ''' disposes every file player whenever the mixer exists, and always clears the now-playing
    ''' display.
    ''' </summary>
    Private Sub StopEmergencyPlayer()
        Dim removelist As New List(Of Object)

        logger.Info("Player_" & playerid & " Stopping Emergency Player")
        If _mixer IsNot Nothing Then

            If _mode = EmergencyPlayerMode.Mode.MANUAL Or (emergencyplayerstate And _mode = EmergencyPlayerMode.Mode.AUTO) Or PlayerState = Player_State.AUDIO_EVENT Or PlayerState = Player_State.AUTO_BLACKOUT Then
                ' Inputs are collected first and removed afterwards, so the loop never sees the
                ' input list shift.
                For reader = 0 To _mixer.MixerInputs.Count() - 1
                    If TryCast(_mixer.MixerInputs.ElementAtOrDefault(reader), mixerInput).assettype = mixerInput.inputType.maininput Then
                    Else
                        removelist.Add(_mixer.MixerInputs.ElementAtOrDefault(reader))
                    End If
                Next

                For reader = 0 To removelist.Count - 1
                    _mixer.RemoveMixerInput(removelist(reader))
                Next

            End If
            For reader = 0 To playerList.Count - 1
                If playerList(reader) IsNot Nothing Then
                    playerList(reader).Dispose()
                End If
            Next
            playerList.Clear()

        End If
        RaiseEvent updateNowPlaying(EmergencyPlayerUnitGuid, "", "")

    End Sub
    ''' <summary>
    ''' Releases only the audio devices; file players and the mixer are left as they are.
    ''' </summary>
    Public Sub StopEmergencyPlayers()
        CleanupDevices()


    End Sub


    ''' <summary>
    ''' Deletes both per-player folders with their contents; it throws if either folder is missing.
    ''' </summary>
    Public Sub DeleteFolders()
        Directory.Delete(AppDomain.CurrentDomain.BaseDirectory & "PlayLists\" & "Player_" & playerid, True)
        Directory.Delete(AppDomain.CurrentDomain.BaseDirectory & "StationID\" & "Player_" & playerid, True)
    End Sub

#End Region

    Public predelayencoder As webencoder
    Public postdelayencoder As webencoder

    ''Central StatusPorts
    Private Sub GetAxiaMessage(ByVal var As List(Of AxiaStatus), ByVal ctl As AxiaStatus.Status, Optional ByVal bool As Boolean = False)


        For counter = 0 To var.Count - 1
            Select Case ctl
                Case AxiaStatus.Status.auto, AxiaStatus.Status.manual, AxiaStatus.Status.playeractive, AxiaStatus.Status.stopped, AxiaStatus.Status.blackoutactive, AxiaStatus.Status.outputsilent, AxiaStatus.Status.inputsilent, AxiaStatus.Status.bothsilent, AxiaStatus.Status.audioeventactive
                    SetStandardAxiaPorts(var(counter), bool, ctl)

            End Select

        Next
    End Sub

    ''' <summary>
    ''' Forwards the listed statuses; SetStandardWSPorts then picks the ports assigned to ctl.
    ''' </summary>
    Private Sub GetWSMessage(ByVal var As List(Of WSStatus), ByVal ctl As AxiaStatus.Status, Optional ByVal bool As Boolean = False)

        Select Case ctl
            Case AxiaStatus.Status.auto, AxiaStatus.Status.manual, AxiaStatus.Status.playeractive, AxiaStatus.Status.stopped, AxiaStatus.Status.blackoutactive, AxiaStatus.Status.outputsilent, AxiaStatus.Status.inputsilent, AxiaStatus.Status.bothsilent, AxiaStatus.Status.audioeventactive
                SetStandardWSPorts(var, bool, ctl)

        End Select

    End Sub
    ''' <summary>
    ''' The status enum value itself becomes the Ember control number.
    ''' </summary>
    Private Sub GetEmberMessage(ByVal ctl As AxiaStatus.Status, Optional ByVal bool As Boolean = False)
        Select Case ctl
            Case AxiaStatus.Status.auto, AxiaStatus.Status.manual, AxiaStatus.Status.playeractive, AxiaStatus.Status.stopped, AxiaStatus.Status.blackoutactive, AxiaStatus.Status.outputsilent, AxiaStatus.Status.inputsilent, AxiaStatus.Status.bothsilent, AxiaStatus.Status.audioeventactive
                RaiseEvent UpdateEmber(playerid, ctl, bool)

        End Select

    End Sub
    Private Sub SetEmberAutoPorts(ByVal bool As Boolean)
        RaiseEvent UpdateEmber(playerid, 1, bool)
    End Sub
    Private Sub SetEmberManualPorts(ByVal bool As Boolean)
        RaiseEvent UpdateEmber(playerid, 2, bool)
    End Sub
    Private Sub SetEmberInputSilentPorts(ByVal bool As Boolean)
        RaiseEvent UpdateEmber(playerid, 3, bool)
    End Sub
    Private Sub SetEmberOutputSilentPorts(ByVal bool As Boolean)
        RaiseEvent UpdateEmber(playerid, 4, bool)
    End Sub
    ''' <summary>
    ''' Sends one line per websocket port assigned to ctl. Example: port 3 with True gives
    ''' "&lt;SLIO:3|LVL:1&gt;".
    ''' </summary>
    Private Sub SetStandardWSPorts(ByVal wslist As List(Of WSStatus), ByVal bool As Boolean, ByVal ctl As AxiaStatus.Status)
        For wscounter = 0 To wslist.Count - 1
            If wslist(wscounter).StatusObj = ctl Then
                '<SLIO:1|LVL:1>

                RaiseEvent UpdateWS("<SLIO:" & wslist(wscounter)._port & "|LVL:" & If(bool = True, "1", "0") & ">" & vbCrLf, wslist(wscounter).Server)
            End If


        Next

    End Sub
    Private Sub SetEmberStoppedPorts(ByVal bool As Boolean)
        RaiseEvent UpdateEmber(playerid, 7, bool)
    End Sub
    ''' <summary>
    ''' Reads Pin1 to Pin5 from the port. Pins assigned to ctl get L for True or H for False, and
    ''' all others get x. Example: Pin2 assigned, True, port 7 gives "GPI 7 xLxxx".
    ''' </summary>
    Private Sub SetStandardAxiaPorts(ByVal var As AxiaStatus, ByVal bool As Boolean, ByVal ctl As AxiaStatus.Status)
        Dim _tempstring(5) As Object
        Dim axiavalue As Integer = 1
        Do Until axiavalue > 5

            If CInt(Helpers.GetPropertyValue(var, "Pin" & axiavalue)) = ctl Then
                If bool Then
                    _tempstring(axiavalue - 1) = "L"
                Else
                    _tempstring(axiavalue - 1) = "H"

                End If

            Else
                _tempstring(axiavalue - 1) = "x"
            End If

            axiavalue += 1
        Loop
        ' The sixth array slot stays Nothing and joins as empty, so a port with no matching pin
        ' joins to exactly "xxxxx" and sends nothing.
        If String.Join("", _tempstring) <> "xxxxx" Then
            RaiseEvent UpdateAxia("GPI " & var._port & " " & _tempstring(0) & _tempstring(1) & _tempstring(2) & _tempstring(3) & _tempstring(4) & vbCrLf)

        End If
    End Sub

    Private Sub SetEmberPlayerActivePorts(ByVal bool As Boolean)

    End Sub
End Class
