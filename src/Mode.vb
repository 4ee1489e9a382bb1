''' <summary>
''' Wraps a Mode enum with two player modes, AUTO and MANUAL.
''' </summary>
Public Class EmergencyPlayerMode
    Public Enum Mode
        AUTO
        MANUAL
    End Enum
End Class
