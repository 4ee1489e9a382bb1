' Tracks running minimum and maximum sample values per stereo channel. After NotificationCount
' samples, it raises MaximumCalculated with those values and starts a new block.
Imports NAudio.Wave

Public Class SampleAggregator
    Public Event MaximumCalculated As EventHandler(Of MaxSampleEventArgs)
    Public Event Restart As EventHandler
    Private count As Integer
    Public maxValueLeft As Single
    Public minValueLeft As Single
    Public maxValueRight As Single
    Public minValueRight As Single

    ''' <summary>
    ''' Lets a caller signal Restart to subscribers. This class does not reset its own counters when
    ''' it is raised.
    ''' </summary>
    Public Sub RaiseRestart()
        RaiseEvent Restart(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' The extremes reset to 0 rather than to the next sample. A block of all-positive samples such
    ''' as 0.2, 0.5 therefore reports min 0 and max 0.5.
    ''' </summary>
    Private Sub Reset()
        count = 0
        minValueLeft = 0
        maxValueLeft = minValueLeft
        minValueRight = 0
        maxValueRight = minValueRight
    End Sub

    Public Property NotificationCount As Integer
    Public Sub Add(valueLeft As Single, valueRight As Single)
        maxValueLeft = Math.Max(maxValueLeft, valueLeft)
        minValueLeft = Math.Min(minValueLeft, valueLeft)
        maxValueRight = Math.Max(maxValueRight, valueRight)
        minValueRight = Math.Min(minValueRight, valueRight)
        count += 1
        ' When NotificationCount is 0 or less, nothing is ever raised and the extremes keep
        ' growing without being reset.
        If (count >= NotificationCount AndAlso NotificationCount > 0) Then
            RaiseEvent MaximumCalculated(Me, New MaxSampleEventArgs(minValueLeft, maxValueLeft, minValueRight, maxValueRight))
            Reset()
        End If
    End Sub

End Class
