Imports System.Data.Common
Imports System.Data.SqlClient
Imports Clswcy

Namespace Tot
''' <summary>
''' welvirelURL 점수관연처리
''' </summary>
Module ModTot
    ''' <summary>
    ''' Caches the academy table for GetToTAcdemyIDx. It is loaded only while it has no columns, so
    ''' a failed load is retried on the next call and a loaded table is never refreshed here.
    ''' </summary>
    Public DT_TotAcadmy As New DataTable
    Public DT_TotUser As New DataTable
    ''' <summary>
    ''' Holds the school code whose users DT_TotUser currently caches, and below it that school's
    ''' academy idx. GetToTUserIDxToSchool resets the cache whenever a different code arrives.
    ''' </summary>
    Public Now_SchooTopID As String = ""
    Public Now_TotIDx As String = ""
    Public PointUPSqlToTot As String = ""
    ''' <summary>
    ''' Looks up the academy row whose imtcode equals the given code and returns its idx. It also
    ''' copies that row's server column into ModBasic.PreSchoolId_Tot2IP. With no match, it returns
    ''' "" and leaves that field as it was.
    ''' </summary>
    Function GetToTAcdemyIDx(welvirelCode As String) As String
        GetToTAcdemyIDx = ""
        If DT_TotAcadmy.Columns.Count <= 0 Then
            Dim ClsMysql As New ClsMysql
            ClsMysql.Connection("engcamp")
            Dim SelectStr As String = String.Format("Select * From academy")
            If ClsMysql.OpenRecordSetMy(SelectStr, "academy") Then
                DT_TotAcadmy = ClsMysql.myDTable
            End If
            ClsMysql.CloseRecordSet()
        End If

        If DT_TotAcadmy.Rows.Count > 0 Then
            Dim dvtemp As New DataView(DT_TotAcadmy)
            dvtemp.RowFilter = String.Format("imtcode = '{0}'", welvirelCode)
            If dvtemp.Count > 0 Then
                GetToTAcdemyIDx = dvtemp(0)("idx")
                ModBasic.PreSchoolId_Tot2IP = dvtemp(0)("server")
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the cached user row whose idx matches, or Nothing. Users are loaded for one academy
    ''' at a time and only while the cache is empty, so an academy with no users is queried again on
    ''' every call. A school code without a numeric academy idx returns Nothing without any query.
    ''' </summary>
    Function GetToTUserIDxToSchool(TotUserIDx As Double, imtcode As String) As DataRow
        If Now_SchooTopID <> imtcode Then
            DT_TotUser.Rows.Clear()
            Now_SchooTopID = imtcode
            Now_TotIDx = GetToTAcdemyIDx(imtcode)
        End If

        GetToTUserIDxToSchool = Nothing
        If IsNumeric(Now_TotIDx) Then
            If DT_TotUser.Rows.Count <= 0 Then
                Dim ClsMysql As New ClsMysql
                ClsMysql.Connection("engcamp")
                Dim SelectStr As String = String.Format("Select * From user where academy_idx = {0}", Now_TotIDx)
                If ClsMysql.OpenRecordSetMy(SelectStr, "user") Then
                    DT_TotUser = ClsMysql.myDTable
                End If
                ClsMysql.CloseRecordSet()
            End If

            If DT_TotUser.Rows.Count > 0 Then
                Dim arrdtr() As DataRow = DT_TotUser.Select(String.Format("idx = '{0}'", TotUserIDx))
                If UBound(arrdtr) >= 0 Then
                    GetToTUserIDxToSchool = arrdtr(0)
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' After the CW.GulFindOut call, a trailing quote and semicolon pair is cut off, so hello";
    ''' becomes hello. Other endings are returned unchanged.
    ''' </summary>
    Function TotJsonLengthTrim(jsonlengthstring)
        jsonlengthstring = CW.GulFindOut(jsonlengthstring, ":" & Chr(34), "")
        If Right(jsonlengthstring, 2) = Chr(34) & ";" Then
            jsonlengthstring = Mid(jsonlengthstring, 1, jsonlengthstring.Length - 2)
        End If
        Return jsonlengthstring
    End Function
    ''' <summary>
    ''' Turns a count of seconds into a Date counted from 1970-01-01 09:00:00. For example, 3600
    ''' gives 1970-01-01 10:00:00, and fractional seconds are kept to tick precision.
    ''' </summary>
    Function MyTintToDate(inputtimestr As Double) As Date
        MyTintToDate = CDate("1970-01-01 09:00:00")
        MyTintToDate = MyTintToDate.AddTicks(inputtimestr * TimeSpan.TicksPerSecond)
    End Function

    Function MyTintToSectime(inputtimestr As Single) As String
        MyTintToSectime = CW.sectime(inputtimestr * 1000)
    End Function

    ''' <summary>
    ''' Inverts MyTintToDate by subtracting the same base in ticks and dividing by 10,000,000 ticks
    ''' per second, so 1970-01-01 10:00:00 gives 3600.
    ''' </summary>
    Function MyDateToTint(inputtime As Date) As Double
        MyDateToTint = CStr(inputtime.Ticks - CDate("1970-01-01 09:00:00").Ticks)
        MyDateToTint /= TimeSpan.TicksPerSecond
    End Function

    ''' <summary>
    ''' Caches lookup tables for the four content modules vc, bc, it and iv. Each contents table
    ''' maps idx to topic and tree_idx, and each tree table maps idx to path and text.
    ''' </summary>
    Public DT_VC_contents As New DataTable
    Public DT_VC_tree As New DataTable
    Public DT_BC_contents As New DataTable
    Public DT_BC_tree As New DataTable
    Public DT_IT_contents As New DataTable
    Public DT_IT_tree As New DataTable
    Public DT_IV_contents As New DataTable
    Public DT_IV_tree As New DataTable
    ''' <summary>
    ''' Holds the tree idx of the topic last found by ContentTopic. ContentTreeToStr reads it, so
    ''' ContentTopic must be called first, and a failed lookup leaves it at 0, which makes the tree
    ''' text "".
    ''' </summary>
    Private now_trridx As Double = 0
    ''' <summary>
    ''' Loads each module's contents and tree tables over one connection, and only when that
    ''' module's contents table has no columns. Later calls therefore fetch only what is still
    ''' missing.
    ''' </summary>
    Sub Content_Data_init()
        Dim ClsMysql As New ClsMysql
        ClsMysql.Connection2("contents")

        Dim SelectStr As String
        If DT_VC_contents.Columns.Count <= 0 Then
            SelectStr = String.Format("Select idx, topic, tree_idx From vc_contents")
            If ClsMysql.OpenRecordSetMy(SelectStr, "Table") Then
                DT_VC_contents = ClsMysql.myDTable
            End If
            SelectStr = String.Format("Select idx, path, text From vc_tree")
            If ClsMysql.OpenRecordSetMy(SelectStr, "Table") Then
                DT_VC_tree = ClsMysql.myDTable
            End If
        End If

        If DT_BC_contents.Columns.Count <= 0 Then
            SelectStr = String.Format("Select idx, topic, tree_idx From bc_contents")
            If ClsMysql.OpenRecordSetMy(SelectStr, "Table") Then
                DT_BC_contents = ClsMysql.myDTable
            End If
            SelectStr = String.Format("Select idx, path, text From bc_tree")
            If ClsMysql.OpenRecordSetMy(SelectStr, "Table") Then
                DT_BC_tree = ClsMysql.myDTable
            End If
        End If

        If DT_IT_contents.Columns.Count <= 0 Then
            SelectStr = String.Format("Select idx, topic, tree_idx From it_contents")
            If ClsMysql.OpenRecordSetMy(SelectStr, "Table") Then
                DT_IT_contents = ClsMysql.myDTable
            End If
            SelectStr = String.Format("Select idx, path, text From it_tree")
            If ClsMysql.OpenRecordSetMy(SelectStr, "Table") Then
                DT_IT_tree = ClsMysql.myDTable
            End If
        End If
        If DT_IV_contents.Columns.Count <= 0 Then
            SelectStr = String.Format("Select idx, topic, tree_idx From iv_contents")
            If ClsMysql.OpenRecordSetMy(SelectStr, "Table") Then
                DT_IV_contents = ClsMysql.myDTable
            End If
            SelectStr = String.Format("Select idx, path, text From iv_tree")
            If ClsMysql.OpenRecordSetMy(SelectStr, "Table") Then
                DT_IV_tree = ClsMysql.myDTable
            End If
        End If
        ClsMysql.CloseRecordSet()
    End Sub
    Function ContentTopic(Contents_idx As Double, modname As String) As String
        ContentTopic = ""
        now_trridx = 0
        ' Only the vc table's schema is checked here, because one Content_Data_init call also
        ' loads the other modules.
        If DT_VC_contents.Columns.Count <= 0 Then Content_Data_init()

        Dim dtrs() As DataRow
        ' An unknown module name returns "" with now_trridx already reset to 0.
        Select Case modname
            Case "vc"
                dtrs = DT_VC_contents.Select(String.Format("idx = {0}", Contents_idx))
            Case "bc"
                dtrs = DT_BC_contents.Select(String.Format("idx = {0}", Contents_idx))
            Case "it"
                dtrs = DT_IT_contents.Select(String.Format("idx = {0}", Contents_idx))
            Case "iv"
                dtrs = DT_IV_contents.Select(String.Format("idx = {0}", Contents_idx))
            Case Else
                Exit Function
        End Select
        If dtrs.GetUpperBound(0) >= 0 Then
            ContentTopic = dtrs(0)("topic")
            now_trridx = dtrs(0)("tree_idx")
        End If
    End Function

    ''' <summary>
    ''' Builds a breadcrumb from the current node's path, split on "/". The node's own text goes to
    ''' Detailstr when the path has four or more segments, and to the result otherwise. Ancestor
    ''' segments at index 3 and beyond are prepended to Detailstr, and shallower ones to the result,
    ''' each followed by ", ".
    ''' </summary>
    Function ContentTreeToStr(modname As String, ByRef Detailstr As String) As String
        If DT_VC_contents.Columns.Count <= 0 Then Content_Data_init()

        ContentTreeToStr = ""
        If now_trridx <> 0 Then
            Dim dtrs() As DataRow
            Dim dt As DataTable
            Select Case modname
                Case "vc"
                    dt = DT_VC_tree
                Case "bc"
                    dt = DT_BC_tree
                Case "it"
                    dt = DT_IT_tree
                Case "iv"
                    dt = DT_IV_tree
                Case Else
                    Exit Function
            End Select
            dtrs = dt.Select(String.Format("idx = {0}", now_trridx))

            Dim dtrPath As String = ""
            If dtrs.GetUpperBound(0) >= 0 Then
                dtrPath = dtrs(0)("path")
                Dim pathuparr() As String = Split(dtrPath, "/")
                If pathuparr.GetUpperBound(0) >= 3 Then
                    Detailstr = dtrs(0)("text") & ", " & Detailstr
                    ContentTreeToStr = ""
                Else
                    ContentTreeToStr = dtrs(0)("text")
                End If
            End If

            ' Example: the path /1/5/9 splits into "", "1", "5", "9". The node's text and node 9's
            ' text go to Detailstr, while nodes 5 and 1 build the result "text of 1, text of 5, ".
            ' The empty first segment is skipped as non-numeric, and paths with fewer than three
            ' segments skip this loop.
            Dim arrPath() As String = Split(dtrPath, "/")
            If arrPath.GetUpperBound(0) >= 2 Then
                For i As Integer = arrPath.GetUpperBound(0) To 0 Step -1
                    If IsNumeric(arrPath(i)) Then
                        dtrs = dt.Select(String.Format("idx = {0}", arrPath(i)))
                        If dtrs.GetUpperBound(0) >= 0 Then
                            If i >= 3 Then
                                Detailstr = dtrs(0)("text") & ", " & Detailstr
                            Else
                                ContentTreeToStr = dtrs(0)("text") & ", " & ContentTreeToStr
                            End If
                        End If
                    End If
                Next
            End If
        End If
    End Function

    Sub CTreeTopicSort(ByRef Treename As String, ByRef Topicname As String)

        Dim LCattemp As String = ""

        If InStr(Treename, "WELVIREL LC") > 0 Then
            LCattemp = "WELVIREL LC"
        End If
    End Sub
End Module
End Namespace
