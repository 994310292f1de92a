''' <summary>
''' Rewrites each row's Que column in place as a quiz block. The block holds the DbNT-normalised Ans
''' line (omitted when OnlySoundplay is set), then "{!!" plus the word, then distractor lines
''' prefixed "{". Distractors come from the table's distinct Que values, padded with four fixed
''' words when there are fewer than four. A wordIndex shared across rows walks that list
''' round-robin, four picks per row, skipping the row's own word, so each row gets three or four.
''' For example, with words A–E, row A takes B, C, D, and row B takes E, A, C. A one-row table gets
''' "{보기없음" and no distractors. Nothing returns unchanged.
''' </summary>
Public Class ClsQchange
    Sub New()

    End Sub
    Public Sub QwordToQobject_ForWord(ByRef DTq As DataTable, Optional OnlySoundplay As Boolean = False)
        If DTq Is Nothing Then
            Exit Sub
        End If
        Dim DV As New DataView(DTq)
        Dim Randomlist As New Dictionary(Of String, String)
        For Each ro As Data.DataRow In DTq.Rows
            If Randomlist.ContainsKey(ro("Que")) = False Then
                Randomlist.Add(ro("Que"), ro("Que"))
            End If
        Next
        If Randomlist.Count < 4 Then

            If Randomlist.ContainsKey("jungle") = False Then
                Randomlist.Add("jungle", "jungle")
            End If
            If Randomlist.ContainsKey("adventure") = False Then
                Randomlist.Add("adventure", "adventure")
            End If
            If Randomlist.ContainsKey("school") = False Then
                Randomlist.Add("school", "school")
            End If
            If Randomlist.ContainsKey("pizza") = False Then
                Randomlist.Add("pizza", "pizza")
            End If

        End If

        If DV.Count = 1 Then

            Dim C As Data.DataRow = DV(0).Row
            If OnlySoundplay Then
                C("Que") = "{!!" & C("Que") & vbCrLf & "{보기없음"

                Exit Sub
            Else
                C("Que") = DbNT(C("Ans"), "") & vbCrLf & "{!!" & C("Que") & vbCrLf & "{보기없음"
            End If
            Exit Sub
        End If
        Dim wordIndex As Integer = 0


        Dim correctWord As String
        For I As Integer = 0 To DV.Count - 1
            Dim C As Data.DataRow = DV(I).Row
            correctWord = C("Que")
            If OnlySoundplay Then
                C("Que") = "{!!" & C("Que") & vbCrLf

            Else

                C("Que") = DbNT(C("Ans"), "") & vbCrLf & "{!!" & C("Que") & vbCrLf

            End If
            Dim nstr As String = ""
            For J As Integer = 0 To 3
                If Randomlist.Count > 0 Then
                    If wordIndex >= Randomlist.Count Then wordIndex = 0
                    If Randomlist.Values(wordIndex) = correctWord Then
                    Else
                        nstr = nstr & "{" & Randomlist.Values(wordIndex) & vbCrLf
                    End If
                    wordIndex = wordIndex + 1
                End If
            Next
            C("Que") = C("Que") & vbCrLf & nstr


        Next

    End Sub


End Class
