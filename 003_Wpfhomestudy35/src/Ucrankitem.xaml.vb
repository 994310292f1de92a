''' <summary>
''' One ranking row: rank text, name(nick), today's points and the points the ranking is ordered by.
''' </summary>
Public Class Ucrankitem
    Public Property mem_id As String = ""

    Public Sub New(rankText As String, dr As DataRow, isMe As Boolean)
        InitializeComponent()
        tbrank.Text = rankText
        mem_id = Col(dr, "id")
        Dim nick As String = Col(dr, "nick")
        tbname.Text = Col(dr, "name") & If(nick <> "", "(" & nick & ")", "")
        tbdaypoint.Text = Col(dr, "daypoint")
        tbmonthpoint.Text = Col(dr, "point")
        If isMe Then
            Background = Brushes.LightYellow
            tbname.FontWeight = FontWeights.Bold
        End If
    End Sub

    ' Column value as text; "" when the row or column is missing or null.
    Private Shared Function Col(dr As DataRow, name As String) As String
        If dr Is Nothing OrElse Not dr.Table.Columns.Contains(name) OrElse IsDBNull(dr(name)) Then Return ""
        Return CStr(dr(name))
    End Function
End Class
