' Shows the signed-in user's results from the last month in a list view and a column chart.
' Loading the window or checking RbBookAll runs ShowResult, which fills both the list and the
' chart from the ranking query stored in resources. RbDetailview runs ShowResultDetail, which
' lists one row per record and leaves the chart as it was. Both queries escape the user id and
' cover dates from one month ago to tomorrow.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Wpfhomestudy35.ClsMysql
Imports Wpfhomestudy35.ModBasic
Imports Wpfhomestudy35.Tset.Mod_Tset
Imports System.Windows.Controls.DataVisualization
Imports System.Windows.Controls.DataVisualization.Charting
Imports MySql.Data.MySqlClient
Class WinResult

    ''' <summary>
    ''' Rebuilds the grid columns from the first table's column names, with automatic width, then
    ''' sets the DataSet as the list's DataContext; a Nothing DataSet leaves the view unchanged.
    ''' </summary>
    Public Sub Binditem(ByRef Tsdt As DataSet)
        If Tsdt IsNot Nothing Then
            If Me.gv.Columns IsNot Nothing Then Me.gv.Columns.Clear()

            For Each column As DataColumn In Tsdt.Tables(0).Columns
                Dim gvc = New GridViewColumn()
                gvc.DisplayMemberBinding = New Binding(column.ColumnName)
                gvc.Header = column.ColumnName
                gvc.Width = Double.NaN
                Me.gv.Columns.Add(gvc)
            Next

            Me.lv.View = Me.gv

            Me.lv.DataContext = Tsdt

        End If
    End Sub

    Private Sub WinResult_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ShowResult(var_RealUsername)
    End Sub
    Private Sub ShowResult(ByVal userid As String)
        Dim MyConnect As New ClsMysql
        MyConnect.Connection_103("userstore")
        Dim Sqlstr As String

        Sqlstr = My.Resources.sqlAllOnlyStuRank
        Sqlstr = String.Format(Sqlstr, MySqlHelper.EscapeString(If(userid, "")), DateTime.Now.AddMonths(-1).ToShortDateString, DateTime.Now.AddDays(1).ToShortDateString)

        If MyConnect.OpenRecordSetMy(Sqlstr, "Table", "", "") Then
            Binditem(MyConnect.myDset)
            GraphShow(MyConnect.myDTable)
        End If
        MyConnect.CloseRecordSet()
    End Sub

    ''' <summary>
    ''' Charts each title against its score. It reads 정답률 as text and drops the '%', so '85%'
    ''' becomes 85, which means the query must supply both columns.
    ''' </summary>
    Private Sub GraphShow(ByRef DtResult As DataTable)
        Dim list As New List(Of KeyValuePair(Of String, Integer))
        Dim rdtr As DataRow
        For i As Integer = 0 To DtResult.Rows.Count - 1
            rdtr = DtResult.Rows(i)
            list.Add(New KeyValuePair(Of String, Integer)(DbNT(rdtr("제목"), ""), CInt(Replace(DbNT(rdtr("정답률"), ""), "%", ""))))
        Next
        columnChart.DataContext = list
    End Sub
    Private Sub ShowResultDetail(ByVal userid As String)
        Dim MyConnect As New ClsMysql
        MyConnect.Connection_103("userstore")
        Dim Sqlstr As String
        ' 정답률 is mark divided by TCnt as a rounded percentage, so 17 out of 20 gives '85%'; rows
        ' come newest first.
        Sqlstr = "Select Dt.BookName as 제목, concat( round(Dt.mark/ Dt.TCnt *100), '%') as 정답률 ,Dt.mark as 점수,Dt.TCnt as 전체, Dt.ctime as 등록일,Dt.getpoint as 포인트  from (Select * from result Where userid = '{0}' and (ctime between '{1}' and '{2}') order by idx DESC) as Dt left outer join user on Dt.userid = user.mem_id Order by 등록일 DESC;"

        Sqlstr = String.Format(Sqlstr, MySqlHelper.EscapeString(If(userid, "")), DateTime.Now.AddMonths(-1).ToShortDateString, DateTime.Now.AddDays(1).ToShortDateString)

        If MyConnect.OpenRecordSetMy(Sqlstr, "Table", "", "") Then
            Me.Binditem(MyConnect.myDset)
        End If
        MyConnect.CloseRecordSet()
    End Sub
    Private Sub RbDetailview_Checked(sender As Object, e As RoutedEventArgs) Handles RbDetailview.Checked
        ShowResultDetail(var_RealUsername)
    End Sub

    Private Sub RbBookAll_Checked(sender As Object, e As RoutedEventArgs) Handles RbBookAll.Checked
        ShowResult(var_RealUsername)
    End Sub
End Class
