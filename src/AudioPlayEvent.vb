''' <summary>
''' Describes a named play event with start and end times, a Running/Stopped status that begins as
''' Stopped, and a new GUID string per instance. Runtime formats EndTime minus StartTime as
''' days.hours:minutes:seconds with two digits each. For example, a span of 1 day 2 h 3 min 4 s
''' gives "01.02:03:04". Assigning Runtime throws NotImplementedException.
''' </summary>
Public Class AudioPlayEvent
    Public Enum Mode
        Running
        Stopped
    End Enum

    Public Name As String
    Public StartTime As DateTime
    Public EndTime As DateTime
    Public _status As Mode = Mode.Stopped
    Public Property Status As Mode
        Get
            Return _status
        End Get
        Set(value As Mode)
            _status = value
        End Set
    End Property

    Public guid As String
    Public Property Runtime As String
        Get
            Dim TS As TimeSpan = EndTime.Subtract(StartTime)
            Dim displayDate As String =
                String.Format("{0:00}.{1:00}:{2:00}:{3:00}",
                              TS.Days, TS.Hours, TS.Minutes,
                              TS.Seconds)
            Return displayDate
        End Get
        Set(value As String)
            Throw New NotImplementedException("Setting runtime is not supported.")
        End Set
    End Property
    Public Sub New(name As String, starttime As DateTime, endtime As DateTime)
        Me.Name = name
        Me.StartTime = DateTime.Parse(starttime)
        Me.EndTime = DateTime.Parse(endtime)
        Me.guid = System.Guid.NewGuid.ToString()
    End Sub

End Class
