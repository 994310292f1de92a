Imports Wpfhomestudy35
Imports Wpfhomestudy35.Tot

' Rules of FileClass and Tot.ModTot that run without WPF. Members that read ModBasic.CW
' (ReName_Filename, MyTintToSectime) or call the Windows shell are left out for that reason.

Public Class FileClassRuleTests

    <Fact>
    Public Sub MoveFile_WhenTheCopyFails_KeepsTheSource()
        Dim src As String = System.IO.Path.GetTempFileName()
        Dim dst As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), Guid.NewGuid().ToString(), "b.txt")
        Try
            ' The destination folder is missing. The error message box cannot show here, so
            ' whatever it throws is ignored; only the source file matters.
            Record.Exception(Sub() Call New FileClass().MoveFile(src, dst))
            Assert.True(System.IO.File.Exists(src))
        Finally
            System.IO.File.Delete(src)
        End Try
    End Sub
End Class

Public Class ModTotRuleTests

    <Fact>
    Public Sub MyDateToTint_KeepsWholeSecondsOfAPresentDate()
        Assert.Equal(1704067230.0, CDbl(ModTot.MyDateToTint(New Date(2024, 1, 1, 9, 0, 30))))
    End Sub

    <Fact>
    Public Sub MyTintToDate_KeepsWholeSecondsOfAPresentValue()
        Assert.Equal(New Date(2024, 1, 1, 9, 0, 30), ModTot.MyTintToDate(1704067230))
    End Sub
End Class
