Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Calendar
Imports Clswcy
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json.Linq
Imports Wpfhomestudy35.Tset
Imports Wpfhomestudy35.Tot
Partial Public Class Winhomework
    ''' <summary>
    ''' Starts each Readhomework pass as the bundled homework resource, then is replaced by each
    ''' row's stripped data1 text when that text parses, so after a pass it holds the last row whose
    ''' data1 parsed (or the default when none did).
    ''' </summary>
    Dim jo As JObject
    ''' <summary>
    ''' Homework rows from the last successful Readhomework parse. Readhomework_OnlyDay rebuilds the
    ''' by-day list from it without another request, and the homework selection handlers compare
    ''' list indexes against its row count.
    ''' </summary>
    Dim dthomelist As New DataTable
    ''' <summary>
    ''' Main window that the selection handlers drive: they reset its progress controls, call ShowQ
    ''' and show it. It must be assigned before any list or tree item is selected.
    ''' </summary>
    Public mwin As MainWindow
    ''' <summary>
    ''' Per-day homework tally keyed by midnight dates. Every date from a homework's begin to end
    ''' date gets one more total, and one more completed when the row counts as complete.
    ''' CalendarSet turns it into calendar text.
    ''' </summary>
    Public diccalendar_data As New Dictionary(Of Date, sthw)
    ''' <summary>
    ''' Cached SQL condition such as "class_idx = 3 OR class_idx = 7", built by GetClassidx and
    ''' pasted into the publish queries. Empty means it has not been loaded or the student row
    ''' lookup found nothing.
    ''' </summary>
    Public classidxwhere As String = ""
    ''' <summary>
    ''' Sentence tree rows (idx, path, text). Nothing means not loaded yet; the tree builders filter
    ''' it by path to find root and child nodes.
    ''' </summary>
    Public bc_publish As DataTable
    ''' <summary>
    ''' Word tree rows with the same shape and use as bc_publish.
    ''' </summary>
    Public vc_publish As DataTable
    ''' <summary>
    ''' Set of tree idx values (keys only; values stay empty) taken from every segment of the
    ''' published sentence paths, so ancestors of a published node are fetched too.
    ''' </summary>
    Public bc_path As New Dictionary(Of String, String)
    ''' <summary>
    ''' Same idx set as bc_path, for the word trees.
    ''' </summary>
    Public vc_path As New Dictionary(Of String, String)
    ''' <summary>
    ''' Set after the sentence tab has been loaded once, so the tree is built only on the first
    ''' visit even if nothing was found.
    ''' </summary>
    Dim getbc As Boolean
    ''' <summary>
    ''' Same one-time guard for the word tab.
    ''' </summary>
    Dim getvc As Boolean
    ''' <summary>
    ''' Tree idx last picked in the sentence tree; refreshlist re-queries it. Empty makes readbc
    ''' just clear the list.
    ''' </summary>
    Dim nowbctree_idx As String = ""
    ''' <summary>
    ''' Tree idx last picked in the word tree, used the same way by readvc.
    ''' </summary>
    Dim now_vctree_idx As String = ""
    ''' <summary>
    ''' Every appointment built from diccalendar_data; SetAppointments hands only the displayed
    ''' month's ones to the calendar.
    ''' </summary>
    Private _myAppointmentsList As List(Of Appointment) = New List(Of Appointment)()
    ''' <summary>
    ''' Day whose homework the by-day list shows. Readhomework_OnlyDay drops its time part, so only
    ''' the date matters.
    ''' </summary>
    Public calShowdate As Date = Now
    ''' <summary>
    ''' Re-reads the active tab: 0 the homework list, 1 the sentence contents of the chosen tree
    ''' node, 2 the word contents, 3 the homework list followed by the by-day list. The homework
    ''' request runs only while the past-homework checkbox is visible.
    ''' </summary>
    Public Sub refreshlist()
        Select Case contenttab.SelectedIndex
            Case 0
                If ckback.Visibility = Visibility.Visible Then
                    ' The checkbox state is passed on so a refresh keeps showing or hiding past
                    ' homework as before.
                    Readhomework(ckback.IsChecked)
                End If
            Case 1
                readbc(nowbctree_idx)
            Case 2
                readvc(now_vctree_idx)
            Case 3
                If ckback.Visibility = Visibility.Visible Then
                    Readhomework(ckback.IsChecked)
                End If

                ' Readhomework_OnlyDay reads dthomelist, so it runs after the refresh has reloaded
                ' it.
                Readhomework_OnlyDay()
        End Select
    End Sub
    ''' <summary>
    ''' Returns the one-character Korean weekday name for the date labels. Each of the seven
    ''' DayOfWeek values has a case; anything else gives an empty string.
    ''' </summary>
    Private Function GetDayOfWeek(weekInt As DayOfWeek) As String
        Dim strWeek As String = String.Empty
        Select Case weekInt
            Case DayOfWeek.Monday
                strWeek = "월"
            Case DayOfWeek.Tuesday
                strWeek = "화"
            Case DayOfWeek.Wednesday
                strWeek = "수"
            Case DayOfWeek.Thursday
                strWeek = "목"
            Case DayOfWeek.Friday
                strWeek = "금"
            Case DayOfWeek.Saturday
                strWeek = "토"
            Case DayOfWeek.Sunday
                strWeek = "일"
        End Select
        Return strWeek
    End Function
    ''' <summary>
    ''' Student-only: asks the server for this student's homework, turns each XML row into a list
    ''' item, tallies each covered day into diccalendar_data, counts remaining homework into
    ''' Tset.remainhwCnt, and redraws the calendar. pastshow controls whether already-ended homework
    ''' is counted and listed.
    ''' </summary>
    Public Sub Readhomework(Optional pastshow As Boolean = False)
        If TeacherMode = False Then
            ' The counter restarts at zero and is raised once per row below; the title labels at
            ' the end show the final value.
            remainhwCnt = 0
            Dim tsendtext As String = String.Format("exestr=hwlistshow&academy_idx={0}&user_idx={1}&ip2={2}", Tset.academyidx_Tot, user_idx, Tot2ServerIP)
            Dim receivetext As String = postdata("login.aspx", tsendtext)
            ' The calendar tally is cleared before rows are parsed, so it reflects only this
            ' response. It stays empty when parsing fails.
            diccalendar_data.Clear()
            Try
                lbhomework.Items.Clear()
                Dim dt As New DataTable()
                Dim sr As New IO.StringReader(receivetext)
                Dim ct As New ClsMysql
                ' DataTable.ReadXml cannot infer a schema, so the response must carry one.
                ' Otherwise it throws, and the outer Catch leaves the list empty.
                dt.ReadXml(sr)
                ' Kept for Readhomework_OnlyDay and the selection handlers, which read rows from
                ' it later without another request.
                dthomelist = dt
                jo = JObject.Parse(My.Resources.jsonhowework) 'json 파싱
                For Each rw As DataRow In dt.Rows
                    Dim uchw As New Uchwlistitem
                    uchw.DataContext = rw
                    uchw.tbtopic.Text = DbNT(rw("topic"), "")
                    ' Set when the row counts as finished; it decides whether the calendar days of
                    ' this homework get a completed count.
                    Dim bcomplete As Boolean = False
                    If DbNT(rw("mod_id"), "") = "bc" Then
                        uchw.tbmod.Text = "문장"
                    ElseIf DbNT(rw("mod_id"), "") = "vc" Then
                        uchw.tbmod.Text = "단어"
                    Else
                        uchw.tbmod.Text = DbNT(rw("mod_id"), "")
                    End If
                    uchw.tbmethod.Text = DbNT(rw("type"), "")

                    ' Exam and quiz rows show "complete" as a score, and any score above zero
                    ' counts as finished (a taken test). Example: complete 0 shows the unfinished
                    ' colour; complete 35 counts as done.
                    If DbNT(rw("type"), "") = "exam" Or DbNT(rw("type"), "") = "quiz" Then
                        uchw.tbper.Text = DbNT(rw("complete"), "") & "점"
                        If DbVal(rw("complete")) > 0 Then
                            uchw.SetColorComplete()
                            bcomplete = True
                        Else
                            uchw.SetColorVc()
                        End If


                    Else
                        ' Study rows show "complete" as a percentage. They count as finished at
                        ' 100 or more, or once repeated is above zero. Example: complete 40 with
                        ' repeated 1 is finished; complete 99 with repeated 0 is not.
                        uchw.tbper.Text = DbNT(rw("complete"), "") & "%"
                        If DbVal(rw("complete")) >= 100 Or DbVal(rw("repeated")) > 0 Then
                            uchw.SetColorComplete()
                            bcomplete = True
                        Else
                            If DbNT(rw("mod_id"), "") = "vc" Then
                                uchw.SetColorVc()
                            Else
                                uchw.SetColorBc()
                            End If


                        End If
                    End If
                    uchw.tbrepeat.Text = DbVal(rw("repeated"))
                    ' The end date is rebuilt without its time so remainday is a whole-day
                    ' difference from today. Example: end today gives 0 (still current), end
                    ' tomorrow 1, end yesterday -1.
                    Dim endday As New DateTime(ct.MyTintToDate(DbVal(rw("end"))).Year, ct.MyTintToDate(DbVal(rw("end"))).Month, ct.MyTintToDate(DbVal(rw("end"))).Day)
                    Dim remainday As Double = endday.Subtract(Now.Date).Days

                    ' y is the begin date at midnight while n keeps the end time of day. dayz is
                    ' the whole days between them, and the loop is inclusive. Example: begin day
                    ' 3, end day 5 at 10:00 gives dayz 2, so days 3, 4 and 5 each get one more
                    ' total.
                    Dim y As Date = ct.MyTintToDate(DbVal(rw("begin"))).Date
                    Dim n As Date = ct.MyTintToDate(DbVal(rw("end")))
                    uchw.tbstart.Text = y.ToString("yy-MM-dd") & "(" & GetDayOfWeek(y.DayOfWeek) & ") ~"
                    uchw.tbend.Text = n.ToString("MM-dd") & "(" & GetDayOfWeek(n.DayOfWeek) & ") 까지"
                    Dim dayz As Integer = n.Subtract(y).Days
                    For i2 As Integer = 0 To dayz
                        Dim setday As Date = y.AddDays(i2)
                        ' sthw is a structure, so adds is a copy. After changing it, the entry has
                        ' to be removed and added again for the dictionary to hold the new counts.
                        Dim adds As sthw
                        If diccalendar_data.ContainsKey(setday) Then
                            adds = diccalendar_data(setday)
                        Else
                            adds = New sthw
                        End If
                        adds.hwAllCnt = adds.hwAllCnt + 1
                        If bcomplete = True Then
                            adds.hwokCnt = adds.hwokCnt + 1
                        End If
                        If diccalendar_data.ContainsKey(setday) Then
                            diccalendar_data.Remove(setday)
                        End If
                        diccalendar_data.Add(setday, adds)
                    Next

                    ' Values up to 100 go straight to the bar; values above 100 show a full bar.
                    If DbVal(rw("complete")) <= 100 Then
                        uchw.pgbar.Value = DbVal(rw("complete"))
                    ElseIf DbVal(rw("complete")) < 0 Then
                        uchw.pgbar.Value = 0
                    Else
                        uchw.pgbar.Value = 100
                    End If
                    ' Without past homework only rows whose end date is today or later are
                    ' counted; with it every row is counted.
                    If pastshow = False Then
                        If remainday >= 0 Then

                            Tset.remainhwCnt = Tset.remainhwCnt + 1
                        Else

                        End If
                    Else
                        Tset.remainhwCnt = Tset.remainhwCnt + 1
                    End If

                    ' Without past homework only rows not yet ended are listed; with it, rows
                    ' whose end time falls within the last six months are listed.
                    If pastshow = False Then
                        If remainday >= 0 Then
                            lbhomework.Items.Add(uchw)
                        Else

                        End If
                    Else
                        If n > Now.AddMonths(-6) Then
                            lbhomework.Items.Add(uchw)
                        End If


                    End If
                    ' data1 is stripped by hwStrip and parsed per row. A parse failure is
                    ' swallowed for that row only, so one bad row does not stop the list.
                    If DbNT(rw("data1"), "") <> "" Then
                        Try
                            Dim strjodata As String = hwStrip(DbNT(rw("data1"), ""))
                            If strjodata <> "" Then
                                jo = JObject.Parse(strjodata)
                            End If
                        Catch ex As Exception

                        End Try
                    End If

                Next
                ' The calendar is redrawn only after every row has been tallied into
                ' diccalendar_data.
                CalendarSet()
            Catch ex As Exception

            End Try
            ' Both labels are set even when the request or parse failed, in which case they show
            ' the count reached before the failure.
            hwtitle.tbtopic.Text = $"학습제목 (남은숙제개수: {Tset.remainhwCnt})"
            Mw.tbCnDnTmr_Copy1.Text = $"숙제선택({Tset.remainhwCnt})"
        End If
    End Sub
    ''' <summary>
    ''' Turns a word-homework JSON object, whose property values each hold word, mean_k and mean_e,
    ''' into study rows. Sound and image paths are attached, a snapshot is kept in QdbAll_original,
    ''' and ClsQdata converts the rows into QdbAll. Because vcstr is ByRef, the unescaping below
    ''' also changes the caller's string.
    ''' </summary>
    Private Sub VctoQdb(ByRef vcstr As String)
        ' Backslash-escaped closing brackets are unescaped and "\|" sequences are removed before
        ' parsing.
        vcstr = Replace(vcstr, "\]", "]")
        vcstr = Replace(vcstr, "\|", "")
        Dim jo1 As JObject = JObject.Parse(vcstr)
        Dim jo2 As JObject
        ' The row created here is replaced on every loop pass; each row comes from tdt, a
        ' schema-only clone of QdbAll.
        Dim dr As DataRow = QdbAll.NewRow
        Dim tdt As DataTable = Tset.QdbAll.Clone
        For Each prop In jo1.Properties
            dr = tdt.NewRow
            jo2 = prop.Value
            dr("bookcode") = 0
            dr("numidx") = 0
            dr("nameindex") = 0
            dr("Qtype") = 1
            dr("odabcnt") = 0
            dr("Que") = jo2("word")
            dr("Ans") = jo2("mean_k")
            dr("QExplain") = jo2("mean_e")
            ' The check comes after the row is filled, so an entry without "word" produces no row
            ' at all.
            If jo2("word") IsNot Nothing Then
                tdt.Rows.Add(dr)
            End If
        Next
        ' Sound and image paths are filled into tdt before it is copied, so both the snapshot and
        ' the converted rows carry them.
        VocaTotDn(tdt)
        ' Gethw later copies academy and TTS sound paths into this snapshot row by row, matched by
        ' index.
        QdbAll_original = tdt.Copy
        Dim cqd As New ClsQdata
        cqd.QdtToVocaTrain(tdt, QdbAll)
        ' The view is rebuilt because QdbAll now holds different rows.
        QdbAll_Dv = New DataView(QdbAll)
    End Sub
    ''' <summary>
    ''' For each word row, makes sure a pronunciation file exists under Data\WordSound\&lt;first
    ''' letter&gt;\&lt;word&gt; and writes its path, relative to Data, into "snd". It also writes
    ''' "img" when a matching local png exists. Files come from the media server.
    ''' </summary>
    Private Sub VocaTotDn(ByRef dt As DataTable)
        Dim webclient = New System.Net.WebClient()
        For Each nr As DataRow In dt.Rows
            Dim searchtext As String = DbNT(nr("Que"), "")
            ' A word whose built file path would resolve outside the WordSound folder skips the
            ' row entirely, leaving its snd and img as they were.
            If searchtext <> "" AndAlso Not PathStaysUnder($"{My.Application.Info.DirectoryPath}\Data\WordSound", $"{My.Application.Info.DirectoryPath}\Data\WordSound\{Mid(searchtext, 1, 1)}\{searchtext}.mp3") Then
                Continue For
            End If
            ' First pass, only for rows with no sound yet. When no .wma exists but the .mp3 does,
            ' the server copy is probed with a 2 second timeout and, when reachable, downloaded
            ' over the local .mp3.
            If DbNT(nr("snd"), "") = "" Then
                If searchtext <> "" And Not FC.FileReal($"{My.Application.Info.DirectoryPath}\Data\WordSound\{Mid(searchtext, 1, 1)}\{searchtext}.wma") And FC.FileReal($"{My.Application.Info.DirectoryPath}\Data\WordSound\{Mid(searchtext, 1, 1)}\{searchtext}.mp3") Then
                    ' In the format, {1} is the first letter (the folder) and {0} the word.
                    ' Example: "apple" maps to /media/WordSound/a/apple.mp3.
                    Dim url As String = String.Format("http://" & MediaServerIP & "/media/WordSound/{1}/{0}.mp3", searchtext, searchtext.Substring(0, 1))
                    Dim getise As Boolean
                    Try
                        ' The probe only checks existence: a response means present, and any
                        ' error, such as a missing file or the timeout, means skip. The request is
                        ' aborted without reading the body.
                        Dim req As System.Net.WebRequest = System.Net.WebRequest.Create(url)
                        req.Timeout = 2000
                        Dim resp As System.Net.WebResponse = req.GetResponse()
                        getise = True
                        req.Abort()
                    Catch ex As Exception
                        getise = False
                    End Try
                    If getise = True Then
                        FC.MakeDIR($"{My.Application.Info.DirectoryPath}\Data\WordSound\{Mid(searchtext, 1, 1)}")
                        webclient.DownloadFile(url, $"{My.Application.Info.DirectoryPath}\Data\WordSound\{Mid(searchtext, 1, 1)}\{searchtext}.mp3")
                        nr("snd") = "\WordSound\" & Mid(searchtext, 1, 1) & "\" & searchtext & ".mp3"

                    End If
                Else
                    ' Any other case: an existing .mp3 is recorded as the sound without
                    ' downloading.
                    If FC.FileReal($"{My.Application.Info.DirectoryPath}\Data\WordSound\{Mid(searchtext, 1, 1)}\{searchtext}.mp3") Then
                        nr("snd") = "\WordSound\" & Mid(searchtext, 1, 1) & "\" & searchtext & ".mp3"
                    End If
                End If
            End If
            ' Second pass: an .mp3 still missing locally is probed with a 5 second timeout and
            ' downloaded. Example: "apple" with no local files skips the first download, then
            ' lands in WordSound\a\apple.mp3 here and snd is set.
            If searchtext <> "" And Not FC.FileReal($"{My.Application.Info.DirectoryPath}\Data\WordSound\{Mid(searchtext, 1, 1)}\{searchtext}.mp3") Then
                Dim url As String = String.Format("http://" & MediaServerIP & "/media/WordSound/{1}/{0}.mp3", searchtext, searchtext.Substring(0, 1))
                Dim getise As Boolean
                Try
                    Dim req As System.Net.WebRequest = System.Net.WebRequest.Create(url)
                    req.Timeout = 5000
                    Dim resp As System.Net.WebResponse = req.GetResponse()
                    getise = True
                    req.Abort()
                Catch ex As Exception
                    getise = False
                End Try
                If getise = True Then
                    FC.MakeDIR($"{My.Application.Info.DirectoryPath}\Data\WordSound\{Mid(searchtext, 1, 1)}")
                    webclient.DownloadFile(url, $"{My.Application.Info.DirectoryPath}\Data\WordSound\{Mid(searchtext, 1, 1)}\{searchtext}.mp3")
                    nr("snd") = "\WordSound\" & Mid(searchtext, 1, 1) & "\" & searchtext & ".mp3"

                End If
            Else
                ' The .mp3 is preferred when present; the .wma is used only when no .mp3 exists.
                ' Both apply only while snd is still empty.
                If searchtext <> "" And FC.FileReal($"{My.Application.Info.DirectoryPath}\Data\WordSound\{Mid(searchtext, 1, 1)}\{searchtext}.mp3") And DbNT(nr("snd"), "") = "" Then
                    nr("snd") = "\WordSound\" & Mid(searchtext, 1, 1) & "\" & searchtext & ".mp3"
                ElseIf searchtext <> "" And FC.FileReal($"{My.Application.Info.DirectoryPath}\Data\WordSound\{Mid(searchtext, 1, 1)}\{searchtext}.wma") And DbNT(nr("snd"), "") = "" Then
                    nr("snd") = "\WordSound\" & Mid(searchtext, 1, 1) & "\" & searchtext & ".wma"
                End If
            End If
            ' Images are never downloaded; only a png already present in WordImg\<first letter> is
            ' linked.
            If DbNT(nr("img"), "") = "" Then
                If FC.FileReal($"{My.Application.Info.DirectoryPath}\Data\WordImg\{Mid(searchtext, 1, 1)}\{searchtext}.png") Then
                    nr("img") = "\WordImg\" & Mid(searchtext, 1, 1) & "\" & searchtext & ".png"
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Downloads the dictionary .wma for a word into WordSound\&lt;first letter&gt; and returns its
    ''' path relative to Data. It returns "" for an empty word, for a word whose path would leave
    ''' WordSound, or when the probe request fails. Errors from the download itself are not caught
    ''' here and reach the caller.
    ''' </summary>
    Public Function CheckTotWordSound(Word As String) As String
        Dim strret As String
        If Word = "" Then
            strret = ""
            Return strret
        End If
        If Not PathStaysUnder($"{My.Application.Info.DirectoryPath}\Data\WordSound", $"{My.Application.Info.DirectoryPath}\Data\WordSound\{Mid(Word, 1, 1)}\{Word}.wma") Then
            strret = ""
            Return strret
        End If
        Dim url As String = $"http://dictionary.example/mod2/engdic/add2/{Word}.wma"
        Try
            Dim req As System.Net.WebRequest = System.Net.WebRequest.Create(url)
            req.Timeout = 3000
            Dim resp As System.Net.WebResponse = req.GetResponse()
            ' Only existence is checked here, so the probe response is closed unread; the file is
            ' fetched separately below.
            resp.Close()
        Catch ex As Exception
            strret = ""
            Return strret
        End Try
        Dim webclient = New System.Net.WebClient()
        FC.MakeDIR($"{My.Application.Info.DirectoryPath}\Data\WordSound\{Mid(Word, 1, 1)}")
        webclient.DownloadFile(url, $"{My.Application.Info.DirectoryPath}\Data\WordSound\{Mid(Word, 1, 1)}\{Word}.wma")

        strret = "\WordSound\" & Mid(Word, 1, 1) & "\" & Word & ".wma"
        Return strret
    End Function
    ''' <summary>
    ''' Normalises both paths with GetFullPath and tests a case-insensitive prefix. The base always
    ''' ends with exactly one separator, so "WordSound2\x" is not treated as inside "WordSound".
    ''' Example: base ...\Data\WordSound with candidate ...\WordSound\a\..\..\x.mp3 resolves to
    ''' ...\Data\x.mp3 and gives False. Paths GetFullPath rejects also give False.
    ''' </summary>
    Private Function PathStaysUnder(baseDir As String, candidate As String) As Boolean
        Try
            Dim root As String = IO.Path.GetFullPath(baseDir).TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
            Return IO.Path.GetFullPath(candidate).StartsWith(root, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds word rows from a JSON object whose "words" array holds word, mean_k and mean_e
    ''' entries, and converts them into QdbAll. Unlike VctoQdb it adds every entry, attaches no
    ''' sound or image, and leaves QdbAll_original unchanged.
    ''' </summary>
    Private Sub VctoQdbFromSavejson(ByRef vcstr As String)

        Dim jo1 As JObject = JObject.Parse(vcstr)
        Dim arrJson As JArray = JArray.Parse(jo1("words").ToString)
        Dim jo2 As JObject
        Dim dr As DataRow = QdbAll.NewRow
        Dim tdt As DataTable = QdbAll.Clone
        For Each token As JToken In arrJson
            dr = tdt.NewRow
            jo2 = token
            dr("bookcode") = 0
            dr("numidx") = 0
            dr("nameindex") = 0
            dr("Qtype") = 1
            dr("odabcnt") = 0
            dr("Que") = jo2("word")
            dr("Ans") = jo2("mean_k")
            dr("QExplain") = jo2("mean_e")
            tdt.Rows.Add(dr)
        Next
        Dim cqd As New ClsQdata
        cqd.QdtToVocaTrain(tdt, QdbAll)
        QdbAll_Dv = New DataView(QdbAll)
    End Sub
    ''' <summary>
    ''' Builds test questions from a JSON array, one row per entry. The entry's "type" chooses what
    ''' is asked: three types become numbered multiple-choice text with the answer number, and
    ''' "km2ew_w" asks for the word written out. An entry with any other type still adds a row, with
    ''' Que and Ans left empty.
    ''' </summary>
    Private Sub VctoQdbFromjson(ByRef vcstrarryst As String)

        Dim arrJson As JArray = JArray.Parse(vcstrarryst)
        Dim jo2 As JObject
        Dim dr As DataRow = QdbAll.NewRow
        Dim tdt As DataTable = QdbAll.Clone
        For Each token As JToken In arrJson
            dr = tdt.NewRow
            jo2 = token
            dr("bookcode") = 0
            dr("numidx") = 0
            dr("nameindex") = 0
            dr("Qtype") = 1
            dr("odabcnt") = 0
            Dim typemap As JToken = jo2("type")
            Select Case CStr(typemap)
                Case "ew2km"
                    dr("Que") = QuestionWithChoices(CStr(jo2("word")), jo2("ex").ToArray())
                    ' "a" is a zero-based choice index and the stored answer is one-based to match
                    ' the "(|n)" labels. Example: a = 2 stores 3, the third listed choice.
                    dr("Ans") = Val(jo2("a")) + 1
                Case "km2ew"
                    dr("Que") = QuestionWithChoices(CStr(jo2("mean_k")), jo2("ex").ToArray())
                    dr("Ans") = Val(jo2("a")) + 1
                Case "km2ew_w"
                    dr("Que") = jo2("mean_k")
                    dr("Ans") = jo2("word")
                Case "em2ew"
                    dr("Que") = QuestionWithChoices(CStr(jo2("mean_e")), jo2("ex").ToArray())
                    dr("Ans") = Val(jo2("a")) + 1
            End Select
            dr("QExplain") = jo2("mean_e")
            tdt.Rows.Add(dr)
        Next

        ' QdbAll is replaced by the new rows; the key and unique constraint on idx are dropped so
        ' later rows that share an idx value are accepted.
        QdbAll = tdt.Copy
        QdbAll.PrimaryKey = Nothing
        QdbAll.Columns("idx").Unique = False
        QdbAll_Dv = New DataView(QdbAll)
    End Sub
    ''' <summary>
    ''' Appends each choice on its own line after the question, labelled "(|1)", "(|2)" and so on,
    ''' trimmed after CW.LRvbcrlf. Example: "apple" with choices x and y gives "apple", CRLF,
    ''' "(|1)x", CRLF, "(|2)y".
    ''' </summary>
    Private Function QuestionWithChoices(qonly As String, arrstr As Array) As Object
        For ichoice As Integer = 0 To UBound(arrstr)
            Dim choicemark As String = "(|" & ichoice + 1 & ")"
            qonly = qonly & vbCrLf & choicemark & Trim(CW.LRvbcrlf(arrstr(ichoice)))
        Next
        Return qonly
    End Function
    ''' <summary>
    ''' Turns sentence-homework text into drill rows. Lines come in groups of four: the sentence,
    ''' then up to three explanation lines. QdbAll receives level-1 rows (blanks marked with
    ''' &lt;&gt;), level-2 rows (blanks marked with []), then level-3 rows (whole sentence), or only
    ''' level 3 when step3only. The blank counts are written into hwdtr's data1 as JSON.
    ''' </summary>
    Private Sub bctoQdb(ByRef bcstr As String, ByRef hwdtr As DataRow, Optional ByVal step3only As Boolean = False)

        ' QdbAll is emptied first because the three levels are appended to it below.
        QdbAll.Rows.Clear()
        ' Scans from the end to the last character that is neither CR nor LF and cuts after it.
        ' Example: "a\nb\n\n" becomes "a\nb". A string made only of line breaks is left as it is.
        For idx As Integer = bcstr.Length - 1 To 0 Step -1
            If Not (bcstr.Substring(idx, 1) = vbCr Or bcstr.Substring(idx, 1) = vbLf) Then
                If bcstr.Length > idx + 1 Then
                    bcstr = bcstr.Substring(0, idx + 1)
                Else

                End If
                Exit For
            End If
        Next
        ' A count of 4k+3 lines is assumed to lack its last blank line, so one empty line is
        ' added. Example: 7 pieces become 8.
        Dim senstr() As String = Split(bcstr, vbLf)
        If (UBound(senstr) + 1) Mod 4 = 3 Then
            senstr = Split(bcstr & vbLf, vbLf)
        End If
        For idx As Integer = 0 To UBound(senstr)
            ' Double spaces are collapsed in one pass (three spaces become two), stray CRs from
            ' CRLF text are removed, and the line is trimmed.
            senstr(idx) = senstr(idx).Replace("  ", " ").Replace(vbCr, "").Trim
        Next
        If (UBound(senstr) + 1) Mod 4 = 3 Then
            senstr = Split(bcstr & vbLf, vbLf)
        End If
        ' Other counts are fixed to a multiple of four. An empty last line removes the partial
        ' group; a non-empty one pads with Nothing entries. Example: 5 lines ending in text grow
        ' to 8; 6 lines ending empty shrink to 4.
        If (UBound(senstr) + 1) Mod 4 > 0 Then
            Dim isub As Integer = UBound(senstr)
            Dim iremd As Integer = (UBound(senstr) + 1) Mod 4
            Select Case iremd
                Case 1
                    If CW.linetrim(senstr(UBound(senstr)), True) = "" And isub > 0 Then
                        ReDim Preserve senstr(isub - 1)
                    ElseIf CW.linetrim(senstr(UBound(senstr)), True) <> "" And isub >= 0 Then
                        ReDim Preserve senstr(isub + 3)
                    End If
                Case 2
                    If CW.linetrim(senstr(UBound(senstr)), True) = "" And isub > 0 Then
                        ReDim Preserve senstr(isub - 2)
                    ElseIf CW.linetrim(senstr(UBound(senstr)), True) <> "" And isub >= 0 Then
                        ReDim Preserve senstr(isub + 2)
                    End If
                Case 3
                    If CW.linetrim(senstr(UBound(senstr)), True) = "" And isub > 0 Then
                        ReDim Preserve senstr(isub - 3)
                    ElseIf CW.linetrim(senstr(UBound(senstr)), True) <> "" And isub >= 0 Then
                        ReDim Preserve senstr(isub + 1)
                    End If
            End Select
        End If

        ' The idx key is dropped so the same sentence row can be added once per level without a
        ' duplicate-key error.
        QdbAll.PrimaryKey = Nothing
        QdbAll.Columns("idx").Unique = False
        ' QdbAll is empty at this point, so dtbc is a rowless copy with the same columns.
        Dim dtbc As DataTable = QdbAll.Copy()
        Dim drbc As DataRow = dtbc.NewRow

        For ix As Integer = 0 To UBound(senstr)
            senstr(ix) = CW.linetrim(senstr(ix), True)
            Select Case ix Mod 4
                Case 0
                    drbc = dtbc.NewRow
                    drbc("bookcode") = 0
                    drbc("numidx") = 0
                    drbc("nameindex") = 0
                    drbc("Qtype") = QtypeNum.studymaster
                    drbc("odabcnt") = 0
                    drbc("Que") = senstr(ix)
                Case 1
                    drbc("QExplain") = senstr(ix)
                    If ix = UBound(senstr) Then

                        dtbc.Rows.Add(drbc)
                    End If

                Case 2
                    drbc("QExplain") = DbNT(drbc("QExplain"), "") & senstr(ix)
                    If ix = UBound(senstr) Then
                        dtbc.Rows.Add(drbc)
                    End If

                Case 3
                    drbc("QExplain") = DbNT(drbc("QExplain"), "") & senstr(ix)
                    dtbc.Rows.Add(drbc)
            End Select
        Next
        ' The snapshot keeps one row per sentence, with all marker characters removed from the
        ' question and the explanation as the answer.
        QdbAll_original = dtbc.Copy()
        For Each dr As DataRow In QdbAll_original.Rows
            dr("Que") = DbNT(dr("Que"), "").Replace("[", "").Replace("]", "").Replace("<", "").Replace(">", "")
            dr("Ans") = DbNT(dr("QExplain"), "")
        Next
        Dim tstr As String = ""
        Dim tchr As Integer = 0
        If step3only = False Then
            ' Level-1 rows drop the [] markers and take the <>-marked parts as the answer; tchr
            ' sums the blank count. Rows are appended level by level. Example: 2 sentences give
            ' QdbAll rows 0-1 at level 1, 2-3 at level 2 and 4-5 at level 3.
            For Each dr As DataRow In dtbc.Rows
                Dim adds As DataRow = dtbc.NewRow
                adds.ItemArray = dr.ItemArray
                tstr = DbNT(dr("Que"), "").Replace("[", "").Replace("]", "")
                adds("Que") = tstr.Replace("<", "").Replace(">", "")
                adds("Ans") = Bc_Step_AnsGet(tstr, "<", ">")
                tchr = tchr + Bc_Step_AnsCnt(CStr(adds("Ans")))
                QdbAll.Rows.Add(adds.ItemArray)
            Next
        End If
        Dim tchr2 As Integer = 0
        If step3only = False Then
            ' Level-2 rows do the same with the roles swapped: <> removed, []-marked parts as the
            ' answer, summed into tchr2.
            For Each dr As DataRow In dtbc.Rows
                Dim adds As DataRow = dtbc.NewRow
                adds.ItemArray = dr.ItemArray
                tstr = DbNT(dr("Que"), "").Replace("<", "").Replace(">", "")
                adds("Que") = tstr.Replace("[", "").Replace("]", "")
                adds("Ans") = Bc_Step_AnsGet(tstr, "[", "]")
                tchr2 = tchr2 + Bc_Step_AnsCnt(CStr(adds("Ans")))
                QdbAll.Rows.Add(adds.ItemArray)
            Next
        End If
        Dim tchr3 As Integer = 0
        For Each dr As DataRow In dtbc.Rows
            tstr = DbNT(dr("Que"), "").Replace("<", "").Replace(">", "")
            tstr = tstr.Replace("[", "").Replace("]", "")
            dr("Que") = tstr
            tstr = System.Text.RegularExpressions.Regex.Replace(tstr, "[^a-zA-Z0-9가-힣_]", " ", System.Text.RegularExpressions.RegexOptions.Singleline)
            dr("Ans") = tstr
            tchr3 = tchr3 + Bc_Step_AnsCnt(CStr(dr("Ans")))
            QdbAll.Rows.Add(dr.ItemArray)
        Next
        ' The counts go into both total and count of each level in the bundled completion
        ' template; level 4 reuses the level-3 count. data1 is written only when the given row's
        ' table has that column.
        Dim jobctotal As JObject = JObject.Parse(My.Resources.tothwbccomplete)
        jobctotal("input")("lv1")("total") = tchr
        jobctotal("input")("lv1")("count") = tchr
        jobctotal("input")("lv2")("total") = tchr2
        jobctotal("input")("lv2")("count") = tchr2
        jobctotal("input")("lv3")("total") = tchr3
        jobctotal("input")("lv3")("count") = tchr3
        jobctotal("input")("lv4")("total") = tchr3
        jobctotal("input")("lv4")("count") = tchr3
        If hwdtr.Table.Columns.Contains("data1") Then
            hwdtr("data1") = jobctotal.ToString
        End If


        ' dtbc can be disposed because every row was copied into QdbAll through ItemArray.
        dtbc.Dispose()
        QdbAll_Dv = New DataView(QdbAll)
    End Sub
    ''' <summary>
    ''' Loads an exam or quiz paper: sets the view mode, reads the vc_paper row by idx, pulls the
    ''' "qs" value out of its serialized data field, and builds question rows through
    ''' VctoQdbFromjson. When ischecked, every row is pre-marked Checked. It returns the "qs" text,
    ''' or "" when no paper row is found; any error is shown in a message box.
    ''' </summary>
    Private Function Gethw_fromvcpaper(mod_id As String, mod_idx As String, ischecked As Boolean) As String
        Try
            Gethw_fromvcpaper = ""
            If mod_id = "quiz" Then
                TotNowViewMode = hwmode.quiz
            Else
                TotNowViewMode = hwmode.exam
            End If

            Dim CPR As ClsPostRecordSet

            ' The store server is picked from Tot2ServerIP: one specific value selects tot3, and
            ' every other value selects tot2.
            If Tot2ServerIP = "203.0.113.10" Then

                CPR = New ClsPostRecordSet(ClsPostRecordSet.enum_Serveriplist.tot3, "store")
            Else
                CPR = New ClsPostRecordSet(ClsPostRecordSet.enum_Serveriplist.tot2, "store")

            End If
            Dim str As String = String.Format("select * from vc_paper Where  idx =  {0}", Val(mod_idx))
            If CPR.OpenSql(str) Then
                If CPR.dtable.Rows.Count > 0 Then
                    Gethw_fromvcpaper = CPR.dtable.Rows(0)("data")
                    ' Only an "s:" followed by a number and a colon starts a new token; any other
                    ' "s:" piece is rejoined with "s;" so its text stays in one value.
                    Dim arra() As String = Split(Gethw_fromvcpaper, "s:")
                    Dim str1 As String = arra(0)
                    For icn As Integer = 1 To UBound(arra)
                        If IsNumeric(arra(icn).Split(":")(0)) Then

                            str1 = str1 & "s:" & arra(icn)
                        Else
                            str1 = str1 & "s;" & arra(icn)

                        End If
                    Next
                    ' After re-splitting, odd pieces give a key (the text between its first
                    ' quotes) and the even piece after it gives that key's value, shortened by
                    ' TotJsonLengthTrim. Only the first occurrence of a key is kept.
                    arra = Split(str1, "s:")
                    Dim dic As New Dictionary(Of String, String)
                    Dim key As String = ""
                    For ic As Integer = 1 To UBound(arra)
                        If ic Mod 2 = 1 Then
                            key = CW.GulFindOut(arra(ic), """", """")
                        Else
                            If Not (dic.ContainsKey(key)) Then
                                dic.Add(key, TotJsonLengthTrim(arra(ic)))
                            End If
                        End If
                    Next
                    ' A paper without a "qs" key throws here, and the Catch reports it in a
                    ' message box.
                    Gethw_fromvcpaper = dic("qs")
                    VctoQdbFromjson(Gethw_fromvcpaper)
                    If ischecked Then
                        For Each dr As DataRow In QdbAll.Rows
                            dr("Checked") = True
                        Next
                    End If
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "오류안내")
        End Try
    End Function
    Private Function Gethw(mod_id As String, mod_idx As String, Optional preSaveHw As String = "", Optional bcstep3on As Boolean = False) As String
        Try
            If IO.File.Exists($"{My.Application.Info.DirectoryPath}\temp\up.sq") Then

                Dim cq As New Clswcp("<ENCRYPTION_KEY>")
                Dim unsent As New List(Of String)
                ' Blank lines are skipped. Each line is decrypted and run; lines whose statement
                ' fails are kept to be written back for the next call.
                For Each ciphertext As String In IO.File.ReadAllLines($"{My.Application.Info.DirectoryPath}\temp\up.sq")
                    If ciphertext = "" Then Continue For

                    Dim cp As ClsPostRecordSet

                    If Tot2ServerIP = "203.0.113.20" Then
                        cp = New ClsPostRecordSet(ClsPostRecordSet.enum_Serveriplist.tot2, "store")
                    Else
                        cp = New ClsPostRecordSet(ClsPostRecordSet.enum_Serveriplist.tot3, "store")
                    End If
                    If cp.OpenSql(cq.Decrypt(ciphertext)) = False Then unsent.Add(ciphertext)
                    cp.close()
                Next
                ' With everything sent the queue file is deleted; otherwise only the failed lines
                ' are rewritten.
                If unsent.Count = 0 Then
                    IO.File.Delete($"{My.Application.Info.DirectoryPath}\temp\up.sq")
                Else
                    IO.File.WriteAllLines($"{My.Application.Info.DirectoryPath}\temp\up.sq", unsent)
                End If
            End If
        Catch ex As Exception
            ' Any exception during the replay deletes the whole queue file, so its remaining
            ' statements are not retried.
            IO.File.Delete($"{My.Application.Info.DirectoryPath}\temp\up.sq")
        End Try

        Try
            Gethw = ""
            Dim dt As New DataTable
            Dim tsendtext As String = String.Format("exestr=hwdataget&mod_id={0}&mod_idx={1}&ip2={2}", mod_id, mod_idx, Tot2ServerIP)
            Dim receivetext As String = postdata("login.aspx", tsendtext)
            Dim sr As New IO.StringReader(receivetext)
            dt.ReadXml(sr)
            ' Only the first returned row's "text" is used.
            If dt.Rows.Count > 0 Then
                Gethw = dt.Rows(0)("text")
            End If

            If Gethw <> "" Then
                Select Case mod_id
                    Case "vc"
                        TotNowViewMode = hwmode.vc
                        VctoQdb(Gethw)
                    Case "bc"
                        TotNowViewMode = hwmode.bc
                        bctoQdb(Gethw, TotHwDtr, bcstep3on)
                End Select

            End If
            If Gethw <> "" Then
                ' Academy audio tracks for this homework, already downloaded by totmediadn;
                ' Nothing when none exist or the request failed.
                Dim dt2 As DataTable = totmediadn(mod_id, mod_idx, dt.Rows(0)("academy_idx"))
                If Not dt2 Is Nothing Then
                    ' Extra tracks beyond the number of sentence rows in QdbAll_original are
                    ' removed from the end.
                    If QdbAll_original.Rows.Count < dt2.Rows.Count Then
                        For i As Integer = dt2.Rows.Count - 1 To QdbAll_original.Rows.Count Step -1
                            dt2.Rows.RemoveAt(i)
                        Next
                    End If
                    If dt2.Rows.Count > 0 Then
                        Dim imx As Integer
                        For i As Integer = 0 To QdbAll.Rows.Count - 1
                            ' Tracks are handed out in turn and wrap around. Example: 2 sentences
                            ' and 2 tracks give QdbAll rows 0 to 5 the tracks 0,1,0,1,0,1, so each
                            ' sentence keeps its audio on every level.
                            If dt2.Rows.Count <= imx Then
                                imx = 0
                            End If
                            QdbAll.Rows(i)("snd") = "\T" & dt.Rows(0)("academy_idx") & "\" & CW.OnlyUrlFileName(dt2.Rows(imx)("location"), True) & ".mp3"
                            If i < QdbAll_original.Rows.Count Then
                                QdbAll_original.Rows(i)("snd") = QdbAll.Rows(i)("snd")
                            End If
                            imx = imx + 1
                        Next
                    End If
                End If

                ' Rows still without sound and of Qtype 4 or 5 get \tts\<mod_idx>-<row index>.mp3.
                ' The file is downloaded from the media server; when that fails, it is queued for
                ' Clsnvv synthesis, which ttsDown_Que runs after the loop. File names depend on
                ' row order in QdbAll.
                Dim voceurl As String = "http://" & MediaServerIP & "/ttsdata/" & PreSchoolId_Var & "/"
                Dim savefolder As String = $"{My.Application.Info.DirectoryPath}\data\"
                Dim ns As New Clsnvv
                If IO.Directory.Exists(savefolder & "\tts\") = False Then
                    FC.MakeDIR($"{savefolder}\tts\")
                End If

                Dim WC As New System.Net.WebClient
                For ix As Integer = 0 To QdbAll.Rows.Count - 1
                    If DbNT(QdbAll.Rows(ix)("snd"), "") = "" And (Val(QdbAll.Rows(ix)("Qtype")) = 4 Or Val(QdbAll.Rows(ix)("Qtype")) = 5) Then
                        QdbAll.Rows(ix)("snd") = "\tts\" & mod_idx & "-" & ix & ".mp3"
                        If ix < QdbAll_original.Rows.Count Then
                            QdbAll_original.Rows(ix)("snd") = QdbAll.Rows(ix)("snd")
                        End If
                        ' The download is tried only when the file is not already there and its
                        ' path stays inside data\tts.
                        If PathStaysUnder(IO.Path.Combine(savefolder, "tts"), $"{savefolder}" & QdbAll.Rows(ix)("snd")) AndAlso Not IO.File.Exists($"{savefolder}" & QdbAll.Rows(ix)("snd")) Then
                            Try
                                WC.DownloadFile(voceurl & mod_idx & "-" & ix & ".mp3", $"{savefolder}" & QdbAll.Rows(ix)("snd"))
                            Catch ex As Exception
                                If Not IO.File.Exists($"{savefolder}" & QdbAll.Rows(ix)("snd")) Then
                                    ns.addQue(QdbAll.Rows(ix)("Que"), Clsnvv.Enum_Speacker.clara, $"{savefolder}" & QdbAll.Rows(ix)("snd"), Clsnvv.Enum_ttsSpeed.n)
                                End If

                            End Try
                        End If
                    End If
                Next
                ns.ttsDown_Que()
            End If
        Catch ex As Exception

        End Try


    End Function
    ''' <summary>
    ''' Asks the content server for the audio track list of one homework, downloads every track into
    ''' data\T&lt;academyidx&gt;, and returns the "track" table. It returns Nothing when the reply
    ''' has no such table or cannot be parsed (after a message box).
    ''' </summary>
    Private Function totmediadn(mod_id As String, mod_idx As String, academyidx As Integer) As DataTable
        Dim searchstring As String = ""
        searchstring = $"mod_id={mod_id}&mod_idx={mod_idx}&acidx={academyidx}"
        Dim receivetext As String = postdataurl("http://" & Tot1ServerIP & "/app/mod/bc/filelist.xml.php", searchstring)
        Try
            Dim ds As New DataSet
            Dim strd As New IO.StringReader(receivetext)
            ds.ReadXml(strd)
            If ds.Tables.Count > 0 And ds.Tables.Contains("track") Then
                For Each dr As DataRow In ds.Tables("track").Rows
                    ' The saved file name is the last "/" segment of the track location.
                    FileDn(dr("location"), Split(dr("location"), "/")(UBound(Split(dr("location"), "/"))), "T" & academyidx)
                Next
                Return ds.Tables("track")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "오류안내")
        End Try
    End Function
    ''' <summary>
    ''' Downloads a file into data\&lt;BookPath&gt; unless it already exists, then has ffmpeg write
    ''' an .mp3 version beside it. An empty name or one resolving outside the folder is skipped;
    ''' download and conversion errors are swallowed.
    ''' </summary>
    Private Sub FileDn(Urlstr As String, SaveFileName As String, BookPath As String)
        FC.MakeDIR($"{My.Application.Info.DirectoryPath}\data\{BookPath}\")
        Dim webclient = New System.Net.WebClient()
        If SaveFileName <> "" AndAlso PathStaysUnder($"{My.Application.Info.DirectoryPath}\data\{BookPath}", $"{My.Application.Info.DirectoryPath}\data\{BookPath}\{SaveFileName}") Then
            If Not FC.FileReal($"{My.Application.Info.DirectoryPath}\data\{BookPath}\{SaveFileName}") Then
                Try
                    webclient.DownloadFile(Urlstr, $"{My.Application.Info.DirectoryPath}\data\{BookPath}\{SaveFileName}")
                    ' The output name comes from CW.ExetetionRename with "mp3", and MP3_encode
                    ' converts to it with its default settings.
                    MP3_encode($"{My.Application.Info.DirectoryPath}\data\{BookPath}\{SaveFileName}", CW.ExetetionRename($"{My.Application.Info.DirectoryPath}\data\{BookPath}\{SaveFileName}", "mp3"))
                Catch ex As Exception

                End Try

            End If
        End If
    End Sub


    ''' <summary>
    ''' The title rows of the sentence and word lists reuse the homework columns: start shows the
    ''' last study date and end the total study time, while repeat and method are blanked. The
    ''' homework list is then loaded.
    ''' </summary>
    Private Sub Winhomework_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        bctitle.tbstart.Text = "최종학습일"
        bctitle.tbend.Text = "누적학습시간"
        bctitle.tbrepeat.Text = ""
        bctitle.tbmethod.Text = ""
        vctitle.tbstart.Text = "최종학습일"
        vctitle.tbend.Text = "누적학습시간"
        vctitle.tbrepeat.Text = ""
        vctitle.tbmethod.Text = ""
        Readhomework()
    End Sub

    ''' <summary>
    ''' Builds an ffmpeg command line and runs ffmpeg.exe from the app folder, waiting for it to
    ''' exit. It returns "" whenever the process starts and ends, whatever ffmpeg's result, and "KO"
    ''' after showing a message if anything throws.
    ''' </summary>
    Public Function MP3_encode(SFile As String, OFile As String, Optional stime As Double = 0, Optional mlength As Double = 0, Optional width As Double = 400, Optional height As Double = 300, Optional bitrate As Double = 64, Optional samplingrate As String = "22050", Optional input2 As String = "") As String
        Try

            Dim RetMsg As String = ""
            Dim Msize As String = width & "*" & height
            Dim Sshortern As String = ""
            ' A cut is added only when a positive length is given. Example: stime 5, mlength 10
            ' adds "-ss 5 -t 10"; the default length 0 converts the whole input.
            If stime >= 0 And mlength > 0 Then
                Sshortern = String.Format("-ss {0} -t {1}", CStr(stime), CStr(mlength))
            End If
            If input2 <> "" Then
                input2 = $"-i ""{input2}"""
            End If
            Dim str2 As String = ""
            ' Without a source file the app's mute.mp3 is used as input.
            If SFile <> "" Then
                str2 = " -i """ & SFile & """ "
            Else
                str2 = " -i """ & My.Application.Info.DirectoryPath & "\mute.mp3"" "
            End If
            ' With defaults this gives: -i "<in>" -acodec libmp3lame -ar 22050 -ab 64 -f mp3 -s
            ' 400*300 "<out>".
            Dim execute As String = str2 & input2 & " -acodec libmp3lame -ar " & samplingrate & " -ab " & bitrate & " -f mp3 " & Sshortern & " -s " & Msize & " """ & OFile & """"
            Dim ffmpegprocess As New Process
            With ffmpegprocess
                .StartInfo.FileName = My.Application.Info.DirectoryPath & "\ffmpeg.exe"
                .StartInfo.UseShellExecute = False
                .StartInfo.RedirectStandardOutput = True
                .StartInfo.CreateNoWindow = True
                .StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                .StartInfo.Arguments = execute
                .EnableRaisingEvents = True

                .Start()
                .WaitForExit()
                .Close()
                .Dispose()

            End With
            Return RetMsg
        Catch ex As Exception
            MsgBox(ex.Message & "변환에러")
            Return "KO"
        End Try

    End Function
    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Close()
        mwin.Close()
    End Sub

    ''' <summary>
    ''' Starts the selected homework: sets the shared homework globals, loads its questions into
    ''' QdbAll (the paper for exam and quiz, Gethw otherwise), builds the study plan row, restores
    ''' the resume position for partly done study, and hands over to the main window.
    ''' </summary>
    Private Sub lbhomework_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lbhomework.SelectionChanged
        If Not dthomelist Is Nothing Then
            If dthomelist.Rows.Count > 0 Then
                If dt_mylist.Columns.Count = 0 Then
                    Tset.init_mylist()


                End If
                mwin.tbdeadline.Text = ""
                ' Clearing the list in Readhomework raises this event with index -1, and this
                ' check makes that a no-op.
                If lbhomework.SelectedIndex < dthomelist.Rows.Count And lbhomework.SelectedIndex >= 0 And dthomelist.Rows.Count > 0 Then
                    mwin.pg.Value = 0
                    mwin.qsl.Value = 0
                    mwin.lbbcmain.Items.Clear()

                    Dim drv As DataRow = CType(lbhomework.SelectedItem, Uchwlistitem).DataContext
                    TotHwDtr = drv
                    TotMode = hwmode.hw
                    step3mode = False
                    If DbNT(drv("type"), "") = "exam" Then
                        Tset.TotExamOn = True
                    Else
                        Tset.TotExamOn = False
                    End If
                    ' Only study, step3, exam and quiz types are supported; others get a notice
                    ' and stop here, although TotHwDtr and the mode globals set above stay
                    ' changed.
                    If DbNT(drv("type"), "") <> "study" And DbNT(drv("type"), "") <> "step3" And DbNT(drv("type"), "") <> "exam" And DbNT(drv("type"), "") <> "quiz" Then
                        MsgBox(" 죄송합니다. 아직 지원되지 않는 숙제 입니다. 추후 지원 예정입니다. 지원되기 전까지는 이전 방식대로 숙제해주세요.", MsgBoxStyle.Information, "숙제 미지원")
                        Return
                    End If
                    If DbNT(drv("type"), "") = "step3" Then
                        step3mode = True
                    End If
                    ' The repeat count stays in a shared global; the sentence and word list
                    ' handlers show their notice from whatever value it last held.
                    TooManyRepeatCnt = DbVal(drv("repeated"))
                    If TooManyRepeatCnt >= 10 Then

                        MsgBox("10회 이상 반복한 숙제의 경우 정상 포인트의 10%만 적립 됩니다.", MsgBoxStyle.Information, "포인트 적립안내")
                    End If
                    TotExam_Complete = False
                    pgper = 0
                    pgper = DbVal(drv("complete"))
                    If DbNT(drv("type"), "") = "quiz" Or DbNT(drv("type"), "") = "exam" Then
                        mwin.tbdeadline.Text = "제한시간: " & DbNT(drv("deadline"), "") & "분"
                        deadlinemin = DbVal(drv("deadline"))
                        ' A test with a score above zero is already finished. The paper is loaded
                        ' pre-checked, and, when a saved file named by the homework idx followed
                        ' by var_RealUsername exists in temp, its JSON DataTable replaces QdbAll.
                        If pgper > 0 Then
                            TotExam_Complete = True
                            MessageBox.Show("이미 평가 종료된 시험입니다.", "평가확인")
                            Gethw_fromvcpaper(DbNT(drv("type"), ""), drv("mod_idx"), True)
                            If IO.File.Exists($"{My.Application.Info.DirectoryPath}\temp\{DbNT(TotHwDtr("idx"), "")}{var_RealUsername}") Then
                                QdbAll = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(IO.File.ReadAllText($"{My.Application.Info.DirectoryPath}\temp\{DbNT(TotHwDtr("idx"), "")}{var_RealUsername}"))
                                QdbAll_Dv = New DataView(QdbAll)
                            End If

                        Else

                            Gethw_fromvcpaper(DbNT(drv("type"), ""), drv("mod_idx"), False)

                        End If

                    Else
                        If pgper = 100 Then
                            MessageBox.Show("이미 학습완료한 학습니다. 재학습시엔 전체 학습을 완료해야만  학습 횟수가 올라갑니다.  중간에 종료시 학습횟수가 올라가지 않습니다.", "재학습확인")
                        End If
                        ' step3mode makes bctoQdb build level-3 rows only.
                        Gethw(drv("mod_id"), drv("mod_idx"), DbNT(drv("data1"), ""), step3mode)

                    End If
                    Dim dfSp As DataRow = dt_mylist.NewRow
                    dfSp("TitleName") = "학습하기"
                    dfSp("TextBook") = DbNT(drv("topic"), "")
                    nowTextBook = DbNT(drv("topic"), "")
                    nowNameindex = DbNT(drv("topic"), "")
                    dfSp("Start") = 0
                    ' Last is the question count, so QdbAll must already be filled by the loaders
                    ' above.
                    dfSp("Last") = QdbAll.Rows.Count
                    dfSp("BookCode") = 0
                    dfSp("Tcnt") = "0"
                    dfSp("per") = "0%"
                    dfSp("jumsu") = "0"
                    dfSp("Ttime") = "0"
                    nowSplanDtr = dfSp
                    StateNow = enumnowmode.문제풀이
                    StartTime = Now
                    RemainTotalSec = 600
                    OCnt = 0
                    Tper = 0
                    TotalQCnt = 0
                    TothwMode = True
                    If DbNT(drv("type"), "") <> "quiz" And DbNT(drv("type"), "") <> "exam" Then
                        If pgper > 0 And pgper < 100 Then
                            ' Resumes partway through study homework by rounding the done share of
                            ' the rows to the nearest even-on-ties integer. Example: 30 rows at
                            ' 45% gives 13.5, which becomes 14; 10 rows at 25% gives 2.5, which
                            ' becomes 2.
                            mwin.nowidx = Math.Round(Val(QdbAll.Rows.Count) * Val(pgper) / 100, MidpointRounding.ToEven)

                        End If

                    End If

                    NextReject = False
                    ' ShowQ runs before this window closes and the main window is shown again.
                    mwin.ShowQ()
                    Close()
                    mwin.InitializeComponent()
                    mwin.Show()

                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns the class condition, querying it once and caching it in classidxwhere. Each student
    ''' row for this academy and user adds an OR term. Example: classes 3 and 7 give "class_idx = 3
    ''' OR class_idx = 7". No rows leaves it empty, so the next call queries again.
    ''' </summary>
    Private Function GetClassidx() As String
        If classidxwhere <> "" Then
            GetClassidx = classidxwhere
        Else
            Dim CPR As ClsPostRecordSet
            If Tot2ServerIP = "203.0.113.10" Then
                CPR = New ClsPostRecordSet(ClsPostRecordSet.enum_Serveriplist.tot3, "zalvoria")
            Else
                CPR = New ClsPostRecordSet(ClsPostRecordSet.enum_Serveriplist.tot2, "zalvoria")
            End If
            Dim str As String = String.Format("select class_idx from student Where  academy_idx = {0} AND user_idx = {1}", Val(Tset.academyidx_Tot), Val(user_idx))
            If CPR.OpenSql(str) Then
                If CPR.dtable.Rows.Count > 0 Then
                    For i As Integer = 0 To CPR.dtable.Rows.Count - 1
                        If i = 0 Then
                            classidxwhere = "class_idx = " & Val(DbNT(CPR.dtable.Rows(i)("class_idx"), ""))

                        Else
                            classidxwhere = classidxwhere & " OR class_idx = " & Val(DbNT(CPR.dtable.Rows(i)("class_idx"), ""))
                        End If

                    Next
                End If
            End If
            GetClassidx = classidxwhere
        End If
    End Function

    ''' <summary>
    ''' Reads every published path for the student's classes from &lt;tag&gt;_publish and adds each
    ''' non-empty "/" segment to bc_path or vc_path. Example: "/12/40/" adds keys 12 and 40, so a
    ''' published node and its ancestors are all requested later.
    ''' </summary>
    Private Sub Get_published(Optional tag As String = "bc")
        If classidxwhere = "" Then
            GetClassidx()

        End If
        Dim CPR As ClsPostRecordSet
        If Tot2ServerIP = "203.0.113.10" Then
            CPR = New ClsPostRecordSet(ClsPostRecordSet.enum_Serveriplist.tot3, "store")
        Else
            CPR = New ClsPostRecordSet(ClsPostRecordSet.enum_Serveriplist.tot2, "store")
        End If
        Dim sqlstr As String = String.Format("select path from {1}_publish Where  {0}", classidxwhere, tag)
        If CPR.OpenSql(sqlstr) Then
            If CPR.dtable.Rows.Count > 0 Then
                If tag = "bc" Then
                    For ic1 As Integer = 0 To CPR.dtable.Rows.Count - 1
                        Dim arrstr() As String = Split(DbNT(CPR.dtable.Rows(ic1)("path"), ""), "/")
                        For Each strc As String In arrstr
                            If strc <> "" Then
                                If Not bc_path.ContainsKey(strc) Then
                                    bc_path.Add(strc, "")

                                End If
                            End If
                        Next

                    Next
                Else
                    For ic1 As Integer = 0 To CPR.dtable.Rows.Count - 1
                        Dim arrstr() As String = Split(DbNT(CPR.dtable.Rows(ic1)("path"), ""), "/")
                        For Each strc As String In arrstr
                            If strc <> "" Then
                                If Not vc_path.ContainsKey(strc) Then
                                    vc_path.Add(strc, "")

                                End If
                            End If
                        Next

                    Next
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Loads the tree rows for published nodes in one query and returns early when already loaded.
    ''' The last "/" segment of each published path is joined to the tree idx. No rows stores an
    ''' empty table, so the load is not repeated.
    ''' </summary>
    Private Sub Get_TreeDT_redesign(Optional tag As String = "bc")
        If tag = "bc" Then
            If bc_publish Is Nothing = False Then
                Return

            End If
        ElseIf tag = "vc" Then
            If vc_publish Is Nothing = False Then
                Return

            End If

        End If
        If classidxwhere = "" Then
            GetClassidx()

        End If
        Dim CPR As ClsPostRecordSet
        If Tot2ServerIP = "203.0.113.10" Then
            CPR = New ClsPostRecordSet(ClsPostRecordSet.enum_Serveriplist.tot3, "store")
        Else
            CPR = New ClsPostRecordSet(ClsPostRecordSet.enum_Serveriplist.tot2, "store")
        End If
        Dim substr As String = String.Format("select SUBSTRING_INDEX(path, '/', -1) AS pubpath from store.{1}_publish Where  {0}", classidxwhere, tag)
        Dim sqlstr As String = String.Format("SELECT contents.{1}_tree.idx,contents.{1}_tree.path, contents.{1}_tree.text  FROM ({0}) AS mypub JOIN contents.{1}_tree ON mypub.pubpath = contents.{1}_tree.idx;", substr, tag)
        If CPR.OpenSql(sqlstr) Then
            If CPR.dtable.Rows.Count > 0 Then
                If tag = "bc" Then
                    bc_publish = CPR.dtable
                Else
                    vc_publish = CPR.dtable
                End If
            Else
                If tag = "bc" Then

                    bc_publish = New DataTable
                Else
                    vc_publish = New DataTable
                End If

            End If
        End If
    End Sub
    ''' <summary>
    ''' Fetches idx, path and text for every idx collected by Get_published, ordered by path, into
    ''' bc_publish or vc_publish. An empty idx set, a failed query or no rows leaves the table as it
    ''' was.
    ''' </summary>
    Private Sub GetTreename(Optional tag As String = "bc")
        If tag = "bc" Then
            If bc_path.Count = 0 Then

                Return
            End If
        ElseIf tag = "vc" Then
            If vc_path.Count = 0 Then

                Return
            End If

        End If
        Dim searchstring As String = ""

        Dim dic As Dictionary(Of String, String)
        If tag = "bc" Then
            dic = bc_path
        Else
            dic = vc_path
        End If
        ' Each key is forced to a number with Val and joined with OR. Example: keys 12 and 40 give
        ' "idx = 12 OR idx = 40".
        For Each strkey In dic.Keys
            If searchstring = "" Then
                searchstring = "idx = " & Val(strkey)
            Else
                searchstring = searchstring & " OR idx = " & Val(strkey)
            End If

        Next
        Dim CPR As ClsPostRecordSet
        If Tot2ServerIP = "203.0.113.10" Then
            CPR = New ClsPostRecordSet(ClsPostRecordSet.enum_Serveriplist.tot3, "contents")
        Else
            CPR = New ClsPostRecordSet(ClsPostRecordSet.enum_Serveriplist.tot2, "contents")
        End If
        Dim str As String = String.Format("select idx, path,text  from {1}_tree Where  {0} ORDER BY path", searchstring, tag)
        If CPR.OpenSql(str) Then
            If CPR.dtable.Rows.Count > 0 Then
                If tag = "bc" Then

                    bc_publish = CPR.dtable
                Else
                    vc_publish = CPR.dtable
                End If

            End If
        End If
    End Sub
    ''' <summary>
    ''' Depth-first search of tree items for a Name, walking each level from last to first and
    ''' descending into children. Returns the first match found that way, or Nothing.
    ''' </summary>
    Private Function Finditems(ByVal source As ItemCollection, ByVal Findkey As String)

        Dim result As Object = Nothing
        Dim tvi As TreeViewItem

        For i As Int16 = source.Count - 1 To 0 Step -1
            tvi = CType(source(i), TreeViewItem)
            If tvi.Name = Findkey Then
                result = tvi
                If Not result Is Nothing Then
                    Exit For

                End If
            End If

            If tvi.Items.Count > 0 Then
                result = Finditems(tvi.Items, Findkey)
                If Not result Is Nothing Then
                    Exit For

                End If
            End If
        Next

        If result Is Nothing = False Then
            Return result
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Remembers the chosen sentence tree node's idx for refreshlist and lists its contents.
    ''' </summary>
    Private Sub tv_bc_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles tv_bc.SelectedItemChanged
        If e.NewValue.GetType() Is GetType(TreeViewItem) Then
            Dim dr As DataRow = CType(CType(e.NewValue, TreeViewItem).DataContext, DataRow)
            nowbctree_idx = DbNT(dr("idx"), "")
            readbc(nowbctree_idx)
        End If
    End Sub
    ''' <summary>
    ''' Makes a node with its row as DataContext. When any row in the same table has this node's
    ''' path followed by its idx and "/", a "Loading..." string is added so the node can expand.
    ''' Example: path "/" and idx 12 look for children with path "/12/".
    ''' </summary>
    Private Function CreateTreeItem(ByVal dtr As DataRow) As TreeViewItem
        Dim tvi As New TreeViewItem()
        tvi.DataContext = dtr
        tvi.Header = dtr("text")
        tvi.Name = "bc" & dtr("idx")

        Dim childpath As String = dtr("path") + DbNT(dtr("idx"), "") + "/"
        If (From dr As DataRow In dtr.Table Where dr("path") = childpath).Count > 0 Then
            tvi.Items.Add("Loading...")
        End If
        Return tvi
    End Function

    ''' <summary>
    ''' Any tab after the first needs the class condition. The first visit to the sentence or word
    ''' tab loads its published tree and adds the root rows (path "/") sorted by text; the
    ''' getbc/getvc flags stop repeat loads. The calendar tab refreshes the by-day list.
    ''' </summary>
    Private Sub contenttab_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles contenttab.SelectionChanged
        If contenttab.SelectedIndex > 0 Then
            GetClassidx()

            Select Case contenttab.SelectedIndex
                Case 1
                    If getbc = False Then
                        Get_published("bc")
                        GetTreename("bc")
                        getbc = True
                        If bc_publish Is Nothing = False Then
                            If bc_publish.Rows.Count > 0 Then
                                Dim query = From dr As DataRow In bc_publish Where dr("path") = "/" Order By dr("text") Ascending
                                For Each dr In query
                                    tv_bc.Items.Add(CreateTreeItem(dr))
                                Next

                            End If
                        End If

                    End If
                Case 2
                    If getvc = False Then
                        Get_published("vc")
                        GetTreename("vc")
                        getvc = True
                        If vc_publish Is Nothing = False Then
                            If vc_publish.Rows.Count > 0 Then
                                Dim query = From dr As DataRow In vc_publish Where dr("path") = "/" Order By dr("text") Ascending
                                For Each dr In query
                                    tv_vc.Items.Add(CreateTreeItem(dr))
                                Next

                            End If
                        End If
                    End If

                Case 3

                    Readhomework_OnlyDay()


            End Select

        End If
    End Sub

    ''' <summary>
    ''' Starts study of a sentence content row picked from the tree listing. Gethw receives the
    ''' content's idx, and TotHwDtr becomes the content row, so level counts go into its data1 only
    ''' when that row has such a column. The resume position comes from the best "complete" recorded
    ''' for the content.
    ''' </summary>
    Private Sub lbbc_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lbbc.SelectionChanged
        If Not dthomelist Is Nothing Then
            If Not lbbc.Items.Count = 0 Then
                If dt_mylist.Columns.Count = 0 Then
                    Tset.init_mylist()


                End If
                Dim uchw As Uchwlistitem = lbbc.SelectedItem
                If Not uchw Is Nothing Then
                    mwin.pg.Value = 0
                    mwin.qsl.Value = 0
                    mwin.lbbcmain.Items.Clear()
                    Dim dtr As DataRow = uchw.DataContext
                    TotHwDtr = dtr
                    TotMode = hwmode.bc
                    TotExam_Complete = False
                    step3mode = False
                    If TooManyRepeatCnt >= 10 Then

                        MsgBox("10회 이상 반복한 숙제의 경우 정상 포인트의 10%만 적립 됩니다.", MsgBoxStyle.Information, "포인트 적립안내")
                    End If
                    Gethw("bc", dtr("idx"))
                    Dim dfSp As DataRow = dt_mylist.NewRow
                    dfSp("TitleName") = "학습하기"
                    dfSp("TextBook") = DbNT(dtr("topic"), "")
                    nowTextBook = DbNT(dtr("topic"), "")
                    nowNameindex = DbNT(dtr("topic"), "")
                    dfSp("Start") = 0
                    dfSp("Last") = QdbAll.Rows.Count
                    dfSp("BookCode") = 0
                    dfSp("Tcnt") = "0"
                    dfSp("per") = "0%"
                    dfSp("jumsu") = "0"
                    dfSp("Ttime") = "0"
                    nowSplanDtr = dfSp
                    StateNow = enumnowmode.문제풀이
                    StartTime = Now
                    RemainTotalSec = 600
                    OCnt = 0
                    pgper = 0
                    Tper = 0
                    TotalQCnt = 0
                    TothwMode = True

                    pgper = DbVal(dtr("complete"))
                    If pgper > 0 And pgper < 100 Then
                        mwin.nowidx = Math.Round(Val(QdbAll.Rows.Count) * Val(pgper) / 100, MidpointRounding.ToEven)
                    End If
                    If pgper = 100 Then
                        MessageBox.Show("이미 학습완료한 학습니다. 재학습시엔 전체 학습을 완료해야만  학습 횟수가 올라갑니다.  중간에 종료시 학습횟수가 올라가지 않습니다.", "재학습확인")
                    End If

                    NextReject = False
                    mwin.ShowQ()
                    Close()
                    mwin.InitializeComponent()
                    mwin.Show()

                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Lists the sentence contents under one tree node, each joined to this user's study records
    ''' for it (latest day, highest completion, time spent). Items with completion exactly 100 get
    ''' the complete colour. An empty idx only clears the list.
    ''' </summary>
    Public Sub readbc(treeidx As String)
        mwin.tbdeadline.Text = ""
        lbbc.Items.Clear()
        If treeidx <> "" Then
            Dim CPR As ClsPostRecordSet
            If Tot2ServerIP = "203.0.113.10" Then
                CPR = New ClsPostRecordSet(ClsPostRecordSet.enum_Serveriplist.tot3, "contents")
            Else
                CPR = New ClsPostRecordSet(ClsPostRecordSet.enum_Serveriplist.tot2, "contents")
            End If
            Dim searchstr As String = String.Format("Select * FROM (Select * from contents.bc_contents Where tree_idx = {0}) As A Left outer JOIN (Select  max(idx) AS bidx,  MAX( day) as sday, mtime, MAX(complete) as complete, Data, dotime, contents_idx from store.bc_study Where user_idx = {1}  GROUP BY contents_idx) AS B On A.idx = B.contents_idx ", Val(treeidx), Val(user_idx))
            If CPR.OpenSql(searchstr) Then
                For Each dr As DataRow In CPR.dtable.Rows
                    Dim uchw As New Uchwlistitem
                    uchw.tbtopic.Text = DbNT(dr("topic"), "")
                    uchw.tbper.Text = DbNT(dr("complete"), "") & "%"
                    uchw.tbmod.Text = "bc"
                    uchw.tbmethod.Text = "study"
                    uchw.DataContext = dr

                    uchw.tbrepeat.Text = ""
                    uchw.tbstart.Text = DbNT(dr("sday"), "")
                    uchw.tbend.Text = CW.sectime(DbNT(dr("dotime"), ""))
                    If DbVal(dr("complete")) = 100 Then
                        uchw.SetColorComplete()
                    Else
                        uchw.SetColorBc()
                    End If


                    If DbVal(dr("complete")) <= 100 Then
                        uchw.pgbar.Value = DbVal(dr("complete"))
                    ElseIf DbVal(dr("complete")) < 0 Then
                        uchw.pgbar.Value = 0
                    Else
                        uchw.pgbar.Value = 100
                    End If
                    lbbc.Items.Add(uchw)
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Remembers the chosen word tree node's idx for refreshlist and lists its contents.
    ''' </summary>
    Private Sub tv_vc_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles tv_vc.SelectedItemChanged
        Dim dr As DataRow = CType(CType(e.NewValue, TreeViewItem).DataContext, DataRow)
        now_vctree_idx = DbNT(dr("idx"), "")
        readvc(now_vctree_idx)
    End Sub

    ''' <summary>
    ''' Starts study of a word content row the same way as the sentence handler, but it leaves
    ''' step3mode and NextReject as they were.
    ''' </summary>
    Private Sub lbvc_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lbvc.SelectionChanged
        If Not dthomelist Is Nothing Then
            If Not lbvc.Items.Count = 0 Then
                If dt_mylist.Columns.Count = 0 Then
                    Tset.init_mylist()


                End If
                Dim uchw As Uchwlistitem = lbvc.SelectedItem
                If Not uchw Is Nothing Then
                    mwin.pg.Value = 0
                    mwin.qsl.Value = 0
                    mwin.lbbcmain.Items.Clear()
                    Dim dtr As DataRow = uchw.DataContext
                    TotHwDtr = dtr
                    TotMode = hwmode.vc
                    TotExam_Complete = False
                    If TooManyRepeatCnt >= 10 Then

                        MsgBox("10회 이상 반복한 숙제의 경우 정상 포인트의 10%만 적립 됩니다.", MsgBoxStyle.Information, "포인트 적립안내")
                    End If
                    Gethw("vc", dtr("idx"))
                    Dim dfSp As DataRow = dt_mylist.NewRow
                    dfSp("TitleName") = "학습하기"
                    dfSp("TextBook") = DbNT(dtr("topic"), "")
                    nowTextBook = DbNT(dtr("topic"), "")
                    nowNameindex = DbNT(dtr("topic"), "")
                    dfSp("Start") = 0
                    dfSp("Last") = QdbAll.Rows.Count
                    dfSp("BookCode") = 0
                    dfSp("Tcnt") = "0"
                    dfSp("per") = "0%"
                    dfSp("jumsu") = "0"
                    dfSp("Ttime") = "0"
                    nowSplanDtr = dfSp
                    StateNow = enumnowmode.문제풀이
                    StartTime = Now
                    RemainTotalSec = 600
                    OCnt = 0
                    pgper = 0
                    Tper = 0
                    TotalQCnt = 0
                    TothwMode = True
                    pgper = DbVal(dtr("complete"))
                    If pgper > 0 And pgper < 100 Then
                        mwin.nowidx = Math.Round(Val(QdbAll.Rows.Count) * Val(pgper) / 100, MidpointRounding.ToEven)
                    End If
                    If pgper = 100 Then
                        MessageBox.Show("이미 학습완료한 학습니다. 재학습시엔 전체 학습을 완료해야만  학습 횟수가 올라갑니다.  중간에 종료시 학습횟수가 올라가지 않습니다.", "재학습확인")
                    End If
                    mwin.ShowQ()
                    Close()
                    mwin.InitializeComponent()
                    mwin.Show()

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Cancelling the close and hiding keeps this window object, with its loaded lists and trees,
    ''' ready to be shown again.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs)
        e.Cancel = True
        Me.Hide()

    End Sub

    Private Sub ckback_Unchecked(sender As Object, e As RoutedEventArgs)

    End Sub

    ''' <summary>
    ''' Reloads the homework list including past homework while the checkbox is in use.
    ''' </summary>
    Private Sub ckback_Checked(sender As Object, e As RoutedEventArgs) Handles ckback.Checked
        If ckback.Visibility = Visibility.Visible Then
            Readhomework(True)
        End If

    End Sub

    ''' <summary>
    ''' Reloads the homework list with only current homework.
    ''' </summary>
    Private Sub ckback_Unchecked_1(sender As Object, e As RoutedEventArgs) Handles ckback.Unchecked
        If ckback.Visibility = Visibility.Visible Then
            Readhomework(False)
        End If

    End Sub

    Private Sub btthisonlyclose_Click(sender As Object, e As RoutedEventArgs) Handles btthisonlyclose.Click
        Me.Close()
    End Sub
    ''' <summary>
    ''' Same listing as readbc, for word contents and the word study records.
    ''' </summary>
    Public Sub readvc(treeidx As String)
        lbvc.Items.Clear()
        mwin.tbdeadline.Text = ""

        If treeidx <> "" Then
            Dim CPR As ClsPostRecordSet
            If Tot2ServerIP = "203.0.113.10" Then
                CPR = New ClsPostRecordSet(ClsPostRecordSet.enum_Serveriplist.tot3, "contents")
            Else
                CPR = New ClsPostRecordSet(ClsPostRecordSet.enum_Serveriplist.tot2, "contents")
            End If
            Dim searchstr As String = String.Format("Select * FROM (Select * from contents.vc_contents Where tree_idx = {0}) As A Left outer JOIN (Select  max(idx) AS bidx, MAX( day) as sday, mtime, MAX(complete) as complete, Data, dotime, contents_idx  from store.vc_study Where user_idx = {1}  GROUP BY contents_idx) AS B On A.idx = B.contents_idx ", Val(treeidx), Val(user_idx))
            If CPR.OpenSql(searchstr) Then
                For Each dr As DataRow In CPR.dtable.Rows
                    Dim uchw As New Uchwlistitem
                    uchw.tbtopic.Text = DbNT(dr("topic"), "")
                    uchw.tbper.Text = DbNT(dr("complete"), "") & "%"
                    uchw.tbmod.Text = "vc"
                    uchw.tbmethod.Text = "study"
                    uchw.DataContext = dr
                    uchw.tbrepeat.Text = ""
                    uchw.tbstart.Text = DbNT(dr("sday"), "")
                    uchw.tbend.Text = CW.sectime(DbNT(dr("dotime"), ""))
                    If DbVal(dr("complete")) = 100 Then
                        uchw.SetColorComplete()
                    Else
                        uchw.SetColorVc()
                    End If
                    If DbVal(dr("complete")) <= 100 Then
                        uchw.pgbar.Value = DbVal(dr("complete"))
                    ElseIf DbVal(dr("complete")) < 0 Then
                        uchw.pgbar.Value = 0
                    Else
                        uchw.pgbar.Value = 100
                    End If
                    lbvc.Items.Add(uchw)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' The double-clicked day, with its time dropped, becomes the day shown in the by-day list.
    ''' </summary>
    Private Sub DayBoxDoubleClicked_event(e As NewAppointmentEventArgs) Handles AptCalendar.DayBoxDoubleClicked
        calShowdate = e.StartDate.Value.ToShortDateString()
        Readhomework_OnlyDay()


    End Sub

    ''' <summary>
    ''' The appointment id is the day of the month (see SetCalitem), so the date is rebuilt from the
    ''' displayed month. Example: id 15 gives the 15th of that month.
    ''' </summary>
    Private Sub AppointmentDblClicked(Appointment_Id As Integer) Handles AptCalendar.AppointmentDblClicked
        calShowdate = New DateTime(AptCalendar.DisplayStartDate.Year, AptCalendar.DisplayStartDate.Month, Appointment_Id)

        Readhomework_OnlyDay()
    End Sub

    ''' <summary>
    ''' Appointments are re-filtered and then rebuilt from the tally for the newly displayed month.
    ''' </summary>
    Private Sub DisplayMonthChanged(e As MonthChangedEventArgs) Handles AptCalendar.DisplayMonthChanged
        SetAppointments()
        CalendarSet()
    End Sub
    ''' <summary>
    ''' Gives the calendar only the appointments whose start falls in the displayed month and year.
    ''' </summary>
    Private Sub SetAppointments()
        AptCalendar.MonthAppointments = _myAppointmentsList.FindAll(Function(apt) apt.StartTime.HasValue AndAlso apt.StartTime.Value.Month = AptCalendar.DisplayStartDate.Month AndAlso apt.StartTime.Value.Year = AptCalendar.DisplayStartDate.Year)
    End Sub
    ''' <summary>
    ''' Adds one day-long appointment with the day of the month as its id, then re-filters the
    ''' calendar after each addition.
    ''' </summary>
    Public Sub SetCalitem(sdate As Date, settext As String)
        ' Populate Appointments to display against dates
        Dim newAppointment As New Appointment
        newAppointment.AppointmentID = sdate.Day
        newAppointment.StartTime = sdate
        newAppointment.EndTime = sdate.AddDays(1)
        newAppointment.Subject = settext
        _myAppointmentsList.Add(newAppointment)
        SetAppointments()
    End Sub

    ''' <summary>
    ''' Rebuilds every appointment from diccalendar_data for the dates from the displayed start
    ''' through one month later, inclusive. Text reads completed/total(percent%). Example: 2 of 3
    ''' gives 66.7, shown as "2/3(67%)"; 1 of 8 gives 12.5, which Convert.ToInt32 rounds to 12. Each
    ''' stored day has a total of at least 1.
    ''' </summary>
    Public Sub CalendarSet()
        _myAppointmentsList.Clear()
        ' The round trip through a short date string drops the time, so lookups match the midnight
        ' keys in the tally.
        Dim selStartDate As Date = AptCalendar.DisplayStartDate.ToShortDateString
        Dim selEndDate As Date = selStartDate.AddMonths(1)
        Dim dayzz As TimeSpan = selEndDate.Subtract(selStartDate)

        For idaymake As Integer = 0 To dayzz.Days
            Dim iDate As Date = selStartDate.AddDays(idaymake)
            If diccalendar_data.ContainsKey(iDate) Then
                Dim sthw As sthw = diccalendar_data(iDate)
                Dim percent As Double = (Val(sthw.hwokCnt) / Val(sthw.hwAllCnt)) * 100
                SetCalitem(iDate, sthw.hwokCnt & "/" & sthw.hwAllCnt & "(" & Convert.ToInt32(percent) & "%" & ")")

            End If
        Next


    End Sub

    ''' <summary>
    ''' Same start-homework flow as lbhomework_SelectionChanged, for a row picked in the by-day
    ''' list.
    ''' </summary>
    Private Sub lbhomework_onlyday_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lbhomework_onlyday.SelectionChanged
        If Not dthomelist Is Nothing Then
            If dthomelist.Rows.Count > 0 Then
                If dt_mylist.Columns.Count = 0 Then
                    Tset.init_mylist()


                End If
                mwin.tbdeadline.Text = ""
                ' The index is checked against the full homework table although this list holds
                ' only the chosen day's rows; clearing the list gives -1 and stops here.
                If lbhomework_onlyday.SelectedIndex < dthomelist.Rows.Count And lbhomework_onlyday.SelectedIndex >= 0 And dthomelist.Rows.Count > 0 Then
                    mwin.pg.Value = 0
                    mwin.qsl.Value = 0
                    mwin.lbbcmain.Items.Clear()

                    Dim drv As DataRow = CType(lbhomework_onlyday.SelectedItem, Uchwlistitem).DataContext
                    TotHwDtr = drv
                    TotMode = hwmode.hw
                    step3mode = False
                    If DbNT(drv("type"), "") = "exam" Then
                        Tset.TotExamOn = True
                    Else
                        Tset.TotExamOn = False
                    End If
                    If DbNT(drv("type"), "") <> "study" And DbNT(drv("type"), "") <> "step3" And DbNT(drv("type"), "") <> "exam" And DbNT(drv("type"), "") <> "quiz" Then
                        MsgBox(" 죄송합니다. 아직 지원되지 않는 숙제 입니다. 추후 지원 예정입니다. 지원되기 전까지는 이전 방식대로 숙제해주세요.", MsgBoxStyle.Information, "숙제 미지원")
                        Return
                    End If
                    If DbNT(drv("type"), "") = "step3" Then
                        step3mode = True
                    End If
                    TooManyRepeatCnt = DbVal(drv("repeated"))
                    If TooManyRepeatCnt >= 10 Then

                        MsgBox("10회 이상 반복한 숙제의 경우 정상 포인트의 10%만 적립 됩니다.", MsgBoxStyle.Information, "포인트 적립안내")
                    End If
                    TotExam_Complete = False
                    pgper = 0
                    pgper = DbVal(drv("complete"))
                    If DbNT(drv("type"), "") = "quiz" Or DbNT(drv("type"), "") = "exam" Then
                        mwin.tbdeadline.Text = "제한시간: " & DbNT(drv("deadline"), "") & "분"
                        deadlinemin = DbVal(drv("deadline"))
                        If pgper > 0 Then
                            TotExam_Complete = True
                            MessageBox.Show("이미 평가 종료된 시험입니다.", "평가확인")
                            Gethw_fromvcpaper(DbNT(drv("type"), ""), drv("mod_idx"), True)
                            If IO.File.Exists($"{My.Application.Info.DirectoryPath}\temp\{DbNT(TotHwDtr("idx"), "")}{var_RealUsername}") Then
                                QdbAll = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(IO.File.ReadAllText($"{My.Application.Info.DirectoryPath}\temp\{DbNT(TotHwDtr("idx"), "")}{var_RealUsername}"))
                                QdbAll_Dv = New DataView(QdbAll)
                            End If

                        Else

                            Gethw_fromvcpaper(DbNT(drv("type"), ""), drv("mod_idx"), False)

                        End If

                    Else
                        If pgper = 100 Then
                            MessageBox.Show("이미 학습완료한 학습니다. 재학습시엔 전체 학습을 완료해야만  학습 횟수가 올라갑니다.  중간에 종료시 학습횟수가 올라가지 않습니다.", "재학습확인")
                        End If
                        Gethw(drv("mod_id"), drv("mod_idx"), DbNT(drv("data1"), ""), step3mode)

                    End If
                    Dim dfSp As DataRow = dt_mylist.NewRow
                    dfSp("TitleName") = "학습하기"
                    dfSp("TextBook") = DbNT(drv("topic"), "")
                    nowTextBook = DbNT(drv("topic"), "")
                    nowNameindex = DbNT(drv("topic"), "")
                    dfSp("Start") = 0
                    dfSp("Last") = QdbAll.Rows.Count
                    dfSp("BookCode") = 0
                    dfSp("Tcnt") = "0"
                    dfSp("per") = "0%"
                    dfSp("jumsu") = "0"
                    dfSp("Ttime") = "0"
                    nowSplanDtr = dfSp
                    StateNow = enumnowmode.문제풀이
                    StartTime = Now
                    RemainTotalSec = 600
                    OCnt = 0
                    Tper = 0
                    TotalQCnt = 0
                    TothwMode = True
                    If DbNT(drv("type"), "") <> "quiz" And DbNT(drv("type"), "") <> "exam" Then
                        If pgper > 0 And pgper < 100 Then
                            mwin.nowidx = Math.Round(Val(QdbAll.Rows.Count) * Val(pgper) / 100, MidpointRounding.ToEven)

                        End If

                    End If

                    NextReject = False
                    mwin.ShowQ()
                    Close()
                    mwin.InitializeComponent()
                    mwin.Show()

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills a node's children the first time it expands: when its only item is the "Loading..."
    ''' string, that item is replaced by child rows of bc_publish whose path is this node's path
    ''' plus its idx and "/", sorted by text.
    ''' </summary>
    Private Sub tv_bc_Expanded(sender As Object, e As RoutedEventArgs)
        If e.Source.GetType() Is GetType(TreeViewItem) Then
            Dim tvi As TreeViewItem = CType(e.Source, TreeViewItem)
            If tvi.Items.Count = 1 AndAlso tvi.Items(0).[GetType]() Is GetType(String) Then
                tvi.Items.Clear()
                Dim dr As DataRow = CType(tvi.DataContext, DataRow)
                Dim path As String = dr("path") + DbNT(dr("idx"), "") + "/"
                Dim query = From dr2 As DataRow In bc_publish Where dr2("path") = path Order By dr2("text") Ascending
                For Each dr3 In query
                    tvi.Items.Add(CreateTreeItem(dr3))
                Next
            End If

        End If


    End Sub

    ''' <summary>
    ''' Same first-expand fill for the word tree, using vc_publish.
    ''' </summary>
    Private Sub tv_vc_Expanded(sender As Object, e As RoutedEventArgs)
        If e.Source.GetType() Is GetType(TreeViewItem) Then
            Dim tvi As TreeViewItem = CType(e.Source, TreeViewItem)
            If tvi.Items.Count = 1 AndAlso tvi.Items(0).[GetType]() Is GetType(String) Then
                tvi.Items.Clear()
                Dim dr As DataRow = CType(tvi.DataContext, DataRow)
                Dim path As String = dr("path") + DbNT(dr("idx"), "") + "/"
                Dim query = From dr2 As DataRow In vc_publish Where dr2("path") = path Order By dr2("text") Ascending
                For Each dr3 In query
                    tvi.Items.Add(CreateTreeItem(dr3))
                Next
            End If

        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the by-day list from dthomelist without a server request, listing each homework
    ''' whose range covers calShowdate. It re-parses each row's data1 into jo and redraws the
    ''' calendar. The remaining count shown is the one left by the last Readhomework.
    ''' </summary>
    Public Sub Readhomework_OnlyDay()
        If TeacherMode = False Then

            lbhomework_onlyday.Items.Clear()
            If Not dthomelist Is Nothing Then


                ' The time is dropped so a homework beginning on the chosen day matches at
                ' midnight.
                Dim selStartDate As Date = calShowdate.ToShortDateString
                tbnowday.Text = selStartDate.ToShortDateString & " 숙제 목록"

                Try
                    Dim ct As New ClsMysql
                    For Each rw As DataRow In dthomelist.Rows
                        Dim uchw As New Uchwlistitem
                        uchw.DataContext = rw
                        uchw.tbtopic.Text = DbNT(rw("topic"), "")
                        If DbNT(rw("mod_id"), "") = "bc" Then
                            uchw.tbmod.Text = "문장"
                        ElseIf DbNT(rw("mod_id"), "") = "vc" Then
                            uchw.tbmod.Text = "단어"
                        Else
                            uchw.tbmod.Text = DbNT(rw("mod_id"), "")
                        End If
                        uchw.tbmethod.Text = DbNT(rw("type"), "")
                        If DbNT(rw("type"), "") = "exam" Or DbNT(rw("type"), "") = "quiz" Then

                            uchw.tbper.Text = DbNT(rw("complete"), "") & "점"
                            If DbVal(rw("complete")) > 0 Then
                                uchw.SetColorComplete()
                            Else
                                uchw.SetColorVc()
                            End If
                        Else
                            uchw.tbper.Text = DbNT(rw("complete"), "") & "%"

                            If DbVal(rw("complete")) >= 100 Or DbVal(rw("repeated")) > 0 Then
                                uchw.SetColorComplete()
                            Else

                                If DbNT(rw("mod_id"), "") = "vc" Then
                                    uchw.SetColorVc()
                                Else
                                    uchw.SetColorBc()
                                End If
                            End If
                        End If

                        uchw.tbrepeat.Text = DbVal(rw("repeated"))


                        Dim y As Date = ct.MyTintToDate(DbVal(rw("begin"))).Date
                        Dim n As Date = ct.MyTintToDate(DbVal(rw("end")))
                        uchw.tbstart.Text = y.ToString("yy-MM-dd") & "(" & GetDayOfWeek(y.DayOfWeek) & ") ~"
                        uchw.tbend.Text = n.ToString("MM-dd") & "(" & GetDayOfWeek(n.DayOfWeek) & ") 까지"
                        If DbVal(rw("complete")) <= 100 Then
                            uchw.pgbar.Value = DbVal(rw("complete"))
                        ElseIf DbVal(rw("complete")) < 0 Then
                            uchw.pgbar.Value = 0
                        Else
                            uchw.pgbar.Value = 100
                        End If
                        ' The lower bound is the begin date at midnight and the upper bound is the
                        ' end with its time. Example: begin day 3, end day 5 at 10:00 includes
                        ' days 3 through 5.
                        If selStartDate >= y And selStartDate <= n Then
                            lbhomework_onlyday.Items.Add(uchw)


                        End If
                        If DbNT(rw("data1"), "") <> "" Then

                            Try
                                Dim strjodata As String = hwStrip(DbNT(rw("data1"), ""))
                                If strjodata <> "" Then
                                    jo = JObject.Parse(strjodata)

                                End If
                            Catch ex As Exception

                            End Try

                        End If
                    Next
                    CalendarSet()
                Catch ex As Exception

                End Try
                hwtitle.tbtopic.Text = $"학습제목 (남은숙제개수: {Tset.remainhwCnt}) 70%이상 숙제완료"
                Mw.tbCnDnTmr_Copy1.Text = $"숙제선택({Tset.remainhwCnt})"
            End If

        End If
    End Sub

    ''' <summary>
    ''' Daily completed and total homework counts. Being a structure, a copy changed after lookup
    ''' must be stored back in the dictionary.
    ''' </summary>
    Public Structure sthw
        Public hwokCnt As Integer
        Public hwAllCnt As Integer
    End Structure

End Class
