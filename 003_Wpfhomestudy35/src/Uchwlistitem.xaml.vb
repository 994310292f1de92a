''' <summary>
''' One homework/content row; the caller fills the TextBlocks and keeps the DataRow in DataContext.
''' Without filled values the default texts serve as the column header row.
''' </summary>
Public Class Uchwlistitem
    Public Sub SetColorComplete()
        Background = Brushes.LightGray
    End Sub

    Public Sub SetColorVc()
        Background = Brushes.AliceBlue
    End Sub

    Public Sub SetColorBc()
        Background = Brushes.LightYellow
    End Sub
End Class
