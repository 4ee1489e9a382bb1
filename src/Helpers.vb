Imports System.Reflection

''' <summary>
''' Small shared routines: control-protocol parsing, meter scaling, mail bodies and MIME types.
''' </summary>
Public Module Helpers

    ''' <summary>
    ''' Gives the value of KEY=value in text, e.g. "WAVEINDEVICE=Line 1" gives "Line 1" and
    ''' "TCPCONTROLPORT=5000,5001" gives "5000,5001". An absent key gives "".
    ''' </summary>
    Public Function GetSetState(text As String, key As String) As String
        ' Case-insensitive and matches inside longer keys: with key "PORT", "TCPCONTROLPORT=5000"
        ' is found at 10, and the value starts at 10 + 4 + 1 = 15, giving "5000". Everything after
        ' the "=" up to the end of the text is returned, so "A=1 B=2" with key "A" gives "1 B=2".
        Dim pos As Integer = text.IndexOf(key & "=", StringComparison.OrdinalIgnoreCase)
        If pos < 0 Then Return ""
        Return text.Substring(pos + key.Length + 1).Trim()
    End Function

    ''' <summary>
    ''' The meter reading in dB above minDb: 0 at or below the floor, up to maxDb - minDb at maxDb.
    ''' </summary>
    Public Function GetMeterValue(peak As Single, minDb As Double, maxDb As Double) As Double
        ' peak 0.5 gives about -6.02 dB; with minDb -60 and maxDb 0 the result is about 53.98.
        ' peak 1.5 (3.52 dB) is capped to 60. peak 0 gives minus infinity, so 0.
        Dim db As Double = 20 * Math.Log10(Math.Abs(peak))
        If db <= minDb Then Return 0
        Return Math.Min(db, maxDb) - minDb
    End Function

    Public Function GetPropertyValue(obj As Object, name As String) As Object
        ' IgnoreCase lets "Name" match "name"; a name with no public instance property leaves
        ' GetProperty with Nothing, and the call throws.
        Return obj.GetType().GetProperty(name, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase).GetValue(obj)
    End Function

    Public Function getMIMETypes(extension As String) As String
        ' Expects the leading dot: "wav" falls to application/octet-stream.
        Select Case extension.ToLowerInvariant()
            Case ".wav" : Return "audio/wav"
            Case ".mp3" : Return "audio/mpeg"
            Case ".flac" : Return "audio/flac"
            Case ".aif", ".aiff" : Return "audio/aiff"
            Case ".json" : Return "application/json"
            Case Else : Return "application/octet-stream"
        End Select
    End Function

    Private Function MailFooter(unit As String, websocket As Integer) As String
        ' The websocket port is shown only when above zero, e.g. "Host: PC1:8080". The time is
        ' local, day first.
        Return vbCrLf & "Unit: " & unit & vbCrLf & "Host: " & Environment.MachineName & If(websocket > 0, ":" & websocket, "") & vbCrLf & "Time: " & Date.Now.ToString("dd/MM/yyyy HH:mm:ss") & vbCrLf
    End Function

    Public Function BuildNotificationBody(mode As String, unit As String, websocket As Integer) As String
        Return "Emergency Player " & unit & " changed mode to " & mode & "." & vbCrLf & MailFooter(unit, websocket)
    End Function

    Public Function BuildBlackOutNotificationBody(text As String, unit As String, websocket As Integer) As String
        Return "Emergency Player " & unit & ": " & text & vbCrLf & MailFooter(unit, websocket)
    End Function

    Public Function BuildOffAirBody(time As String, unit As String, websocket As Integer) As String
        Return "Emergency Player " & unit & " detected input silence at " & time & " and started the fallback playlist." & vbCrLf & MailFooter(unit, websocket)
    End Function

    Public Function BuildReturnBody(playedList As Dictionary(Of String, String), secondsOffAir As Double, unit As String, websocket As Integer) As String
        Dim body As New System.Text.StringBuilder
        ' The seconds use the default Double text of the current culture, so the decimal separator
        ' may be a comma.
        body.AppendLine("Emergency Player " & unit & ": input audio returned after " & secondsOffAir & " seconds off air.")
        body.AppendLine("Played tracks:")
        For Each played In playedList
            ' Each played entry becomes its key, two spaces, then its value.
            body.AppendLine(played.Key & "  " & played.Value)
        Next
        Return body.ToString() & MailFooter(unit, websocket)
    End Function
End Module
