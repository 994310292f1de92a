Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Wpfhomestudy35.ModBasic
Imports System.Windows.Media.Animation
Imports Wpfhomestudy35.Tset.Mod_Tset

Class WdLogin

    ''' <summary>
    ''' Tested by the Select Case after the login checks; a value other than the five listed stop
    ''' states leaves the login unaffected.
    ''' </summary>
    Dim SchoolState As String

    ''' <summary>
    ''' Notice text. If it is non-blank once the login checks finish, it is shown and the handler
    ''' exits before the main window opens. DiableLogin puts its message in front of this text.
    ''' </summary>
    Dim SAlertStr As String
    ''' <summary>
    ''' Loads server settings and restores the last saved ID. A command line of the form
    ''' "id|password" triggers an automatic login.
    ''' </summary>
    Private Sub wdlogin_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        LoadServerSettings(My.Application.Info.DirectoryPath & "\set.ini")
        AutoUpdate()
        TbUserID.Text = Cini.ReadValue(My.Application.Info.DirectoryPath & "\set.ini", "School", "PreloginID", "")
        ' For the command line "kim|1234", Split returns two parts and UBound is 1, so both boxes
        ' are filled and the login runs at once. A command line with no "|" keeps the saved ID and
        ' waits for input.
        If UBound(Command().Split("|")) > 0 Then
            TbUserID.Text = Command().Split("|")(0).Trim
            TbPassWd.Password = Command().Split("|")(1).Trim
            BtLogin_Click(BtLogin, New System.Windows.RoutedEventArgs())
        End If

    End Sub

    ''' <summary>
    ''' Saves the ID before anything is checked and disables the inputs while the login runs. Each
    ''' early exit below enables them again.
    ''' </summary>
    Private Sub BtLogin_Click(sender As Object, e As RoutedEventArgs) Handles BtLogin.Click

        Cini.SaveValue(My.Application.Info.DirectoryPath & "\set.ini", "School", "PreloginID", TbUserID.Text.Trim)
        TbUserID.IsEnabled = False
        TbPassWd.IsEnabled = False
        BtLogin.IsEnabled = False

        OnLoginBool1 = False
        OnLoginBool2 = False
        ' These two globals are kept in step with the boxes by the change handlers. Both must be
        ' non-empty before the server is queried.
        If var_RealUsername <> "" And var_RealPassWord <> "" Then

            ' The connection result is cached. A check runs again only while the flag is still
            ' False.
            If Bool_internetOn = False Then
                Bool_internetOn = Oninternet()
                If Bool_internetOn = False Then MsgBox("인터넷접속이 끊긴것 같습니다. 인터넷 연결을 확인후 다시 접속해주세요.") : Exit Sub
            End If

            Dim clsr As New ClsPostRecordSet(ClsPostRecordSet.enum_Serveriplist.tot1, "engcamp")
            Dim strsql As String = ""
            ' Backslashes and single quotes are doubled so the ID fits inside the quoted literal.
            strsql = String.Format("SELECT * FROM user WHERE id='{0}'", var_RealUsername.Replace("\", "\\").Replace("'", "''"))
            Dim dtr As DataTable
            If clsr.OpenSql(strsql, False) = True Then
                dtr = clsr.dtable
            Else
                TbUserID.IsEnabled = True
                TbPassWd.IsEnabled = True
                BtLogin.IsEnabled = True
                MsgBox("인터넷 및 서버 접속 실패..", MsgBoxStyle.Critical, "접속 실패")
                TbPassWd.Password = ""
                Exit Sub
            End If


            ' When no row matches, none of the user globals are set. The outcome then depends on
            ' whatever value level already holds at the level check.
            If dtr.Rows.Count > 0 Then
                Dim dr1 = dtr.Rows(0)
                MydtrTot1 = dr1
                ' A mismatch with the pw column clears the password box and enables the inputs
                ' again.
                If dr1("pw") <> var_RealPassWord Then
                    TbUserID.IsEnabled = True
                    TbPassWd.IsEnabled = True
                    BtLogin.IsEnabled = True
                    MsgBox("비밀번호가 다릅니다. 비밀번호를 확인하세요. 또는  Caplock키가 켜져 있는지 확인하세요.", MsgBoxStyle.Critical, "비밀번호 실패")
                    TbPassWd.Password = ""
                    Exit Sub
                End If
                ' TeacherMode, level, LoginSucceeded and the names are set only when power is not
                ' null. The academy, idx and point values are read either way.
                If dr1("power") Is DBNull.Value = False Then

                    ' Any role other than "student" sets teacher mode. A message is shown, but the
                    ' login continues.
                    If DbNT(dr1("power"), "") <> "student" Then
                        TeacherMode = True
                        MsgBox("학원원장님 또는 강사 아이디로 접속하셨습니다. 학생용 아이디로 로그인해서 학습을 진행주세요.")
                    Else
                        TeacherMode = False
                    End If


                    ' A non-empty power sets level to 10, which passes the level <= 10 test below.
                    If dr1("power") <> "" Then
                        level = 10
                    End If

                    LoginSucceeded = True


                    stuKorName = DbNT(dr1("name"), "")
                    stuNicName = DbNT(dr1("nick"), "")
                End If

                PreSchoolId_Var = DbNT(dr1("academy_id"), "")
                academyidx_Tot = DbNT(dr1("academy_idx"), "")
                user_idx = DbNT(dr1("idx"), "")

                ' Gets the second server address by posting getip2 together with the academy idx.
                Tot2ServerIP = postdata("login.aspx", String.Format("exestr=getip2&academy_idx={0}", academyidx_Tot))

                mypoint = DbVal(dr1("point"))
                todaypoint = DbVal(dr1("daypoint"))
            End If


            Call CloseDBimt()
        Else
            MsgBox("로그인 실패했습니다. 비밀번호와 아이디를 확인하세요. 비밀번호 문의 및 인증 1500-0000", MsgBoxStyle.Critical, "로그인 실패")
            TbUserID.IsEnabled = True
            TbPassWd.IsEnabled = True
            BtLogin.IsEnabled = True
            TbUserID.Focus()
            Exit Sub
        End If
        ' A level of 10 or less marks the login as good and writes the username to system.dat.
        ' Exactly 20 is refused with a message. Any other value, such as 15, clears both flags, so
        ' the window stays open.
        If level <= 10 And var_RealUsername IsNot Nothing Then
            OnLoginBool1 = True
            OnLoginBool2 = True
            FC.TxtSave(My.Application.Info.DirectoryPath & "\system.dat", var_RealUsername)

        ElseIf level = 20 Then
            TbUserID.IsEnabled = True
            TbPassWd.IsEnabled = True
            BtLogin.IsEnabled = True
            MsgBox("로그인 실패했습니다. 인터넷회선 및 비밀번호 등을 확인바랍니다." & vbCrLf & " 홈페이지 가입후 본사에서 회원인증이 되어야만 로그인이 가능합니다.", MsgBoxStyle.Critical, "로그인 실패")
            TbUserID.Focus()

            Exit Sub
        Else
            OnLoginBool1 = False
            OnLoginBool2 = False
        End If

        ' "사용중" does nothing. Each stop state calls DiableLogin, which fills SAlertStr so the
        ' check below exits.
        Select Case SchoolState
            Case "사용중"
            Case "사용일시중지"
                DiableLogin(SchoolState)
            Case "사용중지"
                DiableLogin(SchoolState)
            Case "본사중지"
                DiableLogin(SchoolState)
            Case "학원중지"
                DiableLogin(SchoolState)
            Case "지사중지"
                DiableLogin(SchoolState)
        End Select

        If Trim(SAlertStr) <> "" Then
            MsgBox(SAlertStr, MsgBoxStyle.Information, "학원별 안내")
            Exit Sub
        End If

        ' OnLoginBool1 is already True when Close runs. Because of that, WdLogin_Unloaded does not
        ' end the process.
        If OnLoginBool1 = True Then

            Me.Close()

            Mw = New MainWindow()
            My.Application.MainWindow = Mw
            My.Application.MainWindow.Show()
            Mw.hwlistshow()
            LoginStartTime = Now


            ' Sends the end-of-playback event from Na to the new main window.
            AddHandler ModBasic.Na.EvPlayEnded, AddressOf Mw.nplayer_MediaEnded

        End If
    End Sub

    ''' <summary>
    ''' The message is built from SchoolState, not from msg, and goes in front of any existing
    ''' notice. It also clears the login flags and enables the inputs again.
    ''' </summary>
    Private Sub DiableLogin(msg As String)
        SAlertStr = "현재 학원은 " & SchoolState & " 입니다. 본사문의 바랍니다." & vbCrLf & SAlertStr
        LoginSucceeded = False
        OnLoginBool1 = False

        OnLoginBool2 = False
        TbUserID.IsEnabled = True
        TbPassWd.IsEnabled = True
        BtLogin.IsEnabled = True
        TbUserID.Focus()

    End Sub

    ''' <summary>
    ''' Stamps the member's last date with the current time, blanks nowip and nowmac, and sets
    ''' nowstate to 1. An empty ID skips the update.
    ''' </summary>
    Public Sub UpdatememDateSql(mem_id As String)

        If mem_id <> "" Then
            Dim strsql As String = ""
            strsql = String.Format("UPDATE _members_ SET mem_lastdate = CAST('{0}' AS datetime), nowip = '{1}', nowmac = '{2}', nowstate = {3}  Where mem_id= '{4}';",
                               Now.ToString("yyyy-MM-dd HH:mm:ss"), "", "", 1, mem_id.Replace("'", "''"))

            Dim rec1 As New RecordSet()
            OpenDBIMTSelect(rec1, "")
            rec1.OpenRecordSet(strsql)
        End If

    End Sub

    ''' <summary>
    ''' Keeps the username global in step with the box. This also covers text set in code at load
    ''' time.
    ''' </summary>
    Private Sub TbUserID_TextChanged(sender As Object, e As TextChangedEventArgs) Handles TbUserID.TextChanged
        var_RealUsername = TbUserID.Text
    End Sub
    ''' <summary>
    ''' Keeps the password global in step with the box.
    ''' </summary>
    Private Sub TbPassWd_PasswordChanged(sender As Object, e As RoutedEventArgs) Handles TbPassWd.PasswordChanged
        var_RealPassWord = TbPassWd.Password
    End Sub

    ''' <summary>
    ''' Pressing Enter in the password box runs the same login path as the button.
    ''' </summary>
    Private Sub TbPassWd_KeyDown(sender As Object, e As KeyEventArgs) Handles TbPassWd.KeyDown
        If e.Key = Key.Enter Then
            BtLogin_Click(BtLogin, New System.Windows.RoutedEventArgs())
        End If
    End Sub

    ''' <summary>
    ''' End stops the whole application at once.
    ''' </summary>
    Private Sub TbExit_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles TbExit.MouseDown
        End
    End Sub
    Private Sub TbExit_MouseEnter(sender As Object, e As MouseEventArgs) Handles TbExit.MouseEnter

    End Sub

    ''' <summary>
    ''' Shows the version string when the window loads.
    ''' </summary>
    Private Sub wdlogin_Loaded_1(sender As Object, e As RoutedEventArgs) Handles Me.Loaded, MyBase.Loaded
        TBVer.Text = "Ver." & Version_str
    End Sub

    ''' <summary>
    ''' Closing the window without a successful login ends the process.
    ''' </summary>
    Private Sub WdLogin_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        If OnLoginBool1 = False Then End
    End Sub

    ''' <summary>
    ''' Opens the remote support page through the shell.
    ''' </summary>
    Private Sub tbremoterequest_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles tbremoterequest.MouseDown
        FC.RunShellExecute("http://homestudy.example/remote/")
    End Sub

End Class
