' Hides the window instead of closing it, and loads a fixed page into its browser on load.
Imports System.ComponentModel

Public Class WinCdplayer

    Private Sub WinCdplayer_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' Cancelling keeps this instance alive so it can be shown again.
        e.Cancel = True
        Me.Hide()
    End Sub

    Private Sub WinCdplayer_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        web.Navigate(New Uri("https://m.dic.daum.net/"))
    End Sub

End Class
