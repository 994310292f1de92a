''' <summary>
''' Declares the ucback class; it adds no members of its own.
''' </summary>
Public Class ucback
End Class
