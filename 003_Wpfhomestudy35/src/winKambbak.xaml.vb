' Runs a timed flashcard cycle over a working copy of QdbAll_original, using two DispatcherTimers
' that hand off to each other. NowDt's tick shows the current row's Ans and starts NowDt_kor.
' NowDt_kor's tick moves to the next row, or removes the row when ckmemorize is checked, then
' shows the next Que, plays its sound and restarts NowDt. Both handlers share ndatable, nowidx and
' nowdtr. The timers get their handlers and intervals in Window_Loaded, so Set_KamBbackTimer only
' cycles after the window has loaded.
Imports System.Data
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Threading
Imports Wpfhomestudy35.Tset.Mod_Tset

Public Class Winkkambbak
    ''' <summary>
    ''' Position of the current row in ndatable; it persists across restarts and wraps to 0 when it
    ''' passes the end.
    ''' </summary>
    Dim nowidx As Integer

    Dim NowDt As New DispatcherTimer()
    Dim NowDt_kor As New DispatcherTimer()
    Dim nowdtr As DataRow
    ''' <summary>
    ''' Working copy, so removing memorized rows leaves QdbAll_original intact.
    ''' </summary>
    Dim ndatable As DataTable

    Dim nowinterval_sec As Integer = 2   '무작위 버전에서  사용하는 것이지만 일단 함께 여기서 선언 
    Dim nowinterval_sec_kor As Integer = 2   '무작위 버전에서  사용하는 것이지만 일단 함께 여기서 선언 

    Dim pna As New ClsNaudioPlayer
    ''' <summary>
    ''' True while running, when the button shows PAUSE.
    ''' </summary>
    Dim btplayon_bool As Boolean = True


    ''' <summary>
    ''' Each call reloads a full copy, which brings back rows removed earlier, and resumes at the
    ''' saved index.
    ''' </summary>
    Public Sub Set_KamBbackTimer()
        If TotNowViewMode = hwmode.vc Then
            tbque.FontSize = 80
            tbkor.FontSize = 45
        Else
            tbque.FontSize = 40
            tbkor.FontSize = 28
        End If


        ndatable = QdbAll_original.Copy
        NowDt.Stop()
        If ndatable IsNot Nothing AndAlso ndatable.Rows.Count > 0 Then
            NowDt.Start()
            ' Example: nowidx 5 with only 3 rows starts again at row 0.
            If nowidx >= ndatable.Rows.Count Then nowidx = 0
            nowdtr = ndatable.Rows(nowidx)
            tbque.Text = DbNT(nowdtr("Que"), "")
            tbkor.Text = ""
            SoundPlayQ()
        End If

    End Sub
    Public Sub SoundPlayQ()
        If nowdtr IsNot Nothing AndAlso DbNT(nowdtr("snd"), "") <> "" Then
            If pna Is Nothing Then
                pna = New ClsNaudioPlayer()
            End If
            ' No separator is added after "\Data", so the snd value must begin with one; pna is
            ' recreated here after Window_Closing clears it.
            pna.PlayOne(My.Application.Info.DirectoryPath & "\Data" & nowdtr("snd"))
        End If

    End Sub

    Public Sub dispatcherTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        If ndatable IsNot Nothing Then
            nowdtr = ndatable.Rows(nowidx)
            tbkor.Text = DbNT(nowdtr("Ans"), "")


        End If
        StateRefresh()
        NowDt.Stop()
        NowDt_kor.Start()
    End Sub
    Public Sub dispatcherTimer_Tick_kor(ByVal sender As Object, ByVal e As EventArgs)
        ' Removing the row shifts the next row into nowidx, so the index is not incremented.
        If ckmemorize.IsChecked Then
            ndatable.Rows.Remove(nowdtr)
            ckmemorize.IsChecked = False
        Else
            nowidx += 1
        End If
        ' Example: with 3 rows and nowidx 2 unchecked, the index becomes 3 and then wraps to 0.
        If nowidx >= ndatable.Rows.Count Then nowidx = 0

        If ndatable IsNot Nothing Then
            ' Once every row is memorized, both timers stop and a restart reloads the full table.
            If ndatable.Rows.Count = 0 Then
                NowDt.Stop()
                NowDt_kor.Stop()
                If MessageBox.Show("다시 시작하시겠습니까?", "재시작 확인", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                    Set_KamBbackTimer()

                End If

                Exit Sub
            End If

            nowdtr = ndatable.Rows(nowidx)
            tbque.Text = nowdtr("Que")
            SoundPlayQ()
            tbkor.Text = ""

        End If

        NowDt.Start()
        NowDt_kor.Stop()
        StateRefresh()

    End Sub
    ''' <summary>
    ''' Shows a 1-based position against the remaining count, e.g. nowidx 0 of 4 rows shows "1/4".
    ''' </summary>
    Sub StateRefresh()
        If ndatable IsNot Nothing Then
            tbstatue.Text = String.Format("{0}",
                                     CStr(nowidx + 1) & "/" & CStr(ndatable.Rows.Count))
        End If
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        AddHandler NowDt.Tick, AddressOf dispatcherTimer_Tick
        AddHandler NowDt_kor.Tick, AddressOf dispatcherTimer_Tick_kor
        ' Intervals are whole seconds, converted to milliseconds.
        NowDt.Interval = New TimeSpan(0, 0, 0, 0, nowinterval_sec * 1000)
        NowDt_kor.Interval = New TimeSpan(0, 0, 0, 0, nowinterval_sec_kor * 1000)
    End Sub

    ''' <summary>
    ''' Closing is cancelled and the window is hidden so it can be shown again, while the player is
    ''' disposed.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs)
        e.Cancel = True
        NowDt_kor.Stop()
        NowDt.Stop()
        Me.Hide()
        pna?.Dipose()
        pna = Nothing
    End Sub

    Private Sub sbinterval_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles sbinterval.ValueChanged
        ' Skips updates until tbsecstate exists.
        If tbsecstate IsNot Nothing Then
            tbsecstate.Text = Math.Round(sbinterval.Value, 1).ToString & "초"
            ' CInt rounds the slider value, so the label can show 2.6 while the interval is 3
            ' seconds.
            nowinterval_sec = CInt(sbinterval.Value)

            NowDt.Interval = New TimeSpan(0, 0, 0, 0, nowinterval_sec * 1000)
        End If
    End Sub

    Private Sub btstop_Click(sender As Object, e As RoutedEventArgs) Handles btstop.Click
        NowDt_kor.Stop()
        NowDt.Stop()
        Me.Hide()
    End Sub

    Private Sub btplaypause_Click(sender As Object, e As RoutedEventArgs) Handles btplaypause.Click
        If btplayon_bool Then
            btplayon_bool = False
            btplaypause.Content = "PLAY"
            NowDt_kor.Stop()
            NowDt.Stop()

        Else
            btplayon_bool = True
            btplaypause.Content = "PAUSE"
            ' Resuming always starts NowDt, so after a pause the current answer is shown again
            ' before the cycle advances.
            If ndatable IsNot Nothing AndAlso ndatable.Rows.Count > 0 Then NowDt.Start()
        End If
    End Sub

    Private Sub sbintervalkor_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles sbintervalkor.ValueChanged
        If tbsecstate_kor IsNot Nothing Then
            tbsecstate_kor.Text = Math.Round(sbintervalkor.Value, 1).ToString & "초"
            nowinterval_sec_kor = CInt(sbintervalkor.Value)

            NowDt_kor.Interval = New TimeSpan(0, 0, 0, 0, nowinterval_sec_kor * 1000)
        End If
    End Sub

    Private Sub ckmemorize_Checked(sender As Object, e As RoutedEventArgs) Handles ckmemorize.Checked

    End Sub
End Class
