Imports Wpfhomestudy35

' ClsQchange builds the choice lines of each word question; it touches no WPF type.

Public Class QuestionRuleTests

    <Fact>
    Public Sub QwordToQobject_ForWord_ThreeWords_ListsEachDistractorOnce()
        Dim dt As New DataTable
        dt.Columns.Add("Que", GetType(String))
        dt.Columns.Add("Ans", GetType(String))
        ' "apple" appears twice, so a question's distractors could repeat a word.
        For Each w In {"apple", "apple", "bird", "cat"}
            dt.Rows.Add(w, "뜻")
        Next
        Call New ClsQchange().QwordToQobject_ForWord(dt)
        For Each ro As DataRow In dt.Rows
            ' Choice lines start with "{". The marked answer line "{!!" is excluded, which leaves
            ' only the distractors to compare.
            Dim choices = Split(CStr(ro("Que")), vbCrLf).Where(Function(l) l.StartsWith("{") AndAlso Not l.StartsWith("{!!")).ToList()
            Assert.Equal(choices.Count, choices.Distinct().Count())
        Next
    End Sub

End Class
