' Declares UcStudyline with no members; it adds no logic of its own.
Imports System.Windows

Public Class UcStudyline

End Class
