Imports Wpfhomestudy35

''' <summary>
''' The program's own web classes against the stand-in study server (stubs/StudyServer), which .ci/test
''' starts on 127.0.0.1:80 after loading schema.sql and server.sql into MariaDB. Every test writes its own
''' rows under ids unique to the run.
''' </summary>
Public Class StudyServerTests
    ''' <summary>
    ''' Every URL below is built on this address, and the constructor points the program's server
    ''' settings at the same host.
    ''' </summary>
    Private Const Host = "http://127.0.0.1"
    Private Const LoginUrl = Host & "/onstudy/login.aspx"
    Private Const TothwUrl = Host & "/onstudy/tothw.aspx"
    Private Const FileListUrl = Host & "/app/mod/bc/filelist.xml.php"
    ''' <summary>
    ''' Random base from 100000000 to 999999999, fixed for the test run; it also serves as the
    ''' academy_idx, so rows from different runs don't mix.
    ''' </summary>
    Private Shared ReadOnly Run As Integer = 100000000 + New Random().Next(0, 900000000)
    ''' <summary>
    ''' Shared by all tests and only changed through Interlocked.Increment, so tests running in
    ''' parallel each get a distinct id.
    ''' </summary>
    Private Shared counter As Integer

    ''' <summary>
    ''' xUnit builds a new instance for each test, so the ModServer addresses are set before any
    ''' ClsPostRecordSet or ClsWebPost in that test is created.
    ''' </summary>
    Public Sub New()
        ModServer.PostServerIP = "127.0.0.1"
        ModServer.UploadServerIP = "127.0.0.1"
        ModServer.MediaServerIP = "127.0.0.1"
        ModServer.TtsServerUrl = Host
    End Sub

    Private Shared Function NextId() As Integer
        ' The n-th call returns Run + 7n, e.g. Run + 7, then Run + 14. Even at the largest Run
        ' this stays far below Integer.MaxValue for any realistic number of calls.
        Return Run + Threading.Interlocked.Increment(counter) * 7
    End Function

    ''' <summary>SQL through ClsPostRecordSet, as the program runs it; the call must succeed.</summary>
    Private Shared Function Sql(db As String, text As String) As DataTable
        Dim rs As New ClsPostRecordSet(ClsPostRecordSet.enum_Serveriplist.tot3, db)
        ' The SQL text is the assert message, so a failing statement shows up in the test output.
        Assert.True(rs.OpenSql(text, False), text)
        Return rs.dtable
    End Function

    Private Shared Function Post(url As String, ParamArray pairs As String()) As String
        Dim cwp As New ClsWebPost(url)
        ' pairs must alternate name, value; an odd count makes pairs(i + 1) run past the end and
        ' throw.
        For i = 0 To pairs.Length - 1 Step 2
            cwp.addParam(pairs(i), pairs(i + 1), False)
        Next
        Return cwp.GetPostResult()
    End Function

    ''' <summary>Reads an answer the way Winhomework does (DataTable.ReadXml).</summary>
    Private Shared Function ReadTable(xml As String) As DataTable
        Dim dt As New DataTable()
        ' DataTable.ReadXml cannot infer a schema, so this only works if the server's answer
        ' carries its own schema.
        dt.ReadXml(New IO.StringReader(xml))
        Return dt
    End Function

    <Fact>
    Public Sub LoginQueryFindsTheUserAndAWrongIdGivesNoRow()
        Dim id = "ss" & NextId()
        Sql("engcamp", $"INSERT INTO user (id, pw, power, name, academy_idx) VALUES ('{id}', 'pw1', 'student', '홍길동', {Run})")
        Dim dt = Sql("engcamp", String.Format("SELECT * FROM user WHERE id='{0}'", id))
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal(Of String)("pw1", CStr(dt.Rows(0)("pw")))
        Assert.Equal(Of String)("홍길동", CStr(dt.Rows(0)("name")))
        ' Appending "x" gives an id that was never inserted, so the same query must return no
        ' rows.
        Assert.Equal(0, Sql("engcamp", String.Format("SELECT * FROM user WHERE id='{0}'", id & "x")).Rows.Count)
    End Sub

    <Fact>
    Public Sub RankingQueryListsTheAcademysStudentsByPoint()
        Dim academy = NextId()
        ' The teacher has the highest point but fails the power filter, so only b (30) and a (10)
        ' should come back.
        Sql("engcamp", $"INSERT INTO user (id, power, academy_idx, point) VALUES ('r{academy}a', 'student', {academy}, 10), ('r{academy}b', 'student', {academy}, 30), ('r{academy}c', 'teacher', {academy}, 90)")
        Dim cwp As New ClsWebPost(TothwUrl)
        cwp.addParam("exestr", "tot1wcy", False)
        cwp.addParam("sqstr", "select * from user  where power = 'student' and academy_idx= '" + academy.ToString() + "' order by point desc, lemon desc limit 15;", True)
        Dim dt = cwp.GetDt()
        ' Order matters here: descending point puts b before a.
        Assert.Equal({"r" & academy & "b", "r" & academy & "a"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("id"))).ToArray())
    End Sub

    <Fact>
    Public Sub AColumnNullInEveryRowStillReadsBack()
        Dim id = NextId()
        ' data is left out of the insert, so it stays NULL.
        Sql("store", $"INSERT INTO bc_study (contents_idx, user_idx, day) VALUES ({id}, {id}, '{Now.ToShortDateString}')")
        Dim dt = Sql("store", $"SELECT day, data FROM bc_study WHERE contents_idx = {id}")
        Assert.Equal(1, dt.Rows.Count)
        Assert.True(dt.Columns.Contains("data"))
        ' Even with no non-null value in the column, the column still exists and reads as DBNull.
        Assert.Equal(DBNull.Value, dt.Rows(0)("data"))
    End Sub

    <Fact>
    Public Sub HomeworkListShowsTheAssignmentAndTheProgressSaveCompleteWrites()
        Dim user = NextId()
        ' The insert and LAST_INSERT_ID run in one batch, so the returned table's single row holds
        ' the new homework idx.
        Dim hw = Sql("studyserver", $"INSERT INTO homework (academy_idx, user_idx, topic, mod_id, mod_idx, type, `begin`, `end`, deadline, data1) VALUES ({Run}, {user}, '동사 숙제', 'vc', 5, 'study', 1700000000, 1700600000, 20, ''); SELECT LAST_INSERT_ID() AS id;").Rows(0)("id")
        ' A lambda, so each call posts again and reflects the database as it is now.
        Dim list = Function() ReadTable(Post(LoginUrl, "exestr", "hwlistshow", "academy_idx", Run.ToString(), "user_idx", user.ToString(), "ip2", "127.0.0.1"))
        Dim dt = list()
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal(Of String)("동사 숙제", CStr(dt.Rows(0)("topic")))
        Assert.Equal(1700600000L, CLng(dt.Rows(0)("end")))
        ' hwidx is 0 while no homework_study row exists for the assignment.
        Assert.Equal(0, CInt(dt.Rows(0)("hwidx")))
        ' The insert, then the update, that MainWindow.SaveComplete builds for a vc homework.
        ' ClsMysql's constructor reads ModBasic (WPF-bound), so the instance is made without it.
        Dim mtime = CType(Runtime.CompilerServices.RuntimeHelpers.GetUninitializedObject(GetType(ClsMysql)), ClsMysql).MyDateToTint(Now)
        ' The data value is s:11:"{"count":1}"; in the database, and 11 is the length of
        ' {"count":1}. In the interpolated string, {{ and "" are escapes for a brace and a quote.
        Sql("store", $"Insert into homework_study (homework_idx, academy_idx, user_idx, day, mtime, complete, data, repeated, repeated_time, dotime) VALUES ('{hw}', '{Run}', '{user}', '{Now.ToShortDateString}', '{mtime}', 100, 's:11:""{{""count"":1}}"";', 1, 0, 5300.5);")
        Dim row = list().Rows(0)
        Assert.True(CInt(row("hwidx")) > 0)
        Assert.Equal(100, CInt(row("complete")))
        Assert.Equal(1, CInt(row("repeated")))
        ' The update targets the progress row by the hwidx the list just reported.
        Sql("store", $"Update homework_study Set complete = 100, repeated = 2, dotime = 9000 Where (idx = {row("hwidx")});")
        Assert.Equal(2, CInt(list().Rows(0)("repeated")))
        ' dotime changes from 5300.5 to 9000, which confirms that the update, not the insert, is
        ' what the list now shows.
        Assert.Equal(9000.0, CDbl(list().Rows(0)("dotime")))
    End Sub

    <Fact>
    Public Sub HomeworkDataGivesTheContentTextAndAcademy()
        Dim text = "{""1"":{""word"":""apple"",""mean_k"":""사과"",""mean_e"":""a fruit""}}"
        Dim idx = Sql("contents", $"INSERT INTO vc_contents (academy_idx, topic, text) VALUES ({Run}, 't', '{text.Replace("""", "\""")}'); SELECT LAST_INSERT_ID() AS id;").Rows(0)("id")
        Dim dt = ReadTable(Post(LoginUrl, "exestr", "hwdataget", "mod_id", "vc", "mod_idx", idx.ToString(), "ip2", "127.0.0.1"))
        Assert.Equal(Of String)(text, CStr(dt.Rows(0)("text")))
        Assert.Equal(Run, CInt(dt.Rows(0)("academy_idx")))
    End Sub

    <Fact>
    Public Sub StudyPlanUpdateFindsAMethodWithAmpersandAndPlus()
        ' The post MainWindow.Splanupdate makes when a study method name holds form characters.
        Dim uid = "sp" & NextId()
        Sql("studyserver", $"INSERT INTO splan (mem_id, StartNum, MMethod) VALUES ('{uid}', 1, '듣기&쓰기+1')")
        ' "1" is the reply when the plan is found. If & and + were not encoded, & would split the
        ' form fields and + would arrive as a space, and no row would match.
        Assert.Equal("1", Post(Host & "/run2.aspx", "exestr", "regsplan", "uid", uid, "mmthod", "듣기&쓰기+1", "lastnum", "1"))
    End Sub

    <Fact>
    Public Sub UploadedMediaIsListedAndServed()
        Dim modIdx = NextId().ToString()
        ' The name modIdx-0.mp3 is the one the file list must report under /media/bc/modIdx/.
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), modIdx & "-0.mp3")
        IO.File.WriteAllBytes(file, {1, 2, 3, 4})
        Clsnvv.UploadFilePost_to186("/media/bc/" & modIdx & "/", file)
        Dim ds As New DataSet()
        ' A DataSet is used because the answer holds a track table that is read by name.
        ds.ReadXml(New IO.StringReader(Post(FileListUrl, "mod_id", "bc", "mod_idx", modIdx, "acidx", Run.ToString())))
        Dim location = CStr(ds.Tables("track").Rows(0)("location"))
        Assert.Equal($"{Host}/media/bc/{modIdx}/{modIdx}-0.mp3", location)
        Using client As New Net.Http.HttpClient()
            ' The served bytes must equal the four written bytes exactly.
            Assert.Equal(New Byte() {1, 2, 3, 4}, client.GetByteArrayAsync(location).Result)
        End Using
    End Sub

    <Fact>
    Public Sub SpeechIsSavedAsMp3()
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "tts" & NextId() & ".mp3")
        Dim tts As New Clsnvv()
        tts.ttsFileSave_Google("I like apples.", file)
        Dim bytes = IO.File.ReadAllBytes(file)
        Assert.True(bytes.Length > 100)
        ' An MP3 starts either with an "ID3" tag or with an MPEG frame sync: 0xFF followed by a
        ' byte whose top three bits are set.
        Assert.True((bytes(0) = &H49 AndAlso bytes(1) = &H44 AndAlso bytes(2) = &H33) OrElse (bytes(0) = &HFF AndAlso (bytes(1) And &HE0) = &HE0), "not MP3")
        ' Text on two lines still makes a valid request.
        Dim file2 = IO.Path.Combine(IO.Path.GetTempPath(), "tts" & NextId() & ".mp3")
        tts.ttsFileSave_Google("I like apples." & vbLf & "You like pears.", file2)
        Assert.True(IO.File.Exists(file2))
    End Sub

    <Fact>
    Public Sub FailedSqlIsAFailureForOpenSql()
        ' Uses the tot1 server, unlike the Sql helper's tot3; a bad query must make OpenSql return
        ' False rather than throw.
        Dim rs As New ClsPostRecordSet(ClsPostRecordSet.enum_Serveriplist.tot1, "engcamp")
        Assert.False(rs.OpenSql("SELECT * FROM no_such_table", False))
    End Sub
End Class
