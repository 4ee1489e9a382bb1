''' <summary>
''' Copies a buffer into a fixed 57,601-byte array; longer input throws.
''' </summary>
Public Class AudioSegment
    Public segment(57600) As Byte
    Public Sub New(buffer() As Byte)
        buffer.CopyTo(segment, 0)
    End Sub
End Class
