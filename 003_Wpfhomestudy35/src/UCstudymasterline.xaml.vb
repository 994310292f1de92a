Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Input
Imports Wpfhomestudy35.Tset

Public Class UCstudymasterline
    Public ansstr As String = ""
    ''' <summary>
    ''' Keeps every UCmaskbox in the order it was created, 1-based as VB Collection is; each box's
    ''' inline_idx is the count before it was added, so box N (0-based) is Item(N + 1).
    ''' </summary>
    Dim dicline As Collection = New Collection
    Public Qidx As Integer '문제 번호
    Public per As Integer
    ''' <summary>
    ''' Adds up the word count of every mask box in the line.
    ''' </summary>
    Function AllCnt() As Integer
        Dim ucm As UCmaskbox
        AllCnt = 0
        For k1 = 1 To dicline.Count
            ucm = dicline.Item(k1)
            AllCnt = AllCnt + ucm.AllWordCnt
        Next
    End Function
    ''' <summary>
    ''' Adds up the correctly entered word count of every mask box, the counterpart of AllCnt.
    ''' </summary>
    Function OCnt() As Integer
        Dim ucm As UCmaskbox
        OCnt = 0
        For k1 = 1 To dicline.Count
            ucm = dicline.Item(k1)
            OCnt = OCnt + ucm.OkWordCnt
        Next
    End Function
    ''' <summary>
    ''' The line counts as finished only when every word is correct, and the shared NextReject flag
    ''' is set either way.
    ''' </summary>
    Function CheckNext() As Boolean
        If AllCnt() = OCnt() Then
            Mod_Tset.NextReject = False
            CheckNext = True
        Else
            Mod_Tset.NextReject = True
            CheckNext = False
        End If

    End Function
    ''' <summary>
    ''' The 500 ms wait lets the new inline boxes load before focus is moved.
    ''' </summary>
    Sub focustext()
        FocusAfterDelay(500)
    End Sub
    ''' <summary>
    ''' Assumes at least one mask box exists, since Item(1) is read without checking.
    ''' </summary>
    Sub focustext2()
        Dim ucmask As UCmaskbox
        ucmask = dicline.Item(1)
        If ucmask.tbstuinput.IsFocused = True Then

        Else
            ucmask.tbstuinput.Focus()
        End If
        ucmask.tbstuinput.Focus()
    End Sub
    ''' <summary>
    ''' Item(nowidx + 1 - 1) is Item(nowidx), the box just before 0-based index nowidx, so nowidx 2
    ''' focuses the second box; index 0 has no earlier box.
    ''' </summary>
    Sub BackText(ByVal nowidx As Integer, ByVal keycode As Integer)
        If 0 < nowidx Then
            Dim ucmask1 As UCmaskbox
            ucmask1 = dicline.Item(nowidx + 1 - 1)
            ucmask1.tbstuinput.Focus()
            ' On Backspace, the last character of the earlier box is deleted and the caret is
            ' placed at its end.
            If keycode = Key.Back And ucmask1.tbstuinput.Text.Length > 0 Then
                ucmask1.tbstuinput.Text = Mid(ucmask1.tbstuinput.Text, 1, ucmask1.tbstuinput.Text.Length - 1)
                ucmask1.tbstuinput.Select(ucmask1.tbstuinput.Text.Length, 1)
            End If
        End If
    End Sub
    Sub PointPlus(ByVal pluspoint As Integer)
        SetPoint(pluspoint)
    End Sub
    ''' <summary>
    ''' Item(idx + 2) is the box after 0-based idx; with 3 boxes, idx 1 moves to Item(3), while idx
    ''' 2 fails the guard (3 &gt; 3) because it is the last box.
    ''' </summary>
    Sub FullText(ByVal idx As Integer)
        If dicline.Count > idx + 1 Then
            Dim ucmask1 As UCmaskbox
            ucmask1 = dicline.Item(idx + 1 + 1)
            ucmask1.tbstuinput.Focus()
        End If
        ' Each box reports when it is full, and this re-checks the whole line.
        CheckNext()
    End Sub
    Sub SetText(ByVal ShowText As String, ByVal AnsText As String, Optional ByVal oneblock As Boolean = False) 'oneblock이 트루면 호출할때 알려준다.
        'ANSTEXT는 답 문자열, 입력텍스트는 UCmaskbox객체를 생성 해서 더해준다.
        Dim str1 As String
        Dim tbfz As Boolean
        Dim tbskip As Boolean
        Dim ucmask As UCmaskbox
        ShowText = CW.linetrim(ShowText, True)
        AnsText = CW.linetrim(AnsText, True)
        ' When the shown and answer texts match after trimming, the whole line is a single box.
        If ShowText = AnsText Then
            oneblock = True
        End If
        tbbcline.Inlines.Clear()
        ansstr = AnsText
        If oneblock = True Then
            ucmask = New UCmaskbox
            ucmask.ucscmom = Me
            ucmask.ansstr = AnsText
            ucmask.TextMask()
            ucmask.tbstuinput.Text = ""
            tbbcline.Inlines.Add(New InlineUIContainer(ucmask))
            AddHandler ucmask.EvFullText, AddressOf FullText
            AddHandler ucmask.EvBackText, AddressOf BackText
            AddHandler ucmask.EvPointUP, AddressOf PointPlus
            ucmask.inline_idx = dicline.Count
            dicline.Add(ucmask)
            ' Mask boxes are added to the shared question total except in the 해석보기 mode.
            If Mod_Tset.StateNow <> Mod_Tset.enumnowmode.해석보기 Then
                Mod_Tset.TotalQCnt = Mod_Tset.TotalQCnt + dicline.Count
            End If
            ' This path returns before focustext, so focus is not moved here.
            Exit Sub
        End If
        str1 = ""
        ' Each position of ShowText is classed by the answer character at the same position: a
        ' space means the text is shown, anything else means it is masked. Mid past the end of
        ' ansstr returns "", so extra positions are masked.
        For idx = 1 To ShowText.Length
            If Mid(ansstr, idx, 1) = " " Then
                tbskip = False
            Else
                tbskip = True
                If idx = 1 Then
                    tbfz = True
                End If
            End If

            ' Characters of the same class are gathered in str1; a change of class flushes str1
            ' and starts a new run with the current character.
            If tbfz = tbskip Then '글자연속이면 붙여준다.
                str1 = str1 & Mid(ShowText, idx, 1)
            Else
                If str1 <> "" Then
                    ' A masked run becomes one input box whose answer is that ShowText slice; a
                    ' shown run is split on spaces into word cards, each followed by a space.
                    If tbfz = True Then
                        ucmask = New UCmaskbox
                        ucmask.ucscmom = Me
                        ucmask.ansstr = str1
                        ucmask.TextMask()
                        ucmask.tbstuinput.Text = ""
                        AddHandler ucmask.EvFullText, AddressOf FullText
                        AddHandler ucmask.EvBackText, AddressOf BackText
                        AddHandler ucmask.EvPointUP, AddressOf PointPlus
                        tbbcline.Inlines.Add(New InlineUIContainer(ucmask))
                        ucmask.inline_idx = dicline.Count
                        dicline.Add(ucmask)
                    Else
                        Dim bcskip() As String
                        bcskip = Split(str1, " ")
                        For Each item As String In bcskip
                            Dim kword As New ucimgtextcard
                            kword.SetText(item)
                            tbbcline.Inlines.Add(kword)
                            tbbcline.Inlines.Add(New Run(" "))
                        Next
                    End If
                End If
                str1 = Mid(ShowText, idx, 1)
            End If
            tbfz = tbskip
        Next
        '마지막 처리
        If str1 <> "" Then
            If tbfz = True Then
                ucmask = New UCmaskbox
                ucmask.ucscmom = Me
                ucmask.ansstr = str1
                ucmask.TextMask()
                ucmask.tbstuinput.Text = ""
                AddHandler ucmask.EvFullText, AddressOf FullText
                AddHandler ucmask.EvBackText, AddressOf BackText
                AddHandler ucmask.EvPointUP, AddressOf PointPlus
                tbbcline.Inlines.Add(New InlineUIContainer(ucmask))
                ucmask.inline_idx = dicline.Count
                dicline.Add(ucmask)
            Else
                Dim bcskip() As String
                bcskip = Split(str1, " ")
                For Each item As String In bcskip
                    Dim kword As New ucimgtextcard
                    kword.SetText(item)
                    tbbcline.Inlines.Add(kword)
                    tbbcline.Inlines.Add(New Run(" "))
                Next
            End If
        End If
        If Mod_Tset.StateNow <> Mod_Tset.enumnowmode.해석보기 Then
            Mod_Tset.TotalQCnt = Mod_Tset.TotalQCnt + dicline.Count
        End If
        focustext()
    End Sub

    ''' <summary>
    ''' Passes this line's question number so listeners know which sound to play.
    ''' </summary>
    Public Event EvSoundPlay(ByVal qidx As Integer)
    Private Sub BtSound_Click(sender As Object, e As RoutedEventArgs) Handles BtSound.Click
        RaiseEvent EvSoundPlay(Qidx)
    End Sub

    Private Sub btkorean_Click(sender As Object, e As RoutedEventArgs) Handles btkorean.Click
        If tbkor.Visibility = Visibility.Visible Then
            tbkor.Visibility = Visibility.Hidden
        Else
            tbkor.Visibility = Visibility.Visible
        End If
        focustext()
    End Sub

    Private Sub UserControl_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' Tab is marked handled so it does not move focus; it toggles the translation instead.
        If e.Key = Key.Tab Then
            e.Handled = True
            btkorean_Click(btkorean, New RoutedEventArgs())
            focustext()
        End If

    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Await returns to the UI thread, so the focus calls after the delay run safely on the
    ''' dispatcher; the guard skips lines with no boxes.
    ''' </summary>
    Async Sub FocusAfterDelay(ByVal delay As Integer)
        Await Task.Delay(delay)
        If dicline IsNot Nothing AndAlso dicline.Count <> 0 Then
            Dim firstmask As UCmaskbox
            firstmask = dicline.Item(1)
            If firstmask.tbstuinput.IsFocused = False Then
                firstmask.tbstuinput.Focus()
            End If
            firstmask.tbstuinput.Focus()
        End If
    End Sub

End Class
