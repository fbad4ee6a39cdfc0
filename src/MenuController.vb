''' <summary>
''' The menu bar of the unit-update screen.
''' </summary>
Public Class MenuController
    Inherits MenuStrip
End Class
