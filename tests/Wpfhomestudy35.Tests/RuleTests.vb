Imports Wpfhomestudy35
Imports Wpfhomestudy35.Tset

' Rules of ModBasic, Tset.Mod_Tset, ClsWord and ClsSqlMaker that run without WPF.
' Reading any ModBasic field starts its initializer, which builds a WPF window, so only the
' functions whose path touches no module field are tested here. Bc_Step_AnsCnt, ModBasic.AnsClean
' and RandomQuestion go through ModBasic.CW and are left out for that reason.

Public Class ModBasicRuleTests

    <Fact>
    Public Sub Utf8length_CountsUtf8Bytes()
        ' Counts UTF-8 bytes and returns a Double: "" is 0, ASCII is 1 byte per character, and
        ' each Hangul syllable is 3 bytes, so "가나" is 6.
        Assert.Equal(0.0, ModBasic.Utf8length(""))
        Assert.Equal(3.0, ModBasic.Utf8length("abc"))
        Assert.Equal(6.0, ModBasic.Utf8length("가나"))
    End Sub

    <Fact>
    Public Sub hwWrap_WritesPhpSerializedStringWithByteLength()
        ' The result has the shape s:<length>:"<text>";. The 12 is the character count of
        ' {"count": 1} when it is written out.
        Assert.Equal("s:12:""{""count"": 1}"";", ModBasic.hwWrap("{""count"": 1}"))
        ' The length is in UTF-8 bytes, as PHP counts it: 8 ASCII bytes plus 2 Hangul of 3 bytes.
        Assert.Equal("s:14:""{""n"":""철수""}"";", ModBasic.hwWrap("{""n"":""철수""}"))
    End Sub

    <Fact>
    Public Sub hwStrip_ReturnsTheJsonThatHwWrapWrapped()
        ' Multi-line, indented JSON with Hangul and ":" inside values, as JObject.ToString writes it.
        Dim json As String = "{" & vbCrLf & "  ""count"": 3," & vbCrLf & "  ""name"": ""단어:1""," & vbCrLf & "  ""time"": ""12:30""" & vbCrLf & "}"
        ' The round trip must keep the line breaks, indentation, quotes and the colons inside
        ' values intact.
        Assert.Equal(json, ModBasic.hwStrip(ModBasic.hwWrap(json)))
    End Sub

    <Fact>
    Public Sub hwWrap_OfWrappedText_RewrapsWithRecountedLength()
        ' Wrapping is idempotent. Already wrapped text is unwrapped and wrapped again, and a wrong
        ' length such as 99 is replaced by the recounted 12.
        Dim once As String = ModBasic.hwWrap("{""count"": 1}")
        Assert.Equal(once, ModBasic.hwWrap(once))
        Assert.Equal(once, ModBasic.hwWrap("s:99:""{""count"": 1}"";"))
    End Sub

    <Fact>
    Public Sub hwWrapAndStrip_InputOutsideTheFormat_GiveEmpty()
        ' Two characters or fewer are not wrapped (why hwStrip(hwWrap("a")) is "").
        Assert.Equal("", ModBasic.hwWrap("ab"))
        ' Plain JSON without the "s:" header is not unwrapped; Winhomework skips "" results.
        Assert.Equal("", ModBasic.hwStrip("{""count"": 1}"))
    End Sub

    <Fact>
    Public Sub DbNT_NullsGiveTheFallback_ValuesGiveTheirText()
        ' DBNull and Nothing both give the fallback, which is "" when none is passed. Any other
        ' value gives its text, so 12 becomes "12".
        Assert.Equal("", ModBasic.DbNT(DBNull.Value))
        Assert.Equal("없음", ModBasic.DbNT(DBNull.Value, "없음"))
        Assert.Equal("없음", ModBasic.DbNT(Nothing, "없음"))
        Assert.Equal("12", ModBasic.DbNT(12, "없음"))
        Assert.Equal("abc", ModBasic.DbNT("abc", "없음"))
    End Sub

    <Fact>
    Public Sub DbVal_NullsGiveZero_NumbersAndNumericTextConvert()
        ' DBNull and Nothing both give 0. Numbers and numeric text convert to Double.
        Assert.Equal(0.0, ModBasic.DbVal(DBNull.Value))
        Assert.Equal(0.0, ModBasic.DbVal(Nothing))
        Assert.Equal(42.0, ModBasic.DbVal(42))
        Assert.Equal(7.0, ModBasic.DbVal("7"))
    End Sub

    <Fact>
    Public Sub DbBool_NullsGiveFalse_ValuesConvert()
        ' DBNull and Nothing both give False. 1 and 0 convert to True and False, and the text
        ' "True" is parsed.
        Assert.False(ModBasic.DbBool(DBNull.Value))
        Assert.False(ModBasic.DbBool(Nothing))
        Assert.True(ModBasic.DbBool(1))
        Assert.False(ModBasic.DbBool(0))
        Assert.True(ModBasic.DbBool("True"))
    End Sub
End Class

Public Class ModTsetRuleTests

    ' The same rule is written twice, in ModBasic and in Mod_Tset.
    <Theory>
    <InlineData("ModBasic")>
    <InlineData("Mod_Tset")>
    Public Sub RandomQuestionGetAnsswer_NumbersTheMarkedChoice(impl As String)
        ' Picks one implementation per InlineData row, so both copies are run against the same
        ' cases.
        Dim getAns As Func(Of String, String) =
            If(impl = "ModBasic", Function(s) ModBasic.RandomQuestionGetAnsswer(s), Function(s) Mod_Tset.RandomQuestionGetAnsswer(s))
        ' The text is split at each brace. Segment 0 is the stem, and "!!" sits on the second
        ' choice, which gives "정답 : 2".
        Assert.Equal("정답 : 2", getAns("알맞은 것은? {apple {!!banana {cherry"))
        ' The full-width brace is a separator too.
        Assert.Equal("정답 : 3", getAns("알맞은 것은? ｛apple ｛banana ｛cherry!!"))
        ' With no marker in any choice the result is "".
        Assert.Equal("", getAns("알맞은 것은? {apple {banana"))
        ' A marker in the stem (segment 0) is not a choice.
        Assert.Equal("", getAns("!!알맞은 것은? {apple {banana"))
    End Sub

    <Fact>
    Public Sub Get_RoundNum_MapsZeroToNine_OthersEmpty()
        ' 0 through 9 map to their circled forms. Any value outside that range, such as 10 or -1,
        ' gives "".
        Assert.Equal("⓪", Mod_Tset.Get_RoundNum(0))
        Assert.Equal("①", Mod_Tset.Get_RoundNum(1))
        Assert.Equal("⑤", Mod_Tset.Get_RoundNum(5))
        Assert.Equal("⑨", Mod_Tset.Get_RoundNum(9))
        Assert.Equal("", Mod_Tset.Get_RoundNum(10))
        Assert.Equal("", Mod_Tset.Get_RoundNum(-1))
    End Sub

    <Fact>
    Public Sub isRoundNum_TrueOnlyForCircledNumerals()
        ' Each of the ten circled numerals ⓪ to ⑨ returns True.
        For Each c As String In {"①", "②", "③", "④", "⑤", "⑥", "⑦", "⑧", "⑨", "⓪"}
            Assert.True(Mod_Tset.isRoundNum(c), c)
        Next
        ' ASCII digits, letters and ⑩ return False.
        Assert.False(Mod_Tset.isRoundNum("1"))
        Assert.False(Mod_Tset.isRoundNum("a"))
        Assert.False(Mod_Tset.isRoundNum("⑩"))
    End Sub

    <Fact>
    Public Sub ChangeRoundToGal_MarksAnswerAndTurnsOneToFiveIntoBraces()
        Dim q As String = "알맞은 것은? ①apple ②banana ③cherry ⑥extra"
        ' Only ① to ⑤ become "{", so ⑥ is left as it is. "!!" goes after the brace that replaces
        ' the answer's numeral, here ②.
        Mod_Tset.ChangeRoundToGal(q, 2)
        Assert.Equal("알맞은 것은? {apple {!!banana {cherry ⑥extra", q)

        ' Numerals ①–⑤ in the stem become separators as well.
        Dim q2 As String = "③번을 보고 ①yes ②no"
        ' The ③ in the stem becomes a brace, but the marker still follows ①, the numeral that
        ' matches the answer, rather than the first brace in the text.
        Mod_Tset.ChangeRoundToGal(q2, 1)
        Assert.Equal("{번을 보고 {!!yes {no", q2)
    End Sub

    <Fact>
    Public Sub AnsClean_TrimsPiecesOfMarkedChoice_OtherwiseTrimsOnly()
        ' The marker and its choice are trimmed separately and then joined, so " !! apple "
        ' becomes "!!apple".
        Assert.Equal("!!apple", Mod_Tset.AnsClean(" !! apple "))
        ' "!!" appears here but not at the start, so the text is only trimmed at both ends.
        Assert.Equal("pear !! x", Mod_Tset.AnsClean("  pear !! x  "))
    End Sub

    <Fact>
    Public Sub Bc_Step_AnsGet_KeepsTaggedLettersAndBlanksTheRest()
        ' The tag characters are removed, the tagged text is kept, and every other character
        ' becomes one space. "I " becomes two spaces and " it" becomes three.
        Assert.Equal("  like   ", Mod_Tset.Bc_Step_AnsGet("I [like] it", "[", "]"))
        ' "나는 " becomes 3 spaces and "를 정말 " becomes 5.
        Assert.Equal("   사과     좋아", Mod_Tset.Bc_Step_AnsGet("나는 <사과>를 정말 <좋아>", "<", ">"))
        ' Punctuation inside the tags is blanked as well.
        Assert.Equal("    don t", Mod_Tset.Bc_Step_AnsGet("You [don't]", "[", "]"))
    End Sub

    <Fact>
    Public Sub Bc_Step_AnsGet_UntaggedText_KeepsOrBlanksWholeWords()
        Dim sentence As String = "one two three four five six seven eight nine ten eleven twelve"
        Dim words() As String = sentence.Split(" "c)
        ' Calling Rnd with a negative argument just before Randomize with a number makes the
        ' random sequence repeat, so the kept and blanked words are the same on every run.
        Rnd(-1)
        Randomize(7)
        Dim result As String = Mod_Tset.Bc_Step_AnsGet(sentence, "[", "]")
        ' Without tags the length is kept. Each word is either copied or replaced by spaces of its
        ' own length.
        Assert.Equal(sentence.Length, result.Length)
        Dim kept As Integer = 0
        Dim pos As Integer = 0
        For Each w In words
            Dim piece As String = result.Substring(pos, w.Length)
            Assert.True(piece = w OrElse piece = New String(" "c, w.Length), piece)
            If piece = w Then kept += 1
            pos += w.Length + 1
        Next
        ' For this seed at least one word is kept and at least one is blanked.
        Assert.InRange(kept, 1, words.Length - 1)
    End Sub
End Class

Public Class ClsWordRuleTests
    ''' <summary>
    ''' xUnit creates a new test class instance per test, so each test gets its own ClsWord.
    ''' </summary>
    Private ReadOnly cw As New ClsWord

    <Fact>
    Public Sub linetrim_DropsTabsCrAndBlankLines()
        ' Tabs and blank or space-only lines are dropped, a lone LF becomes CRLF, and line breaks
        ' at both ends are removed. The inner spaces of "  second  " are kept.
        Dim txt As String = vbCrLf & "first" & vbTab & vbCrLf & "   " & vbCrLf & "  second  " & vbLf & vbLf & "third" & vbCrLf
        Assert.Equal("first" & vbCrLf & "  second  " & vbCrLf & "third", cw.linetrim(txt))
        Dim txt2 As String = " first " & vbCrLf & "  second  "
        ' With True, "  second  " comes back as "second", while " first " keeps its spaces.
        Assert.Equal(" first " & vbCrLf & "second", cw.linetrim(txt2, True))
        ' Empty input gives "".
        Assert.Equal("", cw.linetrim(""))
    End Sub

    <Fact>
    Public Sub LRvbcrlf_StripsBothEnds_RvbcrlfOnlyTheRight()
        ' LRvbcrlf strips the CR and LF characters at both ends, including a lone vbCr followed by
        ' vbLf. The CRLF between "a" and "b" is kept.
        Assert.Equal("a" & vbCrLf & "b", cw.LRvbcrlf(vbCrLf & vbLf & "a" & vbCrLf & "b" & vbCr & vbLf))
        ' Rvbcrlf strips only the trailing break and keeps the leading one.
        Assert.Equal(vbCrLf & "a", cw.Rvbcrlf(vbCrLf & "a" & vbCrLf))
    End Sub

    <Fact>
    Public Sub GulFindOut_ReturnsTextBetweenWords()
        ' Returns the text between the first "=" and the ">" after it.
        Assert.Equal("""pic.png""", cw.GulFindOut("<img src=""pic.png"">", "=", ">"))
        ' Empty LastWord gives everything after FirstWord (as TotJsonLengthTrim uses it).
        Assert.Equal("{""a"":1}"";", cw.GulFindOut("s:7:""{""a"":1}"";", ":" & Chr(34), ""))
        ' If either word is missing, the result is "".
        Assert.Equal("", cw.GulFindOut("no tags", "[", "]"))
        Assert.Equal("", cw.GulFindOut("a[b", "[", "]"))
    End Sub

    <Fact>
    Public Sub sectime_FormatsMilliseconds()
        ' 110300 ms is 1 min 50.3 s, shown as "[0:01:50.3]". 3725000 ms is 1 h 2 min 5 s. Passing
        ' True gives only minutes and seconds.
        Assert.Equal("[0:01:50.3]", cw.sectime(110300))
        Assert.Equal("[1:02:05.0]", cw.sectime(3725000))
        Assert.Equal("[01:50]", cw.sectime(110300, True))
    End Sub

    <Fact>
    Public Sub oneline_JoinsLinesWithSpaceOrNothing()
        ' Line breaks become a space, or nothing when True is passed.
        Assert.Equal("a b", cw.oneline("a" & vbCrLf & "b"))
        Assert.Equal("ab", cw.oneline("a" & vbCrLf & "b", True))
    End Sub

    <Fact>
    Public Sub hlen_AsciiCountsOne_HangulCountsMore()
        Assert.Equal(0.0, cw.hlen(""))
        Assert.Equal(5.0, cw.hlen("hello"))
        ' Clsnvv treats hlen = Length as "plain ASCII"; Hangul must break that equality.
        Assert.True(cw.hlen("안녕") > "안녕".Length)
    End Sub

    <Fact>
    Public Sub FontCut_CutsPastMaxWidthAndAddsDots()
        ' Text longer than the limit is cut and gets "..". For a limit of 5 the cut leaves six
        ' letters. Text within the limit is returned as it is, and Nothing gives "".
        Assert.Equal("abcdef..", cw.FontCut("abcdefgh", 5))
        Assert.Equal("abc", cw.FontCut("abc", 5))
        Assert.Equal("", cw.FontCut(Nothing, 5))
    End Sub

    <Fact>
    Public Sub OnlyFolderName_ReturnsFolderWithoutTrailingBackslash()
        ' Everything before the last backslash is returned. A root path gives "C:" or "\", and a
        ' bare file name gives "".
        Assert.Equal("C:\a", cw.OnlyFolderName("C:\a\b.mp3"))
        Assert.Equal("C:", cw.OnlyFolderName("C:\b.mp3"))
        Assert.Equal("\", cw.OnlyFolderName("\b.mp3"))
        Assert.Equal("", cw.OnlyFolderName("b.mp3"))
    End Sub

    <Fact>
    Public Sub OnlyUrlFileName_TakesPartAfterLastSlash()
        ' Takes the text after the last "/". True drops the extension, and a name with no "/" is
        ' returned whole.
        Assert.Equal("word01.mp3", cw.OnlyUrlFileName("http://host/snd/word01.mp3"))
        Assert.Equal("word01", cw.OnlyUrlFileName("http://host/snd/word01.mp3", True))
        Assert.Equal("word01.mp3", cw.OnlyUrlFileName("word01.mp3"))
    End Sub

    <Fact>
    Public Sub RemoveSpecialCharacters_KeepsLettersDigitsAndHangulSyllables()
        ' The apostrophe, the spaces, "!" and the lone jamo ㄱ are all removed, while letters,
        ' digits and the syllables 사과 are kept.
        Assert.Equal("Dont2사과", cw.RemoveSpecialCharacters("Don't 2 사과ㄱ!"))
    End Sub

    <Fact>
    Public Sub StripOnlyChar_ReplacesListedPunctuationOnly()
        Dim txt As String = "don't! (a-b) [x]_y:z;""q""+"
        ' txt is changed in place. The apostrophe, "!", parentheses, "-", brackets and "_" are
        ' removed, while spaces, ":", ";", quotes and "+" are left.
        cw.StripOnlyChar(txt)
        Assert.Equal("dont ab xy:z;""q""+", txt)
        Dim txt2 As String = "a.b,c"
        ' A replacement can be passed; here "." and "," each become a space.
        cw.StripOnlyChar(txt2, " ")
        Assert.Equal("a b c", txt2)
    End Sub

    <Fact>
    Public Sub GulFindOut_LastWordInsideFirstWord_SearchesAfterFirstWord()
        ' The search for "]" starts after "[a]", so the "]" inside the first word is not used and
        ' "b" is returned.
        Assert.Equal("b", cw.GulFindOut("[a]b]", "[a]", "]"))
    End Sub

    <Fact>
    Public Sub StripTag_KeepsPlainTextAndTextAfterAnEntity()
        Assert.Equal("plain text", cw.StripTag("plain text"))
        ' Tags are removed, and the entity "&amp;" is removed without replacement, which leaves
        ' two spaces between Tom and Jerry.
        Assert.Equal("Tom  Jerry ran", cw.StripTag("<b>Tom &amp; Jerry</b> ran"))
    End Sub

    <Fact>
    Public Sub StripOldTag_KeepsTextAfterAnEntity()
        Assert.Equal("Tom  Jerry ran", cw.StripOldTag("<b>Tom &amp; Jerry</b> ran"))
    End Sub

    <Fact>
    Public Sub ReadLrcFile_EmptyOrShortName_GivesEmpty()
        ' Names that are empty or one character long give "" for the file's text.
        Assert.Equal("", cw.ReadLrcFile(""))
        Assert.Equal("", cw.ReadLrcFile("a"))
    End Sub

    <Fact>
    Public Sub TimeToMinDB_TwelveOClockHour()
        ' The result is minutes since midnight. 오후 (PM) 12:30 is 12×60+30=750, 오전 (AM) 12:30 is
        ' the midnight hour, so 30, and 오후 3:20 is 15×60+20=920.
        Assert.Equal(750, cw.TimeToMinDB("오후 12:30:00"))
        Assert.Equal(30, cw.TimeToMinDB("오전 12:30:00"))
        Assert.Equal(920, cw.TimeToMinDB("오후 3:20:00"))
    End Sub

    <Fact>
    Public Sub WordLineSort_BreaksAtTheWidth()
        ' At width 6 the line breaks after "bbb", and the first line comes back with a leading
        ' space.
        Assert.Equal(" aaa bbb" & vbCrLf & "ccc ddd", cw.WordLineSort("aaa bbb ccc ddd", 6))
    End Sub

    <Fact>
    Public Sub wordcutsort_HangulPiecesDoNotRepeat()
        Dim s As String = "가나다라마바사아자차카타파하"
        ' With the line breaks removed the result equals the input, so no syllable is repeated or
        ' dropped across the pieces.
        Assert.Equal(s, Replace(cw.wordcutsort(s, 16), vbNewLine, ""))
    End Sub

    <Fact>
    Public Sub MakeAutoWrap_KeepsEveryLineOfAToken()
        Dim txt As String = "one two" & vbCrLf & "three" & vbCrLf & "four five"
        ' Lines that already fit in width 40 keep their own breaks; only the first line gains a
        ' leading space.
        Assert.Equal(" one two" & vbCrLf & "three" & vbCrLf & "four five", cw.MakeAutoWrap(40, txt))
    End Sub

    <Fact>
    Public Sub OnlyNunmber_SkipsNonDigits()
        ' Only the digit characters are kept, in order.
        Assert.Equal("12", cw.OnlyNunmber("a1 2b"))
    End Sub
End Class

Public Class ClsSqlMakerRuleTests

    <Fact>
    Public Sub Get_InsertSql_ListsColumnsInOrderWithTypedValues()
        Dim csm As New ClsSqlMaker("use_log", "", Nothing)
        csm.SetItem("user_idx", "O'Brien")
        csm.SetItem("ip", 0)
        csm.SetItem("done", True)
        csm.SetItem("skip", False)
        csm.SetItem("mtime", "NOW()")
        ' Columns appear in the order they were set. Text is quoted with its ' escaped as \', 0
        ' stays a number, True and False become 1 and 0, and "NOW()" becomes an unquoted now().
        Assert.Equal("Insert into use_log (user_idx, ip, done, skip, mtime) VALUES ('O\'Brien', 0, 1, 0, now());", csm.Get_InsertSql())
        ' The items are used up by the call.
        Assert.Equal("", csm.Get_InsertSql())
    End Sub

    <Fact>
    Public Sub Get_UpdateSql_SetsPairsAndConsumesWhereAndItems()
        Dim csm As New ClsSqlMaker("homework_study", "idx = 5", Nothing)
        csm.SetItem("complete", 100)
        csm.SetItem("day", "2024-03-05")
        ' WhereStr is put in parentheses after Where. The call then clears both WhereStr and the
        ' items, which the next two asserts show.
        Assert.Equal("Update homework_study Set complete = 100, day = '2024-03-05' Where (idx = 5);", csm.Get_UpdateSql())
        Assert.Equal("", csm.WhereStr)
        Assert.Equal("", csm.Get_InsertSql())
    End Sub

    <Fact>
    Public Sub SetItem_SameColumnAgain_KeepsLatestAtTheEnd_RemoveItemDrops()
        Dim csm As New ClsSqlMaker("vc_study", "", Nothing)
        csm.SetItem("a", 1)
        csm.SetItem("b", 2)
        csm.SetItem("c", 3)
        csm.SetItem("a", 9)
        csm.RemoveItem("c")
        ' Setting "a" again moves it to the end with its new value 9, and RemoveItem drops "c".
        Assert.Equal("Insert into vc_study (b, a) VALUES (2, 9);", csm.Get_InsertSql())
    End Sub

    <Fact>
    Public Sub DateValue_1900SentinelBecomesNow_OtherDatesAreCast()
        Dim csm As New ClsSqlMaker("t", "", Nothing)
        csm.SetItem("d", New Date(1900, 1, 1))
        ' 1900-01-01 is written as now().
        Assert.Equal("Insert into t (d) VALUES (now());", csm.Get_InsertSql())
        ' The date text comes from the short date pattern; pin the culture to keep it stable.
        Dim saved As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
        Try
            Globalization.CultureInfo.CurrentCulture = Globalization.CultureInfo.InvariantCulture
            csm.SetItem("d", New Date(2024, 3, 5, 15, 20, 0))
            ' Any other date is written as a CAST of its short date and time text, shown here
            ' under the invariant culture.
            Assert.Equal("Insert into t (d) VALUES (CAST('03/05/2024 15:20:00' AS datetime));", csm.Get_InsertSql())
        Finally
            Globalization.CultureInfo.CurrentCulture = saved
        End Try
    End Sub

    <Fact>
    Public Sub SetItem_WithRow_SkipsUnchangedBooleanAndWritesChangesToRow()
        Dim dt As New DataTable
        dt.Columns.Add("flag", GetType(Boolean))
        dt.Columns.Add("name", GetType(String))
        Dim row As DataRow = dt.NewRow
        row("flag") = True
        row("name") = DBNull.Value
        dt.Rows.Add(row)

        Dim csm As New ClsSqlMaker("t", "idx = 1", row)
        csm.SetItem("flag", True)
        ' The row already holds True, so setting the same Boolean adds no item, and Get_InsertSql
        ' returns "".
        Assert.Equal("", csm.Get_InsertSql())

        csm.SetItem("flag", False)
        csm.SetItem("name", "kim")
        Assert.Equal("Insert into t (flag, name) VALUES (0, 'kim');", csm.Get_InsertSql())
        ' Values that differ from the row are both put into the SQL and written into the row.
        Assert.False(CBool(row("flag")))
        Assert.Equal("kim", CStr(row("name")))
    End Sub

    <Fact>
    Public Sub SetItem_WithRow_NullBooleanAndDateGetTheirFirstValue()
        Dim dt As New DataTable
        dt.Columns.Add("flag", GetType(Boolean))
        dt.Columns.Add("d", GetType(Date))
        Dim row As DataRow = dt.Rows.Add(DBNull.Value, DBNull.Value)

        Dim csm As New ClsSqlMaker("t", "idx = 1", row)
        csm.SetItem("flag", True)
        csm.SetItem("d", New Date(1900, 1, 1))
        ' When the row holds DBNull, a Boolean or date set on it is treated as a change. The 1900
        ' date still becomes now().
        Assert.Equal("Update t Set flag = 1, d = now() Where (idx = 1);", csm.Get_UpdateSql())
    End Sub

    <Fact>
    Public Sub ZeroMySqlDate_BecomesQuotedCurrentTime()
        ' The zero date is recognised by its text under Windows' Korean locale (short date yyyy-MM-dd).
        Dim savedC As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
        Dim savedUi As Globalization.CultureInfo = Globalization.CultureInfo.CurrentUICulture
        Try
            ' Clone gives a writable copy, so the short date pattern can be set to yyyy-MM-dd.
            Dim ko = CType(New Globalization.CultureInfo("ko-KR").Clone(), Globalization.CultureInfo)
            ko.DateTimeFormat.ShortDatePattern = "yyyy-MM-dd"
            Globalization.CultureInfo.CurrentCulture = ko
            Globalization.CultureInfo.CurrentUICulture = ko
            Dim csm As New ClsSqlMaker("t", "", Nothing)
            csm.SetItem("d", New MySql.Data.Types.MySqlDateTime(0, 0, 0, 0, 0, 0, 0))
            ' The zero MySqlDateTime becomes the current time in quotes. Because that value
            ' depends on the clock, only its shape is matched.
            Assert.Matches("^Insert into t \(d\) VALUES \('\d{4}-\d\d-\d\d \d\d:\d\d:\d\d'\);$", csm.Get_InsertSql())
        Finally
            Globalization.CultureInfo.CurrentCulture = savedC
            Globalization.CultureInfo.CurrentUICulture = savedUi
        End Try
    End Sub
End Class
