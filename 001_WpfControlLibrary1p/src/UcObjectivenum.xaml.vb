''' <summary>
''' One choice row of Ucqone: its number, its text and the tick; clicking Btoselect selects it.
''' </summary>
Public Class UcObjectivenum
End Class
