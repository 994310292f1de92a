Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports MySql.Data.MySqlClient
Imports MySql.Data.Types
Imports Wpfhomestudy35

''' <summary>
''' ClsMysql and RecordSet against the local MariaDB, on userstore.result rows keyed by a userid
''' unique to each test; Dispose deletes them. Not covered, only read: ClsMysql.Connection,
''' Connection2, ConnectionTorvania, RecordSet.ConnectionMjb, OpenOneShot, OpenAutoSQl, LoadXml
''' (they read ModBasic fields), and every error path (they show a MsgBox).
''' </summary>
Public Class DataTests
    Implements IDisposable

    ''' <summary>
    ''' Both connection strings reach the same local server and differ only in DATABASE. Allow Zero
    ''' Datetime=True makes Connector/NET return date columns as MySqlDateTime, which is why the
    ''' tests below cast ctime to that type.
    ''' </summary>
    Private Const CsUserstore As String = "DATABASE=userstore;SERVER=127.0.0.1;user id=dbuser;password=YOUR_DB_PASSWORD;port=3306;charset=utf8;Allow Zero Datetime=True;"
    Private Const CsQdb As String = "DATABASE=qdb;SERVER=127.0.0.1;user id=dbuser;password=YOUR_DB_PASSWORD;port=3306;charset=utf8;Allow Zero Datetime=True;"
    ''' <summary>
    ''' "dt" plus the first 16 hex digits of a new GUID. xUnit builds a fresh instance for each
    ''' test, so each test gets its own userid: its rows never mix with another test's rows, and
    ''' Dispose removes only them.
    ''' </summary>
    Private ReadOnly Uid As String = "dt" & Guid.NewGuid().ToString("N").Substring(0, 16)

    Public Sub New()
        ' The constructor runs before every test body, so this address is set before any
        ' Connection_103 call below.
        ModServer.Server103IP = "127.0.0.1"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit calls Dispose after each test, including failed ones. The DELETE is bound to this
        ' instance's Uid, so rows of other userids are left alone.
        Exec("DELETE FROM result WHERE userid = @id")
    End Sub

    ''' <summary>
    ''' ClsMysql's constructor reads ModBasic.PreSchoolId_Tot2IP (ClsMysql.vb:192), which runs the
    ''' WPF-bound module initializer. The instance is made without it, and the one private field
    ''' the field initializers would set (the connection) is supplied.
    ''' </summary>
    Private Shared Function NewClsMysql() As ClsMysql
        ' GetUninitializedObject skips both the constructor and the field initializers, so every
        ' field starts as Nothing. Each field the tests rely on has to be filled in by hand below.
        Dim c = CType(RuntimeHelpers.GetUninitializedObject(GetType(ClsMysql)), ClsMysql)
        ' conn is private and is reached by name. If the field is renamed, GetField returns
        ' Nothing and SetValue throws before the test starts.
        GetType(ClsMysql).GetField("conn", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(c, New MySqlConnection)
        c.myDset = New DataSet
        c.myDTable = New DataTable
        Return c
    End Function

    Private Function Exec(sql As String) As Object
        Using cn As New MySqlConnection(CsUserstore)
            cn.Open()
            Using cmd As New MySqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@id", Uid)
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Orders by idx, so the tests can read rows in insert order. The optional cs lets a test read
    ''' the same rows through qdb.
    ''' </summary>
    Private Function OpenOwnRows(Optional cs As String = CsUserstore) As RecordSet
        Dim rs As New RecordSet
        Assert.True(rs.Connection(cs))
        Assert.True(rs.OpenRecordSet($"SELECT * FROM result WHERE userid = '{Uid}' ORDER BY idx"))
        Return rs
    End Function

    ''' <summary>
    ''' Five rows with marks 1 to 5. BookName "A" is on marks 1, 3 and 4, "B" is on mark 2, and NULL
    ''' is on mark 5; the find tests below count on this layout.
    ''' </summary>
    Private Sub InsertMarks()
        Exec("INSERT INTO result (userid, mark, BookName) VALUES (@id, 1, 'A'), (@id, 2, 'B'), (@id, 3, 'A'), (@id, 4, 'A'), (@id, 5, NULL)")
    End Sub

    ' ---- ClsMysql ----

    <Fact>
    Public Sub SaveResultStyleInsertIntoUserstoreShowsThroughQdbView()
        ' The writer and the reader are separate instances on different databases. A row written
        ' through userstore is expected to show up when read from qdb.
        Dim writer = NewClsMysql()
        writer.Connection_103("userstore")
        Dim sql = $"INSERT INTO result (userid, mark, studytime, ctime, SchooTopID, ClassName, OCnt, XCnt, TCnt, getpoint, BookName, pg, bookcode, NameIndex) VALUES('{Uid}', 17, 300, now(), 'sch', 'cls', 17, 3, 20, 8.5, 'Book1', 2, 7, 'n1');"
        ' OpenRecordSetMy is handed an INSERT here and still reports True.
        Assert.True(writer.OpenRecordSetMy(sql, "Table", "", ""))
        writer.CloseRecordSet()

        Dim reader = NewClsMysql()
        reader.Connection_103("qdb")
        Assert.True(reader.OpenRecordSetMy($"SELECT mark, TCnt, BookName, ctime FROM result WHERE userid = '{Uid}'", "Table", "", ""))
        Assert.Equal(1, reader.myDTable.Rows.Count)
        Dim row = reader.myDTable.Rows(0)
        Assert.Equal(17, CInt(row("mark")))
        Assert.Equal("Book1", CStr(row("BookName")))
        ' ctime came from the server's now(), so it is checked within a ten-minute window around
        ' the test's clock rather than for an exact value.
        Assert.InRange(reader.CmyDateTime(CType(row("ctime"), MySqlDateTime)), Now.AddMinutes(-5), Now.AddMinutes(5))
        reader.CloseRecordSet()
    End Sub

    <Fact>
    Public Sub ResultSummaryResourceGivesOneRowPerBookWithItsRate()
        ' Book A has marks 2+3=5 of TCnt 4+4=8 and studytime 60+30=90. 5/8 is 62.5%, which is
        ' shown as "63%". Book B has 1 of 2, which is "50%".
        Exec("INSERT INTO result (userid, mark, TCnt, studytime, ctime, BookName) VALUES (@id, 2, 4, 60, now(), 'A'), (@id, 3, 4, 30, now(), 'A'), (@id, 1, 2, 10, now(), 'B')")
        ' The dates as ToShortDateString gives them under Windows' Korean locale.
        Dim c = NewClsMysql()
        c.Connection_103("userstore")
        ' The range runs from a month ago to tomorrow, so rows stamped with now() fall inside it.
        Dim sql = String.Format(Global.Wpfhomestudy35.My.Resources.sqlAllOnlyStuRank, Uid, Now.AddMonths(-1).ToString("yyyy-MM-dd"), Now.AddDays(1).ToString("yyyy-MM-dd"))
        Assert.True(c.OpenRecordSetMy(sql, "Table", "", ""))
        ' Sorting on the title column puts "A" before "B", which lets the asserts index the rows
        ' by position.
        Dim rows = c.myDTable.Select("", "제목")
        Assert.Equal(2, rows.Length)
        Assert.Equal({"A", "63%", "8", "5", "90"}, {CStr(rows(0)("제목")), CStr(rows(0)("정답률")), CStr(rows(0)("전체")), CStr(rows(0)("점수")), CStr(rows(0)("분"))})
        Assert.Equal("50%", CStr(rows(1)("정답률")))
        c.CloseRecordSet()
    End Sub

    <Fact>
    Public Sub Connection103OnAnOpenInstanceKeepsTheFirstDatabase()
        Dim c = NewClsMysql()
        c.Connection_103("userstore")
        c.Connection_103("qdb")
        ' DATABASE() reports the connection's current default schema. It is still userstore after
        ' the second Connection_103("qdb") call.
        Assert.True(c.OpenRecordSetMy("SELECT DATABASE() AS db"))
        Assert.Equal("userstore", CStr(c.myDTable.Rows(0)("db")))
        c.CloseRecordSet()
    End Sub

    <Fact>
    Public Sub UpdateMyWritesEditedAndDeletedRowsBack()
        InsertMarks()
        Dim c = NewClsMysql()
        c.Connection_103("userstore")
        Assert.True(c.OpenRecordSetMy($"SELECT * FROM result WHERE userid = '{Uid}' ORDER BY idx"))
        ' Row 0 (mark 1) is edited and row 1 (mark 2) is marked Deleted. UpdateMy then has to send
        ' both the UPDATE and the DELETE, which leaves 99,3,4,5.
        c.myDTable.Rows(0)("mark") = 99
        c.myDTable.Rows(1).Delete()
        c.UpdateMy()
        c.CloseRecordSet()

        Assert.Equal("99,3,4,5", CStr(Exec("SELECT GROUP_CONCAT(mark ORDER BY idx) FROM result WHERE userid = @id")))
    End Sub

    <Fact>
    Public Sub ZeroDateRendersAsTextButDoesNotConvertToDate()
        ' Stores the all-zero datetime.
        Exec("INSERT INTO result (userid, ctime) VALUES (@id, '0000-00-00 00:00:00')")
        Dim c = NewClsMysql()
        c.Connection_103("userstore")
        Assert.True(c.OpenRecordSetMy($"SELECT ctime FROM result WHERE userid = '{Uid}'"))
        ' With Allow Zero Datetime the zero value arrives as a MySqlDateTime that is not IsNull.
        Dim zero = CType(c.myDTable.Rows(0)("ctime"), MySqlDateTime)
        ' The record set is closed before the conversion helpers are called, so those calls do not
        ' depend on an open connection.
        c.CloseRecordSet()

        Assert.False(zero.IsNull)
        Assert.Contains("0000", c.CmyDateStr(zero))
        ' The 1900-01-01 fallback covers IsNull only; a zero date throws.
        Assert.Throws(Of MySqlConversionException)(Function() c.CmyDateTime(zero))
        ' RecordSet.MyDt turns the same value into the default Date instead.
        Assert.Equal(New Date(), New RecordSet().MyDt(zero))
    End Sub

    ' ---- RecordSet ----

    <Fact>
    Public Sub AddNewThenUpdateInsertsTheRow()
        Dim rs = OpenOwnRows()
        ' An empty result opens at index -1: BOF, with fields reading Nothing.
        Assert.True(rs.BOF)
        Assert.Null(rs("mark"))

        ' AddNew starts a new row, the assignments fill it, and Update sends it as an INSERT.
        rs.AddNew()
        rs("userid") = Uid
        rs("mark") = 42
        rs("BookName") = "새책"
        Assert.True(rs.Update())

        rs.CloseRecordSet()
        ' Read back over a separate connection. The Hangul BookName has to come back unchanged
        ' through the utf8 charset.
        Assert.Equal("42 새책", CStr(Exec("SELECT GROUP_CONCAT(mark, ' ', BookName) FROM result WHERE userid = @id")))
    End Sub

    <Fact>
    Public Sub EditingTheCurrentRowThenUpdateWritesItAndRequerySeesIt()
        InsertMarks()
        Dim rs = OpenOwnRows()
        ' Moves to the second row (mark 2) before the edit.
        rs.MoveNext()
        rs("mark") = 77
        Assert.True(rs.Update())
        ' This sixth row is added behind the record set's back through Exec.
        Exec("INSERT INTO result (userid, mark) VALUES (@id, 6)")

        ' Requery runs the query again, so the count is 6. The single MoveNext then lands on mark
        ' 77 again, which shows that Requery returns the cursor to the first row.
        Assert.True(rs.Requery())
        Assert.Equal(6, rs.RecordsCount)
        rs.MoveNext()
        Assert.Equal(77, CInt(rs("mark")))
        rs.CloseRecordSet()
    End Sub

    <Fact>
    Public Sub FindFirstStopsOnFirstMatchAndCountsAllFindNextWalksOn()
        InsertMarks()
        Dim rs = OpenOwnRows()
        ' Stops on mark 1, the first "A" row. RecordsFound counts every match (marks 1, 3 and 4),
        ' not just the current one.
        rs.FindFirst("BookName", "A")
        Assert.False(rs.NoMatch)
        Assert.Equal(1, CInt(rs("mark")))
        Assert.Equal(3, rs.RecordsFound)

        rs.FindNext("BookName", "A")
        Assert.Equal(3, CInt(rs("mark")))
        rs.FindNext("BookName", "A")
        Assert.Equal(4, CInt(rs("mark")))
        ' No "A" row follows mark 4, so the cursor runs past the end: NoMatch is set and EOF is
        ' true.
        rs.FindNext("BookName", "A")
        Assert.True(rs.NoMatch)
        Assert.True(rs.EOF)
        rs.CloseRecordSet()
    End Sub

    <Fact>
    Public Sub FindLastStopsOnLastMatchAndFindPreviousEndsAtBof()
        InsertMarks()
        Dim rs = OpenOwnRows()
        ' FindLast stops on mark 4 but still counts all three matches.
        rs.FindLast("BookName", "A")
        Assert.Equal(4, CInt(rs("mark")))
        Assert.Equal(3, rs.RecordsFound)

        rs.FindPrevious("BookName", "A")
        Assert.Equal(3, CInt(rs("mark")))
        rs.FindPrevious("BookName", "A")
        ' The second FindPrevious lands on mark 1, and this third one runs off the front. The
        ' cursor is left at BOF, where fields read Nothing.
        rs.FindPrevious("BookName", "A")
        Assert.True(rs.NoMatch)
        Assert.True(rs.BOF)
        Assert.Null(rs("mark"))
        rs.CloseRecordSet()
    End Sub

    <Fact>
    Public Sub FindFirstWithNothingLocatesTheNullCellAndAnAbsentValueLeavesNoMatch()
        InsertMarks()
        Dim rs = OpenOwnRows()
        ' Nothing is matched against the NULL cell, which lands on mark 5.
        rs.FindFirst("BookName", Nothing)
        Assert.False(rs.NoMatch)
        Assert.Equal(5, CInt(rs("mark")))

        ' A missing value leaves RecordsFound at 0 and the cursor past the end.
        rs.FindFirst("BookName", "Z")
        Assert.True(rs.NoMatch)
        Assert.Equal(0, rs.RecordsFound)
        Assert.True(rs.EOF)
        rs.CloseRecordSet()
    End Sub

    <Fact>
    Public Sub FindFirstWithZeroOrEmptyTextLocatesThatValueNotTheNullCell()
        ' Row 1 has a NULL mark, row 2 has mark 0 with an empty BookName, and row 3 has a NULL
        ' BookName. Searching for 0 or "" must skip the NULLs.
        Exec("INSERT INTO result (userid, mark, BookName) VALUES (@id, NULL, 'A'), (@id, 0, ''), (@id, 5, NULL)")
        Dim rs = OpenOwnRows()
        rs.FindFirst("mark", 0)
        Assert.Equal("", CStr(rs("BookName")))
        ' The count of 1 shows that the NULL mark is not counted as 0.
        Assert.Equal(1, rs.RecordsFound)
        rs.FindFirst("BookName", "")
        Assert.Equal(0, CInt(rs("mark")))
        rs.CloseRecordSet()
    End Sub

    <Fact>
    Public Sub MsRecordSetFindFirstWithZeroLocatesThatValueNotTheNullCell()
        ' Its constructors need OLE DB, which is Windows-only; FindFirst reads only dset.
        Dim ms = CType(RuntimeHelpers.GetUninitializedObject(GetType(msRecordSet)), msRecordSet)
        ' FindFirst reads only dset, so only the table it looks in is built: "Table" with a NULL
        ' row and then a 0 row.
        ms.dset = New DataSet
        Dim t = ms.dset.Tables.Add("Table")
        t.Columns.Add("mark", GetType(Integer))
        t.Rows.Add(DBNull.Value)
        t.Rows.Add(0)
        ms.FindFirst("mark", 0)
        ' The 0 sits in the second row. AbsolutePosition 1 shows the position is counted from zero
        ' and that the NULL row was skipped.
        Assert.Equal(1, CInt(ms.AbsolutePosition))
    End Sub

    <Fact>
    Public Sub UpdateAfterOpenRecordSetNewWithItsOwnTableNameSavesTheEdit()
        InsertMarks()
        Dim rs As New RecordSet
        Assert.True(rs.Connection(CsUserstore))
        ' After OpenRecordSetNew the first row (mark 1) is current. The table name "result" is
        ' what lets Update write the edit back, which turns 1 into 88.
        Assert.True(rs.OpenRecordSetNew($"SELECT * FROM result WHERE userid = '{Uid}' ORDER BY idx", "result"))
        rs("mark") = 88
        Assert.True(rs.Update())
        rs.CloseRecordSet()
        Assert.Equal("88,2,3,4,5", CStr(Exec("SELECT GROUP_CONCAT(mark ORDER BY idx) FROM result WHERE userid = @id")))
    End Sub

    <Fact>
    Public Sub UpdateSqlMakeWithIdxLastLeavesNoCommaBeforeWhere()
        Dim dt As New DataTable
        dt.Columns.Add("BookName", GetType(String))
        dt.Columns.Add("idx", GetType(Integer))
        Dim row = dt.Rows.Add("A", 3)
        ' idx is left out of the SET list even though it is the last column, so the list ends
        ' without a comma before Where.
        Assert.Equal("Update result Set BookName = 'A' Where idx = 3", New RecordSet().UpdateSqlMake("result", row, "idx = 3"))
    End Sub

    <Fact>
    Public Sub MoveNextRunsToEofAndMoveFirstAndMovePreviousReturn()
        InsertMarks()
        Dim rs = OpenOwnRows()
        Dim marks As New List(Of Integer)
        ' The loop reads until EOF. Once past the end, fields read Nothing.
        Do Until rs.EOF
            marks.Add(CInt(rs("mark")))
            rs.MoveNext()
        Loop
        Assert.Equal({1, 2, 3, 4, 5}, marks)
        Assert.Null(rs("mark"))

        rs.MoveFirst()
        Assert.Equal(1, CInt(rs("mark")))
        rs.MoveLast()
        Assert.Equal(5, CInt(rs("mark")))
        rs.MoveFirst()
        ' MovePrevious from the first row goes to BOF.
        rs.MovePrevious()
        Assert.True(rs.BOF)
        rs.CloseRecordSet()
    End Sub

    <Fact>
    Public Sub ConnectionSwitchesDatabaseAndCloseRecordSetStopsOpenUntilReconnected()
        Dim rs As New RecordSet
        Assert.True(rs.Connection(CsUserstore))
        Assert.True(rs.OpenRecordSet("SELECT DATABASE() AS db"))
        Assert.Equal("userstore", CStr(rs("db")))
        ' A second Connection call on the same RecordSet switches the database that later opens
        ' use.
        Assert.True(rs.Connection(CsQdb))
        Assert.True(rs.OpenRecordSet("SELECT DATABASE() AS db"))
        Assert.Equal("qdb", CStr(rs("db")))

        rs.CloseRecordSet()
        ' After CloseRecordSet, OpenRecordSet returns False until Connection is called again.
        Assert.False(rs.OpenRecordSet("SELECT 1"))
        Assert.True(rs.Connection(CsQdb))
        Assert.True(rs.OpenRecordSet("SELECT DATABASE() AS db"))
        Assert.Equal("qdb", CStr(rs("db")))
        rs.CloseRecordSet()
    End Sub

    <Fact>
    Public Sub MysqlDateChageMovesDateColumnsToTheEndAsDateTimeKeepingNulls()
        Exec("INSERT INTO result (userid, mark, ctime) VALUES (@id, 1, '2024-03-05 14:05:30'), (@id, 2, NULL)")
        ' Reads through qdb.
        Dim rs = OpenOwnRows(CsQdb)
        ' mysqlDateChage turns the ctime column into a Date column placed last among the columns.
        ' It keeps the stored value, and the NULL row stays DBNull.
        rs.mysqlDateChage()
        Dim cols = rs.dtable.Columns
        Assert.Equal("ctime", cols(cols.Count - 1).ColumnName)
        Assert.Equal(GetType(Date), cols("ctime").DataType)
        Assert.Equal(New Date(2024, 3, 5, 14, 5, 30), CDate(rs("ctime")))
        rs.MoveNext()
        Assert.IsType(Of DBNull)(rs("ctime"))
        rs.CloseRecordSet()
    End Sub
End Class
