Imports NAudio.Wave
Imports System.IO

Public Class ClsNaudioPlayer

    Public totaltime As System.TimeSpan
    Public Aureader As AudioFileReader
    Public Event EvPlayEnded()
    Public nPlayer As IWavePlayer
    ''' <summary>
    ''' When True, PlaybackStopped no longer raises EvPlayEnded, so a caller can stop playback
    ''' without running its end-of-play handling.
    ''' </summary>
    Public offEndev As Boolean
    ''' <summary>
    ''' Latches to True the first time Play or Stop throws. From then on StopPlay and PlayOne return
    ''' at once and never touch the device again.
    ''' </summary>
    Public SpeackerNothing As Boolean = False
    Dim nowfile As String


    Sub New()
        ' One WaveOut lives for the whole object. PlayOne re-initialises it with each newly opened
        ' reader instead of creating a new output.
        nPlayer = New WaveOut
        AddHandler nPlayer.PlaybackStopped, AddressOf WavePlayer_PlaybackStopped
    End Sub

    Public Sub StopPlay()
        If SpeackerNothing = False Then
            Try
                nPlayer.Stop()
            Catch ex As Exception
                SpeackerNothing = True
            End Try
        End If

    End Sub

    Public Sub Replay()
        PlayOne(nowfile)
    End Sub

    Public Sub Dipose()
        nPlayer.Dispose()
        If Aureader IsNot Nothing Then
            Aureader.Dispose()
        End If

    End Sub

    Private Sub WavePlayer_PlaybackStopped(sender As Object, e As NAudio.Wave.StoppedEventArgs)
        If offEndev = False Then
            RaiseEvent EvPlayEnded()
        End If
    End Sub

    Async Sub PlayOne(mp3Path As String)
        If IO.File.Exists(mp3Path) = True Then
            If SpeackerNothing Then
                Exit Sub
            End If
            ' If the same file is already loaded, the reader is rewound to 0 and played again
            ' without being reopened.
            If nowfile = mp3Path And Aureader IsNot Nothing Then
                Aureader.Position = 0
                Try
                    nPlayer.Play()
                Catch ex As Exception
                    SpeackerNothing = True
                End Try

                Exit Sub
            Else
                nowfile = mp3Path
            End If

            ' The previous reader is disposed before the next one opens, so only one file handle
            ' is held at a time.
            If Aureader IsNot Nothing Then
                Aureader.Dispose()
                Aureader = Nothing
            End If
            Try
                Aureader = New AudioFileReader(mp3Path)
                totaltime = Aureader.TotalTime

                MwTotalTime = Aureader.TotalTime
                nPlayer.Init(Aureader)
                nPlayer.Play()
            Catch ex As Exception
                Dim fi As New FileInfo(mp3Path)
                If fi.Length = 0 Then
                    fi.Delete()
                End If
            End Try
        End If
    End Sub


End Class
