''' <summary>
''' The licence held by units and control servers. No code reads it.
''' </summary>
Public Class Licence
End Class
