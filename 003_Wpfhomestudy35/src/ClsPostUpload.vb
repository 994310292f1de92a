Imports Clswcy

Imports System.Net
Imports System.IO
Public Class ClsPostUpload


    ''' <summary>
    ''' Starts an asynchronous POST of the file to upload.php on UploadServerIP. The save path goes
    ''' into the query string unencrypted. The method returns before the transfer ends, and the
    ''' WebClient is disposed later in UploadFileCallback2.
    ''' </summary>
    Public Shared Sub UploadFilePost_To150(ByVal savebookpathidx As String, ByVal fileName As String)

        Dim url As String = "http://" & UploadServerIP & "/bimg/upload.php?"

        Dim cp As New Clswcp("<ENCRYPTION_KEY>")
        Dim param As String = String.Format("savepath={0}", savebookpathidx)
        Dim client As New WebClient()
        Dim uri As New Uri(url & param)


        AddHandler client.UploadFileCompleted, AddressOf UploadFileCallback2
        AddHandler client.UploadProgressChanged, AddressOf UploadProgressCallback
        client.UploadFileAsync(uri, "POST", fileName)
        Console.WriteLine("File upload started.")

    End Sub

    ''' <summary>
    ''' Blocks until the server answers. The save path is encrypted with Clswcp before it goes into
    ''' the query string, and the console line is written only after the upload has finished.
    ''' </summary>
    Public Shared Sub UploadFilePost_to186(savepath As String, fileName As String)

        Dim url As String = "http://" & PostServerIP & "/clsupload/clsupload.aspx?"

        Dim cp As New Clswcp("<ENCRYPTION_KEY>")
        Dim param As String = String.Format("fioexestr={0}&savepath={1}", "upfile", cp.Encrypt(savepath))
        Using client As New WebClient()
            Dim uri As New Uri(url & param)

            client.UploadFile(uri, "POST", fileName)
        End Using

        Console.WriteLine("File upload started.")
    End Sub


    Public Shared Sub UploadFileCallback2(ByVal sender As Object, ByVal e As UploadFileCompletedEventArgs)
        CType(sender, WebClient).Dispose()
    End Sub

    ''' <summary>
    ''' The reported percentage is doubled, and values whose double exceeds 100 are dropped. For
    ''' example, 40 raises SetPer(80), while 60 raises nothing.
    ''' </summary>
    Public Shared Sub UploadProgressCallback(ByVal sender As Object, ByVal e As UploadProgressChangedEventArgs)

        If e.ProgressPercentage * 2 > 100 Then
        Else
            RaiseEvent SetPer(e.ProgressPercentage * 2)
        End If

    End Sub

    ''' <summary>
    ''' A Shared event, so every listener receives progress from all uploads started by
    ''' UploadFilePost_To150.
    ''' </summary>
    Public Shared Event SetPer(perint As Integer)

End Class
