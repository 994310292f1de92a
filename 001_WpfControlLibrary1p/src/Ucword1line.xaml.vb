''' <summary>
''' Fills the number, question and answer text boxes in one call.
''' </summary>
Public Class UcWord1line

    Public Sub TextSet(Qnum As String, qstr As String, astr As String)
        tbqnum.Text = Qnum
        tbq.Text = qstr
        tba.Text = astr
    End Sub
End Class
