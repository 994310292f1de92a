' StudyServer: a stand-in for the study web server (the maker's tothw.aspx, login.aspx, run2.aspx,
' filelist.xml.php, upload pages, media files and the speech service), which can't be had.
' It answers what Wpfhomestudy35 sends, computed from the request, MariaDB and its files folder.
' Start: dotnet run --project stubs/StudyServer/StudyServer.vbproj -- stubs/StudyServer/server.ini
'
' Form bodies are "key=value&key=value&" (ClsWebPost encodes its values, ModBasic.postdata sends
' them as they are), split on & and = and URL-decoded as a form post is. A failed form request
' answers 200 with a text "error: ..." body: the client reads that as a failure (ClsWebPost.GetDt
' returns Nothing, DataTable.ReadXml throws), while an HTTP error status would make it show a
' message box and go on with an empty answer.
Module Program
    Private ReadOnly Ini As New IniFileVbTest.IniFile
    Private FilesRoot As String
    Private ReadOnly SafeName As New RegularExpressions.Regex("^[A-Za-z0-9_]+$")

    Sub Main(args As String())
        Dim iniPath = Path.GetFullPath(If(args.Length > 0, args(0), "server.ini"))
        Ini.Load(iniPath)
        FilesRoot = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(iniPath), Setting("Server", "files", "files")))
        Directory.CreateDirectory(FilesRoot)
        Dim listener As New HttpListener()
        listener.Prefixes.Add(Setting("Server", "prefix", "http://127.0.0.1:80/"))
        listener.Start()
        Console.WriteLine($"StudyServer listening on {String.Join(" ", listener.Prefixes)}, files in {FilesRoot}")
        Do
            Dim ctx = listener.GetContext()
            Task.Run(Sub() Handle(ctx))
        Loop
    End Sub

    ' ---- settings (INI like the client's set.ini, read with the stubs' IniFile) ----
    Private Function Setting(section As String, key As String, fallback As String) As String
        Dim v = Ini.GetKeyValue(section, key)
        Return If(v <> "", v, fallback)
    End Function

    Private Function ConnStr(database As String) As String
        Dim b As New MySqlConnectionStringBuilder With {
            .Server = Setting("Database", "host", "127.0.0.1"),
            .Port = CUInt(Setting("Database", "port", "3306")),
            .UserID = Setting("Database", "user", "YOUR_USER"),
            .Password = Setting("Database", "password", "YOUR_PASSWORD"),
            .Database = database,
            .CharacterSet = "utf8mb4",
            .ConvertZeroDateTime = True,
            .AllowUserVariables = True}
        Return b.ConnectionString
    End Function

    Private Function OwnDb() As String
        Return Setting("Database", "database", "studyserver")
    End Function

    ' ---- dispatch ----
    Private Sub Handle(ctx As HttpListenerContext)
        Dim req = ctx.Request
        Dim route = req.Url.AbsolutePath.ToLowerInvariant()
        Try
            If req.HttpMethod = "POST" Then
                Select Case route
                    Case "/onstudy/tothw.aspx" : Tothw(ctx, ReadForm(req))
                    Case "/run2.aspx" : Run2(ctx, ReadForm(req))
                    Case "/onstudy/login.aspx" : Login(ctx, ReadForm(req))
                    Case "/app/mod/bc/filelist.xml.php" : FileList(ctx, ReadForm(req))
                    Case "/clsupload/clsupload.aspx"
                        If req.QueryString("fioexestr") <> "upfile" Then Throw New ArgumentException("unknown fioexestr")
                        Upload(ctx, New Clswcy.Clswcp("<ENCRYPTION_KEY>").Decrypt(If(req.QueryString("savepath"), "")))
                    Case "/bimg/upload.php" : Upload(ctx, If(req.QueryString("savepath"), ""))
                    Case "/v1/text:synthesize" : Synthesize(ctx)
                    Case Else : Send(ctx, 404, "not found")
                End Select
            ElseIf req.HttpMethod = "GET" OrElse req.HttpMethod = "HEAD" Then
                ServeFile(ctx)
            Else
                Send(ctx, 405, "method not allowed")
            End If
        Catch ex As Exception
            Dim status = If(route.StartsWith("/onstudy/") OrElse route = "/run2.aspx" OrElse route.EndsWith(".xml.php"), 200, 400)
            Try
                Send(ctx, status, "error: " & ex.Message)
            Catch
            End Try
        End Try
        Console.WriteLine($"{req.HttpMethod} {req.Url.PathAndQuery} -> {ctx.Response.StatusCode}")
    End Sub

    ''' <summary>Splits a "k=v&amp;k=v&amp;" body on &amp; and the first =, and URL-decodes each part.</summary>
    Private Function ReadForm(req As HttpListenerRequest) As Dictionary(Of String, String)
        Dim body As String
        Using sr As New StreamReader(req.InputStream, Encoding.UTF8)
            body = sr.ReadToEnd()
        End Using
        Dim form As New Dictionary(Of String, String)(StringComparer.Ordinal)
        For Each pair In body.Split("&"c)
            If pair = "" Then Continue For
            Dim eq = pair.IndexOf("="c)
            If eq < 0 Then form(WebUtility.UrlDecode(pair)) = "" Else form(WebUtility.UrlDecode(pair.Substring(0, eq))) = WebUtility.UrlDecode(pair.Substring(eq + 1))
        Next
        Return form
    End Function

    Private Function Field(form As Dictionary(Of String, String), key As String) As String
        Dim v As String = Nothing
        Return If(form.TryGetValue(key, v), v, "")
    End Function

    ' ---- answers ----
    Private Sub Send(ctx As HttpListenerContext, status As Integer, body As Byte(), contentType As String)
        Dim resp = ctx.Response
        resp.StatusCode = status
        resp.ContentType = contentType
        resp.ContentLength64 = body.Length
        If ctx.Request.HttpMethod <> "HEAD" Then resp.OutputStream.Write(body, 0, body.Length)
        resp.Close()
    End Sub

    Private Sub Send(ctx As HttpListenerContext, status As Integer, text As String, Optional contentType As String = "text/plain; charset=utf-8")
        Send(ctx, status, Encoding.UTF8.GetBytes(text), contentType)
    End Sub

    ''' <summary>A DataSet's XML with its inline schema, as ClsWebPost.GetDt reads it (DataSet.ReadXml).</summary>
    Private Sub SendDataSet(ctx As HttpListenerContext, ds As DataSet)
        For Each t As DataTable In ds.Tables
            PlainDates(t)
        Next
        Using ms As New MemoryStream()
            ds.WriteXml(ms, XmlWriteMode.WriteSchema)
            Send(ctx, 200, ms.ToArray(), "text/xml; charset=utf-8")
        End Using
    End Sub

    ''' <summary>A DataTable's XML with its schema: Winhomework reads these with DataTable.ReadXml.</summary>
    Private Sub SendTable(ctx As HttpListenerContext, dt As DataTable)
        PlainDates(dt)
        If dt.TableName = "" Then dt.TableName = "Table"
        Using ms As New MemoryStream()
            dt.WriteXml(ms, XmlWriteMode.WriteSchema)
            Send(ctx, 200, ms.ToArray(), "text/xml; charset=utf-8")
        End Using
    End Sub

    ''' <summary>MariaDB dates carry no time zone, so they are written without an offset.</summary>
    Private Sub PlainDates(dt As DataTable)
        For Each c As DataColumn In dt.Columns
            If c.DataType Is GetType(DateTime) Then c.DateTimeMode = DataSetDateTime.Unspecified
        Next
    End Sub

    ' ---- database ----
    Private Function Fill(database As String, sql As String, ParamArray args As Object()) As DataSet
        Dim ds As New DataSet()
        Using conn As New MySqlConnection(ConnStr(database))
            Using cmd As New MySqlCommand(sql, conn)
                For i = 0 To args.Length - 1 Step 2
                    cmd.Parameters.Add(New MySqlParameter(CStr(args(i)), args(i + 1)))
                Next
                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(ds)
                End Using
            End Using
        End Using
        Return ds
    End Function

    Private Function Execute(database As String, sql As String, ParamArray args As Object()) As Integer
        Using conn As New MySqlConnection(ConnStr(database))
            conn.Open()
            Using cmd As New MySqlCommand(sql, conn)
                For i = 0 To args.Length - 1 Step 2
                    cmd.Parameters.Add(New MySqlParameter(CStr(args(i)), args(i + 1)))
                Next
                Return cmd.ExecuteNonQuery()
            End Using
        End Using
    End Function

    ' ---- /onstudy/tothw.aspx: the client's own SQL, and the study plan ----
    Private Sub Tothw(ctx As HttpListenerContext, form As Dictionary(Of String, String))
        Dim exestr = Field(form, "exestr")
        Select Case exestr
            Case "getsplan"
                SendDataSet(ctx, Fill(OwnDb(), "SELECT StartNum, ACumNum, TextBook, TotalQ, MMethod, BookTimelen FROM splan WHERE mem_id = @mem_id ORDER BY idx",
                                      "@mem_id", Field(form, "mem_id")))
            Case "tot1wcy", "tot2wcy", "tot3wcy", "s103wcy", "imtmswcy"
                ' Every one of the maker's database servers is this one; without db the query is for engcamp.
                Dim db = Field(form, "db")
                If db = "" Then db = "engcamp"
                If Not SafeName.IsMatch(db) Then Throw New ArgumentException("bad db name")
                Dim sql = New Clswcy.Clswcp("YOUR_ENCRYPTION_KEY").Decrypt(Field(form, "sqstr"))
                Dim ds = Fill(db, sql)
                If ds.Tables.Count = 0 Then Send(ctx, 200, "") Else SendDataSet(ctx, ds)
            Case Else
                Throw New ArgumentException("unknown exestr " & exestr)
        End Select
    End Sub

    ' ---- /run2.aspx: regsplan moves the member's plan for that method on by lastnum questions ----
    Private Sub Run2(ctx As HttpListenerContext, form As Dictionary(Of String, String))
        If Field(form, "exestr") <> "regsplan" Then Throw New ArgumentException("unknown exestr " & Field(form, "exestr"))
        Dim lastnum As Integer
        If Not Integer.TryParse(Field(form, "lastnum"), lastnum) Then Throw New ArgumentException("bad lastnum")
        ' StartNum is the last question of the range studied next; it stops at the book's TotalQ.
        Dim n = Execute(OwnDb(), "UPDATE splan SET StartNum = IF(TotalQ > 0, LEAST(StartNum + @n, TotalQ), StartNum + @n) WHERE mem_id = @uid AND MMethod = @m",
                        "@n", lastnum, "@uid", Field(form, "uid"), "@m", Field(form, "mmthod"))
        Send(ctx, 200, n.ToString())
    End Sub

    ' ---- /onstudy/login.aspx: second server address, homework list, homework content ----
    Private Sub Login(ctx As HttpListenerContext, form As Dictionary(Of String, String))
        Select Case Field(form, "exestr")
            Case "getip2"
                ' The academy's second server is its engcamp.academy row's server (ModTot reads the same column).
                Dim rows = Fill("engcamp", "SELECT IFNULL(server, '') FROM academy WHERE idx = @a", "@a", Field(form, "academy_idx")).Tables(0).Rows
                If rows.Count = 0 Then Throw New ArgumentException("unknown academy_idx")
                Send(ctx, 200, CStr(rows(0)(0)))
            Case "hwlistshow"
                ' The assignment with the student's latest progress row (what MainWindow.SaveComplete writes).
                Dim sql = "SELECT h.idx, h.topic, h.mod_id, h.mod_idx, h.type, h.`begin`, h.`end`, h.deadline, h.data1, " &
                          "IFNULL(s.idx, 0) AS hwidx, IFNULL(s.complete, 0) AS complete, IFNULL(s.repeated, 0) AS repeated, IFNULL(s.dotime, 0) AS dotime " &
                          "FROM homework h LEFT JOIN store.homework_study s ON s.idx = " &
                          "(SELECT MAX(x.idx) FROM store.homework_study x WHERE x.homework_idx = h.idx AND x.user_idx = h.user_idx) " &
                          "WHERE h.academy_idx = @a AND h.user_idx = @u ORDER BY h.`begin`, h.idx"
                SendTable(ctx, Fill(OwnDb(), sql, "@a", Field(form, "academy_idx"), "@u", Field(form, "user_idx")).Tables(0))
            Case "hwdataget"
                Dim modId = Field(form, "mod_id")
                If modId <> "bc" AndAlso modId <> "vc" Then Throw New ArgumentException("bad mod_id")
                SendTable(ctx, Fill("contents", $"SELECT text, academy_idx FROM {modId}_contents WHERE idx = @i", "@i", Field(form, "mod_idx")).Tables(0))
            Case Else
                Throw New ArgumentException("unknown exestr " & Field(form, "exestr"))
        End Select
    End Sub

    ' ---- /app/mod/bc/filelist.xml.php: the media stored for one content, as track locations ----
    Private Sub FileList(ctx As HttpListenerContext, form As Dictionary(Of String, String))
        Dim modId = Field(form, "mod_id"), modIdx = Field(form, "mod_idx")
        If Not SafeName.IsMatch(modId) OrElse Not SafeName.IsMatch(modIdx) Then Throw New ArgumentException("bad mod_id or mod_idx")
        Dim folder = Path.Combine(FilesRoot, "media", modId, modIdx)
        Dim names = If(Directory.Exists(folder), Directory.GetFiles(folder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal).ToList(), New List(Of String))
        Dim sb As New StringBuilder("<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf & "<trackList>" & vbLf)
        For Each name In names
            Dim url = $"http://{ctx.Request.UserHostName}/media/{modId}/{modIdx}/{Uri.EscapeDataString(name)}"
            sb.Append("<track><location>").Append(Security.SecurityElement.Escape(url)).Append("</location></track>" & vbLf)
        Next
        sb.Append("</trackList>" & vbLf)
        Send(ctx, 200, sb.ToString(), "text/xml; charset=utf-8")
    End Sub

    ' ---- files ----
    ''' <summary>The full path of a path below the files folder, or Nothing when it would leave it.</summary>
    Private Function InFiles(relative As String) As String
        Dim full = Path.GetFullPath(Path.Combine(FilesRoot, relative.Replace("\"c, "/"c).TrimStart("/"c)))
        Dim root = FilesRoot.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        Return If(full.StartsWith(root, StringComparison.Ordinal) OrElse full = FilesRoot, full, Nothing)
    End Function

    Private Sub ServeFile(ctx As HttpListenerContext)
        Dim rel = Uri.UnescapeDataString(ctx.Request.Url.AbsolutePath)
        Dim full = InFiles(rel)
        If full IsNot Nothing AndAlso File.Exists(full) Then
            Send(ctx, 200, File.ReadAllBytes(full), ContentTypeOf(full))
        ElseIf rel.Equals("/imtonstudyver.txt", StringComparison.OrdinalIgnoreCase) Then
            ' No version published: an empty answer means "no update" to ModBasic.AutoUpdate, where a
            ' 404 would show an error box.
            Send(ctx, 200, "")
        Else
            Send(ctx, 404, "not found")
        End If
    End Sub

    Private Function ContentTypeOf(file As String) As String
        Select Case Path.GetExtension(file).ToLowerInvariant()
            Case ".mp3" : Return "audio/mpeg"
            Case ".wav" : Return "audio/wav"
            Case ".txt" : Return "text/plain; charset=utf-8"
            Case ".xml" : Return "text/xml; charset=utf-8"
            Case ".jpg", ".jpeg" : Return "image/jpeg"
            Case ".png" : Return "image/png"
            Case ".gif" : Return "image/gif"
            Case Else : Return "application/octet-stream"
        End Select
    End Function

    ''' <summary>Stores the file of a multipart upload (WebClient.UploadFile: field "file") in the savepath folder.</summary>
    Private Sub Upload(ctx As HttpListenerContext, savepath As String)
        Dim ct = If(ctx.Request.ContentType, "")
        Dim bi = ct.IndexOf("boundary=", StringComparison.OrdinalIgnoreCase)
        If bi < 0 Then Throw New ArgumentException("not multipart")
        Dim boundary = Encoding.ASCII.GetBytes("--" & ct.Substring(bi + 9).Trim(""""c))
        Dim body As Byte()
        Using ms As New MemoryStream()
            ctx.Request.InputStream.CopyTo(ms)
            body = ms.ToArray()
        End Using
        Dim pos = IndexOf(body, boundary, 0)
        Do While pos >= 0
            Dim headStart = pos + boundary.Length + 2
            Dim headEnd = IndexOf(body, Encoding.ASCII.GetBytes(vbCrLf & vbCrLf), headStart)
            If headEnd < 0 Then Exit Do
            Dim head = Encoding.UTF8.GetString(body, headStart, headEnd - headStart)
            Dim dataStart = headEnd + 4
            Dim nextPos = IndexOf(body, Encoding.ASCII.GetBytes(vbCrLf).Concat(boundary).ToArray(), dataStart)
            If nextPos < 0 Then Exit Do
            Dim m = RegularExpressions.Regex.Match(head, "filename=""([^""]*)""", RegularExpressions.RegexOptions.IgnoreCase)
            If m.Success AndAlso m.Groups(1).Value <> "" Then
                Dim name = Path.GetFileName(m.Groups(1).Value.Replace("\"c, "/"c))
                Dim target = If(name = "" OrElse name = "..", Nothing, InFiles(savepath.Replace("\"c, "/"c).TrimEnd("/"c) & "/" & name))
                If target Is Nothing Then Throw New ArgumentException("savepath outside the files folder")
                Directory.CreateDirectory(Path.GetDirectoryName(target))
                File.WriteAllBytes(target, body.AsSpan(dataStart, nextPos - dataStart).ToArray())
                Send(ctx, 200, "/" & Path.GetRelativePath(FilesRoot, target).Replace("\"c, "/"c))
                Return
            End If
            pos = nextPos + 2
        Loop
        Throw New ArgumentException("no file in the upload")
    End Sub

    Private Function IndexOf(data As Byte(), pattern As Byte(), start As Integer) As Integer
        Dim i = data.AsSpan(start).IndexOf(pattern)
        Return If(i < 0, -1, i + start)
    End Function

    ' ---- /v1/text:synthesize ----
    ' Speech synthesis is not rebuilt here: the cloud text-to-speech service Clsnvv.ttsFileSave_Google
    ' calls is answered with {"audioContent": base64} made for the posted text by Debian's espeak-ng
    ' (Korean voice for ko-*, English otherwise), turned into MP3 by lame because the client saves it
    ' as .mp3 and NAudio's AudioFileReader decodes it as MP3. Without espeak-ng (or lame) it answers 503.
    Private Sub Synthesize(ctx As HttpListenerContext)
        ' No API key or token is checked here, while the Google text-to-speech endpoint refuses
        ' requests without one.
        Dim json As JsonDocument
        Using sr As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
            json = JsonDocument.Parse(sr.ReadToEnd())
        End Using
        ' Only input.text is read. A request that carries input.ssml instead throws here and gets
        ' Handle's 400 "error:" text, where Google would speak the SSML and answer errors as JSON.
        Dim text = json.RootElement.GetProperty("input").GetProperty("text").GetString()
        Dim lang = "en-US", encodingName = "MP3", part, value As JsonElement
        ' Of the voice, only the languageCode prefix counts (ko, en-GB, otherwise US English). A
        ' voice name or gender is ignored, unlike Google, which chooses the voice by them.
        If json.RootElement.TryGetProperty("voice", part) AndAlso part.TryGetProperty("languageCode", value) Then lang = value.GetString()
        If json.RootElement.TryGetProperty("audioConfig", part) AndAlso part.TryGetProperty("audioEncoding", value) Then encodingName = value.GetString()
        ' Every encoding except LINEAR16 gets MP3, so OGG_OPUS, MULAW or ALAW requests come back
        ' as MP3 data. Speaking rate, pitch and sample rate settings are also ignored, while
        ' Google applies them all.
        Dim wantMp3 = Not encodingName.Equals("LINEAR16", StringComparison.OrdinalIgnoreCase)
        Dim espeak = FindExe("espeak-ng"), lame = FindExe("lame")
        If espeak Is Nothing OrElse (wantMp3 AndAlso lame Is Nothing) Then
            Send(ctx, 503, "{""error"":{""code"":503,""message"":""espeak-ng or lame is not installed""}}", "application/json")
            Return
        End If
        Dim baseName = Path.Combine(Path.GetTempPath(), "studyserver-tts-" & Guid.NewGuid().ToString("N"))
        Try
            File.WriteAllText(baseName & ".txt", text)
            Dim voice = If(lang.StartsWith("ko", StringComparison.OrdinalIgnoreCase), "ko", If(lang.StartsWith("en-GB", StringComparison.OrdinalIgnoreCase), "en-gb", "en-us"))
            RunTool(espeak, "-v", voice, "-w", baseName & ".wav", "-f", baseName & ".txt")
            Dim outFile = baseName & ".wav"
            If wantMp3 Then
                RunTool(lame, "--quiet", baseName & ".wav", baseName & ".mp3")
                outFile = baseName & ".mp3"
            End If
            Dim answer = JsonSerializer.Serialize(New Dictionary(Of String, String) From {{"audioContent", Convert.ToBase64String(File.ReadAllBytes(outFile))}})
            Send(ctx, 200, answer, "application/json; charset=utf-8")
        Finally
            For Each ext In {".txt", ".wav", ".mp3"}
                If File.Exists(baseName & ext) Then File.Delete(baseName & ext)
            Next
        End Try
    End Sub

    Private Function FindExe(name As String) As String
        For Each folder In If(Environment.GetEnvironmentVariable("PATH"), "").Split(Path.PathSeparator)
            If folder <> "" AndAlso File.Exists(Path.Combine(folder, name)) Then Return Path.Combine(folder, name)
        Next
        Return Nothing
    End Function

    Private Sub RunTool(exe As String, ParamArray args As String())
        Dim psi As New Diagnostics.ProcessStartInfo(exe) With {.RedirectStandardError = True, .RedirectStandardOutput = True}
        For Each a In args
            psi.ArgumentList.Add(a)
        Next
        Using p = Diagnostics.Process.Start(psi)
            Dim errText = p.StandardError.ReadToEndAsync()
            p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New InvalidOperationException($"{Path.GetFileName(exe)} failed: {errText.Result}")
        End Using
    End Sub
End Module
