''' <summary>
''' The student's answer with a blinking caret; imgEnter is the enter hint shown until an answer is set.
''' </summary>
Public Class UcBlingCaret
End Class
