' Holds shared study and test session state as module-level fields, and supplies helpers that work
' on it: timer readouts measured from StartTime, MySQL query wrappers that return a DataTable, and
' text routines for multiple-choice and fill-in questions. StartTime must be set before any timer
' function runs, because every readout subtracts it from Now or counts toward a deadline built
' from it. The choice helpers form a pipeline. ChangeRoundToGal turns circled numbers into '{'
' markers and puts '!!' on the correct one. RandomQuestion then splits on those markers, cleans
' each choice with AnsClean, reorders the choices through arrGetRandomText and renumbers them with
' Get_RoundNum.
Imports Wpfhomestudy35.ModBasic
Imports Wpfhomestudy35.ClsMysql
Imports Wpfhomestudy35.ClsWord
Imports System.Data
Imports System.Text.RegularExpressions
Imports System.Windows

Namespace Tset
Module Mod_Tset

    Public Enum enumnowmode
        문제풀이
        해석보기
        단어풀이
        시험
    End Enum

    Public Enum hwmode
        hw
        bc
        vc
        quiz
        exam
    End Enum
    Public TotMode As hwmode = hwmode.hw
    Public TotExamOn As Boolean = False

    Public TotNowViewMode As hwmode = hwmode.vc
    Public QdbAll_original As DataTable
    Public dt_mylist As New DataTable
    Public TeacherMode As Boolean = False
    Public ds_mylist As New DataSet
    Public StateNow As enumnowmode = enumnowmode.문제풀이
    Public stuarry(), stuarry2(), stuarry3(), stuarry4(), stuarry5(), stuarry6(), stuarry7(), stuarry8(), stuarry9() As String
    Public wp As wordpractice

    Public QdbAll As DataTable
    Public QdbAll_Dv As DataView
    Public TotalQpoint As Double
    ''' <summary>
    ''' Test length in seconds; RemainTime and StudyDuringTimeMilSec count down to one minute before
    ''' this limit.
    ''' </summary>
    Public Test_TimeLimitSec As Double = 1200
    Public TotalQCnt As Double

    ''' <summary>
    ''' Written by TimeCheck as whole elapsed seconds.
    ''' </summary>
    Public TotalTimeSec As Double
    Public StartTime As DateTime
    Public ElapsedTime As TimeSpan
    Public TQCntLimit As Integer = 20
    Public Q1LimitSec As Integer = 20


    Public deadlinemin As Integer
    Public OCnt As Double
    Public BasicFontSize As Integer = 14

    Public Tper As Integer
    Public pgper As Integer
    Public TotHwDtr As DataRow
    Public TothwMode As Boolean
    Public TotExam_Complete As Boolean


    Public nowSplanDtr As DataRow
    Public nowTextBook As String 'scan mode 용 textbook
    Public nowNameindex As String 'scan mode 용 nameidx
    Public Testing As Boolean
    Public var_ClassName As String
    ''' <summary>
    ''' Written by RemainTime as seconds left and by StudyedTime as seconds elapsed, so its meaning
    ''' depends on which ran last.
    ''' </summary>
    Public RemainTotalSec As Double

    Public addpoint As Double
    Public mypoint As Double
    Public todaypoint As Double
    Public MydtrTot1 As DataRow
    Public mmothod As String
    Public academyidx_Tot As String
    Public user_idx As String
    Public LoginStartTime As DateTime
    Public PointUPSqlToTot As String = ""
    Public TooManyRepeatCnt As Integer = 0

    Public step3mode As Boolean = False

    Public NextReject As Boolean = False

    Public remainhwCnt As Integer
    ''' <summary>
    ''' Adds the eleven string columns of dt_mylist; DataColumnCollection.Add throws on a duplicate
    ''' name, so this must run only once for the table.
    ''' </summary>
    Public Sub init_mylist()
        With dt_mylist.Columns
            .Add(New DataColumn("TitleName", GetType(String)))
            .Add(New DataColumn("TextBook", GetType(String)))
            .Add(New DataColumn("Start", GetType(String)))
            .Add(New DataColumn("Last", GetType(String)))
            .Add(New DataColumn("Current", GetType(String)))
            .Add(New DataColumn("BookCode", GetType(String)))
            .Add(New DataColumn("per", GetType(String)))
            .Add(New DataColumn("jumsu", GetType(String)))
            .Add(New DataColumn("Tcnt", GetType(String)))
            .Add(New DataColumn("Ttime", GetType(String)))
            .Add(New DataColumn("MMethod", GetType(String)))
        End With
        dt_mylist.TableName = "TestTable"
    End Sub

    ''' <summary>
    ''' Returns elapsed time since StartTime as hh:mm:ss and stores the rounded seconds in
    ''' TotalTimeSec; hours do not wrap, so 3725 seconds gives 01:02:05 and 90000 seconds gives
    ''' 25:00:00.
    ''' </summary>
    Public Function TimeCheck() As String
        ElapsedTime = Now.Subtract(StartTime)
        TotalTimeSec = CInt(ElapsedTime.TotalSeconds)
        TimeCheck = String.Format("{0:00}:{1:00}:{2:00}", CInt(Fix(ElapsedTime.TotalHours)), CInt(Fix(ElapsedTime.TotalMinutes)) Mod 60, CInt(Fix(ElapsedTime.TotalSeconds)) Mod 60)
    End Function

    Public Function StudyedTime() As String
        Dim elapsedTime2 As TimeSpan = Now.Subtract(StartTime)
        RemainTotalSec = CInt(elapsedTime2.TotalSeconds)
        StudyedTime = String.Format("{0:00}:{1:00}:{2:00}", CInt(Fix(elapsedTime2.TotalHours)), CInt(Fix(elapsedTime2.TotalMinutes)) Mod 60, CInt(Fix(elapsedTime2.TotalSeconds)) Mod 60)
    End Function
    ''' <summary>
    ''' Counts down to StartTime plus Test_TimeLimitSec minus 60 seconds, so with the default 1200
    ''' the deadline is 1140 seconds after StartTime; once that moment passes, the TimeSpan and
    ''' RemainTotalSec turn negative.
    ''' </summary>
    Public Function RemainTime() As String
        ElapsedTime = StartTime.AddSeconds(Test_TimeLimitSec - 60).Subtract(Now)
        RemainTotalSec = CInt(ElapsedTime.TotalSeconds)
        RemainTime = String.Format("{0:00}:{1:00}:{2:00}", CInt(Fix(ElapsedTime.TotalHours)), CInt(Fix(ElapsedTime.TotalMinutes)) Mod 60, CInt(Fix(ElapsedTime.TotalSeconds)) Mod 60)
    End Function
    ''' <summary>
    ''' Uses the same deadline as RemainTime and returns the remaining time as rounded seconds times
    ''' 1000, so 95.6 seconds left gives 96000.
    ''' </summary>
    Public Function StudyDuringTimeMilSec() As Double
        ElapsedTime = StartTime.AddSeconds(Test_TimeLimitSec - 60).Subtract(Now)
        StudyDuringTimeMilSec = CInt(ElapsedTime.TotalSeconds) * 1000
    End Function
    ''' <summary>
    ''' Connects through ClsMysql.Connection, runs the query and returns its table; it returns
    ''' Nothing when OpenRecordSetMy reports failure, so callers must check for Nothing.
    ''' </summary>
    Public Function Run_GetDtTot1(ByVal Sqlstr As String, Optional ByVal DbName As String = "engcamp") As DataTable
        Dim Dt As DataTable = Nothing
        Dim MyConnTemp As New ClsMysql

        MyConnTemp.Connection(DbName)
        If MyConnTemp.OpenRecordSetMy(Sqlstr, "Table", "", "") Then
            Dt = MyConnTemp.myDTable
        End If
        MyConnTemp.CloseRecordSet()
        Return Dt
    End Function


    ''' <summary>
    ''' Works like Run_GetDtTot1 but connects through Connection_103 and has a different default
    ''' database.
    ''' </summary>
    Public Function Run_GetDt(ByVal Sqlstr As String, Optional ByVal DbName As String = "userstore") As DataTable
        Dim Dt As DataTable = Nothing
        Dim MyConnTemp As New ClsMysql

        MyConnTemp.Connection_103(DbName)
        If MyConnTemp.OpenRecordSetMy(Sqlstr, "Table", "", "") Then
            Dt = MyConnTemp.myDTable
        End If
        MyConnTemp.CloseRecordSet()
        Return Dt
    End Function
    ''' <summary>
    ''' Trims a choice; when the choice starts with the '!!' correct-answer marker, every piece
    ''' around each '!!' is trimmed as well, so ' !! b ' becomes '!!b'.
    ''' </summary>
    Public Function AnsClean(ByVal QSelstr As String) As String
        Dim tempstr As String = ""
        Dim temparr() As String
        Dim i As Integer
        If Mid(Trim(QSelstr), 1, 2) = "!!" Then
            temparr = Split(QSelstr, "!!")
            For i = 0 To UBound(temparr)
                temparr(i) = Trim(temparr(i))
            Next
            tempstr = Trim(Join(temparr, "!!"))
        Else
            tempstr = Trim(QSelstr)
        End If
        AnsClean = tempstr
    End Function
    ''' <summary>
    ''' Draws one unused choice from indexes 1 to UBound and blanks it so it cannot be drawn again;
    ''' index 0, the question stem, is never picked. Int(UBound*Rnd())+1 covers 1 to UBound because
    ''' Rnd stays below 1. If the picked slot is already blank, the first non-blank slot from index
    ''' 1 is taken instead, and an empty string comes back once every slot is used.
    ''' </summary>
    Public Function arrGetRandomText(ByRef arrtemp() As String) As String
        Dim VoNext As String = ""
        Dim iStore As Integer = 0
        Randomize(Now.Second)
        iStore = Int(UBound(arrtemp) * Rnd()) + 1
        If arrtemp(iStore) <> "" Then
            VoNext = arrtemp(iStore)
            arrtemp(iStore) = ""
        Else
            For iStore = 1 To UBound(arrtemp)
                If arrtemp(iStore) <> "" Then
                    VoNext = arrtemp(iStore)
                    arrtemp(iStore) = ""
                    Exit For
                End If
            Next
        End If
        arrGetRandomText = VoNext
    End Function

    ''' <summary>
    ''' Reports the correct choice's position as '정답 : n' by counting the '{'-separated segments
    ''' after the stem. For 'Q {a {!!b' it returns '정답 : 2', and it returns an empty string when no
    ''' '!!' is present.
    ''' </summary>
    Public Function RandomQuestionGetAnsswer(ByVal txttemp As String) As String
        Dim i As Integer
        Dim rtemp As String = ""
        Dim temparr() As String
        txttemp = txttemp.Replace("｛", "{")

        If InStr(txttemp, "!!") > 0 Then
            temparr = Split(txttemp, "{")
            For i = 1 To UBound(temparr)
                If InStr(temparr(i), "!!") Then
                    rtemp = "정답 : " & i
                    Exit For
                End If
            Next
        End If
        RandomQuestionGetAnsswer = rtemp
    End Function

    ''' <summary>
    ''' RAnsnum comes in as the circled number of the correct choice and leaves as that choice's
    ''' position after reordering. Example: 'Q ①a ②b ③c' with RAnsnum 2 becomes 'Q {a {!!b {c',
    ''' which splits into the stem 'Q ' and three choices; whichever loop pass draws the '!!' choice
    ''' sets RAnsnum to its slot.
    ''' </summary>
    Public Sub RandomQuestion(ByRef txttemp As String, ByRef RAnsnum As Integer, Optional StopRandom As Boolean = False)
        Dim i As Integer
        Dim temparr() As String
        Dim varstoretemp As String
        ChangeRoundToGal(txttemp, RAnsnum)
        txttemp = txttemp.Replace("｛", "{")

        If InStr(txttemp, "{") > 0 Then
            temparr = Split(txttemp, "{")
            txttemp = temparr(0)
            For i = 1 To UBound(temparr)
                temparr(i) = AnsClean(temparr(i))
            Next
            ' Keeps the original order, removes the marker, joins the choices without line breaks
            ' and leaves RAnsnum unchanged.
            If StopRandom Then
                For i = 1 To UBound(temparr)
                    txttemp = txttemp & Get_RoundNum(i) & temparr(i).Replace("!!", "")
                Next
            Else


                ' Each of the UBound passes draws one choice, so every non-blank choice is placed
                ' once.
                For i = 1 To UBound(temparr)
                    varstoretemp = arrGetRandomText(temparr)
                    If InStr(varstoretemp, "!!") > 0 Then
                        RAnsnum = i
                        varstoretemp = Trim(Replace(varstoretemp, "!!", ""))
                    End If

                    txttemp = txttemp & Get_RoundNum(i) & CW.linetrim(varstoretemp, True) & vbCrLf
                Next
            End If
            txttemp = CW.linetrim(txttemp, True)
        End If

    End Sub


    ''' <summary>
    ''' Adds '!!' after the correct circled number first, so the marker survives the next step, then
    ''' replaces circled numbers 1 to 5 with '{'; choices numbered 6 or higher stay as they are.
    ''' </summary>
    Public Sub ChangeRoundToGal(ByRef QText As String, ByRef RAns As Integer)
        Dim i As Integer
        QText = Replace(QText, Get_RoundNum(RAns), Get_RoundNum(RAns) & "!!")
        For i = 1 To 5
            QText = Replace(QText, Get_RoundNum(i), "{")
        Next
    End Sub

    ''' <summary>
    ''' Returns True when ChkStr occurs anywhere in the circled-digit list, so a run such as '①②'
    ''' also counts.
    ''' </summary>
    Public Function isRoundNum(ByVal ChkStr As String) As Boolean
        If InStr("①②③④⑤⑥⑦⑧⑨⓪", ChkStr) > 0 Then
            isRoundNum = True
        Else
            isRoundNum = False
        End If
    End Function

    ''' <summary>
    ''' Maps 0 to 9 onto circled digits; any other value gives an empty string.
    ''' </summary>
    Public Function Get_RoundNum(ByVal numint As Integer) As String
        Dim rtemp As String = ""
        Select Case numint
            Case 1
                rtemp = "①"
            Case 2
                rtemp = "②"
            Case 3
                rtemp = "③"
            Case 4
                rtemp = "④"
            Case 5
                rtemp = "⑤"

            Case 6
                rtemp = "⑥"
            Case 7
                rtemp = "⑦"
            Case 8
                rtemp = "⑧"
            Case 9
                rtemp = "⑨"
            Case 0
                rtemp = "⓪"
        End Select
        Get_RoundNum = rtemp
    End Function

    ''' <summary>
    ''' When Qstr contains neither tag, it wraps each space-separated word in the tags at even odds.
    ''' It then walks the text one character at a time, so each tag is matched as a single
    ''' character. Characters between tags are kept and every other non-tag character becomes a
    ''' space. Finally, anything that is not a letter, digit, Hangul syllable or underscore becomes
    ''' a space. With '[' and ']', 'I [like] it' gives two spaces, 'like' and three spaces, which
    ''' lines up with the untagged text.
    ''' </summary>
    Public Function Bc_Step_AnsGet(ByVal Qstr As String, Optional ByVal Starttag As String = "", Optional ByVal endtag As String = "") As String
        Dim rstr As String
        Dim pstr As String
        Dim IsIn As Boolean
        If Qstr.Contains(Starttag) = False And Qstr.Contains(endtag) = False Then
            Dim QAllarr() As String = Qstr.Split(" "c)
            For i As Integer = 0 To UBound(QAllarr)
                If Int(2 * Rnd() + 1) = 1 Then QAllarr(i) = Starttag & QAllarr(i) & endtag
            Next
            Qstr = Join(QAllarr, " ")
        End If

        rstr = ""
        For i As Integer = 1 To Qstr.Length
            pstr = Mid(Qstr, i, 1)
            If pstr = Starttag Then IsIn = True
            If pstr = endtag Then IsIn = False

            If IsIn And pstr <> Starttag And pstr <> endtag Then
                rstr = rstr & pstr
            ElseIf pstr <> Starttag And pstr <> endtag Then
                rstr = rstr & " "
            End If
        Next

        rstr = System.Text.RegularExpressions.Regex.Replace(rstr, "[^a-zA-Z0-9가-힣_]", " ", RegexOptions.Singleline)
        Bc_Step_AnsGet = rstr
    End Function

    ''' <summary>
    ''' Counts answer characters: it removes spaces, both apostrophe forms and hyphens, calls
    ''' CW.StripOnlyChar on the text, and returns the Utf8length of what remains.
    ''' </summary>
    Public Function Bc_Step_AnsCnt(ByVal Qstr As String) As Double
        Dim Qstr2 As String
        Qstr2 = Replace(Qstr, " ", "")
        CW.StripOnlyChar(Qstr2, "")
        Qstr2 = Replace(Qstr2, "’", "")
        Qstr2 = Replace(Qstr2, "'", "")
        Qstr2 = Replace(Qstr2, "-", "")

        Bc_Step_AnsCnt = Utf8length(Qstr2)
    End Function


End Module
End Namespace
