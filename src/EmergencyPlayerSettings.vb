''' <summary>
''' Declares a settings type that has no members or behaviour.
''' </summary>
Public Class EmergencyPlayerSettings

End Class
