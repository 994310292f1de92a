''' <summary>
''' Empty window class that declares no members of its own.
''' </summary>
Public Class Win_Mainmenu

End Class
