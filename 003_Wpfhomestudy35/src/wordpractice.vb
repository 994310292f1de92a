''' <summary>
''' The word-practice state that Mod_Tset.wp holds; nothing reads a member of it yet.
''' </summary>
Public Class wordpractice
End Class
