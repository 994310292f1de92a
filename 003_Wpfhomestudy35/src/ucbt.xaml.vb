''' <summary>
''' Declares the ucbt class; it adds no members of its own.
''' </summary>
Public Class ucbt

End Class
