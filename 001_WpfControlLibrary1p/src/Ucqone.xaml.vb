''' <summary>
''' Drives a question panel: it fills the number, question, answer and optional explanation texts,
''' lays out up to five choice rows, and tracks which choice was picked. A click on a choice button
''' goes through seletonum. seletonum stores the choice number as the Text value, shows it in the
''' answer box and moves the check mark, and then RaiseEv notifies the host. OxValue separately
''' toggles the O and X images.
''' </summary>
Public Class Ucqone
    Public OxValueProperty As Integer
    Public Property OxValue As Decimal
        Get
            Return OxValueProperty
        End Get
        Set(ByVal value As Decimal)
            ' A value of 1 shows only imgO, 2 shows only imgX, and any other value hides both; the
            ' images change before the value is stored.
            Select Case value
                Case 1
                    imgO.Visibility = Visibility.Visible
                    imgX.Visibility = Visibility.Collapsed
                Case 2
                    imgO.Visibility = Visibility.Collapsed
                    imgX.Visibility = Visibility.Visible
                Case Else
                    imgO.Visibility = Visibility.Collapsed
                    imgX.Visibility = Visibility.Collapsed
            End Select
            OxValueProperty = value
        End Set
    End Property
    Public var_StuInput As String
    Public Property Text As String
        Get
            Return var_StuInput
        End Get
        Set(ByVal value As String)
            var_StuInput = value
        End Set
    End Property
    Public Sub TextSet(Optional Qnum As String = "##", Optional qstr As String = "##", Optional astr As String = "##")
        ' The "##" default marks an argument as omitted, so passing only Qnum leaves the question
        ' and answer texts as they were.
        If Qnum <> "##" Then tbqnum.Text = Qnum
        If qstr <> "##" Then tbq.Text = qstr
        If astr <> "##" Then tbabling.tbBling.Text = astr
    End Sub
    Private Sub StuInput_Set(Optional StuInput As String = "")
        var_StuInput = StuInput
        tbabling.tbBling.Text = StuInput
        tbabling.imgEnter.Visibility = Visibility.Collapsed
    End Sub
    Public Sub TbExplain_Set(Optional ExpalinStr As String = "")
        If ExpalinStr = "" Then tbExplain.Visibility = Visibility.Collapsed Else tbExplain.Visibility = Visibility.Visible
        tbExplain.Text = ExpalinStr
    End Sub
    Public Sub TbBlingVisible(Visi As Visibility)
        brBling.Visibility = Visi
    End Sub
    ''' <summary>
    ''' 動態設定選項
    ''' </summary>
    ''' <param name="otexts"></param>
    Public Sub QMagicStr(otexts As String())
        If otexts Is Nothing Then Exit Sub
        If sponum Is Nothing Then Exit Sub
        If tbEx.Text = "" Then tbboxbr.Visibility = Visibility.Collapsed Else tbboxbr.Visibility = Visibility.Visible


        Dim obj As UcObjectivenum
        ' Exactly five child rows are walked, and each is cast to UcObjectivenum. With three
        ' texts, UBound is 2, so rows 0 to 2 show the numbers 1 to 3 and rows 3 and 4 are
        ' collapsed. Texts past the fifth are ignored.
        For i = 0 To 4
            obj = sponum.Children(i)
            If i <= UBound(otexts) Then
                ' Shown numbers are 1-based, so otexts(0) appears as 1.
                obj.onum.Text = i + 1
                ' The "!!" marker is stripped before display.
                obj.otext.Text = Replace(otexts(i), "!!", "")
            End If

            If i > UBound(otexts) Then
                obj.Visibility = Visibility.Collapsed
            Else
                obj.Visibility = Visibility.Visible
            End If
        Next

        If tbExplain.Text = "" Then tbExplain.Visibility = Visibility.Collapsed Else tbExplain.Visibility = Visibility.Visible
    End Sub
    Private Sub imgCheck(onum As Integer)
        For Each U As UcObjectivenum In sponum.Children
            ' The row's number text is compared with the chosen number. Rows that don't match use
            ' Hidden rather than Collapsed, so they keep their layout space.
            If U.onum.Text = onum Then
                U.imgcheck.Visibility = Visibility.Visible
            Else
                U.imgcheck.Visibility = Visibility.Hidden
            End If
        Next
    End Sub
    Public Sub seletonum(onum As Integer)
        ' The number is stored as a string, so choosing option 3 makes Text return "3".
        StuInput_Set(onum)
        imgCheck(onum)
    End Sub
    Public Event RaiseEv()
    Sub New()

        ' 此動作為設計工具所需呼叫。
        InitializeComponent()

        ' 在 InitializeComponent() 呼叫之後加入任何初始設定。
        AddHandler o1.Btoselect.Click, AddressOf Select1
        AddHandler o2.Btoselect.Click, AddressOf Select2
        AddHandler o3.Btoselect.Click, AddressOf Select3
        AddHandler o4.Btoselect.Click, AddressOf Select4
        AddHandler o5.Btoselect.Click, AddressOf Select5
    End Sub
    Private Sub Select1()
        seletonum(1)
        ' The choice is applied before the event is raised, so RaiseEv handlers already see the
        ' updated Text and check mark.
        RaiseEvent RaiseEv()
    End Sub
    Private Sub Select2()
        seletonum(2)
        RaiseEvent RaiseEv()
    End Sub
    Private Sub Select3()
        seletonum(3)
        RaiseEvent RaiseEv()
    End Sub
    Private Sub Select4()
        seletonum(4)
        RaiseEvent RaiseEv()
    End Sub
    Private Sub Select5()
        seletonum(5)
        RaiseEvent RaiseEv()
    End Sub


End Class
