' Records an error report against the row in nowqdtr: bookdata's errcnt for that idx is
' incremented, escaped user-date-text is appended to errreport, and the window closes.
Imports System.Windows
Imports MySql.Data.MySqlClient

Public Class WinReport
    Public nowqdtr As DataRow

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        ' A blank report leaves the window open.
        If Trim(tbReport.Text) = "" Then
            MsgBox("오류신고할 내용이 없습니다.")
            Exit Sub
        End If
        If nowqdtr IsNot Nothing Then
            Dim mylvar As New ClsMysql

            mylvar.Connection_103("qdb")
            ' IFNULL makes missing counts and text start from 0 and empty.
            Dim s As String = String.Format("update bookdata set errcnt = IFNULL(errcnt,0) + 1, errreport = concat(IFNULL(errreport,"""") , '{1}') Where idx = {0}", DbVal(nowqdtr("idx")), MySqlHelper.EscapeString(var_RealUsername & "-" & Now.ToShortDateString & "-" & tbReport.Text) & vbNewLine)
            mylvar.OpenRecordSetMy(s, "Table", "", "")
        End If

        Me.Close()
    End Sub
End Class
