''' <summary>
''' Builds a URL-encoded form body from queued key/value pairs, POSTs it to the URL given at
''' construction, and returns the reply either as raw text or as the first table of an XML DataSet.
''' Callers queue pairs with addParam and then call GetPostResult or GetDt. Both of those join the
''' queue and clear it, so each queued set is sent once. postdata does the HTTP exchange; if
''' anything throws, it shows the exception message and yields Nothing.
''' </summary>
Public Class ClsWebPost

    Dim ServerUrl As String
    ''' <summary>
    ''' Holds "key=escapedValue" strings in the order they were added; a VB Collection indexes from
    ''' 1, which is why the loops below start at 1.
    ''' </summary>
    Dim paramcol As New Collection
    Public Sub New(ServerFileURL As String)
        ServerUrl = ServerFileURL

    End Sub

    Public Sub addParam(Keyname As String, Value As String, Optional passcwy As Boolean = False)

        ' With passcwy set, the value is encrypted first and the ciphertext is what gets escaped
        ' and sent.
        If passcwy Then
            Dim cwp As New Clswcy.Clswcp("YOUR_ENCRYPTION_KEY")
            Dim pwstr As String = cwp.Encrypt(Value)
            paramcol.Add(Keyname & "=" & Uri.EscapeDataString(pwstr))
        Else
            paramcol.Add(Keyname & "=" & Uri.EscapeDataString(Value))
        End If


    End Sub
    Public Function GetPostResult() As String
        Dim GPostStr As String = ""

        Dim C1 As Integer = paramcol.Count
        For i1 As Integer = 1 To C1

            ' Every pair is followed by "&", so keys a=1 and b=2 give the body "a=1&b=2&".
            GPostStr = GPostStr & paramcol(i1) & "&"

        Next

        ' The queue is cleared before posting, so it is emptied even when the request fails.
        paramcol.Clear()

        Return postdata(ServerUrl, GPostStr)
    End Function

    Public Function GetDt() As DataTable
        Dim GPostStr As String = ""

        Dim C1 As Integer = paramcol.Count
        For i1 As Integer = 1 To C1

            GPostStr = GPostStr & paramcol(i1) & "&"

        Next

        paramcol.Clear()

        Dim Rstr As String = postdata(ServerUrl, GPostStr)
        ' A failed post yields Nothing, an empty reply yields an empty table, and XML with no
        ' table or XML that fails to parse reaches the end without a Return, which yields Nothing.
        If Rstr Is Nothing Then Return Nothing
        Dim ds1 As New DataSet()
        Try
            If Rstr <> "" Then
                Dim sr = New System.IO.StringReader(Rstr)
                ds1.ReadXml(sr)
            ElseIf Rstr = "" Then
                Return New DataTable
            End If

            If ds1.Tables.Count > 0 Then
                Return ds1.Tables(0)
            End If

        Catch ex As Exception

        End Try
    End Function

    Public Function postdata(aspfileURL As String, postPrams As String) As String

        Try


            Dim req As System.Net.WebRequest
            Dim resp As System.Net.WebResponse
            Dim reader As System.IO.StreamReader

            req = System.Net.WebRequest.Create(New Uri(aspfileURL))
            req.Method = "POST"

            '-----자료 GET
            Dim bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(postPrams)
            req.ContentType = "application/x-www-form-urlencoded"
            ' The length is the UTF-8 byte count, which differs from the character count for
            ' non-ASCII text, and it is set before the request stream is opened.
            req.ContentLength = bytes.Length

            Dim Req_Stream As System.IO.Stream = req.GetRequestStream()
            Req_Stream.Write(bytes, 0, bytes.Length)
            Req_Stream.Close()

            resp = req.GetResponse()
            Req_Stream = resp.GetResponseStream()
            reader = New System.IO.StreamReader(Req_Stream)

            postdata = reader.ReadToEnd()
            resp.Close()

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try


    End Function

End Class
