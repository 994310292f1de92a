' Shows a word as text and, when a matching PNG exists under the application's Data\WordImg
' folder, loads it as the card's picture.
Imports System.Windows.Media.Imaging

Public Class ucimgtextcard
    Public Sub SetText(Text As String)
        tbtext.Text = Text
        If Not Text = "" Then
            Dim fn = Replace(FC.FileTrimName(Trim(Text), ""), " ", "")
            fn = Replace(fn, ",", "")
            fn = Replace(fn, ".", "")
            fn = Replace(fn, "!", "")
            fn = Replace(fn, vbTab, "")
            fn = Replace(fn, vbCr, "")
            fn = Replace(fn, vbLf, "")
            ' Images are grouped into subfolders named by the first character of the cleaned file
            ' name.
            Dim fullimg = My.Application.Info.DirectoryPath & "\Data\WordImg\" & Mid(fn, 1, 1) & "\" & fn & ".png"
            ' The image is cleared first, so a word with no PNG shows no earlier word's picture.
            img.Source = Nothing
            If FC.FileReal(fullimg) Then
                Dim bmp = New BitmapImage(New System.Uri(fullimg))
                bmp.Freeze()
                img.Source = bmp
                GC.Collect()
            End If
        End If
    End Sub
End Class
