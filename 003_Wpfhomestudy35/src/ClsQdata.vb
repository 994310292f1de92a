''' <summary>
''' Loads quiz questions from the "qdb" MySQL database into DataTables, sets the shared test limits,
''' downloads the images and sounds that questions reference into a local data folder, and writes
''' scores and wrong-answer records back to other databases. Set_PrePare_Test stores TQCntLimit and
''' the time limits in Tset.Mod_Tset, and GetQ then uses TQCntLimit as its row limit, so the limit
''' must be set before GetQ runs. GetQ adds answer-tracking columns and passes the rows to
''' Get_MediaDn, which takes the book folder from Tset.Mod_Tset.nowSplanDtr. GetQ and the
''' constructor both keep a schema file, tq.xs, beside the executable, and the constructor loads it
''' into Tset.Mod_Tset.QdbAll.
''' </summary>
Public Class ClsQdata

    '우선시작
    Public Sub Set_PrePare_Test(BookCode As Double)

        Dim MyConnect As New ClsMysql
        MyConnect.Connection_103("qdb")

        Dim Sql As String
        ' Only the first matching row is read. The school id is quote-doubled for the SQL literal,
        ' and BookCode is inserted as a number.
        Sql = String.Format("Select *  From bookcode Where SchooTopID = '{0}' and idx = {1}", Replace(PreSchoolId_Var, "'", "''"), BookCode)
        If MyConnect.OpenRecordSetMy(Sql, "Table", "", "") Then

            If MyConnect.myDTable.Rows.Count > 0 Then
                ' A missing or non-positive TestQCnt falls back to 1000 questions.
                If DbVal(MyConnect.myDTable.Rows(0)("TestQCnt")) > 0 Then
                    Tset.Mod_Tset.TQCntLimit = DbVal(MyConnect.myDTable.Rows(0)("TestQCnt"))
                Else
                    Tset.Mod_Tset.TQCntLimit = 1000
                End If
                ' TestMin is in minutes and is stored as seconds. Zero or missing falls back to
                ' 300 seconds.
                If DbVal(MyConnect.myDTable.Rows(0)("TestMin")) > 0 Then
                    Tset.Mod_Tset.Test_TimeLimitSec = DbVal(MyConnect.myDTable.Rows(0)("TestMin")) * 60
                Else
                    Tset.Mod_Tset.Test_TimeLimitSec = 5 * 60
                End If

                ' Seconds per question. For example, 600 s and 20 questions give 30, while 300 s
                ' and 1000 questions give CInt(0.3) = 0. If the query fails or returns no row, the
                ' earlier shared values stay.
                Tset.Mod_Tset.Q1LimitSec = CInt(Tset.Mod_Tset.Test_TimeLimitSec / Tset.Mod_Tset.TQCntLimit)

            End If


        End If


    End Sub

    ''' <summary>
    ''' TargetDT is always replaced, so a failed query leaves the caller an empty table named
    ''' "Table".
    ''' </summary>
    Public Sub GetQ(SplanDtr As DataRow, ByRef TargetDT As DataTable)

        TargetDT = New DataTable("Table")
        Dim MyConnect As New ClsMysql
        MyConnect.Connection_103("qdb")

        Dim Qfrom As Double = SplanDtr("Start")

        Dim Qto As Double = SplanDtr("Last")
        Dim BookName As String = SplanDtr("TextBook")
        ' Start is clamped to at least 1. Last is not checked, so a Last below Start returns no
        ' rows.
        If Qfrom <= 0 Then Qfrom = 1

        Dim Sql As String
        ' Picks random rows in the numidx range and skips rows with a positive errcnt, which
        ' ErrSend increments. The result is capped at TQCntLimit.
        Sql = String.Format("Select bookdata.*  From bookdata Where (BookName = '{0}') and (numidx >= {1} and numidx <= {2}) and (errcnt <= 0 or errcnt is null) order by rand() limit {3}", {Replace(BookName, "'", "''"), Qfrom, Qto, Tset.Mod_Tset.TQCntLimit})
        If BookName = "자료해석" Then
            ' For this book the range is ignored. Two random halves with sharenum 0 and 1 are
            ' taken, each capped at TQCntLimit \ 2 (25 gives 12 each, 24 in total), and the
            ' sharenum 0 rows come first.
            Sql = String.Format("(Select bookdata.*  From bookdata Where (BookName = '{0}') and (errcnt <= 0 or errcnt is null) and sharenum = 0  order by rand() limit {3}) Union (Select bookdata.*  From bookdata Where (BookName = '{0}') and (errcnt <= 0 or errcnt is null) and sharenum = 1  order by rand() limit {3}) Order by sharenum", {Replace(BookName, "'", "''"), Qfrom, Qto, Tset.Mod_Tset.TQCntLimit \ 2})
        End If
        If MyConnect.OpenRecordSetMy(Sql, "Table", "", "") Then

            TargetDT = MyConnect.myDTable
            ' These columns hold the answering state and are later filled by the test screens.
            TargetDT.Columns.Add(New DataColumn("Qnum", Type.GetType("System.Int32")))
            TargetDT.Columns.Add(New DataColumn("O", Type.GetType("System.Int32")))
            TargetDT.Columns.Add(New DataColumn("Checked", Type.GetType("System.Boolean")))
            TargetDT.Columns.Add(New DataColumn("SAns", Type.GetType("System.String")))
            TargetDT.Columns.Add(New DataColumn("pt", Type.GetType("System.Int32")))
            Get_MediaDn(TargetDT)
        End If

        ' Rewrites the schema file that the constructor reads into QdbAll.
        TargetDT.WriteXmlSchema(My.Application.Info.DirectoryPath & "\tq.xs")

    End Sub

    ''' <summary>
    ''' Builds a four-phase vocabulary drill in TargetDt. Rows are copied by ItemArray position, so
    ''' TargetDt must have SourceDt's column order and an "idx" column.
    ''' </summary>
    Public Sub QdtToVocaTrain(SourceDt As DataTable, ByRef TargetDt As DataTable)

        TargetDt.Rows.Clear()

        ' "pt" is added to both tables so that the copied item arrays keep the same length and
        ' positions.
        If Not TargetDt.Columns.Contains("pt") Then TargetDt.Columns.Add(New DataColumn("pt", Type.GetType("System.Int32")))
        If Not SourceDt.Columns.Contains("pt") Then SourceDt.Columns.Add(New DataColumn("pt", Type.GetType("System.Int32")))


        ' Runs backwards so that RemoveAt does not skip rows. Rows with an empty Que are removed
        ' from the caller's SourceDt itself.
        For R = SourceDt.Rows.Count - 1 To 0 Step -1
            If DbNT(SourceDt.Rows(R)("Que"), "") = "" Then SourceDt.Rows.RemoveAt(R)
        Next

        Dim qchange As New ClsQchange
        Dim SDt As DataTable = SourceDt.Copy
        Dim SDtR As DataTable = SourceDt.Copy


        ' SDtR swaps Que and Ans so that later phases ask from the answer side.
        For Each dtr As DataRow In SDtR.Rows
            Dim Tq = DbNT(dtr("Que"), "")
            dtr("Que") = DbNT(dtr("Ans"), "")
            dtr("Ans") = Tq
        Next
        ' Mdt1 and Mdt2 are copied from the swapped rows before QwordToQobject_ForWord changes
        ' SDtR.
        Dim Mdt1 As DataTable = SDtR.Copy
        Dim Mdt2 As DataTable = SDtR.Copy

        qchange.QwordToQobject_ForWord(SDt, False)
        qchange.QwordToQobject_ForWord(SDtR, False)

        ' The same idx appears several times (three in phase 1, plus phases 2 to 4), so the key
        ' and the uniqueness must be dropped first.
        TargetDt.PrimaryKey = Nothing
        TargetDt.Columns("idx").Unique = False

        ' Phase pt=1: in Mdt1, Que holds the original answer and Ans the original question. The
        ' explanation is prefixed with the original answer, Que becomes the original question
        ' again, and each row is added three times.
        For Each dtr As DataRow In Mdt1.Rows
            dtr("QExplain") = dtr("Que") & Chr(13) & Chr(10) & dtr("QExplain")
            dtr("Que") = dtr("Ans")
            dtr("Qtype") = QtypeNum.vocamaster
            dtr("pt") = 1
            For I = 1 To 3
                TargetDt.Rows.Add(dtr.ItemArray)
            Next
        Next

        Dim dtr2 As DataRow
        For I = 0 To SDt.Rows.Count - 1
            dtr2 = SDt.Rows(I)
            ' Phase pt=2 uses the forward rows with their sound cleared.
            RandomQuestionfromdtr(dtr2, False)
            SDt.Rows(I)("pt") = 2
            SDt.Rows(I)("snd") = ""
            TargetDt.Rows.Add(SDt.Rows(I).ItemArray)
        Next
        SDt.Dispose()

        ' Phase pt=3 uses the reversed rows and keeps their sound.
        For I = 0 To SDtR.Rows.Count - 1
            dtr2 = SDtR.Rows(I)
            RandomQuestionfromdtr(dtr2, False)
            SDtR.Rows(I)("pt") = 3
            TargetDt.Rows.Add(SDtR.Rows(I).ItemArray)
        Next
        SDtR.Dispose()

        ' Phase pt=4 uses the reversed rows as vocamaster without the explanation change.
        For Each dtr As DataRow In Mdt2.Rows
            dtr("Qtype") = QtypeNum.vocamaster
            dtr("pt") = 4
            TargetDt.Rows.Add(dtr.ItemArray)
        Next
        Mdt2.Dispose()

    End Sub

    ''' <summary>
    ''' For each row, fetches the &lt;img src&gt; files found in Que and reports failures through
    ''' ErrSend, so that GetQ skips that question later.
    ''' </summary>
    Public Sub Get_MediaDn(ByRef Dtsource As DataTable)
        Dim dtr As DataRow
        For I As Integer = 0 To Dtsource.Rows.Count - 1
            dtr = Dtsource.Rows(I)
            If Get_media(dtr("Que"), Tset.Mod_Tset.nowSplanDtr("BookCode")) = False Then
                ErrSend(DbVal(dtr("idx")))
            End If

            ' On success, snd and img are rewritten with the book code as prefix. For example,
            ' book 12 and "\a.mp3" become "\12\a.mp3". The column is left unchanged when Dn
            ' returns False.
            If Dn("", Tset.Mod_Tset.nowSplanDtr("BookCode"), DbNT(dtr("snd"), "")) = True Then
                dtr("snd") = "\" & Tset.Mod_Tset.nowSplanDtr("BookCode") & DbNT(dtr("snd"), "")
            End If
            If Dn("", Tset.Mod_Tset.nowSplanDtr("BookCode"), DbNT(dtr("img"), "")) = True Then
                dtr("img") = "\" & Tset.Mod_Tset.nowSplanDtr("BookCode") & DbNT(dtr("img"), "")
            End If

        Next

    End Sub

    Private Sub ErrSend(idx As Double)
        Dim MyConnect As New ClsMysql
        MyConnect.Connection_103("qdb")
        ' {0} is the question idx and {1} is the report line. A null errcnt or errreport counts as
        ' 0 or as empty.
        Dim Sql As String = "update bookdata set errcnt = IFNULL(errcnt,0) + 1, errreport = concat(IFNULL(errreport,"""") , '{1}') Where idx = {0}"

        Sql = String.Format(Sql, idx, Replace(var_RealUsername, "'", "''") + "-" + Now.ToShortDateString + "-" + Replace("이미지 다운로드 오류", "'", "''") & Chr(13) & Chr(10))
        If MyConnect.OpenRecordSetMy(Sql, "Table", "", "") Then

        End If
    End Sub

    ''' <summary>
    ''' Returns True when the file already exists locally or downloads. Returns False when the path
    ''' leaves data\BookPath or the download throws.
    ''' </summary>
    Private Function Dn(UrlAddress As String, BookPath As String, DnFilePath As String) As Boolean
        Dim T As String = My.Application.Info.DirectoryPath & "\data\" & BookPath & DnFilePath

        ' Rejects relative paths such as "..\x" that would resolve outside the book folder.
        If DnFilePath <> "" AndAlso Not IsInsideFolder(My.Application.Info.DirectoryPath & "\data\" & BookPath & "\", T) Then Return False

        If FC.FileReal(T) Then Return True

        Dim wClient As New System.Net.WebClient : Dim HomeAddress As String = "http://" & WinServerIP

        ' Creates the book folder and any subfolder in the file path before the empty-path exit.
        FC.MakeDIR(My.Application.Info.DirectoryPath & "\data\" & BookPath & "\")
        If FC.PathExists(CW.OnlyFolderName(T)) = False Then FC.MakeDIR(CW.OnlyFolderName(T))
        ' An empty path ends here and returns the default False.
        If DnFilePath = "" Then Exit Function
        If FC.FileReal(T) = False Then
            Try
                wClient.DownloadFile(HomeAddress & Replace(DnFilePath, "\", "/"), T)
                Return True
            Catch ex As Exception
                Return False
            End Try

        End If


    End Function

    ''' <summary>
    ''' The result starts True. It becomes False on any unsafe path or failed download, but the loop
    ''' still tries the remaining images.
    ''' </summary>
    Private Function Get_media(intext As String, BookPath As String) As Boolean
        Get_media = True


        FC.MakeDIR(My.Application.Info.DirectoryPath & "\data\" & BookPath & "\")
        ' Element 0 is the text before the first tag, so the loop starts at 1.
        Dim mArray() As String = Split(intext, "<img src")
        If UBound(mArray) > 0 Then
            Dim wClient As New System.Net.WebClient : Dim HomeAddress As String = "http://" & WinServerIP & "/"
            For I As Integer = 1 To UBound(mArray)
                Dim T = CW.GulFindOut(mArray(I), "=", ">")
                If T <> "" AndAlso Not IsInsideFolder(My.Application.Info.DirectoryPath & "\data\" & BookPath & "\", My.Application.Info.DirectoryPath & "\data\" & BookPath & "\" & T) Then
                    Get_media = False
                ElseIf T <> "" Then

                    If FC.FileReal(My.Application.Info.DirectoryPath & "\data\" & BookPath & "\" & T) = False Then
                        Try
                            wClient.DownloadFile(HomeAddress & "media/" & PreSchoolId_Var & "/" & BookPath.Replace("\", "/") & "/" & T, My.Application.Info.DirectoryPath & "\data\" & BookPath & "\" & T)
                        Catch ex As Exception
                            Get_media = False
                        End Try
                    End If

                End If


            Next
        End If


    End Function

    ''' <summary>
    ''' GetFullPath resolves ".." segments. The trailing separator stops "data\12" from matching
    ''' "data\123\...".
    ''' </summary>
    Private Function IsInsideFolder(baseFolder As String, filePath As String) As Boolean
        Try
            Dim baseFull As String = System.IO.Path.GetFullPath(baseFolder)
            If Not baseFull.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then baseFull &= System.IO.Path.DirectorySeparatorChar
            Dim fileFull As String = System.IO.Path.GetFullPath(filePath)
            ' The comparison ignores case. Invalid paths throw and return False.
            Return fileFull.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts one row into userstore's result table with the server's now() as ctime. Text values
    ''' are quote-doubled and numbers are inlined.
    ''' </summary>
    Public Function Save_Result(mark As Double, studytime As Double, OCnt As Integer, XCnt As Integer, TCnt As Integer, getpont As Double, BookName As String, pg As Double, bcode As Double) As Boolean
        Save_Result = False
        Dim Sql As String

        Sql = String.Format("INSERT INTO result (userid, mark, studytime, ctime,SchooTopID, ClassName,OCnt,XCnt,TCnt,getpoint,BookName,pg,bookcode, NameIndex) VALUES('{0}', {1}, {2}, now(), '{3}', '{4}',{5},{6},{7},{8},'{9}',{10}, {11},'{12}');",
                            {Replace(var_RealUsername, "'", "''"), mark, studytime, Replace(PreSchoolId_Var, "'", "''"), Replace(Tset.Mod_Tset.var_ClassName, "'", "''"), OCnt, XCnt, TCnt, getpont, BookName.Replace("'", "''"), pg, bcode, Replace(Tset.Mod_Tset.nowNameindex, "'", "''")})

        Dim MyConnect As New ClsMysql
        MyConnect.Connection_103("userstore")

        If MyConnect.OpenRecordSetMy(Sql, "Table", "", "") = True Then
            Save_Result = True
        Else
            MsgBox("성적 저장실패 ", MsgBoxStyle.Critical)
        End If

    End Function

    ''' <summary>
    ''' qidx is a comma-separated list of question ids. The school id is userid without its last
    ''' four characters, so "abc1234" gives "abc".
    ''' </summary>
    Public Sub RegOdab(qidx As String, userid As String)
        ' A userid of four or fewer characters, or an empty list, writes nothing.
        If userid.Length <= 4 Or qidx = "" Then Exit Sub
        Dim Qidx_Array As String() = Split(qidx, ",")
        Dim Pre_UserID As String = Mid(userid, 1, userid.Length - 4)

        Dim Sql As String = ""
        If UBound(Qidx_Array) >= 0 Then
            For I As Integer = 0 To UBound(Qidx_Array)
                qidx = Qidx_Array(I)
                ' Non-numeric entries are skipped because qidx is inlined unquoted. All inserts go
                ' to the server as one batch.
                If qidx <> "" And IsNumeric(qidx) Then Sql = Sql & String.Format("insert into odaball (schootopid, userid, regdate, qidx) values ('{0}','{1}',now(), {2} );", Replace(Pre_UserID, "'", "''"), Replace(userid, "'", "''"), qidx)
            Next
        Else
            Sql = String.Format("insert into odaball (schootopid, userid, regdate, qidx) values ('{0}','{1}',now(), {2} );", Replace(Pre_UserID, "'", "''"), Replace(userid, "'", "''"), qidx)
        End If
        If Sql <> "" Then
            Dim MyConnect As New ClsMysql
            MyConnect.Connection_103("imtstore")

            MyConnect.OpenRecordSetMy(Sql, "imtstore", "", "")
            MyConnect.CloseRecordSet()
        End If


    End Sub

    Public Sub New()

        ' When the schema file is absent, it is generated from one bookdata row plus the same
        ' added columns that GetQ uses.
        If FC.FileReal(My.Application.Info.DirectoryPath & "\tq.xs") = False Then
            Dim MyConnect As New ClsMysql
            MyConnect.Connection_103("qdb")

            Dim Sql As String
            Sql = String.Format("Select bookdata.*  From bookdata limit 1")
            If MyConnect.OpenRecordSetMy(Sql, "Table", "", "") Then
                With MyConnect.myDTable

                    .TableName = "qdb"
                    .Columns.Add(New DataColumn("Qnum", Type.GetType("System.Int32")))
                    .Columns.Add(New DataColumn("O", Type.GetType("System.Int32")))
                    .Columns.Add(New DataColumn("Checked", Type.GetType("System.Boolean")))
                    .Columns.Add(New DataColumn("SAns", Type.GetType("System.String")))
                    .Columns.Add(New DataColumn("pt", Type.GetType("System.Int32")))

                    .WriteXmlSchema(My.Application.Info.DirectoryPath & "\tq.xs")
                End With
            End If
        End If



        ' Loads the schema into the shared QdbAll, creating the table if needed. If the file
        ' cannot be read it is deleted, so the next construction rebuilds it.
        If FC.FileReal(My.Application.Info.DirectoryPath & "\tq.xs") Then
            Try
                If Tset.Mod_Tset.QdbAll Is Nothing Then
                    Tset.Mod_Tset.QdbAll = New DataTable
                    Tset.Mod_Tset.QdbAll.TableName = "qdb"
                End If
                Tset.Mod_Tset.QdbAll.ReadXmlSchema(My.Application.Info.DirectoryPath & "\tq.xs")
            Catch ex As Exception
                FC.DeleteFile(My.Application.Info.DirectoryPath & "\tq.xs")
            End Try

        End If


    End Sub

End Class
