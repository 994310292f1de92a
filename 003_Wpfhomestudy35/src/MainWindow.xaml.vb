Imports System.IO
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Media.Animation
Imports MySql.Data.MySqlClient
Imports Newtonsoft
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Windows.Controls.DataVisualization.Charting
Imports WpfControlLibrary1p
Imports Wpfhomestudy35.Tset

''' <summary>
''' Runs one study session in this window: ShowQ shows the row at nowidx, CheckQ grades an answer
''' and shows the graded page, NextQ and PreQ move the index, and End_Test saves the results and
''' hands control back to the homework list through hwlistshow. The session counters (OCnt,
''' TotalQCnt, Tper, pgper, points) are shared module values that these methods read and reset.
''' </summary>
Class MainWindow
    ''' <summary>
    ''' Created together with this window. hwlistshow still rebuilds it when it is Nothing, and
    ''' always sets its mwin back to this window before refreshing its list.
    ''' </summary>
    Public wh As New Winhomework
    ''' <summary>
    ''' Multiple-choice control that ShowFlowD builds for each question whose text contains "(|1)".
    ''' CheckQ and PreReView_Check mark the chosen number and the O/X state on it, and
    ''' ucobjective_RaiseEv reads the pupil's choice from it.
    ''' </summary>
    Public m_ucobjective As WpfControlLibrary1p.Ucqone
    ''' <summary>
    ''' Rank row that belongs to the logged-in user. Rank_Show sets it when a row's id matches
    ''' var_RealUsername, and otherwise builds a "??" row from MydtrTot1. StateRefresh writes
    ''' today's and total points into it and stops early while it is Nothing.
    ''' </summary>
    Dim myrankitem As Ucrankitem
    ''' <summary>
    ''' Countdown timer. Its Tick handler is attached once in MainWindow_Loaded. Set_CnDnTimer
    ''' restarts it; End_Test and jumsu_Reset stop it; hwlistshow and the study-select handler
    ''' disable it.
    ''' </summary>
    Dim NowDt As New System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Seeded by Set_CnDnTimer with the per-question seconds and lowered by one on each tick.
    ''' </summary>
    Dim CountDownSec As Long
    Dim pagewidth As Double
    ''' <summary>
    ''' Text box that currently receives answers. It is either the box ShowFlowD creates for each
    ''' page or, for Qtype 4, the vocabulary panel's input. CheckQ and the key handlers clear it, so
    ''' it must be set before they run.
    ''' </summary>
    Dim AnsTextBox As TextBox
    ''' <summary>
    ''' Position in QdbAll_Dv of the question on screen. NextQ, PreQ and the qsl slider change it.
    ''' ShowQ ends the test once it reaches the row count, and End_Test sets it back to 0.
    ''' </summary>
    Public nowidx As Integer
    ''' <summary>
    ''' Row of the current question. ShowQ and CheckQ write Que, Ans, qsec, SAns and Checked
    ''' straight into it, so those edits remain in the session table.
    ''' </summary>
    Public nowqdtr As DataRow
    ''' <summary>
    ''' Answer text of the current row, with curly quotes and ellipses already replaced by ShowQ.
    ''' CheckQ compares input against it, and Window_KeyDown checks whether it is numeric.
    ''' </summary>
    Public nowTempQans As String
    Public nowTempQ As String
    ''' <summary>
    ''' One-shot delay between the end of a clip and its replay. MainWindow_Loaded sets its interval
    ''' to 2000 ms, and PlayerTimer_Tick stops it after one replay.
    ''' </summary>
    Dim player_DelaystartDt As New System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Number of times the current clip has ended since it last started playing. nplayer_MediaEnded
    ''' stops replaying once this reaches 5.
    ''' </summary>
    Dim playcnt As Integer
    Dim webcd As WinCdplayer
    Public win_kkam As New Winkkambbak
    ''' <summary>
    ''' Hands the user back to the homework list window, after stopping playback, the replay delay
    ''' and the countdown so that nothing keeps running behind the list.
    ''' </summary>
    Public Sub hwlistshow()
        If wh.WindowState = WindowState.Minimized Then
            wh.WindowState = WindowState.Maximized
        End If
        ' Playback is stopped and offEndev is set before the list appears. The pending replay
        ' timer is stopped too, so a clip cannot restart after the list is shown.
        Na.StopPlay()
        Na.offEndev = True
        player_DelaystartDt.Stop()
        If wh Is Nothing Then
            wh = New Winhomework()
            wh.Owner = Me
        End If
        wh.mwin = Me
        ' The countdown is disabled here and not just stopped, so no tick can call End_Test again
        ' while the list is open.
        NowDt.IsEnabled = False
        wh.refreshlist()
        ' A hidden list is shown again without blocking. A collapsed one is opened as a modal
        ' dialog, so this call does not return until it closes. A list that is already visible is
        ' only refreshed.
        If wh.Visibility = Visibility.Hidden Then
            wh.Visibility = Visibility.Visible
            wh.Focus()
        ElseIf wh.Visibility = Visibility.Collapsed Then
            wh.ShowDialog()
        End If
    End Sub
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        init_mylist()
        tbName.Text = stuKorName + " " + stuNicName
        Rank_Show()
        ' This is the only place the countdown gets its Tick handler. Set_CnDnTimer only restarts
        ' the timer, so without this line the countdown would never update the screen or end a
        ' test.
        AddHandler NowDt.Tick, AddressOf dispatcherTimer_Tick

        ' The XAML buttons and the vocabulary panel's buttons all lead to the same NextQ and PreQ,
        ' so NextReject governs every way of moving forward.
        AddHandler btnext.btReal.Click, AddressOf NextQ
        AddHandler btpre.btReal.Click, AddressOf PreQ
        ' Enter in the vocabulary input goes through inputTextBox_KeyDown. ShowQ points AnsTextBox
        ' at this same input for Qtype 4, so that handler reads the right box.
        AddHandler vocamain.tbinput.tbstuinput.KeyDown, AddressOf inputTextBox_KeyDown
        AddHandler vocamain.btNext.Click, AddressOf NextQ
        AddHandler vocamain.BtSound.Click, AddressOf SoundPlayQerg
        AddHandler player_DelaystartDt.Tick, AddressOf PlayerTimer_Tick
        ' After a clip ends, 2000 ms pass before nplayer_MediaEnded's restart of this timer leads
        ' to a replay.
        player_DelaystartDt.Interval = New TimeSpan(0, 0, 0, 0, 2000)
    End Sub
    ''' <summary>
    ''' Adapter that lets a routed Click event call SoundPlayQ. With no index passed, SoundPlayQ
    ''' uses its 65000 default, which plays the current question's sound.
    ''' </summary>
    Private Sub SoundPlayQerg(sender As Object, e As RoutedEventArgs)
        SoundPlayQ()
    End Sub
    ''' <summary>
    ''' Rebuilds the ranking list from a server query. If the query returns Nothing or no rows, the
    ''' list stays empty.
    ''' </summary>
    Private Sub Rank_Show()
        lbqlist.Items.Clear()
        Dim cwp As New ClsWebPost("http://" & WinServerIP & "/onstudy/tothw.aspx")
        cwp.addParam("exestr", "tot1wcy", False)
        ' The query asks for the students of academy academyidx_Tot, sorted by point and then
        ' lemon (both descending), limited to 15 rows.
        cwp.addParam("sqstr", "select * from user  where power = 'student' and academy_idx= '" + academyidx_Tot + "' order by point desc, lemon desc limit 15;", True)
        Dim dt As DataTable = cwp.GetDt()
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            Dim n As Integer = 0
            For Each dr As DataRow In dt.Rows
                ' Labels come from the loop counter, so the third returned row is shown as "3 위".
                ' The server's sort order is taken as the rank.
                Dim nowitem As New Ucrankitem((n + 1).ToString + " 위", dr, False)
                nowitem.mem_id = DbNT(dr("id"), "")
                If nowitem.mem_id = var_RealUsername Then
                    myrankitem = nowitem
                End If
                lbqlist.Items.Add(nowitem)
                n = n + 1
            Next
            ' When the user is not among the returned rows, an entry with an unknown rank is built
            ' from MydtrTot1, so StateRefresh still has a row to update.
            If myrankitem Is Nothing Then
                myrankitem = New Ucrankitem("??" + "위", Mod_Tset.MydtrTot1, False)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Restarts the countdown with a tick period of Interval milliseconds. A TargetSec of zero or
    ''' less leaves the timer as it was. Example: ShowQ passes qsec 60, giving one tick per second
    ''' and CountDownSec 60.
    ''' </summary>
    Public Sub Set_CnDnTimer(TargetSec As Long, Optional Interval As Long = 1000)
        If TargetSec > 0 Then
            ' The timer is stopped before the interval changes so that the new period counts from
            ' a fresh start.
            NowDt.Stop()
            NowDt.Interval = New TimeSpan(0, 0, 0, 0, Interval)
            NowDt.Start()
            CountDownSec = TargetSec
        End If
    End Sub
    ''' <summary>
    ''' Runs once per countdown tick. Its order is: end the test when RemainTotalSec is used up,
    ''' update the clock text, end the test on the exam or quiz deadline, refresh the status bar,
    ''' ask WPF to re-check command CanExecute states, then count down one second.
    ''' </summary>
    Public Sub dispatcherTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        If RemainTotalSec <= 0 Then
            End_Test()
            ShowQ()
        End If
        tbCnDnTmr.Text = TimeCheck()
        ' The deadline check compares elapsed minutes with deadlinemin only in exam and quiz
        ' modes. Example: deadlinemin 20 and 20.0 minutes elapsed ends the test and shows the
        ' time-limit message. Both end checks can fire in the same tick.
        If (TotNowViewMode = hwmode.exam Or TotNowViewMode = hwmode.quiz) AndAlso ElapsedTime.TotalMinutes >= deadlinemin Then
            '시험모드이면서 deadline에 도달한 경우
            End_Test()
            ShowQ()
            MsgBox("제한시간이 다 끝났습니다.", MsgBoxStyle.OkOnly, "제한시간 초과")
        End If
        StateRefresh()
        CommandManager.InvalidateRequerySuggested()

        CountDownSec -= 1

    End Sub
    ''' <summary>
    ''' Ends the current session. What it saves depends on StateNow. Afterwards it always stops the
    ''' countdown, resets the index, clears the question rows and shows the homework list.
    ''' </summary>
    Private Sub End_Test()
        ' In 시험 all rows are graded first without removing any, then completion and results are
        ' saved, the ranking is reloaded, and the state moves to 해석보기 so that a later QCheckAll
        ' does nothing.
        If StateNow = enumnowmode.시험 Then
            tbO.Text = "종료!"
            CType(FindResource("sb_O"), Storyboard).Begin()
            QCheckAll(QdbAll, False)
            SaveComplete(TotHwDtr)
            SaveResult()
            Rank_Show()
            StateNow = enumnowmode.해석보기
        ElseIf StateNow = enumnowmode.단어풀이 Then
            tbO.Text = "종료!"
            CType(FindResource("sb_O"), Storyboard).Begin()

            SaveComplete(TotHwDtr)
            QCheckAll(QdbAll, False)

            SaveResult()
            Rank_Show()

            StateNow = enumnowmode.해석보기
        ElseIf StateNow = enumnowmode.문제풀이 AndAlso TotalQCnt > 0 Then
            ' StateRefresh runs while nowidx still equals the row count, so pgper is 100 before
            ' SaveComplete reads it. Example: 12 of 12 gives 100.
            StateRefresh()
            SaveComplete(TotHwDtr)
            SaveResult()
            ' Scores are reset only after SaveResult, because SaveResult skips its work once
            ' TotalQCnt is 0.
            jumsu_Reset()
        End If
        NowDt.Stop()
        nowidx = 0
        QdbAll.Rows.Clear()
        ' ckback on the list window is checked before the list is shown again.
        wh.ckback.IsChecked = True
        hwlistshow()
    End Sub
    ''' <summary>
    ''' Downloads each image named in the HTML-like text from the server's media folder into the
    ''' local data folder of the same book path.
    ''' </summary>
    Private Sub Get_media(ByVal intext As String, ByVal BookPath As String)
        Dim Arr() As String = Split(intext, "<img src")

        If UBound(Arr) >= 0 Then
            Dim wc As New System.Net.WebClient
            Dim hd As String = "http://" & WinServerIP & "/"
            Dim imagefullname As String
            ' Arr(0) holds the text before the first tag, so the loop starts at 1. Each later
            ' piece is passed to CW.GulFindOut with "=" and ">". A non-empty result is used as the
            ' file name.
            For i = 1 To UBound(Arr)
                imagefullname = CW.GulFindOut(Arr(i), "=", ">")
                If imagefullname <> "" Then

                    wc.DownloadFile(hd + "media/" + BookPath.Replace("\", "/") + imagefullname, My.Application.Info.DirectoryPath + "\data\" + BookPath + "\" + imagefullname)
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Builds a single-run paragraph in which each "&lt;BR&gt;" becomes a line break. Example:
    ''' "a&lt;BR&gt;b" becomes two lines. Since morespace is empty, the Else branch produces the
    ''' result.
    ''' </summary>
    Private Function Get_Paragraph(ByVal intext As String) As Paragraph
        Dim pr As Paragraph
        Dim morespace As String = ""
        pr = New Paragraph(New Run(intext.Replace("<BR>", vbCrLf)))
        If morespace <> "" Then
            pr = New Paragraph(New Run(intext.Replace(morespace, "").Replace(morespace, "<p||p>").Replace("<BR>", vbCrLf)))
        Else
            pr = New Paragraph(New Run(intext.Replace("<BR>", vbCrLf)))
        End If

        Return pr
    End Function
    ''' <summary>
    ''' Wraps a local image in a Grid sized to fit the document viewer. When the file is not found,
    ''' it returns the container with an empty Grid.
    ''' </summary>
    Private Function Get_ImgBlock(ByVal ImgPath As String) As InlineUIContainer
        Dim bu As New InlineUIContainer
        Dim grid1 As New Grid
        If FC.FileReal(ImgPath) = True Then
            Dim bri As New BitmapImage
            bri.BeginInit()
            bri.UriSource = New Uri(ImgPath, UriKind.Absolute)
            bri.EndInit()
            ' The cropped bitmap covers the whole image, using the pixel sizes read after EndInit.
            Dim cbi As New CroppedBitmap(bri, New Int32Rect(0, 0, bri.PixelWidth, bri.PixelHeight))
            Dim imgsc As New Image
            imgsc.Source = cbi
            If cbi Is Nothing Then Return bu
            imgsc.Stretch = Stretch.Fill
            imgsc.Margin = New Thickness(0)
            ' Viewer zoom above 100 percent shrinks the grid by the same factor, so the image
            ' keeps about the same size on screen. Example: Zoom 150 gives a factor of 1.5.
            Dim zoom As Double = 1
            If fdvMain.Zoom > 100 Then
                zoom = fdvMain.Zoom / 100
            End If

            ' Width is capped at half the viewer width minus 80, which is close to the ColumnWidth
            ' that ShowFlowD sets. Example: a 1600-wide viewer, a 1000-pixel image and zoom 1.5
            ' give 1500 >= 720, so the grid width becomes 720 / 1.5 = 480.
            If cbi.PixelWidth * zoom >= fdvMain.RenderSize.Width / 2 - 80 Then
                grid1.Width = (fdvMain.RenderSize.Width / 2 - 80) / zoom
                grid1.Height = ((fdvMain.RenderSize.Width / 2 - 80) * cbi.PixelWidth / cbi.PixelHeight) / zoom

            Else
                grid1.Width = (cbi.PixelWidth)
                grid1.Height = (cbi.PixelHeight)
            End If
            ' Height is capped at the viewer height minus 200, divided by the zoom. Example: a
            ' 900-high viewer, a 1000-pixel image and zoom 1 give a grid height of 700. Because
            ' the image uses Stretch.Fill, it takes on the grid's proportions.
            If cbi.PixelHeight * zoom >= (fdvMain.RenderSize.Height) - 200 Then
                grid1.Height = ((fdvMain.RenderSize.Height) - 200) / zoom
            Else
                grid1.Height = (cbi.PixelHeight)
            End If
            grid1.Children.Add(imgsc)


        End If
        bu.Child = grid1
        Return bu
    End Function
    ''' <summary>
    ''' Adds one paragraph for a question: a ucox header with "Q." and the row's Qnum, followed by
    ''' the text with inline images. Oxint is passed to the header's Value. ShowFlowD passes 0 for a
    ''' plain page, and CheckQ leads to 1 after a correct answer and 2 after a wrong one. Requires
    ''' nowqdtr and nowSplanDtr to be set.
    ''' </summary>
    Private Sub Fd_InserBlock(ByRef Fdref As FlowDocument, ByVal inTextAll As String, Optional Oxint As Integer = 0)
        pagewidth = Fdref.PageWidth
        Dim imgpath As String = My.Application.Info.DirectoryPath + "\data\" + nowSplanDtr("BookCode") + "\"
        Dim Arr() As String = Split(inTextAll, "<img src")
        Dim spanString As String
        If UBound(Arr) > 0 Then
            Dim bn As New Paragraph
            Dim oxb As New ucox
            oxb.Text = "Q." + DbNT(nowqdtr("Qnum"), "") + vbCrLf
            oxb.Value = Oxint
            bn.Inlines.Add(oxb)
            ' Each piece after a "<img src" split may start with an image reference and continue
            ' with text. The image comes first, then whatever follows the first ">". A piece with
            ' no ">" is added whole as text.
            For i = 0 To UBound(Arr)
                Dim src As String = CW.GulFindOut(Arr(i), "=", ">")
                If InStr(Arr(i), ">") > 0 Then
                    spanString = Mid(Arr(i), InStr(Arr(i), ">") + 1)
                Else
                    spanString = Arr(i)
                End If

                If src <> "" Then
                    bn.Inlines.Add(Get_ImgBlock(imgpath + src))
                End If
                If spanString <> "" Then
                    bn.Inlines.Add(spanString)
                End If
            Next
            ' The fixed line height is set only in the image branch. Paragraphs without images
            ' keep the document default.
            bn.LineHeight = 12
            Fdref.Blocks.Add(bn)
        Else
            Dim bn As New Paragraph
            Dim oxb As New ucox
            oxb.Text = "Q." + DbNT(nowqdtr("Qnum"), "") + vbCrLf
            oxb.Value = Oxint
            bn.Inlines.Add(oxb)
            bn.Inlines.Add(inTextAll)
            Fdref.Blocks.Add(bn)
        End If
    End Sub
    ''' <summary>
    ''' Appends text to Prnow with inline images, using the same splitting as Fd_InserBlock. Every
    ''' text run is shown in red bold at double size.
    ''' </summary>
    Private Sub Get_Pragraph_all(ByRef Prnow As Paragraph, ByVal inTextAll As String)
        Dim imgpath As String = My.Application.Info.DirectoryPath + "\data\" + nowSplanDtr("BookCode") + "\"
        Dim Arr() As String = Split(inTextAll, "<img src")
        Dim spanString As String
        If UBound(Arr) > 0 Then
            For i = 0 To UBound(Arr)
                Dim src As String = CW.GulFindOut(Arr(i), "=", ">")
                If InStr(Arr(i), ">") > 0 Then
                    spanString = Mid(Arr(i), InStr(Arr(i), ">") + 1)
                Else
                    spanString = Arr(i)
                End If

                If src <> "" Then
                    Prnow.Inlines.Add(Get_ImgBlock(imgpath + src))
                End If
                If spanString <> "" Then
                    Dim stmg As New Bold
                    ' The font size is read before the Bold joins the paragraph, so it doubles the
                    ' property's default value rather than the document's BasicFontSize.
                    stmg.FontSize = stmg.FontSize * 2
                    stmg.Foreground = Brushes.Red
                    stmg.Inlines.Add(spanString)
                    Prnow.Inlines.Add(stmg)
                End If
            Next
        Else
            Dim stmg As New Bold
            stmg.FontSize = stmg.FontSize * 2
            stmg.Foreground = Brushes.Red
            stmg.Inlines.Add(inTextAll)
            Prnow.Inlines.Add(stmg)

        End If


    End Sub
    ''' <summary>
    ''' Turns answer-choice text into clickable buttons. Each circled-number character found by
    ''' isRoundNum first flushes the text gathered before it, then adds a button from Get_Blbt.
    ''' Example: "①cat②dog" gives button ①, text "cat", button ②, and "dog" is flushed after the
    ''' loop.
    ''' </summary>
    Private Sub Get_Pragraph_all_includeSellLine(ByRef Prnow As Paragraph, ByVal inTextAll As String)
        Dim nchar As String = ""
        Dim smtext As String = ""
        For i = 1 To inTextAll.Length
            nchar = Mid(inTextAll, i, 1)
            If isRoundNum(nchar) Then
                Get_Pragraph_all(Prnow, smtext)
                Prnow.Inlines.Add(Get_Blbt(nchar))

                smtext = ""
            Else
                smtext = smtext + nchar
            End If
        Next

        If smtext <> "" Then
            Get_Pragraph_all(Prnow, smtext)
        End If
    End Sub
    ''' <summary>
    ''' Splits "(|n)"-marked text into a question and its choices and loads them into the objective
    ''' control. Text without "(|1)" gives an empty question and no choices.
    ''' </summary>
    Public Sub FBoardShow_Objetive(ByRef UcQm As Ucqone, ByVal inText As String, Optional Expalin As String = "")
        UcQm.TbBlingVisible(Visibility.Collapsed)
        Dim qstr As String
        Dim ansarr() As String
        If InStr(inText, "(|1)") > 0 Then
            ' The question is everything before the first "(|1)", passed through CW.Rvbcrlf.
            qstr = CW.Rvbcrlf(Split(inText, "(|1)")(0))
            Dim qsp() As String = Split(inText, "(|1)")
            Dim qsp2() As String = Split(qsp(1), ")")
            Dim qsp1() As String = Split(inText, "(|")
            ' The array holds one slot per "(|" marker. Example: "Pick(|1)cat(|2)dog(|3)bird"
            ' splits into four pieces, so there are three slots.
            ReDim ansarr(UBound(qsp1) - 1)
            Dim t As Integer
            ' The text after "(|1)" is split on ")". A segment that contains "|" closes a choice
            ' (the part before "(|") and moves to the next slot. Other segments were split on a
            ' ")" inside a choice, so that ")" is added back, except on the final segment.
            ' Example: "cat(|2", "dog(|3", "bird" fill "cat", "dog" and "bird".
            For j = 0 To UBound(qsp2)
                If InStr(qsp2(j), "|") > 0 Then
                    ansarr(t) = ansarr(t) + CW.oneline(Split(qsp2(j), "(|")(0), False)
                    t = t + 1
                Else
                    If UBound(qsp2) = j Then
                        ansarr(t) = ansarr(t) + CW.oneline(qsp2(j), False)
                    Else
                        ansarr(t) = ansarr(t) + CW.oneline(qsp2(j), False) + ")"
                    End If
                End If
            Next
        Else
            qstr = ""
            ansarr = Nothing
        End If


        UcQm.TextSet("Q.", qstr, "##")
        If ansarr Is Nothing = False Then
            UcQm.QMagicStr(ansarr)
        End If
        UcQm.TbExplain_Set(Expalin)
        ' Each call attaches another RaiseEv handler to the control it is given. ShowFlowD passes
        ' a new control every time, so each control gets one handler.
        AddHandler UcQm.RaiseEv, AddressOf ucobjective_RaiseEv
    End Sub
    ''' <summary>
    ''' Reads the choice from the m_ucobjective field rather than from the sender, so it relies on
    ''' that field still being the control that raised the event.
    ''' </summary>
    Public Sub ucobjective_RaiseEv()
        CheckQ(m_ucobjective.var_StuInput)
    End Sub
    ''' <summary>
    ''' Renders the current question page into fdvMain. The page holds the question block, either
    ''' choice buttons or an answer box, an optional explanation, and navigation buttons. AnsTextBox
    ''' is replaced on every call.
    ''' </summary>
    Private Sub ShowFlowD(ByVal inText_html As String, Optional imgTag As String = "", Optional ExplainTag As String = "", Optional Oxint As Integer = 0)
        Static ImgopenTag As String
        ' The alternative circled digits are first replaced by Get_RoundNum's characters, so that
        ' the "①" split below and isRoundNum see a single set of markers.
        inText_html = Replace(inText_html, "➀", Get_RoundNum(1))
        inText_html = Replace(inText_html, "➁", Get_RoundNum(2))
        inText_html = Replace(inText_html, "➂", Get_RoundNum(3))
        inText_html = Replace(inText_html, "➃", Get_RoundNum(4))
        inText_html = Replace(inText_html, "➄", Get_RoundNum(5))

        Dim ansText As String = ""
        ' Everything from the first "①" on becomes the choice text, and the question keeps only
        ' what comes before it. Example: "Pick one ①a ②b" splits into "Pick one " and "①a ②b".
        If InStr(inText_html, "①") > 0 Then
            ansText = Mid(inText_html, InStr(inText_html, "①"))
            inText_html = Mid(inText_html, 1, InStr(inText_html, "①") - 1)

        End If
        ' The viewer is detached from its old document before the new one is built.
        ' fdvMain.Document is set again at the end of this method.
        fdvMain.Document = Nothing


        Dim Fd As New System.Windows.Documents.FlowDocument
        Dim bc As New BlockUIContainer
        Dim grid1 As New Grid
        Dim imgo As String = ""
        Dim imgotx As String = ""
        Dim imgbmp As BitmapImage
        If imgotx <> "" Then
            ImgopenTag = imgotx
            Dim arrs() As String = Split(imgotx, ",")
            If UBound(arrs) = 4 Then
                If imgbmp Is Nothing = False Then
                    Dim Crop As New CroppedBitmap(imgbmp, New Int32Rect(Val(arrs(1)), Val(arrs(2)), Val(arrs(3)), Val(arrs(4))))
                    Dim I As New Image
                    I.Source = Crop
                    I.Height = fdvMain.RenderSize.Height - 150
                    I.Width = I.Height * Val(arrs(3)) / Val(arrs(4))
                    If fdvMain.RenderSize.Width < I.Width Then
                        Dim Minuswidth As Double = fdvMain.RenderSize.Width - I.Width - 100
                        I.Height = I.Height - Minuswidth * I.Width / I.Height
                        I.Width = I.Width - Minuswidth
                    End If
                    grid1.Children.Add(I)
                End If
            End If
        End If

        If FC.FileReal(imgo) = True Then
            Dim bri As New BitmapImage
            bri.BeginInit()
            bri.UriSource = New Uri(imgo, UriKind.RelativeOrAbsolute)
            bri.EndInit()
            Dim cbi As New CroppedBitmap(bri, New Int32Rect(0, 0, bri.PixelWidth, bri.PixelHeight))
            Dim imgsc As New Image
            imgsc.Source = cbi
            imgsc.Height = fdvMain.RenderSize.Height - 250
            imgsc.Width = (imgsc.Height * bri.PixelWidth / bri.PixelHeight)
            If fdvMain.RenderSize.Width < imgsc.Width Then
                Dim Minuswidth As Double = fdvMain.RenderSize.Width - imgsc.Width - 180
                imgsc.Height = imgsc.Height - Minuswidth * imgsc.Width / imgsc.Height
                imgsc.Width = imgsc.Width - Minuswidth
            End If
            grid1.Children.Add(imgsc)

        End If
        bc.Child = grid1

        Fd.Blocks.Add(bc)

        Fd.Blocks.Clear()
        ' The base font size comes from Mod_Tset.BasicFontSize. The answer box and button sizes
        ' below are computed from the same value.
        Fd.FontSize = Mod_Tset.BasicFontSize
        ' Text that contains the "(|1)" marker becomes a new objective control held in
        ' m_ucobjective. Any other text goes through Fd_InserBlock with its O/X header.
        If InStr(inText_html, "(|1)") > 0 Then
            Dim bn As New Paragraph
            m_ucobjective = Nothing
            m_ucobjective = New Ucqone
            FBoardShow_Objetive(m_ucobjective, inText_html)
            bn.Inlines.Add(m_ucobjective)
            Fd.Blocks.Add(bn)
        Else
            Fd_InserBlock(Fd, inText_html, Oxint)
        End If

        Dim bc1 As New BlockUIContainer
        Dim grid2 As New Grid
        Dim bb1 As New Paragraph

        ' A new TextBox is made on every render and becomes AnsTextBox even when choice buttons
        ' take its place on the page. Later writes to AnsTextBox.Text therefore always have a
        ' target.
        Dim tb1 As New TextBox
        tb1.Text = ""
        AddHandler tb1.KeyDown, AddressOf inputTextBox_KeyDown
        AddHandler tb1.Loaded, AddressOf inputTextBlock_Loaded
        AddHandler tb1.TextChanged, AddressOf inputTextBox_TextChange
        AnsTextBox = tb1
        tb1.BorderBrush = Brushes.Black
        tb1.BorderThickness = New Thickness(2)
        If ansText <> "" Then
            Get_Pragraph_all_includeSellLine(bb1, ansText)
        Else

            bb1.Inlines.Add(vbCrLf + "정답 입력 : ")
            ' Example: BasicFontSize 20 gives a box 170 wide.
            tb1.Width = Mod_Tset.BasicFontSize + 150
            bb1.Inlines.Add(tb1)
            bb1.Inlines.Add(vbCrLf)
        End If
        ' The explanation (or the graded-answer text that CheckQ passes in) follows two blank
        ' lines and is shown in red bold by Get_Pragraph_all.
        If ExplainTag <> "" Then

            Get_Pragraph_all(bb1, vbCrLf + vbCrLf + ExplainTag)
        End If
        bb1.Inlines.Add(vbCrLf + vbCrLf)

        btnext.Visibility = Visibility.Visible
        ' New back, next and ucbt buttons are built for each page, and each gets its own handler.
        ' Both forward buttons call NextQ, so NextReject still decides whether the index moves.
        Dim btpre As New ucback
        btpre.Height = Mod_Tset.BasicFontSize + 20
        AddHandler btpre.btReal.Click, AddressOf PreQ
        bb1.Inlines.Add(btpre)
        bb1.Inlines.Add("   ")
        Dim bt As New ucnextbt
        bt.Height = Mod_Tset.BasicFontSize + 20
        AddHandler bt.btReal.Click, AddressOf NextQ
        bb1.Inlines.Add(bt)
        bb1.Inlines.Add("   ")
        bb1.Inlines.Add("   ")
        Dim bt1 As New ucbt

        AddHandler bt1.realbt.Click, AddressOf NextQ

        bt1.Height = Mod_Tset.BasicFontSize + 20
        Dim bi As New InlineUIContainer
        bi.Child = bt1
        bb1.Inlines.Add(bi)
        bb1.Inlines.Add("    ")
        ' The error-report button appears only on pages rendered with Oxint 2, which are the pages
        ' showing a wrong answer.
        If Oxint = 2 Then
            Dim OxWarn As New Button
            OxWarn.Content = "오류문제 신고"

            OxWarn.Height = Mod_Tset.BasicFontSize + 20
            OxWarn.Width = Mod_Tset.BasicFontSize + 80
            Dim oxbi As New InlineUIContainer
            OxWarn.HorizontalAlignment = HorizontalAlignment.Right
            AddHandler OxWarn.Click, AddressOf Err_Report
            oxbi.Child = OxWarn
            bb1.Inlines.Add(oxbi)
        End If

        Fd.Blocks.Add(bb1)
        ' Columns are half the viewer width minus 100. Example: a 1600-wide viewer gives 700,
        ' which leaves room for two columns.
        Fd.ColumnWidth = fdvMain.RenderSize.Width / 2 - 100
        Fd.Background = Brushes.White


        fdvMain.Document = Fd
        fdvMain.InvalidateVisual()

    End Sub
    ''' <summary>
    ''' Builds a button whose content is a horizontal panel holding the image and, when Text is not
    ''' empty, a caption beside it.
    ''' </summary>
    Public Function Get_imageBt(ByVal btimg As BitmapImage, Optional Text As String = "") As Button
        Dim img As New Image
        img.Source = btimg

        Dim stb As New StackPanel
        stb.Orientation = Orientation.Horizontal
        stb.Margin = New Thickness(10)
        stb.Children.Add(img)
        If Text <> "" Then
            Dim tb1 As New TextBlock
            tb1.Text = Text
            tb1.Margin = New Thickness(10)
            stb.Children.Add(tb1)

        End If
        Dim bt As New Button
        bt.Content = stb


        Return bt
    End Function
    ''' <summary>
    ''' The index moves only while NextReject is False, but the page is shown again either way. A
    ''' blocked move therefore redraws the same question. ShowQ sets NextReject for unanswered
    ''' questions, and CheckQ clears it after a correct or already graded answer.
    ''' </summary>
    Private Sub NextQ()
        If Mod_Tset.NextReject = False Then
            nowidx += 1
        End If

        ShowQ()
    End Sub
    Private Sub PreQ()
        ' Backing up stops at the first question.
        If nowidx > 0 Then
            nowidx -= 1
        End If
        ShowQ(True)
    End Sub
    ''' <summary>
    ''' Builds a button for one answer choice. A click sends its character to btAns_Click.
    ''' </summary>
    Private Function Get_Blbt(ByVal BtText As String) As InlineUIContainer
        Dim b As New InlineUIContainer
        Dim sr As New StackPanel
        sr.Orientation = Orientation.Horizontal
        sr.HorizontalAlignment = HorizontalAlignment.Left
        Dim bt As New Button
        AddHandler bt.Click, AddressOf btAns_Click

        bt.FontSize = Mod_Tset.BasicFontSize + 8
        bt.Content = BtText
        b.BaselineAlignment = BaselineAlignment.Center

        b.Child = bt
        ' The button that matches the stored SAns is highlighted. Example: SAns "3" matches
        ' Get_RoundNum(3), so the ③ button gets the gradient.
        If BtText = Get_RoundNum(DbVal(nowqdtr("SAns"))) Then
            bt.Background = New LinearGradientBrush(Colors.LightBlue, Colors.SlateBlue, 90)

        End If
        Return b
    End Function
    Private Sub inputTextBlock_Loaded(sender As Object, e As RoutedEventArgs)
        ' Focuses the AnsTextBox field rather than the sender, which puts the caret in the newest
        ' answer box.
        AnsTextBox.Focus()
    End Sub
    Private Sub inputTextBox_TextChange(sender As Object, e As TextChangedEventArgs)
    End Sub
    Private Sub inputTextBox_KeyDown(sender As Object, e As KeyEventArgs)
        ' Enter on an empty box tries to move on through NextQ. Otherwise the text is graded.
        ' Grading can redraw the page and replace AnsTextBox, so the old box is cleared through
        ' sender.
        If e.Key = Key.Enter Then
            If AnsTextBox.Text = "" Then

                NextQ()
            Else

                CheckQ(AnsTextBox.Text)
                Dim ip As TextBox = sender
                ip.Text = ""
                ip.UpdateLayout()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Recomputes the answer rate and the progress figures and writes them to the status bar and to
    ''' the user's rank row.
    ''' </summary>
    Public Sub StateRefresh()
        If Mod_Tset.TotalQCnt = 0 Then
            Mod_Tset.Tper = 0
        Else
            ' Tper is the percentage of counted questions answered correctly. Example: OCnt 7 of
            ' TotalQCnt 10 gives 70. With no counted questions it is 0, which avoids dividing by
            ' zero.
            Mod_Tset.Tper = Mod_Tset.OCnt / Mod_Tset.TotalQCnt * 100
        End If
        tbStatueBar.Text = "Point : " + mypoint.ToString + " pt" + " , " + "Today : " + todaypoint.ToString + " pt"
        If Mod_Tset.QdbAll_Dv Is Nothing = False Then
            Dim tps As String
            ' OCnt can exceed TotalQCnt, so the displayed rate is capped at 100.
            If Mod_Tset.Tper > 100 Then
                tps = 100
            Else
                tps = Mod_Tset.Tper
            End If

            tblapsTimeStatue.Text = "정답률 : " + tps + "%" + " 현재: " + (nowidx + 1).ToString + "/" + Mod_Tset.QdbAll_Dv.Count.ToString

            If Mod_Tset.QdbAll_Dv.Count > 1 Then
                ' pgper is the index as a share of the row count. Example: nowidx 3 of 12 gives
                ' 25, and 12 of 12 (as End_Test sees it) gives 100. With one row or fewer it keeps
                ' its old value.
                Mod_Tset.pgper = (Val(nowidx) / Val(Mod_Tset.QdbAll_Dv.Count)) * 100
            End If

        End If
        If myrankitem Is Nothing Then Exit Sub
        myrankitem.tbdaypoint.Text = todaypoint
        myrankitem.tbmonthpoint.Text = mypoint


    End Sub
    ''' <summary>
    ''' In 시험 an answer is stored without grading. The page is redrawn with the submitted answer and
    ''' no O/X mark, and a "[[풀이한 문제]]" prefix is added when the row was already checked.
    ''' </summary>
    Private Sub PreReView_Check(ByVal Sans As String)
        If StateNow = enumnowmode.시험 Then
            Dim strIntroduce As String = ""
            If DbBool(nowqdtr("Checked")) = True Then

                strIntroduce = "[[풀이한 문제]]" + vbCrLf
            End If
            StateRefresh()
            nowqdtr("SAns") = Sans
            ShowFlowD(strIntroduce + nowTempQ + vbCrLf, "", "제출 정답 : " + Sans + vbCrLf + vbCrLf, 0)
            If m_ucobjective Is Nothing = False Then
                m_ucobjective.seletonum(Val(Sans))
                m_ucobjective.OxValue = 0
            End If

        End If
    End Sub
    ''' <summary>
    ''' Grades one answer against nowTempQans, updates counters and points, and redraws the page as
    ''' correct (Oxint 1) or wrong (Oxint 2). An empty answer only redraws a row that was already
    ''' checked.
    ''' </summary>
    Private Sub CheckQ(ByVal Sans As String)
        If Sans = "" Then
            If DbBool(nowqdtr("Checked")) Then
                Dim strIntroduce = "[[풀이한 문제]]" + vbCrLf
                ShowFlowD(strIntroduce + nowTempQ + vbCrLf, "", "정답 : " + nowTempQans + vbCrLf + "제출 정답 : " + Sans + vbCrLf + vbCrLf, 2)
                If Val(nowqdtr("Qtype")) = 4 Then
                    vocamain.tbque.Text = nowTempQ
                    vocamain.tbexplain.Text = "정답 : " + nowTempQans + vbCrLf + "제출 정답 : " + Sans + vbCrLf + vbCrLf

                End If
            End If

        Else
            If QdbAll.Rows.Count = 0 Then

            Else
                qsl.Value = nowidx

                If StateNow <> enumnowmode.해석보기 Then
                    pg.Value = nowidx
                End If

                ' Spaces and commas are removed before grading. Example: "1, 2" becomes "12".
                Sans = Replace(Sans, " ", "")
                Sans = Replace(Sans, ",", "")
                ' 시험 only records the answer and returns. 단어풀이 records it and then also goes on to
                ' the grading below.
                If StateNow = enumnowmode.시험 Then
                    PreReView_Check(Sans)
                    Exit Sub
                ElseIf StateNow = enumnowmode.단어풀이 Then

                    PreReView_Check(Sans)
                End If
                ' In an exam that is not yet complete, the answer is stored and the next question
                ' is shown without grading.
                If TotNowViewMode = hwmode.exam And TotExam_Complete = False Then

                    nowqdtr("SAns") = Sans
                    AnsTextBox.Text = ""
                    NextQ()
                    Exit Sub
                End If
                Dim strIntroduce As String = ""
                ' An unchecked row is added to the question count, except for Qtype 5. A checked
                ' row is graded again with its stored answer instead of the new input, and moving
                ' on is allowed.
                If DbBool(nowqdtr("Checked")) = False Then
                    If Val(nowqdtr("Qtype")) <> 5 Then
                        TotalQCnt += 1
                    End If

                Else
                    strIntroduce = "[[풀이한 문제]]" + vbCrLf
                    Sans = DbNT(nowqdtr("SAns"), "")
                    NextReject = False
                End If
                Dim strEx As String = ""
                ' The explanation is shown only in 해석보기, with the circled digits removed so that
                ' Get_Pragraph_all_includeSellLine-style buttons are not created from them.
                If StateNow = enumnowmode.해석보기 Then
                    strEx = DbNT(nowqdtr("QExplain"), "")
                    strEx = Replace(strEx, "①", "")
                    strEx = Replace(strEx, "②", "")
                    strEx = Replace(strEx, "③", "")
                    strEx = Replace(strEx, "④", "")
                    strEx = Replace(strEx, "⑤", "")
                End If
                Testing = False
                If Val(nowqdtr("Qtype")) = 4 Then
                    vocamain.btNext.Visibility = Visibility.Visible
                End If
                Dim NowAnstr As String = CW.RemoveSpecialCharacters(nowTempQans)
                Dim SansClean As String = CW.RemoveSpecialCharacters(Sans)
                ' An answer is correct when the cleaned, lower-cased answer (with spaces and
                ' commas removed) contains the input and the input is at least as long. Example:
                ' answer "cat" and input "ca" is wrong because 2 < 3; "cat" is correct; "cats" is
                ' wrong because it is not contained.
                If InStr(NowAnstr.ToLower.Replace(" ", "").Replace(",", ""), SansClean.ToLower) > 0 And SansClean <> "" And SansClean.Length >= NowAnstr.ToLower.Replace(" ", "").Replace(",", "").Length Then

                    My.Computer.Audio.Play(My.Resources.right, AudioPlayMode.Background)
                    If DbBool(nowqdtr("Checked")) = False Then

                        If StateNow = enumnowmode.해석보기 Then
                            nowqdtr("Checked") = True
                        End If
                        ' A correct first attempt earns 2 points unless the row has a positive
                        ' "pt" column. Example: pt 5 awards 5. Qtype 5 rows do not add to OCnt.
                        Dim DefaultPoint As Double = 2
                        If nowqdtr.Table.Columns.Contains("pt") Then
                            If DbVal(nowqdtr("pt")) > 0 Then
                                DefaultPoint = DbVal(nowqdtr("pt"))
                            End If

                        End If

                        If Val(nowqdtr("Qtype")) <> 5 Then OCnt += 1
                        SetPoint(DefaultPoint)
                    End If
                    StateRefresh()
                    If DbBool(nowqdtr("Checked")) = False Then
                        nowqdtr("Checked") = True
                        nowqdtr("SAns") = Sans
                    End If

                    ShowFlowD(strIntroduce + nowTempQ + vbCrLf, "", "정답!! : " + nowTempQans + vbCrLf + "제출 정답 : " + Sans + vbCrLf + vbCrLf + strEx, 1)
                    If m_ucobjective Is Nothing = False Then
                        m_ucobjective.seletonum(Val(Sans))
                        m_ucobjective.OxValue = 1
                    End If

                    tbX.Text = "X"
                    tbO.Text = "O"
                    CType(FindResource("sb_O"), Storyboard).Begin()
                    AnsTextBox.Text = ""
                    AnsTextBox.UpdateLayout()
                    NextReject = False
                Else
                    My.Computer.Audio.Play(My.Resources.wrong, AudioPlayMode.Background)
                    If DbBool(nowqdtr("Checked")) = False Then
                        If StateNow = enumnowmode.해석보기 Then
                            nowqdtr("Checked") = True
                        End If

                        ' A wrong first attempt costs one point.
                        SetPoint(-1)


                        CType(FindResource("sb_X"), Storyboard).Begin()
                        ' Outside quiz and exam modes, a missed question is added to QdbAll three
                        ' more times so that it comes back, and NextReject keeps the user on it.
                        ' In quiz or exam mode it is marked checked and the user may move on.
                        If TotNowViewMode <> hwmode.quiz And TotNowViewMode <> hwmode.exam Then

                            QdbAll.Rows.Add(nowqdtr.ItemArray)
                            QdbAll.Rows.Add(nowqdtr.ItemArray)
                            QdbAll.Rows.Add(nowqdtr.ItemArray)

                            nowqdtr("SAns") = Sans
                            NextReject = True
                        Else
                            If DbBool(nowqdtr("Checked")) = False Then
                                nowqdtr("Checked") = True
                                nowqdtr("SAns") = Sans
                                NextReject = False
                            End If

                        End If

                    End If
                    StateRefresh()


                    ShowFlowD(strIntroduce + nowTempQ + vbCrLf, "", "정답 : " + nowTempQans + vbCrLf + "제출 정답 : " + Sans + vbCrLf + vbCrLf + strEx, 2)
                    If Val(nowqdtr("Qtype")) = 4 Then
                        vocamain.tbque.Text = nowTempQ
                        vocamain.tbexplain.Text = "정답 : " + nowTempQans + vbCrLf + "제출 정답 : " + Sans + vbCrLf + vbCrLf + strEx
                    End If
                    AnsTextBox.Text = ""
                    AnsTextBox.UpdateLayout()
                End If
                AnsTextBox.Text = ""

            End If
        End If
    End Sub
    ''' <summary>
    ''' Grades every row at once by exact match of the cleaned, lower-cased SAns with Ans. An empty
    ''' SAns counts as wrong. Each correct row gives 2 points and each wrong row costs 1. Example: 7
    ''' right of 10 adds 7 to OCnt, 11 to TotalQpoint and 10 to TotalQCnt. The state then becomes
    ''' 해석보기, so a repeated call does nothing.
    ''' </summary>
    Public Sub QCheckAll(ByRef DtQ As DataTable, Optional RemoveOk As Boolean = True)
        If StateNow <> enumnowmode.해석보기 Then
            ' The loop runs backwards so that RemoveAt cannot shift rows that have not been
            ' visited yet. Rows are read from QdbAll while the count comes from DtQ, so callers
            ' pass QdbAll itself.
            For i = DtQ.Rows.Count - 1 To 0 Step -1
                Dim nd As DataRow = QdbAll.Rows(i)
                Dim tans As String = DbNT(nd("Sans"), "")
                If CW.RemoveSpecialCharacters(DbNT(nd("Ans"), "")).ToLower = CW.RemoveSpecialCharacters(tans).ToLower And tans <> "" Then
                    OCnt += 1
                    TotalQpoint += 2
                    If RemoveOk = True Then
                        DtQ.Rows.RemoveAt(i)
                    End If

                Else
                    TotalQpoint -= 1

                End If
                nd("Checked") = True
                TotalQCnt += 1
                StateRefresh()
            Next
            QdbAll.AcceptChanges()
            StateNow = enumnowmode.해석보기
        End If
    End Sub
    Private Sub lbqlist_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lbqlist.MouseDoubleClick
        Dim winf As New WinResult()
        winf.ShowDialog()
    End Sub
    Private Sub lbqlist_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lbqlist.SelectionChanged
    End Sub

    Private Sub tbline_PreviewTextInput(sender As Object, e As TextCompositionEventArgs) Handles tbline.PreviewTextInput
    End Sub

    ''' <summary>
    ''' Saves, sends pending points and writes the usage log, then End stops the application.
    ''' Everything before End has to finish here.
    ''' </summary>
    Private Sub Window_Unloaded_1(sender As Object, e As RoutedEventArgs)
        SaveResult()
        jumsu_Reset()
        TotPointshot()
        SaveUse_log()

        End
    End Sub
    ''' <summary>
    ''' Clears the session counters and the textbook name and stops the countdown. SaveResult does
    ''' nothing once TotalQCnt is 0, so results must be saved before this runs.
    ''' </summary>
    Public Sub jumsu_Reset()
        OCnt = 0
        TotalTimeSec = 0
        TotalQCnt = 0
        TotalQpoint = 0
        nowTextBook = ""
        NowDt.Stop()
    End Sub
    ''' <summary>
    ''' Stores the session result once and queues the matching point update. It is skipped when an
    ''' exam is already complete or nothing was counted.
    ''' </summary>
    Public Sub SaveResult()
        If TotExam_Complete = False Then
            If TotalQCnt > 0 Then

                ' Wrong answers are derived as TotalQCnt − OCnt. Example: 10 counted and 7 right
                ' gives 3 wrong.
                If New ClsQdata().Save_Result(OCnt, TotalTimeSec, OCnt, TotalQCnt - OCnt, TotalQCnt, TotalQpoint, nowTextBook, nowSplanDtr("Last"), nowSplanDtr("BookCode")) = True Then

                    StateRefresh()


                    ' In homework mode the point update also adds experience for the row's mod_id,
                    ' or for "bc" or "vc". TotMode values other than these three queue nothing.
                    If TothwMode = True Then
                        Select Case TotMode
                            Case hwmode.hw
                                If DbNT(TotHwDtr("mod_id"), "") <> "" Then
                                    PointUPSqlToTot = PointUPSqlToTot + SetTotPoint(var_RealUsername, addpoint, DbNT(TotHwDtr("mod_id"), ""))

                                Else

                                    PointUPSqlToTot = PointUPSqlToTot + SetTotPoint(var_RealUsername, addpoint)
                                End If
                            Case hwmode.bc
                                PointUPSqlToTot = PointUPSqlToTot + SetTotPoint(var_RealUsername, addpoint, "bc")
                            Case hwmode.vc
                                PointUPSqlToTot = PointUPSqlToTot + SetTotPoint(var_RealUsername, addpoint, "vc")
                            Case Else
                                Exit Select
                        End Select

                    Else
                        PointUPSqlToTot = PointUPSqlToTot + SetTotPoint(var_RealUsername, addpoint)
                    End If

                    TotPointshot()


                    Splanupdate(mmothod)
                    ' TotalQCnt is zeroed only after a successful save, which stops a second call
                    ' from saving the same session again.
                    TotalQCnt = 0
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Posts a plan update only when rows exist and the answer rate is at least 80. Example: Tper
    ''' 75 sends nothing, and the function then returns Nothing.
    ''' </summary>
    Public Function Splanupdate(Nowmmthod As String) As String
        If QdbAll_Dv.Count <> 0 Then
            If Tper >= 80 Then
                Dim cwp As New ClsWebPost("http://" & WinServerIP & "/run2.aspx")
                cwp.addParam("exestr", "regsplan", False)
                cwp.addParam("uid", var_RealUsername, False)

                cwp.addParam("mmthod", Nowmmthod, False)
                cwp.addParam("lastnum", "1", False)
                Splanupdate = cwp.GetPostResult()
            End If
        End If
    End Function
    ''' <summary>
    ''' Sends the pending point SQL in one call. The pending text and addpoint are cleared only on
    ''' success, so after a failure they stay queued and grow with later updates.
    ''' </summary>
    Public Sub TotPointshot()
        If Val(academyidx_Tot) <> 0 Then
            If PointUPSqlToTot <> "" Then

                Dim rs As New ClsPostRecordSet(ClsPostRecordSet.enum_Serveriplist.tot1, "engcamp")

                If rs.OpenSql(PointUPSqlToTot, False) = True Then
                    PointUPSqlToTot = ""
                    addpoint = 0
                End If
                rs.close()

            End If

        End If
    End Sub
    ''' <summary>
    ''' Inserts one usage-log row with the login and current times. The target server depends on
    ''' Tot2ServerIP, and a failure only shows a message.
    ''' </summary>
    Public Sub SaveUse_log()
        Dim ms As New ClsMysql
        Dim csm As New ClsSqlMaker("use_log", "", Nothing)
        csm.SetItem("academy_idx", academyidx_Tot)
        csm.SetItem("user_idx", user_idx)
        csm.SetItem("login_time", ms.MyDateToTint(LoginStartTime))
        csm.SetItem("check_time", ms.MyDateToTint(Now))
        csm.SetItem("day", Now.ToShortDateString)
        csm.SetItem("ip", 0)
        Dim rs As ClsPostRecordSet
        If Tot2ServerIP = "203.0.113.20" Then
            rs = New ClsPostRecordSet(ClsPostRecordSet.enum_Serveriplist.tot2, "engcamp")
        Else
            rs = New ClsPostRecordSet(ClsPostRecordSet.enum_Serveriplist.tot3, "engcamp")
        End If
        Dim sq As String = csm.Get_InsertSql()
        If rs.OpenSql(sq, False) = False Then
            MsgBox("서버 데이트 연결 실패! 본사로 원격 지원 요청하세요.")

        End If
        rs.close()

    End Sub
    ''' <summary>
    ''' Writes homework or content progress as an insert or an update, chosen by TotMode. It is
    ''' skipped when an exam is complete or when not in homework mode.
    ''' </summary>
    Public Sub SaveComplete(ByRef Tothwdtr As DataRow)
        If TotExam_Complete = False Then
            If TothwMode = True Then
                Dim ms As New ClsMysql

                Dim csm As ClsSqlMaker
                Select Case TotMode
                    Case hwmode.hw
                        ' A positive hwidx (or bidx) means a progress row already exists, so the
                        ' maker is given an idx filter and later produces an UPDATE. Otherwise it
                        ' produces an INSERT.
                        If DbVal(Tothwdtr("hwidx")) > 0 Then

                            csm = New ClsSqlMaker("homework_study", "idx = " + DbVal(Tothwdtr("hwidx")).ToString, Nothing)
                        Else
                            csm = New ClsSqlMaker("homework_study", "", Nothing)
                        End If
                        csm.SetItem("homework_idx", DbNT(Tothwdtr("idx"), ""))
                    Case hwmode.bc

                        If DbVal(Tothwdtr("bidx")) > 0 Then

                            csm = New ClsSqlMaker("bc_study", "idx = " + DbVal(Tothwdtr("bidx")).ToString, Nothing)
                        Else
                            csm = New ClsSqlMaker("bc_study", "", Nothing)
                        End If
                        csm.SetItem("contents_idx", DbNT(Tothwdtr("idx"), ""))
                    Case hwmode.vc
                        If DbVal(Tothwdtr("bidx")) > 0 Then

                            csm = New ClsSqlMaker("vc_study", "idx = " + DbVal(Tothwdtr("bidx")).ToString, Nothing)
                        Else
                            csm = New ClsSqlMaker("vc_study", "", Nothing)
                        End If
                        csm.SetItem("contents_idx", DbNT(Tothwdtr("idx"), ""))
                End Select
                csm.SetItem("academy_idx", academyidx_Tot)
                csm.SetItem("user_idx", user_idx)
                csm.SetItem("day", Now.ToShortDateString)
                csm.SetItem("mtime", ms.MyDateToTint(Now))
                ' Progress of 98 or more is rounded up to 100. This value is used for completion
                ' outside quiz and exam modes and for the repeat check.
                If pgper >= 98 Then
                    pgper = 100
                End If
                ' Quiz and exam modes store the answer rate as completion and also write the full
                ' question table as JSON to a temp file named from the row idx and the user name.
                If TotNowViewMode = hwmode.quiz Or TotNowViewMode = hwmode.exam Then

                    csm.SetItem("complete", Tper)
                    Dim ats As String = JsonConvert.SerializeObject(QdbAll, Formatting.Indented)

                    If IO.Directory.Exists(My.Application.Info.DirectoryPath + "\temp\") = False Then
                        IO.Directory.CreateDirectory(My.Application.Info.DirectoryPath + "\temp\")
                    End If
                    IO.File.WriteAllText(My.Application.Info.DirectoryPath + "\temp\" + DbNT(Tothwdtr("idx"), "") + var_RealUsername, ats)
                Else
                    csm.SetItem("complete", pgper)
                End If

                Dim repeated As Integer = 0
                If TotMode = hwmode.hw Then
                    ' For "vc" and "bc" homework, the stored repeat count goes up when progress is
                    ' at least 98 and the rate at least 30. Example: repeated 2, pgper 100 and
                    ' Tper 40 give 3. Other mod_id values keep it at 0.
                    If DbNT(Tothwdtr("mod_id"), "") = "vc" Then
                        Dim nj As JObject = JObject.Parse(My.Resources.tothwvocacomplete)
                        repeated = DbVal(Tothwdtr("repeated"))
                        If (pgper >= 98 And Tper >= 30) Then
                            repeated += 1
                        End If
                        nj("count") = repeated
                        csm.SetItem("data", hwWrap(nj.ToString))
                    ElseIf DbNT(Tothwdtr("mod_id"), "") = "bc" Then
                        Dim nj As JObject = JObject.Parse(DbNT(Tothwdtr("data1"), ""))
                        csm.SetItem("data", hwWrap(nj.ToString))
                        repeated = DbVal(Tothwdtr("repeated"))
                        If (pgper >= 98 And Tper >= 30) Then
                            repeated += 1
                        End If
                    End If
                    If Tothwdtr.Table.Columns.Contains("repeated") Then
                        csm.SetItem("repeated", repeated)
                        csm.SetItem("repeated_time", 0)
                    End If


                End If

                ' A 200-point bonus applies only to complete homework with a rate of at least 30
                ' that has been repeated at most 3 times.
                If pgper = 100 And Tper >= 30 And repeated <= 3 And TotMode = hwmode.hw Then
                    SetPoint(200)

                End If
                ' Time spent adds this session's elapsed milliseconds to the stored dotime, with
                ' negative totals clamped to 0.
                Dim dos As Double = ElapsedTime.TotalMilliseconds
                dos = dos + DbVal(Tothwdtr("dotime"))

                If dos < 0 Then
                    dos = 0
                End If
                csm.SetItem("dotime", dos)
                Dim rs As ClsPostRecordSet
                If Tot2ServerIP = "203.0.113.20" Then
                    rs = New ClsPostRecordSet(ClsPostRecordSet.enum_Serveriplist.tot2, "store")
                Else
                    rs = New ClsPostRecordSet(ClsPostRecordSet.enum_Serveriplist.tot3, "store")
                End If
                Dim sq As String = ""
                Select Case TotMode
                    Case hwmode.hw
                        If DbVal(Tothwdtr("hwidx")) > 0 Then
                            sq = csm.Get_UpdateSql
                        Else
                            sq = csm.Get_InsertSql()
                        End If
                    Case hwmode.bc, hwmode.vc
                        If DbVal(Tothwdtr("bidx")) > 0 Then
                            sq = csm.Get_UpdateSql
                        Else
                            sq = csm.Get_InsertSql()
                        End If
                End Select
                If rs.OpenSql(sq, False) = False Then
                    Dim csw As New Clswcy.Clswcp("<ENCRYPTION_KEY>")
                    IO.Directory.CreateDirectory(My.Application.Info.DirectoryPath + "\temp\")
                    IO.File.AppendAllText(My.Application.Info.DirectoryPath + "\temp\up.sq", csw.Encrypt(sq) & vbCrLf)
                    MsgBox("숙제저장 실패!")

                End If
                rs.close()

            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns an UPDATE that adds GetP to the user's point columns and GetP × 0.1 to lemon, plus
    ''' exp_&lt;mod_id&gt; when a mod_id is given. Example: "20" adds 2 to lemon. It returns "" when
    ''' the academy idx or the points are zero.
    ''' </summary>
    Private Function SetTotPoint(ByVal mem_id As String, ByVal GetP As String, Optional mod_id As String = "") As String
        Dim rtr As String = ""
        If Val(academyidx_Tot) <> 0 Then
            If Val(GetP) <> 0 Then

                If mod_id = "" Then
                    rtr = "update user  set point = point + " + GetP + ", daypoint = daypoint + " + GetP + ", monthpoint = monthpoint + " + GetP + ", " +
                        " lemon = lemon + " + CStr(Val(GetP) * 0.1) + ", imtpoint = imtpoint + " + GetP + " where power = 'student' and  id = '" + mem_id + "';"

                Else
                    rtr = "update user  set point = point + " + GetP + ", daypoint = daypoint + " + GetP + ", " +
                        " monthpoint = monthpoint + " + GetP + ", " +
                        " lemon = lemon + " + CStr(Val(GetP) * 0.1) + ", imtpoint = imtpoint + " + GetP + "  , exp_" + mod_id + " = exp_" + mod_id + " + " + GetP + " where power = 'student' and  id = '" + mem_id + "';"
                End If
            End If
        End If
        Return rtr
    End Function
    ''' <summary>
    ''' Shows the question at nowidx. It resets playback, ends the test when the index is past the
    ''' end, loads and normalizes the row, then builds the page that matches its Qtype.
    ''' </summary>
    Public Sub ShowQ(Optional pre As Boolean = False)

        Na.offEndev = False
        player_DelaystartDt.Stop()
        Na.StopPlay()
        playcnt = 0
        If QdbAll_Dv Is Nothing = False Then
            If QdbAll_Dv.Count = 0 Then
            Else
                ' Moving past the last row ends the test. The count check that follows then
                ' decides whether anything is left to show.
                If QdbAll_Dv.Count <= nowidx Then
                    End_Test()
                End If

                If QdbAll_Dv.Count <> 0 Then


                    Grid.SetColumn(fdvMain, 0)
                    Grid.SetColumnSpan(fdvMain, 6)
                    ' The slider and progress maxima use the rows of QdbAll, which include copies
                    ' added for missed questions.
                    qsl.Maximum = QdbAll.Rows.Count - 1
                    pg.Maximum = QdbAll.Rows.Count - 1

                    qsl.Value = nowidx
                    If StateNow <> enumnowmode.해석보기 Then
                        pg.Value = nowidx
                    End If
                    nowqdtr = Nothing
                    nowqdtr = QdbAll_Dv(nowidx).Row
                    ' Curly apostrophes and ellipsis characters are replaced in the row itself, so
                    ' grading compares plain ASCII forms.
                    nowqdtr("Que") = DbNT(nowqdtr("Que"), "").Replace("’", "'").Replace("…", "...")
                    nowqdtr("Ans") = DbNT(nowqdtr("Ans"), "").Replace("’", "'").Replace("…", "...")

                    nowTempQ = DbNT(nowqdtr("Que"), "")
                    nowTempQans = DbNT(nowqdtr("Ans"), "")
                    ' A row without a time limit gets Q1LimitSec, or 60 seconds when that is not
                    ' set. The countdown runs only in 시험.
                    If DbVal(nowqdtr("qsec")) = 0 Then
                        If Q1LimitSec > 0 Then
                            nowqdtr("qsec") = Q1LimitSec
                        Else
                            nowqdtr("qsec") = 60
                        End If
                    End If
                    If StateNow = enumnowmode.시험 Then
                        Set_CnDnTimer(DbVal(nowqdtr("qsec")))
                    End If
                    If DbNT(nowqdtr("snd"), "") <> "" Then
                        Na.PlayOne(My.Application.Info.DirectoryPath + "\Data" + nowqdtr("snd"))
                    End If
                    Dim Sans As String = ""


                    ' An answer submitted earlier is shown again, both as text and in the current
                    ' answer box.
                    If DbNT(nowqdtr("SAns"), "") <> "" Then
                        Sans = "제출 정답 : " + DbNT(nowqdtr("SAns"), "") + vbCrLf
                        If AnsTextBox Is Nothing = False Then
                            AnsTextBox.Text = DbNT(nowqdtr("SAns"), "")
                        End If


                    End If

                    Select Case Val(nowqdtr("Qtype"))
                        ' Vocabulary questions use the vocamain panel. AnsTextBox is pointed at
                        ' its input and NextReject stays set until CheckQ accepts an answer.
                        Case 4
                            NextReject = True
                            fdvMain.Visibility = Visibility.Hidden
                            vocamain_vb.Visibility = Visibility.Visible
                            lbbcmain.Visibility = Visibility.Hidden
                            tbtutorial.Visibility = Visibility.Hidden
                            vocamain.tbque.Text = nowTempQ
                            vocamain.tbinput.hintoff = True
                            vocamain.tbexplain.Text = DbNT(nowqdtr("QExplain"), "")
                            AnsTextBox = vocamain.tbinput.tbstuinput
                            vocamain.tbinput.ansstr = nowTempQans
                            vocamain.tbinput.tbstuinput.Text = ""
                            vocamain.tbinput.tbans.Text = ""
                            vocamain.tbinput.TextMask()
                            AnsTextBox.Focus()
                            vocamain.btNext.Visibility = Visibility.Hidden
                            vocamain.imgword.Visibility = Visibility.Collapsed
                            If DbNT(nowqdtr("img"), "") <> "" Then
                                If FC.FileReal(My.Application.Info.DirectoryPath + "\Data" + nowqdtr("img")) = True Then

                                    Dim Bitqi2 As New BitmapImage(New Uri(My.Application.Info.DirectoryPath + "\Data" + nowqdtr("img"), UriKind.Absolute))
                                    Bitqi2.Freeze()
                                    vocamain.imgword.Source = Bitqi2
                                    vocamain.imgword.Visibility = Visibility.Visible
                                End If
                            End If


                            If DbNT(nowqdtr("snd"), "") <> "" Then
                                vocamain.BtSound.Visibility = Visibility.Visible
                                AddHandler vocamain.EvSoundPlay, AddressOf SoundPlayQ

                            Else
                                vocamain.BtSound.Visibility = Visibility.Hidden


                            End If


                            vocamain.btNext.Content = "Press Enter" + vbCrLf + CW.FontCut(DbNT(nowqdtr("QExplain"), ""), 30) + ".."
                        Case 5
                            ' For Qtype 5 a blocked move leaves the page unchanged.
                            If NextReject = True Then
                                Exit Sub
                            End If
                            ' The list is cleared at the start of each third of the rows. Example:
                            ' 30 rows give a divisor of 10, so positions 1, 11 and 21 start a new
                            ' list.
                            If (qsl.Value + 1) Mod ((qsl.Maximum + 1) / 3) = 1 Then
                                lbbcmain.Items.Clear()
                            End If
                            fdvMain.Visibility = Visibility.Hidden
                            vocamain_vb.Visibility = Visibility.Hidden
                            lbbcmain.Visibility = Visibility.Visible
                            tbtutorial.Visibility = Visibility.Visible
                            Dim ucq As New UCstudymasterline
                            ucq.Width = lbbcmain.ActualWidth - 20
                            ucq.SetText(nowTempQ, nowTempQans, False)
                            ucq.tbkor.Text = DbNT(nowqdtr("QExplain"), "")

                            lbbcmain.Items.Add(ucq)
                            ucq.CheckNext()
                            ucq.Qidx = nowidx
                            lbbcmain.SelectedIndex = lbbcmain.Items.Count - 1
                            If DbNT(nowqdtr("snd"), "") <> "" Then
                                AddHandler ucq.EvSoundPlay, AddressOf SoundPlayQ
                                ucq.tbkor.Visibility = Visibility.Hidden
                            Else
                                ucq.BtSound.Visibility = Visibility.Hidden
                                ucq.tbkor.Visibility = Visibility.Visible

                            End If
                            Me.InvalidateVisual()
                            lbbcmain.UpdateLayout()
                            lbbcmain.ScrollIntoView(ucq)
                            ucq.focustext()
                        Case Else
                            fdvMain.Visibility = Visibility.Visible
                            vocamain_vb.Visibility = Visibility.Hidden
                            lbbcmain.Visibility = Visibility.Hidden
                            tbtutorial.Visibility = Visibility.Hidden
                            ' Outside exam mode a plain question cannot be skipped until it has
                            ' been answered.
                            If TotExamOn = False Then

                                NextReject = True
                            End If

                            ShowFlowD(nowTempQ, "", Sans, 0)
                    End Select
                    StateRefresh()
                    ' Already graded rows, and every row in 해석보기, go through CheckQ with the
                    ' stored answer, which redraws the graded view. Other rows set Testing and
                    ' wait for input.
                    If DbBool(nowqdtr("Checked")) = True Or StateNow = enumnowmode.해석보기 Then
                        CheckQ(DbNT(nowqdtr("SAns"), ""))
                    Else
                        Testing = True
                    End If

                    My.Computer.Audio.Play(My.Resources.pageflip, AudioPlayMode.Background)
                    ' A full collection after each page, with a wait for finalizers between two
                    ' passes, releases the images and controls of the replaced page.
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                    GC.Collect()
                End If
            End If

        End If

    End Sub

    Private Sub tbCnDnTmr_Copy_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles tbCnDnTmr_Copy.MouseDown
        Na.StopPlay()
        ' Leaving an unfinished 문제풀이 asks for confirmation first, and answering No cancels.
        If nowTextBook <> "" And StateNow = enumnowmode.문제풀이 Then
            If MsgBox("현재 문제풀이중입니다. 학습선택시 현재 문제 결과가 저장되지 않습니다. 문제풀이를 포기하고 새로운 문제를 푸시겠습니까?", MsgBoxStyle.YesNo, "문제풀이중 종료확인") = MsgBoxResult.Yes Then
            Else
                Exit Sub

            End If

        End If


        StateRefresh()
        SaveResult()
        Grid.SetColumn(fdvMain, 0)
        Grid.SetColumnSpan(fdvMain, 6)
        fdvMain.Document = Nothing
        Rank_Show()
        jumsu_Reset()
        StateNow = enumnowmode.문제풀이
        Wss = New Win_StudySelect()
        NowDt.IsEnabled = False


        ' The study-select dialog is modal. jumsu_Reset has just cleared nowTextBook, so a
        ' non-empty value afterwards means the dialog chose a book.
        Wss.ShowDialog()

        If nowTextBook = "" Then
            If QdbAll Is Nothing = False Then
                QdbAll.Clear()
            End If
        Else
            nowidx = 0
            If QdbAll_Dv Is Nothing = False Then
                If QdbAll.Columns.Count > 0 And QdbAll_Dv.Count > 0 Then
                    ShowQ()
                End If
            End If

            StartTime = Now
            ' A new session restarts the clock and sets RemainTotalSec to 100.
            RemainTotalSec = 100

        End If

    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        StateRefresh()
        StartTime = Now
        Dim sy As New ClsQdata


    End Sub

    ''' <summary>
    ''' Turns a choice button's circled digit into "1" to "5". Any other content is graded as it
    ''' stands.
    ''' </summary>
    Private Sub btAns_Click(sender As Object, e As RoutedEventArgs)

        Dim bt As Button = sender

        Select Case (bt.Content)
            Case "①"
                CheckQ("1")
            Case "②"
                CheckQ("2")
            Case "③"
                CheckQ("3")
            Case "④"
                CheckQ("4")
            Case "⑤"
                CheckQ("5")
            Case "5"
                CheckQ("5")
            Case Else
                CheckQ(bt.Content)
        End Select
    End Sub

    Private Sub bb_KeyDown(sender As Object, e As KeyEventArgs)
    End Sub


    Private Sub Window_KeyDown(sender As Object, e As KeyEventArgs)

        Select Case e.Key
            Case Key.Enter
                If AnsTextBox Is Nothing = False Then
                    If AnsTextBox.IsFocused = True Then Exit Select

                    If AnsTextBox.Text <> "" Then

                    End If

                End If
            ' Digit keys answer only when the correct answer is a number below 6. Example: answer
            ' "3" lets key 2 submit "2". The integer becomes a string in the call, and the text
            ' box is cleared afterwards.
            Case Key.D1, Key.NumPad1
                Dim ns As Boolean = IsNumeric(nowTempQans)
                If ns = True Then
                    If Val(nowTempQans) < 6 Then
                        CheckQ(1)
                        AnsTextBox.Text = ""

                    End If

                End If
            Case Key.D2, Key.NumPad2
                Dim ns As Boolean = IsNumeric(nowTempQans)
                If ns = True Then
                    If Val(nowTempQans) < 6 Then
                        CheckQ(2)
                        AnsTextBox.Text = ""

                    End If

                End If
            Case Key.D3, Key.NumPad3
                Dim ns As Boolean = IsNumeric(nowTempQans)
                If ns = True Then
                    If Val(nowTempQans) < 6 Then
                        CheckQ(3)
                        AnsTextBox.Text = ""

                    End If

                End If
            Case Key.D4, Key.NumPad4
                Dim ns As Boolean = IsNumeric(nowTempQans)
                If ns = True Then
                    If Val(nowTempQans) < 6 Then
                        CheckQ(4)
                        AnsTextBox.Text = ""

                    End If

                End If
            Case Key.D5, Key.NumPad5
                Dim ns As Boolean = IsNumeric(nowTempQans)
                If ns = True Then
                    If Val(nowTempQans) < 6 Then
                        CheckQ(5)
                        AnsTextBox.Text = ""

                    End If

                End If
        End Select

    End Sub

    ''' <summary>
    ''' Opens the report dialog for the current row, after checking that questions exist.
    ''' </summary>
    Private Sub Err_Report()
        If QdbAll Is Nothing Then
            MsgBox("오류 신고할 문제가 없습니다.")
            Exit Sub
        End If

        If QdbAll.Rows.Count = 0 Then
            MsgBox("오류 신고할 문제가 없습니다.")
            Exit Sub
        End If

        If nowqdtr Is Nothing = False Then
            Dim wer As New WinReport
            wer.nowqdtr = nowqdtr
            wer.ShowDialog()
        End If
    End Sub

    ''' <summary>
    ''' The maximum is synced again before nowidx is read. Only a focused slider redraws the page,
    ''' so the values that ShowQ and CheckQ set in code do not start another ShowQ.
    ''' </summary>
    Private Sub qsl_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles qsl.ValueChanged

        qsl.Maximum = QdbAll.Rows.Count - 1
        nowidx = qsl.Value
        If qsl.IsFocused = True Then
            ShowQ()
        End If

    End Sub

    Private Sub tbResultView_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles tbResultView.MouseDown
        ' Narrows the viewer to columns 2 to 5 so the result dialog opens next to it.
        Grid.SetColumn(fdvMain, 2)
        Grid.SetColumnSpan(fdvMain, 4)
        Dim winf As New WinResult()
        winf.ShowDialog()
    End Sub

    Private Sub mainwin_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles mainwin.MouseLeftButtonDown
        Mw.UpdateLayout()
    End Sub

    Private Sub mainwin_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles mainwin.SizeChanged

        ' The page is redrawn on resize because image sizes and column width are computed from the
        ' viewer's current RenderSize.
        If fdvMain.Document Is Nothing = False Then
            ShowQ()
        End If

    End Sub


    ''' <summary>
    ''' Hovering the ranking list narrows the viewer to uncover it, and hovering the viewer (below)
    ''' widens it again.
    ''' </summary>
    Private Sub lbqlist_MouseEnter(sender As Object, e As MouseEventArgs) Handles lbqlist.MouseEnter
        Grid.SetColumn(fdvMain, 2)
        Grid.SetColumnSpan(fdvMain, 4)
    End Sub
    Private Sub fdvMain_MouseEnter(sender As Object, e As MouseEventArgs) Handles fdvMain.MouseEnter
        Grid.SetColumn(fdvMain, 0)
        Grid.SetColumnSpan(fdvMain, 6)
    End Sub
    Private Sub btnext_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles btnext.MouseDown
        NextQ()
    End Sub

    Private Sub tbCnDnTmr_Copy1_MouseDown(sender As Object, e As MouseButtonEventArgs)

    End Sub

    Private Sub lbbcmain_GotFocus(sender As Object, e As RoutedEventArgs) Handles lbbcmain.GotFocus
        lbbcmain.UpdateLayout()


    End Sub
    ''' <summary>
    ''' Up and Down move the selection. Enter moves down and, on the last line, asks NextQ for the
    ''' next question.
    ''' </summary>
    Private Sub lbbcmain_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles lbbcmain.PreviewKeyDown
        Select Case e.Key
            Case Key.Up
                If lbbcmain.SelectedIndex > 0 Then
                    lbbcmain.SelectedIndex -= 1
                End If
            Case Key.Down

                If lbbcmain.SelectedIndex < lbbcmain.Items.Count - 1 Then
                    lbbcmain.SelectedIndex += 1
                End If

            Case Key.Enter
                If lbbcmain.SelectedIndex < lbbcmain.Items.Count - 1 Then
                    lbbcmain.SelectedIndex += 1
                Else
                    NextQ()
                End If
        End Select
    End Sub
    Private Sub lbbcmain_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles lbbcmain.PreviewMouseDown
        ' Selects the line under the pointer even when the click lands on a child control, since
        ' ContainerFromElement finds the ListBoxItem that holds it.
        Dim selectedItem As ListBoxItem = CType(ItemsControl.ContainerFromElement(lbbcmain, CType(e.OriginalSource, DependencyObject)), ListBoxItem)
        If selectedItem Is Nothing = False Then
            selectedItem.IsSelected = True
        End If
    End Sub

    ''' <summary>
    ''' Selecting a line focuses its text and plays that line's own row sound through its stored
    ''' Qidx.
    ''' </summary>
    Private Sub lbbcmain_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lbbcmain.SelectionChanged
        Dim UCnow As UCstudymasterline = lbbcmain.SelectedItem
        If UCnow Is Nothing = False Then
            UCnow.focustext()
            SoundPlayQ(UCnow.Qidx)
        End If
    End Sub
    ''' <summary>
    ''' Plays a row's sound. The 65000 default means the current question. An index at or past the
    ''' row count ends the test instead. playcnt is reset so that the replay loop starts over.
    ''' </summary>
    Public Sub SoundPlayQ(Optional Qidx As Integer = 65000)
        If Qidx < 65000 Then
            If QdbAll_Dv Is Nothing = False Then
                If QdbAll_Dv.Count = 0 Then
                Else
                    If QdbAll_Dv.Count <= Qidx Then
                        End_Test()
                    End If

                    If QdbAll_Dv.Count <> 0 Then

                        Dim qdtr As DataRow = QdbAll_Dv(Qidx).Row

                        Na.PlayOne(My.Application.Info.DirectoryPath + "\Data" + qdtr("snd"))
                        playcnt = 0
                    End If
                End If


            End If
        Else
            If nowqdtr Is Nothing = False Then

                If DbNT(nowqdtr("snd"), "") <> "" Then
                    Na.PlayOne(My.Application.Info.DirectoryPath + "\Data" + nowqdtr("snd"))
                    playcnt = 0
                End If
            End If

        End If
    End Sub
    ''' <summary>
    ''' Replays once and stops, so each restart of the timer gives exactly one replay.
    ''' </summary>
    Public Sub PlayerTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        Na.Replay()
        player_DelaystartDt.Stop()

    End Sub
    ''' <summary>
    ''' Each end of the clip counts once, and the first four ends start a delayed replay. Example:
    ''' one play plus four replays, so the fifth end stops the loop.
    ''' </summary>
    Public Sub nplayer_MediaEnded()
        playcnt += 1

        If playcnt < 5 Then
            Na.offEndev = False
            player_DelaystartDt.Start()
        End If
    End Sub

    ''' <summary>
    ''' On activation the window is maximized and focus goes back to whichever answer input is
    ''' visible.
    ''' </summary>
    Private Sub mainwin_Activated(sender As Object, e As EventArgs) Handles mainwin.Activated
        WindowState = WindowState.Maximized
        If vocamain_vb.Visibility = Visibility.Visible Then
            vocamain.tbinput.Focus()
        End If
        If lbbcmain.Visibility = Visibility.Visible Then
            lbbcmain.Focus()
            If lbbcmain.Items.Count > 0 Then
                Dim ucnow As UCstudymasterline = lbbcmain.SelectedItem
                ucnow.focustext()
            End If
        End If
    End Sub

    Private Sub btcdplayer_Click(sender As Object, e As RoutedEventArgs) Handles btcdplayer.Click
        FC.RunShellExecute("http://www.cdplayer.example/mp.aspx")


    End Sub

    ''' <summary>
    ''' Saves and resets whenever answers were counted, then returns to the homework list. Low
    ''' progress and full progress lead to the same steps.
    ''' </summary>
    Private Sub btmenu_Click(sender As Object, e As RoutedEventArgs)


        If pgper < 98 And TotalQCnt > 0 Then
            SaveComplete(TotHwDtr)
            SaveResult()
            jumsu_Reset()
        Else
            If TotalQCnt > 0 Then
                SaveComplete(TotHwDtr)
                SaveResult()
            End If

            jumsu_Reset()
        End If
        hwlistshow()
    End Sub

    Private Sub btdicopen_Click(sender As Object, e As RoutedEventArgs) Handles btdicopen.Click
        ' The player window is created once. It is only focused if it is already visible, and
        ' otherwise gets this window as owner and is shown without blocking.
        If webcd Is Nothing Then
            webcd = New WinCdplayer
        End If
        If webcd.IsVisible Then

            webcd.Visibility = Visibility.Visible
            webcd.Focus()
        Else
            webcd.Owner = Me
            webcd.Show()
        End If
    End Sub

    ''' <summary>
    ''' Needs QdbAll_original. Shows the other window and stops this window's playback loop before
    ''' starting that window's timer.
    ''' </summary>
    Private Sub btkkambbak_Click(sender As Object, e As RoutedEventArgs) Handles btkkambbak.Click
        If QdbAll_original Is Nothing Then
            MessageBox.Show("선택된 컨텐츠가 없습니다.")
            Exit Sub
        End If

        If win_kkam.IsVisible Then
            win_kkam.Visibility = Visibility.Visible
            win_kkam.Focus()
        Else
            win_kkam.Owner = Me
            win_kkam.Show()
        End If
        playcnt = 0
        Na.StopPlay()
        Na.offEndev = True
        player_DelaystartDt.Stop()
        win_kkam.Set_KamBbackTimer()
    End Sub
    Private Sub tbName_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles tbName.MouseUp

        ' Quotes and backslashes are stripped from the new nickname before it goes into the SQL
        ' text. The nickname is saved only when it is non-empty and different, and the local name
        ' changes only after the server accepts it.
        Dim newNick As String = InputBox("별명을 변경하시겠습니까?", "별명변경", stuNicName).Replace("'", "").Replace("\", "")
        If newNick <> "" And newNick <> stuNicName Then
            Dim sq As String = String.Format("Update user set nick = '{0}' where id  = '{1}'", newNick, var_RealUsername)
            Dim rs As New ClsPostRecordSet(ClsPostRecordSet.enum_Serveriplist.tot1, "engcamp")
            If rs.OpenSql(sq, False) = True Then
                stuNicName = newNick
                tbName.Text = stuKorName + " " + stuNicName
            End If
            rs.close()
        End If
    End Sub

    Private Sub btmyhome_Click(sender As Object, e As RoutedEventArgs) Handles btmyhome.Click
        FC.RunShellExecute(String.Format("http://{0}.homestudy.example/site/?page=record.ranking", PreSchoolId_Var))

    End Sub

    Private Sub btexit_Click(sender As Object, e As RoutedEventArgs) Handles btexit.Click
        ' Progress below 90 triggers the homework-in-progress warning. Either confirmation then
        ' saves, resets and returns to the list.
        If pgper < 90 Then
            If MsgBox("학습중인 숙제가 있습니다.  종료하시겠습니까?", MsgBoxStyle.YesNo, "종료확인") = MsgBoxResult.Yes Then
                SaveComplete(TotHwDtr)
                SaveResult()
                jumsu_Reset()
                hwlistshow()
            End If
        Else
            If MsgBox(" 학습을  종료하시겠습니까?", MsgBoxStyle.YesNo, "종료확인") = MsgBoxResult.Yes Then

                SaveComplete(TotHwDtr)
                SaveResult()
                jumsu_Reset()
                hwlistshow()
            End If
        End If

    End Sub

    Private Sub vocamain_Loaded(sender As Object, e As RoutedEventArgs) Handles vocamain.Loaded

    End Sub
End Class
''' <summary>
''' Each field is Nothing when not supplied.
''' </summary>
Public Structure NewAppointmentEventArgs
    Public StartDate As Date?
    Public EndDate As Date?
    Public CandidateId As Integer?
    Public RequirementId As Integer?
End Structure
Public Structure MonthChangedEventArgs
    ''' <summary>
    ''' Unset fields hold Date.MinValue, since these dates aren't nullable.
    ''' </summary>
    Public OldDisplayStartDate As Date
    Public NewDisplayStartDate As Date
End Structure
