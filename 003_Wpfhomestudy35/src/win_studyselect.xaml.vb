' Lists the user's study plans, charts recent accuracy for a textbook, and prepares the chosen
' plan's questions. On load, a posted request returns the plans as XML, and its rows fill
' dt_mylist with per-textbook statistics from a MySQL query cached in DtPer. Selecting a row
' charts that textbook and stores the row in nowSplanDtr and nowTextBook. The start button needs
' that selection to rebuild QdbAll and set the shared mode values before the window closes.
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.DataVisualization.Charting
Imports MySql.Data.MySqlClient
Imports Wpfhomestudy35.Tset

Public Class Win_StudySelect
    ''' <summary>
    ''' Filled by Get_per on first need and reused for every later row in this window.
    ''' </summary>
    Dim DtPer As DataTable
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        dt_mylist.Rows.Clear()
        ds_mylist.Tables.Clear()
        Dim mybuf As String
        mybuf = String.Format("exestr=getsplan&mem_id={0}", var_RealUsername)
        Dim re As String = postdata("tothw.aspx", mybuf)
        Dim ds As New DataSet
        Dim sr = New System.IO.StringReader(re)
        ' DTDs are ignored and no resolver is set, so parsing the reply fetches nothing external.
        ds.ReadXml(System.Xml.XmlReader.Create(sr, New System.Xml.XmlReaderSettings With {.DtdProcessing = System.Xml.DtdProcessing.Ignore, .XmlResolver = Nothing}))

        If ds.Tables.Count > 0 Then
            Dim dtSplan As DataTable = ds.Tables(0)
            Dim strBookname As String = ""
            If dtSplan.Rows.Count > 0 Then
                Dim dr, dr0 As DataRow
                For Each dr In dtSplan.Rows

                    ' Plans missing any of these four fields are skipped rather than shown with
                    ' blanks.
                    If dr.Item("StartNum") Is DBNull.Value Or dr.Item("ACumNum") Is DBNull.Value Or dr.Item("TextBook") Is DBNull.Value Or dr.Item("TotalQ") Is DBNull.Value Then
                        Continue For
                    End If

                    dr0 = dt_mylist.NewRow()
                    ' Example: StartNum 50 with ACumNum 10 gives Start 41. StartNum 5 with ACumNum
                    ' 10 gives -4, which is clamped to 1.
                    Dim StartValue As Integer = dr.Item("StartNum") - (dr.Item("ACumNum") - 1)
                    If StartValue <= 0 Then StartValue = 1
                    dr0.Item("TitleName") = "학습하기"
                    dr0.Item("TextBook") = DbNT(dr.Item("TextBook"), "")
                    dr0.Item("MMethod") = DbNT(dr.Item("MMethod"), "")
                    ' The first usable plan's textbook is the one charted when the window opens.
                    If strBookname = "" Then
                        strBookname = DbNT(dr.Item("TextBook"), "")
                    End If
                    dr0.Item("Start") = StartValue
                    dr0.Item("Last") = DbVal(dr.Item("StartNum"))
                    ' BookCode receives BookTimelen, which btStart_Click later passes to
                    ' Set_PrePare_Test.
                    dr0.Item("BookCode") = DbVal(dr.Item("BookTimelen"))

                    Dim drper = Get_per(var_RealUsername, DbNT(dr.Item("TextBook"), ""))
                    If drper IsNot Nothing Then
                        dr0.Item("per") = DbNT(drper.Item("정답률"), "")
                        dr0.Item("Tcnt") = DbNT(drper.Item("전체"), "")
                        dr0.Item("jumsu") = DbNT(drper.Item("점수"), "")
                        dr0.Item("Ttime") = CW.sectime(Val(DbNT(drper.Item("분"), "")) * 1000, True)
                    Else
                        dr0.Item("Tcnt") = "0"
                        dr0.Item("per") = "0%"
                        dr0.Item("jumsu") = "0"
                        dr0.Item("Ttime") = "0"
                    End If
                    dt_mylist.Rows.Add(dr0)
                Next

            End If

            dt_mylist.TableName = "TestTable"
            ds_mylist.Tables.Add(dt_mylist)
            lv.ItemsSource = dt_mylist.DefaultView
            ShowResultDetail(var_RealUsername, strBookname)
            lv.UpdateLayout()

        End If
    End Sub
    Private Function Get_per(userid As String, BookName As String) As DataRow
        Dim drs As DataRow()
        If DtPer Is Nothing Then
            Dim cm = New ClsMysql
            cm.Connection_103("qdb")
            ' The window runs from one month ago to tomorrow, so results from today are included.
            Dim StrQuery As String = String.Format(My.Resources.sqlAllOnlyStuRank, SqlText(userid), Now.AddMonths(-1).ToShortDateString, Now().AddDays(1).ToShortDateString)
            If cm.OpenRecordSetMy(StrQuery, "Table", "", "") Then
                DtPer = cm.myDTable
            End If
            cm.CloseRecordSet()
        End If
        ' A failed query leaves DtPer as Nothing, so the next call tries the query again.
        If DtPer Is Nothing Then Return Nothing
        ' Single quotes are doubled because the DataTable.Select filter uses quoted string
        ' literals.
        drs = DtPer.Select($"제목 ='{Replace(BookName, "'", "''")}'")
        If UBound(drs) >= 0 Then
            Return drs(0)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Nothing is passed through unchanged, and any other value is escaped for use inside a quoted
    ''' MySQL literal.
    ''' </summary>
    Private Function SqlText(value As String) As String
        If value Is Nothing Then Return value
        Return MySqlHelper.EscapeString(value)
    End Function

    Private Sub ShowResultDetail(userid As String, BookName As String)
        If BookName = "" Then Exit Sub
        Dim cm = New ClsMysql
        cm.Connection_103("qdb")
        ' The inner query sorts newest first, but the outer ORDER BY re-sorts by 등록일 ascending, so
        ' the chart runs oldest to newest.
        Dim StrQuery As String = String.Format("Select Dt.BookName as 제목, concat( round(Dt.mark/ Dt.TCnt *100), '%') as 정답률 ,Dt.mark as 점수,Dt.TCnt as 전체, Dt.ctime as 등록일,Dt.getpoint as 포인트  from (Select * from result Where userid = '{0}' and (ctime between '{1}' and '{2}') and BookName = '{3}' order by idx DESC) as Dt left outer join user on Dt.userid = user.mem_id Order by 등록일 ASC;", SqlText(userid), Now.AddMonths(-1).ToShortDateString, Now().AddDays(1).ToShortDateString, SqlText(BookName))

        ' The titles change even if the query then fails and the chart keeps its old data.
        Me.LineChart.Title = BookName & "- 최근 1달간 성적"
        Me.chartline.Title = BookName
        If cm.OpenRecordSetMy(StrQuery, "Table", "", "") Then
            Dim Lkv = New List(Of KeyValuePair(Of String, Integer))

            Dim dr As DataRow
            For i As Integer = 0 To cm.myDTable.Rows.Count - 1
                dr = cm.myDTable.Rows(i)
                ' Example: a 정답률 of "85%" loses its "%" and becomes the integer 85 for the point's
                ' value.
                Lkv.Add(New KeyValuePair(Of String, Integer)(cm.CmyDateTime(dr.Item("등록일")).ToShortDateString, Replace(DbNT(dr.Item("정답률"), ""), "%", "")))
            Next
            Me.LineChart.DataContext = Lkv
        End If
        cm.CloseRecordSet()


    End Sub

    ''' <summary>
    ''' SelectedValue is Nothing when the selection is cleared, and then nothing changes.
    ''' </summary>
    Private Sub lv_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lv.SelectionChanged
        Dim drv As DataRowView = lv.SelectedValue
        If drv Is Nothing Then
            Exit Sub
        End If
        ShowResultDetail(var_RealUsername, drv.Item("TextBook"))

        ' These shared values are what btStart_Click reads to know which plan to start.
        nowSplanDtr = drv.Row
        nowTextBook = drv.Item("TextBook")
    End Sub

    Private Sub btStart_Click(sender As Object, e As RoutedEventArgs) Handles btStart.Click
        ' An empty nowTextBook means no plan row has been selected.
        If nowTextBook = "" Then
            MsgBox("선택된 과목이 없습니다.", MsgBoxStyle.Critical, "과목 선택 오류")
            Exit Sub
        End If

        Dim cq = New ClsQdata
        cq.Set_PrePare_Test(DbVal(nowSplanDtr.Item("BookCode")))

        ' A copy of QdbAll is the source, so QdbAll itself can be the target of QdtToVocaTrain.
        Dim dt = QdbAll.Copy
        cq.GetQ(nowSplanDtr, dt)
        cq.QdtToVocaTrain(dt, QdbAll)
        ' The view is recreated so that it reflects the rebuilt QdbAll.
        QdbAll_Dv = New DataView(QdbAll)

        Dim dr As DataRow
        ' Qnum is renumbered from 1 in row order, and RandomQuestion runs only on rows whose Ans
        ' is numeric.
        For i As Integer = 0 To QdbAll.Rows.Count - 1
            dr = QdbAll.Rows(i)
            dr.Item("Qnum") = i + 1
            If IsNumeric(dr.Item("Ans")) Then RandomQuestion(dr.Item("Que"), dr.Item("Ans"), False)
        Next
        mmothod = nowSplanDtr.Item("MMethod")
        StateNow = enumnowmode.단어풀이
        TothwMode = False
        ' The window closes with StateNow, mmothod and TothwMode already set for the code that
        ' continues afterwards.
        Me.Close()

    End Sub
End Class
