' General string helpers for a desktop program: regex and punctuation filters, HTML tag stripping,
' file path and URL parsing, line wrapping measured in bytes, and conversion between several
' bracketed subtitle and lyric time formats. The lyric converters split text on "[" and "]". They
' share a few helpers: timesec and sectime turn time text into milliseconds and back, Lvbcrlf,
' Rvbcrlf, LRvbcrlf and linetrim clean up line breaks, and oneline folds a block into one line.
' The wrapping functions measure width with hlen and cut with Ret or MakeAutoWrap. Many methods
' take a ByRef String and reassign it, so the caller's variable changes too (linetrim,
' TimeStandard, Lvbcrlf, timesec and others).
Imports System.IO
Imports System.Text.RegularExpressions

Class ClsWord

    Dim arrscroll() As String

    Private Declare Function lstrcpyn Lib "kernel32" Alias "lstrcpynA" (ByRef lpString1 As Byte, ByVal lpString2 As String, ByVal iMaxLength As Long) As Long
    Private Declare Function lstrlen Lib "kernel32" Alias "lstrlenA" (ByVal lpString As String) As Long


    ''' <summary>
    ''' Keeps ASCII letters, digits, any whitespace (\s also matches tab, CR and LF) and precomposed
    ''' Hangul syllables; lone jamo are removed. For example "a-b 가!" gives "ab 가". Regex.Replace
    ''' throws ArgumentNullException when input is Nothing.
    ''' </summary>
    Public Function RemoveSpecialCharactersExceptSpace(input As String) As String
        'A~Z,a~z,1~0,한글만 남기고 나머지는 문자는 제거한다
        Dim pattern As String = "[^a-zA-Z0-9\s가-힣]"
        Return Regex.Replace(input, pattern, "")
    End Function
    ''' <summary>
    ''' Same filter without whitespace, so words run together: "Hello, 세계 1" gives "Hello세계1".
    ''' </summary>
    Public Function RemoveSpecialCharacters(input As String) As String
        'A~Z,a~z,1~0,한글만 남기고 나머지는 문자는 제거한다
        Dim pattern As String = "[^a-zA-Z0-9가-힣]"
        Return Regex.Replace(input, pattern, "")
    End Function


    ' Function Name: IsInteger
    ' Purpose:       Function to test if a string is a valid Integer or Unsigned Integer
    ' Input:         Text - string
    '                Unsigned - required only for an unsigned integer != 0
    ' Output:        True if NumChar is valid; false otherwise

    Public Function IsInteger(ByRef NumChar As String, Optional ByRef Unsigned As Boolean = False) As Boolean

        Dim V As Object
        Dim LowerLimit As Short

        LowerLimit = -32768
        If Unsigned Then
            LowerLimit = 0
        End If

        IsInteger = False

        ' Any "." rejects the text, so "5.0" fails. The accepted range is that of Short, -32768 to
        ' 32767, or 0 to 32767 when Unsigned is True.
        If IsNumeric(NumChar) And InStr(1, NumChar, ".") = 0 Then
            ' IsNumeric also accepts exponent forms such as "1E3", which contain no "." and reach
            ' this check as 1000.
            V = Val(NumChar)
            If LowerLimit <= V And V <= 32767 Then IsInteger = True
        End If
    End Function


    ''' <summary>
    ''' Late-bound COM, so the InternetExplorer.Application server must be registered. Setting browser
    ''' to Nothing only releases the reference.
    ''' </summary>
    Public Sub NewExplorer(ByVal URL As String)

        Dim browser As Object
        browser = CreateObject("InternetExplorer.Application")

        browser.Visible = True
        browser.Navigate(URL)
        browser = Nothing

    End Sub


    ''' <summary>
    ''' Builds the path text only; the file itself is neither checked nor renamed. FullName resolves
    ''' a relative path against the current directory. Example: "C:\a\song.mp3" with "lrc" gives
    ''' "C:\a\song.lrc", and "C:\a\readme" with "txt" gives "C:\a\readme.txt". Pass the extension
    ''' without its dot, because ".lrc" would give "song..lrc".
    ''' </summary>
    Public Function ExetetionRename(ByVal FilePathName As String, ByVal newExtention As String) As String
        '확장자 변경관련
        Dim obj As FileInfo
        obj = New FileInfo(FilePathName)
        ExetetionRename = Mid(obj.FullName, 1, obj.FullName.Length - obj.Extension.Length) & "." & newExtention
    End Function


    Public Function FillLine(Texttemp As String, maxline As Integer) As String
        '문자열에 빈스페이스를 추가해서 길이를 맞추어준다 이스페이스 추가관련
        Dim i As Integer = 0
        ' Text already at least maxline long is returned unchanged and is never cut. The loop runs
        ' from Len to maxline inclusive, so "ab" with maxline 5 gets four spaces and ends 6
        ' characters long.
        If Len(Texttemp) < maxline Then
            For i = Len(Texttemp) To maxline
                Texttemp = Texttemp & " "
            Next
        End If
        FillLine = Texttemp
    End Function

    ''' <summary>
    ''' Counts non-overlapping matches from left to right by cutting the text just past each match,
    ''' so "aaaa" with "aa" gives 2. An empty text or an empty search word gives 0.
    ''' </summary>
    Public Function FindGulNum(ByRef txt As String, ByRef Findword As String) As Integer
        '문자열에 들어있는 찾는 문자열의 수를 리턴
        Dim temptxt As String
        FindGulNum = 0

        If txt = "" Or Findword = "" Then Exit Function

        If InStr(txt, Findword) > 0 Then
            temptxt = txt
            Do While InStr(1, temptxt, Findword) > 0
                If InStr(1, temptxt, Findword) > 0 Then
                    FindGulNum = FindGulNum + 1
                    temptxt = Mid(temptxt, InStr(1, temptxt, Findword) + Len(Findword))
                End If
            Loop
        End If

    End Function

    ''' <summary>
    ''' Returns the text between the first FirstWord and the first LastWord after it. For "a[b]c"
    ''' with "[" and "]": r is 2, s is 4, and Mid(txt, 3, 4-2-1) is "b". An empty LastWord returns
    ''' everything after FirstWord. If either word is missing, the result is "".
    ''' </summary>
    Public Function GulFindOut(ByRef txt As String, ByRef FirstWord As String, ByRef LastWord As String) As String
        '문자열에서 찾길 원하는 문자열 사이의 값을 리턴한다
        Dim r As Integer
        Dim s As Integer
        Dim t As String
        r = InStr(1, txt, FirstWord)
        If r > 0 Then s = InStr(r + Len(FirstWord), txt, LastWord)
        If LastWord = "" And r > 0 Then
            t = Mid(txt, r + Len(FirstWord))
            GulFindOut = t
            Exit Function
        End If
        If r > 0 And s > 0 Then
            ' s is searched from past FirstWord, so s - r can drop to zero only when FirstWord is
            ' empty and LastWord sits at position 1; the whole text is then returned.
            If s - r <= 0 Then
                t = Mid(txt, r + Len(FirstWord))
            Else
                t = Mid(txt, r + Len(FirstWord), s - r - Len(FirstWord))
            End If
            GulFindOut = t
        Else
            GulFindOut = ""
        End If
    End Function


    ''' <summary>
    ''' Works in place on the caller's string. Each listed character becomes changchar: it is
    ''' deleted with the default "", and a space is left with " ". Space, double quote, colon,
    ''' semicolon, plus, at, caret, pipe and backslash are not in the list and stay.
    ''' </summary>
    Public Sub StripOnlyChar(ByRef txt As String, Optional ByVal changchar As String = "")
        '알파벳이 아닌 사전의 활자만 제거
        txt = Replace(txt, "!", changchar)
        txt = Replace(txt, ".", changchar)
        txt = Replace(txt, "'", changchar)
        txt = Replace(txt, ",", changchar)
        txt = Replace(txt, "?", changchar)
        txt = Replace(txt, "~", changchar)
        txt = Replace(txt, "`", changchar)
        txt = Replace(txt, "&", changchar)
        txt = Replace(txt, "(", changchar)
        txt = Replace(txt, ")", changchar)
        txt = Replace(txt, "*", changchar)
        txt = Replace(txt, "%", changchar)
        txt = Replace(txt, "#", changchar)
        txt = Replace(txt, "/", changchar)
        txt = Replace(txt, ">", changchar)
        txt = Replace(txt, "<", changchar)
        txt = Replace(txt, "[", changchar)
        txt = Replace(txt, "]", changchar)
        txt = Replace(txt, "{", changchar)
        txt = Replace(txt, "}", changchar)
        txt = Replace(txt, "_", changchar)
        txt = Replace(txt, "-", changchar)
        txt = Replace(txt, "=", changchar)
        txt = Replace(txt, "_", changchar)
        txt = Replace(txt, "$", changchar)
    End Sub


    ''' <summary>
    ''' br and p tags become CRLF, and &amp;nbsp; becomes a space, before stripping, so they survive
    ''' as text. The first scan decides whether the text starts outside a tag ("&lt;" seen before
    ''' "&gt;") or inside one. willShow True means the current character is copied. Content from
    ''' "&lt;script" up to "&lt;/script" is never copied. "&gt;" itself is never copied, because the
    ''' copy check runs before "&gt;" turns copying back on.
    ''' </summary>
    Public Function StripTag(ByVal txt As String) As String
        '웹사이트 문자열에 있는 태그문자를 제거하다
        Dim i
        Dim lc As String
        Dim willShow As Boolean
        Dim inEntity As Boolean
        Dim canWrite As Boolean
        ' Without this early exit an empty input would still give "", since both loops below would
        ' not run.
        If txt = "" Then
            StripTag = ""
            Exit Function
        End If
        lc = txt
        ' Replace compares case-sensitively here, so "<BR>" or "<br/>" is not turned into a line
        ' break and is stripped like any other tag.
        lc = Replace(lc, "<br>", vbCrLf)
        lc = Replace(lc, "<p>", vbCrLf)
        lc = Replace(lc, "&nbsp;", " ")
        StripTag = ""
        canWrite = True
        willShow = True
        ' Example: for x">Hi<b>! this scan meets ">" first, so copying starts off. "x" and the
        ' quote are skipped, ">" switches copying back on, and the final result is "Hi!".
        For i = 1 To Len(lc)
            If Mid(lc, i, 1) = "<" Then
                willShow = True
                Exit For
            ElseIf Mid(lc, i, 1) = ">" Then
                willShow = False
                Exit For
            End If
        Next


        For i = 1 To Len(lc)
            If Mid(lc, i, 1) = "<" Then
                ' LCase makes the script checks case-insensitive. The closing "</script...>" tag
                ' is still hidden by willShow, and copying resumes after its ">".
                If LCase(Mid(lc, i, 7)) = "<script" Then
                    canWrite = False
                End If

                If LCase(Mid(lc, i, 8)) = "</script" Then
                    canWrite = True
                End If

                willShow = False
                ' Resetting inEntity means an entity cut off by a tag stops waiting for its ";".
                inEntity = False
            End If

            If Mid(lc, i, 1) = "&" Then
                ' An "&" outside a tag with a ";" in the next 20 characters hides everything up to
                ' that ";". So "a &amp; b" gives "a  b", and "Q&A; x" drops "&A;".
                If willShow And InStr(Mid(lc, i, 20), ";") > 0 Then
                    willShow = False
                    inEntity = True
                End If
            End If

            If willShow And canWrite Then
                StripTag = StripTag + Mid(lc, i, 1)
            End If

            If inEntity And Mid(lc, i, 1) = ";" Then
                willShow = True
                inEntity = False
            End If
            If Mid(lc, i, 1) = ">" Then
                willShow = True
            End If
        Next

    End Function

    ''' <summary>
    ''' Same loop as StripTag without the leading-state scan, the &amp;nbsp; conversion and the
    ''' script skipping. The text always starts as visible, and &amp;nbsp; is removed as an entity
    ''' instead of becoming a space.
    ''' </summary>
    Public Function StripOldTag(ByVal txt As String) As String
        'WEB상에서 복사해온 텍스트의 태그문자를 제거한다
        Dim i
        Dim lc As String
        Dim willShow As Boolean
        Dim inEntity As Boolean

        lc = txt
        lc = Replace(lc, "<br>", vbCrLf)
        lc = Replace(lc, "<p>", vbCrLf)

        StripOldTag = ""
        willShow = True
        For i = 1 To Len(lc)
            If Mid(lc, i, 1) = "<" Then
                willShow = False
                inEntity = False
            End If

            If Mid(lc, i, 1) = "&" Then
                If willShow And InStr(Mid(lc, i, 20), ";") > 0 Then
                    willShow = False
                    inEntity = True
                End If
            End If

            If willShow Then
                StripOldTag = StripOldTag + Mid(lc, i, 1)
            End If

            If inEntity And Mid(lc, i, 1) = ";" Then
                willShow = True
                inEntity = False
            End If
            If Mid(lc, i, 1) = ">" Then
                willShow = True
            End If
        Next

    End Function


    ''' <summary>
    ''' Strips "™" from the caller's variable, then reads fixed positions: characters 3-4 are the
    ''' minutes, 5-6 the seconds and 7 the tenths. For example "™00015050☜" becomes "00015050☜",
    ''' which gives "[0:01:50.5]".
    ''' </summary>
    Public Function IriverToTime(ByRef txt As String) As String
        '아이리버시간을 타임포맷으로 변환
        txt = Replace(txt, "™", "")
        Return "[0:" & Mid(txt, 3, 2) & ":" & Mid(txt, 5, 2) & "." & Mid(txt, 7, 1) & "]"
    End Function

    ''' <summary>
    ''' Expects "[h:mm:ss.x]": after the brackets are removed, positions 3-4 are the minutes, 6-7
    ''' the seconds and 9 the tenths. "[0:01:50.3]" gives "™00015050☜".
    ''' </summary>
    Public Function TimeToIriver(ByRef txt As String) As String
        '타임포맷을 아이리버시간으로 변환
        txt = Replace(txt, "[", "")
        txt = Replace(txt, "]", "")
        ' Tenths from 3 to 7 are written as "50" and anything else as "00", with no carry into the
        ' next second, so ".8" becomes "00". The character is converted to a number for the
        ' comparison, so an empty or non-digit ninth character throws InvalidCastException.
        If Mid(txt, 9, 1) >= 3 And Mid(txt, 9, 1) <= 7 Then
            Return ("™00" & Mid(txt, 3, 2) & Mid(txt, 6, 2) & "50" & "☜")
        Else
            Return ("™00" & Mid(txt, 3, 2) & Mid(txt, 6, 2) & "00" & "☜")
        End If
    End Function

    ''' <summary>
    ''' Counts bytes in Encoding.Default. On .NET Framework that is the system ANSI code page, where
    ''' a Korean code page stores a Hangul syllable in 2 bytes ("가a" is 3). On .NET Core and later
    ''' it is UTF-8, which uses 3 bytes per syllable.
    ''' </summary>
    Public Function hlen(ByRef txt As String) As Double
        '문자열에 한글이 포함되어있을때 문자열 길이 구하기
        hlen = 0
        If txt <> "" Then hlen = System.Text.Encoding.Default.GetByteCount(txt)
    End Function

    ''' <summary>
    ''' Input is a run of "[time]text" blocks; anything before the first "[" is dropped. Each block
    ''' becomes "&lt;|ms|&gt;&lt;(000)&gt;&lt;*text*&gt;" on its own line, and the text has all line
    ''' breaks removed without adding spaces. "[0:01:50.3]Hi" gives
    ''' "&lt;|110300|&gt;&lt;(000)&gt;&lt;*Hi*&gt;". A "[" inside the lyric text starts a new block,
    ''' and a block without "]" throws IndexOutOfRangeException.
    ''' </summary>
    Public Function JamakToWmi(ByRef txt As String) As String
        '문자열로 입력된 문자를 워드사운드의 자막포맷으로 변환
        txt = Lvbcrlf(txt)
        Dim arr() As String
        Dim i
        arr = Split(txt, "[")
        Dim Lrc_strdata
        Dim str_removetime
        Lrc_strdata = ""
        For i = 1 To UBound(arr)
            str_removetime = "<|" & timesec(Split(arr(i), "]")(0)) & "|><(000)><*" & Trim(oneline(Rvbcrlf(Lvbcrlf(Split(arr(i), "]")(1))), True)) & "*>"
            Lrc_strdata = Lrc_strdata & vbCrLf & str_removetime
        Next
        JamakToWmi = Rvbcrlf(Lvbcrlf(Lrc_strdata))
    End Function

    Public Function WebTrim(ByRef txt As String) As String
        '문자열
        WebTrim = Replace(txt, "&", "%26")
    End Function


    Public Function BraceTrim(ByRef txt As String) As String
        '문자열에서 괄호문자를 제거한다
        Dim trimmed As String
        ' Only round and square brackets are removed; braces and angle brackets stay.
        trimmed = Replace(txt, "(", "")
        trimmed = Replace(trimmed, ")", "")
        trimmed = Replace(trimmed, "[", "")
        trimmed = Replace(trimmed, "]", "")
        BraceTrim = trimmed
    End Function

    ''' <summary>
    ''' Reverses the JamakToWmi markup into lines of "ms@text", with the time left in milliseconds.
    ''' "&lt;|110300|&gt;&lt;(000)&gt;&lt;*Hi*&gt;" gives "110300@Hi". The piece after the last
    ''' "*&gt;" is ignored. A piece without "&lt;*" fails inside the concatenation, and On Error
    ''' Resume Next skips that whole statement, so the piece is dropped.
    ''' </summary>
    Public Function WmiToSyncLyric(ByRef txt As String) As String
        '워드사운드에 사용되는 자막포맷을  -> 동기화자막으로 변환
        On Error Resume Next
        txt = Replace(txt, "<|", "")
        txt = Replace(txt, "|>", "")
        txt = Replace(txt, "<(000)>", "")
        Dim Lrc_strdata
        Lrc_strdata = ""
        Dim tmparr() As String
        Dim i As Integer
        tmparr = Split(txt, "*>")
        For i = 0 To UBound(tmparr) - 1
            Lrc_strdata = Lrc_strdata & Split(tmparr(i), "<*")(0) & "@" & Split(tmparr(i), "<*")(1) & vbCrLf
        Next
        Return linetrim(Lrc_strdata)
    End Function

    Public Function WmiToJamak(ByRef txt As String) As String
        '워드사운드에 사용되는 자막포맷을  일반텍스트 자막으로 변환
        On Error Resume Next
        Dim Lrc_strdata As String
        Lrc_strdata = ""
        txt = Replace(txt, "<|", "")
        txt = Replace(txt, "|>", "")
        txt = Replace(txt, "<(000)>", "")
        Dim tmparr() As String
        Dim i As Integer
        tmparr = Split(txt, "*>")
        For i = 0 To UBound(tmparr) - 1

            ' CInt requires the time to be numeric milliseconds; otherwise the statement is
            ' skipped and the block disappears. Each block is written as a time line and a text
            ' line, with an empty line between blocks, for example "[0:01:50.3]" then "Hi".
            Lrc_strdata = Lrc_strdata & vbCrLf & sectime(CInt(Split(tmparr(i), "<*")(0))) & vbCrLf & Split(tmparr(i), "<*")(1) & vbCrLf

        Next
        WmiToJamak = Lvbcrlf(Rvbcrlf(Lrc_strdata))
    End Function


#Region "LRC"


    Public Function ReadLrcFile(ByRef strFileName As String) As String
        'lrc자막을 읽어온다
        If Len(strFileName) < 4 OrElse Not CreateObject("Scripting.FileSystemObject").FileExists(Left(strFileName, Len(strFileName) - 4) & ".lrc ") Then
            ReadLrcFile = ""
            Exit Function
        End If
        strFileName = Left(strFileName, Len(strFileName) - 4) & ".lrc "
        Dim Lrc_strdata As String
        ' Uses fixed file number 1, so this must not run while another FileOpen in the program
        ' holds number 1.
        FileOpen(1, strFileName, OpenMode.Input)
        Dim i As Integer
        Dim tmp As String
        Lrc_strdata = ""


        While (Not EOF(1))
            tmp = LineInput(1)
            Lrc_strdata = Lrc_strdata & tmp & vbCrLf
        End While

        FileClose(1)
        Dim tmparr() As String
        Dim tmparr2() As String
        Dim lyricText As String
        Lrc_strdata = linetrim(Lrc_strdata)
        tmparr = Split(Lrc_strdata, vbCrLf)
        For i = 0 To UBound(tmparr)
            Erase tmparr2
            ' Every "]" ends a time tag and the last piece is the lyric text.
            ' "[00:10.00][00:20.00]Hi" gives two pieces of time, each emitted with its own copy of
            ' "Hi".
            tmparr2 = Split(tmparr(i), "]")
            lyricText = tmparr2(UBound(tmparr2))
            tmp = ""
            For p = 0 To UBound(tmparr2) - 1
                If UBound(tmparr2) > 1 Then
                    tmp = tmp & TimeStandard(tmparr2(p)) & vbCrLf & lyricText & vbCrLf
                Else
                    ' With a single tag the line becomes "[time]" plus a line break plus the text.
                    ' Metadata tags such as "[ar:" or "[ti:" get a ":00" from TimeStandard but
                    ' still start with their prefix, so they are dropped here. A line with no "]"
                    ' never enters this loop and stays empty.
                    tmp = TimeStandard(tmparr2(0)) & vbCrLf & lyricText
                    If InStr(tmp, "[ar:") > 0 Then
                        tmp = ""
                    ElseIf InStr(tmp, "[ti:") > 0 Then
                        tmp = ""
                    ElseIf InStr(tmp, "[al:") > 0 Then
                        tmp = ""
                    ElseIf InStr(tmp, "[la:") > 0 Then
                        tmp = ""
                    ElseIf InStr(tmp, "[by:") > 0 Then
                        tmp = ""
                    ElseIf InStr(tmp, "[") = 0 Then
                        tmp = ""
                    End If
                End If


            Next
            tmparr(i) = Rvbcrlf(tmp)
            tmp = ""
        Next
        ' Empty lines are removed, and the pieces split on "[" are sorted by their first 8
        ' characters, the normalized "mm:ss:xx". The empty piece before the first "[" sorts first,
        ' so the output begins with "[".
        ReadLrcFile = BubbleSort(linetrim(Join(tmparr, vbCrLf)), "[")
    End Function

    ''' <summary>
    ''' Changes the caller's string: all tabs and CRs are deleted, and the text is split on LF. The
    ''' first line is always kept; later lines are kept only if they contain more than spaces.
    ''' SideTrim trims spaces from those later lines only. For example "a", a blank line, then "  b
    ''' " gives "a" and "  b " (or "b" with SideTrim), joined by CRLF. Leading and trailing breaks
    ''' are stripped last.
    ''' </summary>
    Public Function linetrim(ByRef txt As String, Optional ByRef SideTrim As Boolean = False) As String
        If txt = "" Then
            linetrim = ""
            Exit Function
        End If
        txt = Replace(txt, vbTab, "")
        txt = Replace(txt, Chr(13), "")
        Dim arr() As String
        arr = Split(txt, Chr(10))
        Dim i As Integer
        Dim tmp As String
        tmp = arr(0)
        For i = 1 To UBound(arr)
            If Trim(arr(i)) <> "" Then
                If SideTrim Then
                    tmp = tmp & vbCrLf & Trim(arr(i))
                Else
                    tmp = tmp & vbCrLf & arr(i)
                End If
            End If
        Next
        linetrim = LRvbcrlf(tmp)
    End Function


    ''' <summary>
    ''' Pieces are swapped only when strictly greater, so pieces with equal first 8 characters keep
    ''' their order. The comparison is by string order, which works for zero-padded times.
    ''' </summary>
    Public Function BubbleSort(ByRef txt As String, ByRef gubun As String) As String
        On Error Resume Next   '오류가 발생 했을 경우 실행될 문구

        Dim arr() As String
        arr = Split(txt, gubun)
        Dim i As Integer
        Dim swap As String
        For j = UBound(arr) To 0 Step -1
            For i = 0 To j - 1
                If Mid(arr(i), 1, 8) > Mid(arr(i + 1), 1, 8) Then
                    swap = arr(i)
                    arr(i) = arr(i + 1)
                    arr(i + 1) = swap
                End If
            Next
        Next
        BubbleSort = Join(arr, gubun)
    End Function

    ''' <summary>
    ''' Changes the caller's value. "." becomes ":", brackets are removed, and ":00" is added once
    ''' when fewer than 8 characters remain. "[00:10.50" gives "[00:10:50]" and "[00:10" gives
    ''' "[00:10:00]".
    ''' </summary>
    Public Function TimeStandard(ByRef timefm As String) As String
        On Error Resume Next
        timefm = Replace(timefm, ".", ":")
        timefm = Replace(timefm, "[", "")
        timefm = Replace(timefm, "]", "")
        If Len(timefm) < 8 Then
            timefm = timefm & ":00"
        End If
        TimeStandard = "[" & timefm & "]"
    End Function


    Public Function JamakToLRC(ByRef txt As String) As String
        On Error Resume Next
        Dim tmp As String
        Dim tmp3 As String
        Dim i
        JamakToLRC = ""
        Dim arr() As String
        arr = Split(txt, "[")
        For i = 1 To UBound(arr)
            tmp3 = Rvbcrlf(Split(arr(i), "]")(1))
            tmp = Lvbcrlf(tmp3)
            ' Turns the "mm:ss:xx" form produced by ReadLrcFile back into "[mm:ss.xx]" using
            ' character positions 1-5 and 7 onward. "[01:50:30]" followed by the lines "Hi" and
            ' "there" gives "[01:50.30]Hi there".
            JamakToLRC = JamakToLRC & "[" & Mid(Split(arr(i), "]")(0), 1, 5) & "." & Mid(Split(arr(i), "]")(0), 7) & "]" & oneline(tmp) & vbCrLf
        Next
    End Function

    Public Function JamakToShortLRC(ByRef txt As String) As String
        '[01:50.30]길다 길다 해가 벌써 저物다 분홍치마 저고리  동무들과 강강술래 ~ 강강술래
        On Error Resume Next
        Dim tmp As String
        Dim tmp3 As String
        Dim i
        JamakToShortLRC = ""
        Dim arr() As String
        arr = Split(txt, "[")
        For i = 1 To UBound(arr)
            tmp3 = Rvbcrlf(Split(arr(i), "]")(1))
            tmp = Lvbcrlf(tmp3)
            ' Keeps only the first five time characters, so "[01:50:30]" becomes "[01:50]".
            JamakToShortLRC = JamakToShortLRC & "[" & Mid(Split(arr(i), "]")(0), 1, 5) & "]" & oneline(tmp) & vbCrLf
        Next
    End Function


#End Region

    ''' <summary>
    ''' Replaces repeatedly until the Like test no longer finds TrimChar, which collapses runs. For
    ''' "a" plus four spaces plus "b", with two spaces replaced by one, the text goes to two spaces
    ''' and then to "a b". TrimChar is read as a Like pattern, so *, ?, # and [ act as wildcards.
    ''' TrimChar must be non-empty and must not occur inside ChageChar, or the loop never ends.
    ''' </summary>
    Public Function Word_Trim(ByRef txt As String, ByRef TrimChar As String, ByRef ChageChar As String) As String
        Dim tmp As String
        tmp = txt
        Do While tmp Like "*" & TrimChar & "*"
            tmp = Replace(tmp, TrimChar, ChageChar)
        Loop
        Word_Trim = tmp
    End Function


    Public Function Extension(ByRef strFileName) As String
        '파일의 확장자 얻기 strFileName 사이에 ""값을 주면 -1 리턴
        '어떤파일의 확장자를 얻을때 사용한다
        If strFileName = "" Then
            ' The -1 is returned as the string "-1" because the function returns String.
            Extension = -1
            Exit Function
        End If

        With CreateObject("scripting.filesystemobject")
            ' GetExtensionName returns the extension without its dot, or "" when there is none, so
            ' "C:\a\song.mp3" gives "mp3".
            Extension = linetrim(.GetExtensionName(strFileName))
        End With
    End Function

    ''' <summary>
    ''' Returns the part after the last "\", or the whole text when it has none. "C:\a\song.mp3"
    ''' gives "song.mp3", or "song" with Noextention. A trailing "\" gives "".
    ''' </summary>
    Public Function OnlyFileName(ByRef strFileName As String, Optional ByRef Noextention As Boolean = False) As String
        If strFileName = "" Or Not strFileName Like "*\*" Then
            OnlyFileName = strFileName
            If Noextention Then OnlyFileName = ExceptExtension(OnlyFileName)
        Else
            OnlyFileName = Split(strFileName, "\")(UBound(Split(strFileName, "\")))
            If Noextention Then OnlyFileName = ExceptExtension(OnlyFileName)
        End If
    End Function

    ''' <summary>
    ''' Same as OnlyFileName but splits on "/" for URLs. Any query string stays attached to the
    ''' name.
    ''' </summary>
    Public Function OnlyUrlFileName(ByRef strFileName As String, Optional ByRef Noextention As Boolean = False) As String
        If strFileName = "" Or Not strFileName Like "*/*" Then
            OnlyUrlFileName = strFileName
            If Noextention Then OnlyUrlFileName = ExceptExtension(OnlyUrlFileName)
        Else
            OnlyUrlFileName = Split(strFileName, "/")(UBound(Split(strFileName, "/")))
            If Noextention Then OnlyUrlFileName = ExceptExtension(OnlyUrlFileName)
        End If
    End Function

    ''' <summary>
    ''' Returns the second-to-last "\" segment: "C:\a\song.mp3" gives "a" and "C:\song.mp3" gives
    ''' "C:".
    ''' </summary>
    Public Function OnlyUpFolderName(ByRef strFileName) As String
        '폴더 리턴

        If strFileName = "" Or Not strFileName Like "*\*" Or UBound(Split(strFileName, "\")) < 1 Then
            OnlyUpFolderName = ""
        Else
            OnlyUpFolderName = Split(strFileName, "\")(UBound(Split(strFileName, "\")) - 1)
        End If
    End Function

    Public Function OnlyFolderName(ByRef strFileName) As String
        '폴더 리턴

        If strFileName = "" Or Not strFileName Like "*\*" Or UBound(Split(strFileName, "\")) < 1 Then
            OnlyFolderName = ""
            Exit Function
        Else
            OnlyFolderName = strFileName
            ' The file name is cut off and then one trailing "\" is removed. "C:\a\song.mp3" gives
            ' "C:\a" and "C:\file" gives "C:". A lone "\" root is kept.
            OnlyFolderName = Mid(OnlyFolderName, 1, Len(strFileName) - Len(OnlyFileName(strFileName)))
            If Right(OnlyFolderName, 1) = "\" And OnlyFolderName <> "\" Then OnlyFolderName = Mid(OnlyFolderName, 1, Len(OnlyFolderName) - 1)
        End If
    End Function

    Public Function ExceptExtension(ByRef strFileName) As String
        '파일의 확장자명 제거
        ExceptExtension = ""

        ' A dot only counts when it falls in the last 7 characters. Once it does, the cut is made
        ' at the last dot anywhere, so "C:\x.y\abc" gives "C:\x", while "name.longext1" is
        ' returned unchanged.
        If InStr(Right(strFileName, 7), ".") <= 0 Then
            ExceptExtension = strFileName
        Else
            Dim i As Short
            For i = Len(strFileName) To 1 Step -1
                If Mid(strFileName, i, 1) = "." Then

                    ExceptExtension = Mid(strFileName, 1, i - 1)
                    Exit For
                End If
            Next
            If ExceptExtension = "" Then
                ' A name that starts with its only dot, such as ".mp3", would become empty; "-1"
                ' is returned as a string instead.
                ExceptExtension = -1
            End If
        End If
    End Function


    Public Function scrTojamak(ByRef txt As String) As String
        Dim tmparr() As String
        Dim FontB
        Dim txtB
        Dim j

        Dim i As Long

        tmparr = Split(txt, "[")
        txtB = ""
        scrTojamak = ""

        For j = 0 To Int(UBound(tmparr) / 3)
            txtB = txtB & "[" & tmparr(i)
            i = i + 3
        Next
        FontB = Int(UBound(tmparr) Mod 3)
        If FontB = 1 Then
            txtB = txtB & "[" & tmparr(UBound(tmparr))
        ElseIf FontB = 2 Then
            txtB = txtB & "[" & tmparr(UBound(tmparr) - 1)
            txtB = txtB & "[" & tmparr(UBound(tmparr))
        End If

    End Function


    ''' <summary>
    ''' Reads positions 3-4, 5-6 and 7 of the raw text without removing "™" and appends a 0. For
    ''' example "ab01503" gives "[01:50:30]".
    ''' </summary>
    Public Function irivertime(ByRef txt As String) As String
        '아이리버 시간을 타임포맷으로 변환
        Return "[" & Mid(txt, 3, 2) & ":" & Mid(txt, 5, 2) & ":" & Mid(txt, 7, 1) & "0]"
    End Function

    Public Function timeiriver(ByRef txt As String) As String
        '타임포맷을 아이리버 시간으로 변환
        txt = Replace(txt, "[", "")
        txt = Replace(txt, "]", "")
        ' Changes the caller's value. "[01:50:30]" gives "™00015030☜": only the first hundredths
        ' digit is kept and a "0" follows it.
        Return ("™00" & Mid(txt, 1, 2) & Mid(txt, 4, 2) & Mid(txt, 7, 1) & "0" & "☜")
    End Function

    Public Function RndValue(ByRef max, ByRef min) As Short
        'ramdom 숫자 얻어オ은 기본값은 0~32757
        Randomize(Now.Second)
        ' The result runs from min up to but not including max + min, so max is a span:
        ' RndValue(10, 5) gives 5 to 14. A result above 32767 overflows Short and throws
        ' OverflowException.
        Return Int(max * Rnd() + min)
    End Function

    Public Function sectimeRaw(ByVal txt As String) As String
        '초를 포맷디 비교적 큰단위에서 작은단위의 포맷으로 변환 ㅣㅅㄴㅏ
        sectimeRaw = ""
        txt = Val(txt)
        ' Same arithmetic as the long form of sectime, without brackets: "110300" gives
        ' "0:01:50.3".
        sectimeRaw = Format(Int(txt / (60 * 60 * 1000)), "0") & ":" & Format(Int((txt Mod (60 * 60 * 1000)) / 1000 / 60), "00") & ":" & Format((Int(txt / 1000)) Mod 60, "00") & "." & Right((Int(txt / 100)) Mod 60, 1)
    End Function

    ''' <summary>
    ''' Milliseconds to "[h:mm:ss.x]", or "[mm:ss]" when ShortForm is True. Example 110300 gives
    ''' "[0:01:50.3]". The minutes are Int(110.3 / 60) = 1. The seconds are Int(110.3) Mod 60 = 50.
    ''' For the tenths, 1103 Mod 60 is 23, and its last digit 3 is the tenths digit because 60 is a
    ''' multiple of 10. Hours are neither padded nor capped.
    ''' </summary>
    Public Function sectime(ByVal txt As Object, Optional ByRef ShortForm As Boolean = False) As String
        '초를 포맷디 비교적 큰단위에서 작은단위의 포맷으로 변환
        sectime = ""
        txt = Val(txt)
        If ShortForm = False Then sectime = "[" & Format(Int(txt / (60 * 60 * 1000)), "0") & ":" & Format(Int(((txt Mod (60 * 60 * 1000)) / 1000) / 60), "00") & ":" & Format((Int(txt / 1000)) Mod 60, "00") & "." & Right((Int(txt / 100)) Mod 60, 1) & "]"
        ' The short form keeps only minutes within the hour, so 3,710,000 ms (1 h 1 min 50 s)
        ' gives "[01:50]".
        If ShortForm = True Then sectime = "[" & Format(Int(((txt Mod (60 * 60 * 1000)) / 1000) / 60), "00") & ":" & Format((Int(txt / 1000)) Mod 60, "00") & "]"
    End Function

    ''' <summary>
    ''' All three helpers strip only CR and LF at the ends and rewrite the caller's variable. Spaces
    ''' stay, so a CRLF, a space and a CRLF reduce to a single space.
    ''' </summary>
    Public Function LRvbcrlf(ByRef txt As String) As String
        '앞뒤의 줄바뀜 제거
        Do While Right(txt, 1) = Chr(13) Or Right(txt, 1) = Chr(10)
            txt = Mid(txt, 1, Len(txt) - 1)
        Loop
        Do While Left(txt, 1) = Chr(13) Or Left(txt, 1) = Chr(10)
            txt = Mid(txt, 2)
        Loop
        LRvbcrlf = txt
    End Function
    Public Function Rvbcrlf(ByRef txt As String) As String
        Do While Right(txt, 1) = Chr(13) Or Right(txt, 1) = Chr(10)
            txt = Mid(txt, 1, Len(txt) - 1)
        Loop
        Rvbcrlf = txt
    End Function
    Public Function Lvbcrlf(ByRef txt As String) As String
        Do While Left(txt, 1) = Chr(13) Or Left(txt, 1) = Chr(10)
            txt = Mid(txt, 2)
        Loop
        Lvbcrlf = txt
    End Function


    ''' <summary>
    ''' Returns minutes since midnight from "오전/오후 h:mm:ss", the Korean AM/PM markers; seconds are
    ''' read but ignored. "오후 3:25:10" gives 180 + 25 + 720 = 925. Text without a seconds part gives
    ''' 0, and a failed CDbl leaves the running total.
    ''' </summary>
    Public Function TimeToMinDB(ByRef txt As String) As Integer
        On Error Resume Next
        Dim arr As String()
        Dim addMinute As Short
        TimeToMinDB = 0
        If txt = "" Then Exit Function
        If InStr(txt, "오후") <> 0 Then addMinute = 720
        ' 12 o'clock is corrected: "오전 12:05:00" gives 720 + 5 - 720 = 5, and "오후 12:05:00" gives
        ' 725. The pattern needs a space between the marker and "12".
        If txt Like "*오[전후] 12:*" Then addMinute = addMinute - 720

        txt = Replace(txt, "오전", "")
        txt = Replace(txt, "오후", "")
        txt = Replace(txt, " ", "")
        arr = Split(txt, ":")
        If UBound(arr) >= 2 Then
            TimeToMinDB = TimeToMinDB + CDbl(arr(0)) * 60
            TimeToMinDB = TimeToMinDB + CDbl(arr(1)) + addMinute
        End If

    End Function

    ''' <summary>
    ''' Changes the caller's value. A 10-character time is read as "hh:mm:ss.x"; any other length is
    ''' read as "h:mm:ss.x". "0:01:50.3" gives (60 + 50 + 0.3) * 1000 = 110300 ms. Empty or
    ''' non-numeric text leaves the default 0.
    ''' </summary>
    Public Function timesec(ByRef txt As String) As Integer
        On Error Resume Next
        If txt = "" Then Exit Function
        txt = Replace(txt, "[", "")
        txt = Replace(txt, "]", "")
        If Len(txt) = 10 Then
            timesec = (CDbl(Mid(txt, 1, 2)) * 60 * 60 + CDbl(Mid(txt, 4, 2)) * 60 + CDbl(Mid(txt, 7, 2)) + CDbl(Mid(txt, 10, 1)) * 0.1) * 1000
        Else
            timesec = (CDbl(Mid(txt, 1, 1)) * 60 * 60 + CDbl(Mid(txt, 3, 2)) * 60 + CDbl(Mid(txt, 6, 2)) + CDbl(Mid(txt, 9, 1)) * 0.1) * 1000
        End If
    End Function

    ''' <summary>
    ''' CR is always removed. LF becomes a space by default, so "a" CRLF "b" gives "a b", or "ab"
    ''' with NoSpace.
    ''' </summary>
    Public Function oneline(ByRef text As String, Optional ByRef NoSpace As Boolean = False) As String
        'replace string
        If NoSpace Then
            oneline = Replace(text, Chr(13), "")
            oneline = Replace(oneline, Chr(10), "")
        Else
            oneline = Replace(text, Chr(13), "")
            oneline = Replace(oneline, Chr(10), " ")
        End If
    End Function

    ''' <summary>
    ''' Cuts into pieces of at most 16 bytes using Ret and joins them with newlines. The shortcut
    ''' tests characters, not bytes, so any text under 16 characters is returned whole even if it is
    ''' wider.
    ''' </summary>
    Public Function wordsort(ByRef txt As String) As String

        '문자열을 Mac사이즈 만큼 블럭단위로 자름
        Dim MAX_SIZE As Integer = 16
        Dim i As Short
        Dim scrollLines() As String
        ReDim scrollLines(i)
        Dim txtLen As Short
        wordsort = ""
        If Len(txt) < MAX_SIZE Then
            scrollLines(i) = txt
            wordsort = scrollLines(i)
            Exit Function
        End If
        scrollLines(i) = Ret(txt, MAX_SIZE)
        wordsort = scrollLines(i)
        txtLen = Len(txt) - Len(scrollLines(i))
        While 0 < txtLen
            i = i + 1
            ReDim Preserve scrollLines(i)
            scrollLines(i) = Ret(Right(txt, txtLen), MAX_SIZE)
            wordsort = wordsort & vbNewLine & scrollLines(i)
            txtLen = txtLen - Len(scrollLines(i))
        End While
    End Function
    ''' <summary>
    ''' Measures only the characters of words already on the line, without spaces, and starts a new
    ''' line once that count reaches MAXchar. "aa bb cc dd" with 4 gives " aa bb", a CRLF, then "cc
    ''' dd". The output begins with a space.
    ''' </summary>
    Public Function WordLineSort(ByRef txt As String, ByRef MAXchar As Object) As String
        Dim i As Integer
        Dim lineText As String = ""
        Dim sortedArr() As String

        sortedArr = Split(txt, " ")
        WordLineSort = ""
        For i = 0 To UBound(sortedArr)
            If Len(lineText) < MAXchar And InStr(sortedArr(i), vbCrLf) <= 0 Then
                lineText = lineText & sortedArr(i)
                WordLineSort = WordLineSort & " " & sortedArr(i)
            Else
                If InStr(sortedArr(i), vbCrLf) > 0 Then
                    WordLineSort = WordLineSort & " " & sortedArr(i)
                Else
                    WordLineSort = WordLineSort & vbCrLf & sortedArr(i)
                End If
                lineText = sortedArr(i)
            End If
        Next
    End Function
    ''' <summary>
    ''' Hard-wraps every MAXchar characters: "abcdefg" with 3 gives "abc", "def" and "g" on separate
    ''' lines. A CR resets the counter without adding a break, and the CR and LF themselves are
    ''' counted toward the next line.
    ''' </summary>
    Public Function TextSortNew(ByRef txt As String, ByRef MAXchar As Object) As String


        Dim i As Double
        Dim Counter As Integer
        Dim str As String = ""
        TextSortNew = ""

        For i = 1 To Len(txt)
            str = Mid(txt, i, 1)
            If Counter >= MAXchar Or str = vbCr Then
                If str <> vbCr Then
                    TextSortNew = TextSortNew & vbCrLf
                End If
                Counter = Nothing
            End If
            TextSortNew = TextSortNew & str
            Counter = Counter + 1
        Next

    End Function


    ''' <summary>
    ''' Same chunking as wordsort, but the caller sets the width and the shortcut compares bytes
    ''' through hlen.
    ''' </summary>
    Public Function wordcutsort(ByRef txt As String, ByVal MAX_SIZE As Integer) As String

        '문자열을 mackmax 사이즈 만큼 블럭단위로 자름
        Dim i As Double
        Dim scrollLines() As String
        ReDim scrollLines(i)
        Dim txtLen As Double
        wordcutsort = ""
        If hlen(txt) < MAX_SIZE Then
            scrollLines(i) = txt
            wordcutsort = scrollLines(i)
            Exit Function
        End If
        scrollLines(i) = Ret(txt, MAX_SIZE)
        wordcutsort = scrollLines(i)
        txtLen = Len(txt) - Len(scrollLines(i))
        While 0 < txtLen
            i = i + 1
            ReDim Preserve scrollLines(i)
            scrollLines(i) = Ret(Right(txt, txtLen), MAX_SIZE)
            wordcutsort = wordcutsort & vbNewLine & scrollLines(i)
            txtLen = txtLen - Len(scrollLines(i))
        End While
    End Function


    Public Function FontCut(ByRef tmpStr As String, ByRef MAX_SIZE As Integer) As String

        '문자열을 mackmax이내로 잘라내고 길면 ..을 붙여준다
        If String.IsNullOrEmpty(tmpStr) Then Return ""
        ' Width is checked before each character is added, so the kept text runs one character
        ' past MAX_SIZE. "abcdef" with 3 gives "abcd..". If only the last character crosses the
        ' limit, no ".." is added: "abcd" with 3 gives "abcd".
        If hlen(tmpStr) > MAX_SIZE Then
            FontCut = ""
            Dim i As Integer
            For i = 1 To Len(tmpStr)
                If hlen(FontCut) > MAX_SIZE Then
                    FontCut = FontCut & ".."
                    Exit For
                End If
                FontCut = FontCut & Mid(tmpStr, i, 1)
            Next
        Else
            FontCut = tmpStr
        End If
    End Function
    ''' <summary>
    ''' Copies while the width stays at most MAX_SIZE - 2 before each character. "abcdef" with 4
    ''' gives "abc", so ASCII text ends up MAX_SIZE - 1 characters long.
    ''' </summary>
    Public Function CutString(ByRef tmpStr As String, ByRef MAX_SIZE As Integer) As String
        '문자열을 MAX_SIZE 이내로 잘라낸다
        If hlen(tmpStr) > MAX_SIZE Then
            CutString = ""
            Dim i As Integer
            For i = 1 To Len(tmpStr)
                If hlen(CutString) > MAX_SIZE - 2 Then
                    Exit For
                End If
                CutString = CutString & Mid(tmpStr, i, 1)
            Next
        Else
            CutString = tmpStr
        End If
    End Function

    ''' <summary>
    ''' Tries prefix lengths from MAX_SIZE/2 up and returns one character before the first prefix
    ''' wider than MAX_SIZE. With 16 and ANSI Hangul, 9 syllables make 18 bytes, so 8 are returned.
    ''' ASCII never exceeds the limit, so the loop ends at 17 and returns 16. If the first 8
    ''' characters are already too wide, 7 are returned whatever their width.
    ''' </summary>
    Private Function Ret(ByRef tmpStr As String, ByRef MAX_SIZE As Integer) As String

        Dim startLen As Short = MAX_SIZE / 2
        Dim i As Short

        For i = startLen To MAX_SIZE
            If hlen(Left(tmpStr, i)) > MAX_SIZE Then
                Exit For
            End If
        Next
        Ret = Left(tmpStr, i - 1)
    End Function

    Public Function MaxLineCut(ByVal lLen As Integer, ByVal txt As String) As String

        'String의 길이는 Byte로 계산한다.
        'lLen : 라인당 길이
        'txt : 원본문자열
        txt = Replace(txt, Chr(13), "")
        ' Normalizes to CRLF and, through linetrim, drops blank lines. Only lines wider than lLen
        ' bytes go through MakeAutoWrap.
        txt = Replace(txt, Chr(10), vbCrLf)
        Dim i As Integer
        Dim tmparr() As String
        txt = linetrim(txt)
        tmparr = Split(txt, vbCrLf)
        For i = 0 To UBound(tmparr)
            If lLen < hlen(tmparr(i)) Then
                tmparr(i) = MakeAutoWrap(lLen, tmparr(i))
            End If
        Next
        MaxLineCut = Join(tmparr, vbCrLf)

    End Function


    ''' <summary>
    ''' Greedy wrap by byte width. A word goes to a new line when the current line, a space and the
    ''' word together would pass lLen bytes. A word wider than lLen is never split and ends up alone
    ''' on its line. If a word holds line breaks, the part up to the last one closes the line and the
    ''' part after it starts the next one.
    ''' </summary>
    Public Function MakeAutoWrap(ByVal lLen As Integer, ByVal txt As String, Optional ByRef linetrim_opt As Boolean = False) As String
        'lLen 만큼 길이로 문자열 자르기
        Dim i As Integer
        MakeAutoWrap = ""
        Dim tmp As String
        Dim tmparr() As String
        If linetrim_opt Then
            txt = CW.linetrim(txt, True)
        Else
            txt = linetrim(txt, False)
        End If
        txt = Replace(txt, Chr(13), "")
        txt = Replace(txt, Chr(10), vbCrLf)
        tmparr = Split(txt, " ")
        tmp = ""
        For i = 0 To UBound(tmparr)
            ' The +1 accounts for the joining space. With lLen 10, "aaa bbb ccc" gives " aaa bbb",
            ' a CRLF, then "ccc". A line that starts empty still gets a leading space.
            If hlen(tmp) + hlen(tmparr(i)) + 1 > lLen Then
                MakeAutoWrap = MakeAutoWrap & tmp & vbCrLf
                tmp = tmparr(i)
            ElseIf InStr(tmparr(i), vbCrLf) > 0 Then
                MakeAutoWrap = MakeAutoWrap & tmp & " " & Left(tmparr(i), InStrRev(tmparr(i), vbCrLf) + 1)
                tmp = Mid(tmparr(i), InStrRev(tmparr(i), vbCrLf) + 2)
            Else
                tmp = tmp & " " & tmparr(i)
            End If
        Next
        MakeAutoWrap = MakeAutoWrap & tmp
    End Function


    ''' <summary>
    ''' Keeps only ASCII digits 0-9: "a1-2.5" gives "125". Text without digits returns "0".
    ''' </summary>
    Public Function OnlyNunmber(inputStr As String) As String
        Dim tmpstr As String = ""
        For i As Integer = 1 To Len(inputStr)
            For p As Integer = 0 To 9
                If CStr(p) = Mid(inputStr, i, 1) Then
                    tmpstr = tmpstr & Mid(inputStr, i, 1)
                End If
            Next
        Next
        If tmpstr = "" Then tmpstr = "0"
        Return tmpstr
    End Function


    ''' <summary>
    ''' Keeps characters that IsNumeric accepts one at a time. Unlike OnlyNunmber, text without
    ''' digits gives "".
    ''' </summary>
    Public Function NumTrim(ByRef txt As String) As String
        Dim tmp As String
        tmp = ""
        If txt <> "" Then
            For i As Integer = (1) To (txt.Length)
                If IsNumeric(Mid(txt, i, 1)) Then
                    tmp = tmp & Mid(txt, i, 1)
                End If
            Next
        End If
        Return tmp
    End Function

    ''' <summary>
    ''' Renames the caller's table, which the caller sees because DataTable is a reference type.
    ''' WriteXml(TextWriter) writes only the rows, without a schema, and names each row element
    ''' after TableName. A Nothing table gives "".
    ''' </summary>
    Public Function DTToXmlStr(ByRef dtTable As DataTable, Optional ByVal TableName As String = "Table") As String
        'DataTable to Xml 변환
        Dim strXml As String = ""
        If Not dtTable Is Nothing Then
            Dim xmlSW As TextWriter = New StringWriter
            dtTable.TableName = TableName
            dtTable.WriteXml(xmlSW)
            'xmlsw에 쓴 것을 스트링으로
            strXml = xmlSW.ToString
        End If
        Return strXml
    End Function
    ''' <summary>
    ''' DataTable.ReadXml needs a schema, so the table must already have its columns, and TableName
    ''' must match the row element names, for example the TableName that DTToXmlStr used. An empty
    ''' string leaves the table untouched.
    ''' </summary>
    Public Sub XmlStrToDT(ByRef dtTable As DataTable, ByVal LoadxmlStr As String, Optional ByVal TableName As String = "Table")
        'xml to datatable
        If Not LoadxmlStr = "" Then
            Dim xmlSR As TextReader = New StringReader(LoadxmlStr)
            dtTable.TableName = TableName
            dtTable.ReadXml(xmlSR)
        End If
    End Sub
End Class
