Imports System.Windows

Public Class UcVoca

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Raised with no arguments when the sound button is clicked.
    ''' </summary>
    Public Event EvSoundPlay()

    Private Sub BtSound_Click(sender As Object, e As RoutedEventArgs) Handles BtSound.Click
        RaiseEvent EvSoundPlay()
    End Sub

End Class
