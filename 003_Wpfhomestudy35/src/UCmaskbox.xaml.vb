' Masks a target answer string while the student types into tbstuinput, and redraws tbans on every
' text change. Correct letters show blue, wrong letters red, and a repeated miss can reveal the
' answer letter in green. Untyped positions show gray asterisks, but spaces and common punctuation
' stay visible. PreviewKeyDown records the caret position before a key acts, and KeyUp uses it
' together with lastOk, which TextMask sets, to raise navigation events. TextMask also tracks the
' correct percentage and raises a point change only when the answer crosses into or out of 100%.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class UCmaskbox
    ''' <summary>
    ''' Every event passes this index back, so a listener can tell which mask box raised it.
    ''' </summary>
    Public inline_idx As Integer
    Public ansstr As String = ""

    Public Event EvFullText(ByVal idx As Integer)
    Public Event EvBackText(ByVal idx As Integer, ByVal keycode As Integer)
    Public Event EvKeyUp(ByVal idx As Integer, ByVal keycode As Integer)
    Public Event EvPointUP(pluspoint As Integer)

    Private nowPosition As Integer
    ''' <summary>
    ''' True only when the last answer position was typed correctly in the latest TextMask pass.
    ''' </summary>
    Private lastOk As Boolean
    ''' <summary>
    ''' Holds the previous percentage, so TextMask can detect a crossing of 100 instead of firing on
    ''' every keystroke.
    ''' </summary>
    Public OkPercent As Integer
    Public AllWordCnt, OkWordCnt As Integer

    ''' <summary>
    ''' Counts red renderings and is reset on focus; it carries over between TextMask calls because
    ''' every redraw re-checks all typed positions.
    ''' </summary>
    Private CheckHintCount As Integer
    Public hintoff As Boolean = False
    Public ucscmom As UCstudymasterline

    Private Sub tbstuinput_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles tbstuinput.GotFocus
        CheckHintCount = 0
    End Sub

    Private Sub tbstuinput_KeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles tbstuinput.KeyUp
        ' A caret at 0 before the key means Back or Left asks the listener to move to the previous
        ' box.
        If nowPosition = 0 Then
            Select Case e.Key
                Case Input.Key.Back, Input.Key.Left
                    RaiseEvent EvBackText(inline_idx, e.Key)
                Case Else
                    If lastOk = True Then RaiseEvent EvFullText(inline_idx)
            End Select
        Else
            ' Right or Space moves on only when the input already fills the whole answer length.
            If e.Key = Input.Key.Right Or e.Key = Input.Key.Space Then
                If tbstuinput.Text.Length = ansstr.Length Then
                    RaiseEvent EvFullText(inline_idx)
                End If
            Else
                If lastOk = True Then
                    RaiseEvent EvFullText(inline_idx)
                End If
            End If
            If e.Key = Input.Key.Up Or e.Key = Input.Key.Enter Or e.Key = Input.Key.Down Or e.Key = Input.Key.PageUp Then
                RaiseEvent EvKeyUp(inline_idx, e.Key)
            End If
        End If
    End Sub

    Private Sub tbstuinput_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles tbstuinput.PreviewKeyDown
        ' PreviewKeyDown runs before the key moves the caret or edits text, so KeyUp sees the
        ' earlier position.
        nowPosition = tbstuinput.SelectionStart
    End Sub

    Private Sub tbstuinput_TextChanged(sender As Object, e As TextChangedEventArgs) Handles tbstuinput.TextChanged
        TextMask()
    End Sub

    Public Sub TextMask()
        Dim tempin As String
        Dim t1seg As Documents.Run
        Dim okwc As Integer
        Dim okps As Integer
        Dim cntword As Integer
        Dim wdAry() As String

        If tbans Is Nothing Then
            Return
        End If

        tempin = tbstuinput.Text
        ' Capping input at the answer length keeps tempin no longer than ansstr, so the loop only
        ' compares valid positions.
        tbstuinput.MaxLength = ansstr.Length
        tbans.Text = ""

        lastOk = False
        okwc = 0
        For i As Integer = 1 To ansstr.Length
            If i <= tempin.Length Then '已有輸入的文字
                ' Mid is 1-based and LCase makes the match case-insensitive, so "A" typed for "a"
                ' counts as correct.
                If LCase(Mid(ansstr, i, 1)) = LCase(Mid(tempin, i, 1)) Then '輸入正確
                    t1seg = New Documents.Run(Mid(ansstr, i, 1))
                    t1seg.Foreground = Brushes.Blue
                    okwc += 1
                    If i = ansstr.Length Then
                        lastOk = True
                    End If
                Else
                    ' After two red renderings, the next mismatch shows the answer letter in green
                    ' and restarts the count, unless hintoff is set.
                    If CheckHintCount >= 2 And hintoff = False Then
                        CheckHintCount = 0
                        t1seg = New Documents.Run(Mid(ansstr, i, 1))
                        t1seg.Foreground = Brushes.Green
                    Else
                        t1seg = New Documents.Run(Mid(tempin, i, 1))
                        t1seg.Foreground = Brushes.Red
                        CheckHintCount += 1
                    End If
                End If
            Else
                ' An untyped position reveals a space or listed punctuation, so word boundaries
                ' stay visible.
                Select Case Mid(ansstr, i, 1)
                    Case " ", ",", ".", "!", "(", ")", "’"
                        t1seg = New Documents.Run(Mid(ansstr, i, 1))
                    Case Else
                        t1seg = New Documents.Run("*")
                End Select
                t1seg.Foreground = Brushes.Gray
            End If
            tbans.Inlines.Add(t1seg)
        Next

        OkWordCnt = okwc
        AllWordCnt = ansstr.Length
        If ansstr.Length > 0 Then
            ' The result is stored in an Integer, so it is rounded: 2 correct of 3 gives 66.67,
            ' stored as 67.
            okps = okwc / ansstr.Length * 100
        Else
            okps = 0
        End If

        ' The first split element always counts, and later elements count only if non-empty: "I
        ' am" (two spaces) gives 2.
        cntword = 1
        wdAry = Split(ansstr, " ")
        If UBound(wdAry, 1) > 0 Then
            For i As Integer = 1 To UBound(wdAry, 1)
                If wdAry(i).Length > 0 Then
                    cntword += 1
                End If
            Next
        End If

        ' Points move only on a crossing: with 3 words, dropping below 100 gives -6 and reaching
        ' 100 gives +6.
        If OkPercent = 100 And okps < 100 Then
            Tset.Mod_Tset.OCnt -= 1
            RaiseEvent EvPointUP(-2 * cntword)
        ElseIf OkPercent < 100 And okps = 100 Then
            RaiseEvent EvPointUP(2 * cntword)
            Tset.Mod_Tset.OCnt += 1
            If ucscmom Is Nothing = False Then
                ucscmom.tbkor.Visibility = System.Windows.Visibility.Visible
            End If
        End If
        OkPercent = okps
    End Sub

End Class
