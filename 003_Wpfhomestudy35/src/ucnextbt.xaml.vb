''' <summary>
''' The ucnextbt class declares no members or behavior of its own here.
''' </summary>
Public Class ucnextbt

End Class
