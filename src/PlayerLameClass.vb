''' <summary>
''' A stream fed from a unit's live input: the unit hands LIVE streams whose guid is its own each
''' captured block.
''' </summary>
Public Class PlayerLameClass
    Public Enum StreamType
        LIVE
    End Enum

    Public guid As String = ""
    Public _streamtype As StreamType = StreamType.LIVE
    Public lame As webencoder
End Class
