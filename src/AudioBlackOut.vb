''' <summary>
''' Holds a named time window with its start and end times, plus a new random GUID string created in
''' the constructor.
''' </summary>
Public Class AudioBlackOut
    Public name As String
    Public starttime As DateTime
    Public endtime As DateTime
    Public guid As String
    Public Sub New(name As String, starttime As DateTime, endtime As DateTime)
        Me.name = name
        Me.starttime = DateTime.Parse(starttime)
        Me.endtime = DateTime.Parse(endtime)
        guid = System.Guid.NewGuid.ToString()
    End Sub


End Class
