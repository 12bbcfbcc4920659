''' <summary>
''' File helper the Main form keeps an instance of (Main.Fields); no member of it is called.
''' </summary>
Public Class IOFiles
End Class
