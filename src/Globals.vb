''' <summary>
''' The program's main log. The service's start points it at the console and the file under logs\.
''' </summary>
Public Module Globals
    Public logger As log4net.ILog = log4net.LogManager.GetLogger("EmergencyPlayer")
End Module
