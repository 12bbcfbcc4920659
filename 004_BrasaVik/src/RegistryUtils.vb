''' <summary>
''' Registry helper the Main form declares (Main.vb); no member of it is called.
''' </summary>
Public Class RegistryUtils
End Class
