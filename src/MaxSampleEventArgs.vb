''' <summary>
''' Carries the minimum and maximum sample values of the left and right channels for one block, as
''' raised by SampleAggregator.MaximumCalculated. All four values are set once in the constructor,
''' and the setters are private, so handlers can only read them. The constructor takes its arguments
''' in min-left, max-left, min-right, max-right order. DebuggerStepThrough makes the debugger step
''' over the constructor.
''' </summary>
Public Class MaxSampleEventArgs
    Inherits EventArgs

    Private _maxSampleLeft As Single
    Private _minSampleLeft As Single
    Private _maxSampleRight As Single
    Private _minSampleRight As Single

    <DebuggerStepThrough()> _
    Public Sub New(minValueLeft As Single, maxValueLeft As Single, minValueRight As Single, maxValueRight As Single)
        MaxSampleLeft = maxValueLeft
        MinSampleLeft = minValueLeft
        MaxSampleRight = maxValueRight
        MinSampleRight = minValueRight
    End Sub

    Public Property MaxSampleLeft As Single
        Get
            Return _maxSampleLeft
        End Get
        Private Set(value As Single)
            _maxSampleLeft = value
        End Set
    End Property

    Public Property MinSampleLeft As Single
        Get
            Return _minSampleLeft
        End Get
        Private Set(value As Single)
            _minSampleLeft = value
        End Set
    End Property

    Public Property MaxSampleRight As Single
        Get
            Return _maxSampleRight
        End Get
        Private Set(value As Single)
            _maxSampleRight = value
        End Set
    End Property

    Public Property MinSampleRight As Single
        Get
            Return _minSampleRight
        End Get
        Private Set(value As Single)
            _minSampleRight = value
        End Set
    End Property
End Class
