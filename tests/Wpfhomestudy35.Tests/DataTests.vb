Imports MySql.Data.MySqlClient
Imports MySql.Data.Types
Imports Wpfhomestudy35
Public Class DataTests
    <Fact>
    Public Sub Probe()
        Dim o As New Text.StringBuilder
        o.AppendLine("culture=" & Globalization.CultureInfo.CurrentCulture.Name)
        Dim id = "dt" & Guid.NewGuid.ToString("N").Substring(0, 12)
        Dim cs = "DATABASE=userstore;SERVER=127.0.0.1;user id=dbuser;password=YOUR_DB_PASSWORD;port=3306;charset=utf8;Allow Zero Datetime=True;"
        Using cn As New MySqlConnection(cs)
            cn.Open()
            Dim cmd As New MySqlCommand("insert into result (userid, mark, ctime, BookName) values (@id, 0, '0000-00-00 00:00:00', 'A'), (@id, 5, NULL, 'B')", cn)
            cmd.Parameters.AddWithValue("@id", id)
            cmd.ExecuteNonQuery()
        End Using
        Dim rs As New RecordSet
        rs.Connection(cs)
        rs.OpenRecordSet("select * from result where userid = '" & id & "' order by idx")
        Dim z = rs("ctime")
        o.AppendLine("z type " & z.GetType.FullName & " valid=" & CType(z, MySqlDateTime).IsValidDateTime & " null=" & CType(z, MySqlDateTime).IsNull & " str=" & z.ToString)
        o.AppendLine("mydt=" & rs.MyDt(CType(z, MySqlDateTime)).ToString("o"))
        Try : o.AppendLine("getdt=" & CType(z, MySqlDateTime).GetDateTime) : Catch ex As Exception : o.AppendLine("getdt ex " & ex.GetType.FullName) : End Try
        rs.FindFirst("mark", 0)
        o.AppendLine("find0 nomatch=" & rs.NoMatch & " idx=" & rs.AbsolutePosition)
        rs.FindFirst("mark", 5)
        o.AppendLine("find5 nomatch=" & rs.NoMatch & " idx=" & rs.AbsolutePosition)
        rs.FindFirst("BookName", "")
        o.AppendLine("find'' nomatch=" & rs.NoMatch & " idx=" & rs.AbsolutePosition)
        rs.AddNew()
        rs("userid") = id : rs("mark") = 9
        o.AppendLine("upd=" & rs.Update())
        rs.MoveLast()
        o.AppendLine("new idx=" & If(rs("idx"), "nothing").ToString & " count=" & rs.RecordsCount)
        Using cn As New MySqlConnection(cs)
            cn.Open()
            Dim cmd As New MySqlCommand("select group_concat(idx) from result where userid=@id", cn)
            cmd.Parameters.AddWithValue("@id", id)
            o.AppendLine("db idx=" & cmd.ExecuteScalar().ToString)
            cmd.CommandText = "delete from result where userid=@id"
            cmd.ExecuteNonQuery()
        End Using
        Throw New Exception(o.ToString)
    End Sub
End Class
