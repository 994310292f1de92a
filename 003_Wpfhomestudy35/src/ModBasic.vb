Imports System.Net
Imports System.Text
Imports System.IO
Imports System.Data.Common
Imports System.Data.SqlClient
Imports Clswcy
Imports System.Windows.Threading
Imports NAudio.Wave

''' <summary>
''' 모드베이직 : 2016년 10월 20일
''' </summary>

Module ModBasic
    Public Enum QtypeNum
        단어
        문장
        객관식
        주관식
        vocamaster
        studymaster
    End Enum

    ''' <summary>
    ''' SetPoint writes straight into this window's text blocks, so it must be assigned before the
    ''' first scoring call.
    ''' </summary>
    Public Mw As MainWindow
    Public OnLoginBool1 As Boolean
    Public OnLoginBool2 As Boolean
    Public PreSchoolId_Var_RealName As String
    Public PreSchoolId_Var As String
    Public var_RealUsername As String = ""
    Public var_RealPassWord As String = ""
    Public WinServerIP As String = "203.0.113.10"
    Public Tot1ServerIP As String = "203.0.113.20"
    Public Tot2ServerIP As String = ""
    Public FC As New FileClass
    Public CW As New ClsWord
    Public PreSchoolId_Tot2IP As String = ""
    Public Na As New ClsNaudioPlayer
    Public Wss As New Win_StudySelect
    Public var_SchoolTel As String = ""
    Public stuKorName As String = ""
    Public stuNicName As String = ""
    Public Version_str As String = CStr(0.087)

    ''' <summary>
    ''' Adds the award to four running totals in Tset.Mod_Tset and shows it on Mw. Once
    ''' TooManyRepeatCnt reaches 10, the award is cut to a tenth, so 15 points at a count of 12 adds
    ''' 1.5 to each total and shows "+2p".
    ''' </summary>
    Sub SetPoint(ByVal pluspoint As Double)
        If Tset.Mod_Tset.TooManyRepeatCnt >= 10 Then
            pluspoint *= 0.1
        End If
        Tset.Mod_Tset.TotalQpoint += pluspoint
        Tset.Mod_Tset.mypoint += pluspoint
        Tset.Mod_Tset.todaypoint += pluspoint
        Tset.Mod_Tset.addpoint += pluspoint
        ' Only the displayed text is rounded, and the totals keep the fraction. Zero and negative
        ' awards go to the second text block, so an award of 0 shows "0p" there.
        If pluspoint > 0 Then
            Mw.tbpointo.Text = String.Format("+{0}p", Math.Round(pluspoint, 0))
        Else
            Mw.tbpointx.Text = String.Format("{0}p", Math.Round(pluspoint, 0))
        End If
    End Sub

    ''' <summary>
    ''' Posts the text as a UTF-8 form body to the full URL given and returns the whole response
    ''' body. On any error it shows the message and returns Nothing, so callers must handle a null
    ''' result.
    ''' </summary>
    Function postdataurl(htmlaspfilename As String, postDatastr As String) As String
        Try
            Dim postReq As WebRequest = WebRequest.Create(New Uri(htmlaspfilename))
            postReq.Method = "POST"
            Dim postData As Byte() = Encoding.UTF8.GetBytes(postDatastr)
            postReq.ContentType = "application/x-www-form-urlencoded"
            postReq.ContentLength = postData.Length
            Dim reqStream As Stream = postReq.GetRequestStream()
            reqStream.Write(postData, 0, postData.Length)
            reqStream.Close()
            Dim postResp As WebResponse = postReq.GetResponse()
            reqStream = postResp.GetResponseStream()
            Dim reader As StreamReader = New StreamReader(reqStream)
            postdataurl = reader.ReadToEnd()
            postResp.Close()
        Catch ex As Exception
            System.Windows.MessageBox.Show(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Sends the same request as postdataurl, but aspfilename is only a page name under the onstudy
    ''' folder on WinServerIP.
    ''' </summary>
    Function postdata(aspfilename As String, postDatastr As String) As String
        Try
            Dim postReq As WebRequest = WebRequest.Create(New Uri("http://" & WinServerIP & "/onstudy/" & aspfilename))
            postReq.Method = "POST"
            Dim postBytes As Byte() = Encoding.UTF8.GetBytes(postDatastr)
            postReq.ContentType = "application/x-www-form-urlencoded"
            postReq.ContentLength = postBytes.Length
            Dim reqStream As Stream = postReq.GetRequestStream()
            reqStream.Write(postBytes, 0, postBytes.Length)
            reqStream.Close()
            Dim postResp As WebResponse = postReq.GetResponse()
            reqStream = postResp.GetResponseStream()
            Dim reader As StreamReader = New StreamReader(reqStream)
            postdata = reader.ReadToEnd()
            postResp.Close()
        Catch ex As Exception
            System.Windows.MessageBox.Show(ex.Message)
        End Try
    End Function

    Public MwTotalTime As TimeSpan
    Public level As Integer = 20
    ''' <summary>
    ''' Runs an update when the server's version text is non-empty, positive and numerically
    ''' different from Version_str. It downloads the installer named with that version as tempup.exe
    ''' beside the program, then starts it through AutoUpdateI.exe if that helper exists, or
    ''' directly otherwise, and ends the application. Any failure only shows a message, and the
    ''' program keeps running.
    ''' </summary>
    Sub AutoUpdate()
        Try
            Dim client As New WebClient
            Dim reader As New StreamReader(client.OpenRead("http://" & WinServerIP & "/imtonstudyver.txt"))
            Dim Versionstr As String
            Versionstr = reader.ReadToEnd
            reader.Close()
            Dim exePath As String
            exePath = "http://" & WinServerIP & "/"
            ' Example: "0.09" differs from the local value and is positive, so the update runs,
            ' while "abc" has Val 0 and is skipped. A lower server number triggers an update too.
            If Versionstr <> "" AndAlso (Not (Val(Versionstr) = Val(Version_str)) And Val(Versionstr) > 0) Then
                client.DownloadFile(exePath & "imtonstup1" & "-" & Versionstr & ".exe", My.Application.Info.DirectoryPath & "\tempup.exe")
                If FC.FileReal(My.Application.Info.DirectoryPath & "\AutoUpdateI.exe") Then
                    System.Diagnostics.Process.Start(My.Application.Info.DirectoryPath & "\AutoUpdateI.exe", "Wpfhomestudy35" & "|" & "tempup.exe")
                Else
                    System.Diagnostics.Process.Start(My.Application.Info.DirectoryPath & "\tempup.exe")
                End If
                End
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Bool_internetOn As Boolean
    Public Bool_intSeverOn As Boolean
    Public rsWELVIREL As New RecordSet
    ''' <summary>
    ''' DB커넥션시키기
    ''' </summary>
    ''' <param name="Path"></param>
    ''' <returns></returns>
    Function OpenDBIMT(Optional Path As String = "") As Boolean
        ' Connects the shared rsWELVIREL to engcamp on Tot1ServerIP only when Bool_internetOn is
        ' set. Otherwise it returns False without trying.
        If Bool_internetOn Then
            OpenDBIMT = rsWELVIREL.Connection("DATABASE=engcamp;SERVER=" & Tot1ServerIP & ";user id=dbuser;password=YOUR_DB_PASSWORD;port=3306;charset=utf8;Allow Zero Datetime=True;")
        Else
            OpenDBIMT = False
        End If

    End Function

    Sub CloseDBimt()
        On Error Resume Next
        rsWELVIREL.Dispose()
    End Sub

    Public LoginSucceeded As Boolean

    Public Cini As New cInifile
    ''' <summary>
    ''' Opens a caller-owned RecordSet on WinServerIP. An empty Dtable selects engcamp, and any
    ''' other value is used as the database name. It returns False without connecting when
    ''' Bool_internetOn is off.
    ''' </summary>
    Function OpenDBIMTSelect(ByRef SelRs As RecordSet, Optional Dtable As String = "") As Boolean
        If Bool_internetOn Then
            If Dtable = "" Then
                OpenDBIMTSelect = SelRs.Connection("DATABASE=engcamp;SERVER=" & WinServerIP & ";user id=dbuser;password=YOUR_DB_PASSWORD;port=3306;charset=utf8;Allow Zero Datetime=True;")
            Else
                OpenDBIMTSelect = SelRs.Connection("DATABASE=" & Dtable & ";SERVER=" & WinServerIP & ";user id=dbuser;password=YOUR_DB_PASSWORD;port=3306;charset=utf8;Allow Zero Datetime=True;")
            End If
        Else
            OpenDBIMTSelect = False
        End If

    End Function
    Sub CloseDBimtSelect(ByRef SelRs As RecordSet)
        ' Errors from Dispose are ignored, so this can follow a failed or skipped open.
        On Error Resume Next
        SelRs.Dispose()
    End Sub

    Function Oninternet() As Boolean
        Try
            Oninternet = True
        Catch ex As Exception
            Oninternet = False
        End Try
    End Function

    'dbnulll null자체가 변수일때 처리 
    Function DbNT(dbvalue As Object, Optional ReuturnStr As String = "") As String
        If (dbvalue IsNot DBNull.Value) And (dbvalue IsNot Nothing) Then
            DbNT = CStr(dbvalue)
        Else
            DbNT = ReuturnStr
        End If
    End Function

    'dbnull이거나 문자열로 변환할수 없는 값 0변환
    Function DbVal(dbvalue) As Double
        ' Only DBNull and Nothing become 0. Every other value goes through CDbl, so non-numeric
        ' text such as "abc" throws instead of returning 0.
        If (dbvalue IsNot DBNull.Value) And (dbvalue IsNot Nothing) Then
            DbVal = CDbl(dbvalue)
        Else
            DbVal = 0
        End If

    End Function

    'dbnull, null, 문자열로 변환할수없는 값, false값 false.
    Function DbBool(dbvalue) As Boolean
        ' Only DBNull and Nothing become False. CBool turns 0 and "False" into False, nonzero
        ' numbers into True, and throws on other text.
        If (dbvalue IsNot DBNull.Value) And (dbvalue IsNot Nothing) Then
            DbBool = CBool(dbvalue)
        Else
            DbBool = False
        End If
    End Function

    ''' <summary>
    ''' Unwraps s:length:"text"; by skipping past the length field, then dropping the opening quote
    ''' and the closing quote and semicolon. Example: s:5:"hello"; has length field "5", so Mid from
    ''' position 1+4 gives "hello";, and keeping 8 - 3 = 5 characters leaves hello. Input of two
    ''' characters or fewer, or input not starting with s:, returns "".
    ''' </summary>
    Function hwStrip(jsonstr As String) As String
        hwStrip = ""
        Dim strtemp As String
        Dim arrtemp() As String
        If jsonstr.Length > 2 Then
            If Mid(jsonstr, 1, 2) = "s:" Then
                arrtemp = Split(jsonstr, ":")
                strtemp = arrtemp(1)
                hwStrip = Mid(jsonstr, strtemp.Length + 4)
            End If
            If hwStrip.Length > 0 Then
                If Mid(hwStrip, 1, 1) = Chr(34) Then
                    hwStrip = Mid(hwStrip, 2, hwStrip.Length - 3)

                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Builds s:length:"text"; with the length counted in UTF-8 bytes, unwrapping first so already
    ''' wrapped input is not wrapped twice. For example, hello becomes s:5:"hello";, and each Hangul
    ''' syllable adds 3 to the length. Text of two characters or fewer returns "".
    ''' </summary>
    Function hwWrap(jsonstr As String) As String
        hwWrap = ""
        If jsonstr.Length > 2 Then
            If Mid(jsonstr, 1, 2) = "s:" Then
                jsonstr = hwStrip(jsonstr)
            End If
            hwWrap = String.Format("s:{0}:""{1}"";", Utf8length(jsonstr), jsonstr)
        End If
    End Function

    ''' <summary>
    ''' VB's = treats Nothing as equal to "", so a null argument also returns 0.
    ''' </summary>
    Function Utf8length(textstr As String) As Double
        Dim utf = New UTF8Encoding
        If textstr = "" Then
            Utf8length = 0
        Else
            Utf8length = utf.GetBytes(textstr).Length
        End If
    End Function


    ''' <summary>
    ''' After full-width braces become "{", splits on "{", skips the stem and returns the 1-based
    ''' index of the first later part holding "!!". Example: Q {a {b!! {c splits into "Q ", "a ",
    ''' "b!! ", "c", giving "정답 : 2". Text with no mark gives "".
    ''' </summary>
    Function RandomQuestionGetAnsswer(txttemp As String) As String
        Dim arrtmp() As String
        RandomQuestionGetAnsswer = ""
        txttemp = txttemp.Replace("｛", "{")
        If InStr(txttemp, "!!") > 0 Then
            arrtmp = Split(txttemp, "{")
            For i = 1 To UBound(arrtmp)
                If InStr(arrtmp(i), "!!") <> 0 Then
                    RandomQuestionGetAnsswer = "정답 : " & i
                    Exit For
                End If
            Next
        End If
    End Function


    ''' <summary>
    ''' Each position from 0 to the second-to-last swaps with a j drawn from the whole array, since
    ''' CInt rounds max_index * Rnd() into the range 0 to max_index. Arrays of zero or one element
    ''' run no swaps.
    ''' </summary>
    Sub RandomizeArray(ByRef items As String())

        Dim max_index As Integer = items.Length - 1

        ' Pick random items and swap them.
        Dim temp As String
        Dim j As Integer

        ' Pick a random item between i and max_index.
        ' Swap them.
        Randomize(Now.Second)
        For i As Integer = 0 To max_index - 1
            Randomize(Now.Second)
            j = CInt(max_index * Rnd())

            temp = items(i)
            items(i) = items(j)
            items(j) = temp
        Next i
    End Sub

    ''' <summary>
    ''' Rewrites Que for a marked multiple-choice row. The text before the first "{" stays as the
    ''' stem, and each later part becomes an option line numbered "(|1)", "(|2)" and so on. Rows
    ''' without "!!" or without a brace are left unchanged, and the row needs Que and Ans columns.
    ''' </summary>
    Sub RandomQuestionfromdtr(ByRef qdtr As DataRow, Optional StopRandom As Boolean = False)

        Dim strQue = DbNT(qdtr.Item("Que"))
        If InStr(strQue, "!!") > 0 Then
            strQue = strQue.Replace("｛", "{")
            If InStr(strQue, "{") > 0 Then
                Dim strArrQue As String() = Split(strQue, "{")
                Dim strmain = strArrQue(0)
                Dim lstArrQue As List(Of String) = strArrQue.ToList
                lstArrQue.RemoveAt(0)

                Dim arrStrTemp As String() = lstArrQue.ToArray

                Dim strNum = ""

                ' With StopRandom, the options keep their order, the "!!" mark is stripped and Ans
                ' is left untouched.
                If StopRandom Then
                    For aa = 0 To UBound(arrStrTemp)
                        strNum = "(|" & aa + 1 & ")"

                        strmain = strmain + vbNewLine + strNum + Trim(CW.LRvbcrlf(arrStrTemp(aa).Replace("!!", "")))

                    Next
                Else

                    ' After shuffling, the option still holding "!!" sets Ans to its new 1-based
                    ' position, and the mark stays in the text. For example, x, y!!, z shuffled to
                    ' z, y!!, x gives Ans 2.
                    RandomizeArray(arrStrTemp)


                    For aa = 0 To UBound(arrStrTemp)
                        strNum = "(|" & aa + 1 & ")"
                        If InStr(arrStrTemp(aa), "!!") <> 0 Then
                            qdtr("Ans") = aa + 1
                        End If

                        strmain = strmain & vbNewLine & strNum & Trim(CW.LRvbcrlf(arrStrTemp(aa))) & " "

                    Next
                End If

                qdtr("Que") = CW.linetrim(strmain)
            End If
        End If
    End Sub

    Function AnsClean(QSelstr As String) As String
        Dim newAnswer As String
        Dim arrStrTemp() As String
        ' A leading "!!" marks a list of answers separated by "!!". Each piece is trimmed on its
        ' own and rejoined, so "!! a !! b " becomes "!!a!!b".
        If Mid(Trim(QSelstr), 1, 2) = "!!" Then
            arrStrTemp = Split(QSelstr, "!!")
            For i = 0 To UBound(arrStrTemp)
                arrStrTemp(i) = CW.linetrim(Trim(arrStrTemp(i)))
            Next
            newAnswer = Trim(Join(arrStrTemp, "!!"))
        Else
            newAnswer = CW.linetrim(Trim(QSelstr))
        End If
        Return newAnswer
    End Function
    ''' <summary>
    ''' 포탈, 앱용 091123
    ''' </summary>
    ''' <remarks></remarks>
    ''' <returns> </returns>
    Function arrGetRandomText(ByRef arrtemp() As String) As String
        Dim inttemp As Integer = 0

        Dim strreturn As String = ""
        Randomize(Now.Second)
        ' With UBound 4, a Rnd of 0.9 gives Int(3.6) + 1 = 4. The array needs an upper bound of at
        ' least 1.
        inttemp = CInt(Int(UBound(arrtemp) * Rnd()) + 1)
        If arrtemp(inttemp) <> "" Then
            strreturn = arrtemp(inttemp)
            arrtemp(inttemp) = ""
        Else
            For aa = 1 To UBound(arrtemp)
                If arrtemp(aa) <> "" Then
                    strreturn = arrtemp(aa)
                    arrtemp(aa) = ""
                    Exit For
                End If
            Next
        End If
        arrGetRandomText = strreturn
    End Function

End Module
