Imports System.IO
Imports System.Net
Imports Newtonsoft.Json
Public Class Clsnvv
#Region "TTS"
    ''' <summary>
    ''' Arguments that DownForTr passes to ttsFileSave_Google. They default to mijin and normal
    ''' speed.
    ''' </summary>
    Private Maintext As String
    Private ns As Enum_Speacker = Enum_Speacker.mijin
    Private ttssp As Enum_ttsSpeed = Enum_ttsSpeed.n
    Private nSaveFile As String

    ''' <summary>
    ''' A non-generic queue of ttscs requests. addQue and DnStart_fromQue touch it only inside
    ''' SyncLock on the queue itself.
    ''' </summary>
    Private DnTTsque As New Queue

    ''' <summary>
    ''' One pending synthesis request: the text, the voice, the target file and the speed.
    ''' </summary>
    Class ttscs
        Public ttstring As String
        Public nspeaker As Enum_Speacker
        Public SaveFile As String
        Public speed As Enum_ttsSpeed
    End Class

    ''' <summary>
    ''' Returns without queuing when SaveFile already exists, so text that has already been
    ''' generated is not requested again. Slashes are stripped from the text before it is queued.
    ''' </summary>
    Public Sub addQue(ttssourcetext As String, nspeaker As Enum_Speacker, SaveFile As String, Optional speed As Enum_ttsSpeed = Enum_ttsSpeed.n)
        If IO.File.Exists(SaveFile) Then
            Exit Sub
        End If
        Dim nttscs As New ttscs

        nttscs.ttstring = ttssourcetext.Replace("/", "")
        nttscs.speed = speed
        nttscs.SaveFile = SaveFile
        ' The caller's speaker argument is overwritten. Text whose first character passes
        ' isAlphabet, or whose CW.hlen equals its length, gets clara; any other non-empty text
        ' gets mijin; empty text stays clara.
        nspeaker = Enum_Speacker.clara
        If ttssourcetext <> "" Then
            If isAlphabet(ttssourcetext) Or CW.hlen(ttssourcetext) = ttssourcetext.Length Then
                nspeaker = Enum_Speacker.clara
            Else
                nspeaker = Enum_Speacker.mijin
            End If
        End If
        nttscs.nspeaker = nspeaker
        SyncLock DnTTsque
            DnTTsque.Enqueue(nttscs)
        End SyncLock

    End Sub

    ''' <summary>
    ''' Starts one background thread that drains the queue. Calling this again while a thread is
    ''' running starts another thread, and because both dequeue under the lock, each item is still
    ''' taken only once.
    ''' </summary>
    Public Sub ttsDown_Que()
        If DnTTsque.Count > 0 Then
            Dim ntn As New Threading.Thread(AddressOf DnStart_fromQue)
            ntn.Start()
        End If

    End Sub

    ''' <summary>
    ''' Processes one item: it synthesises the audio, then uploads it to /ttsdata/ under
    ''' PreSchoolId_Var. Any exception, including non-web errors thrown inside ttsFileSave_Google,
    ''' is written to SaveFile.error.
    ''' </summary>
    Private Sub DnStart_fromQue()
        Dim nc As ttscs = Nothing
        SyncLock DnTTsque
            If DnTTsque.Count > 0 Then nc = DnTTsque.Dequeue
        End SyncLock
        If nc IsNot Nothing Then
            Try
                ttsFileSave_Google(nc.ttstring, nc.SaveFile, nc.nspeaker, nc.speed)
                UploadFilePost_to186("/ttsdata/" & PreSchoolId_Var & "/", nc.SaveFile)
            Catch ex As Exception
                FC.TxtSave(nc.SaveFile & ".error", ex.Message.ToString)
            End Try
            ' Count is never negative, so the method recurses after every item. The call that
            ' dequeues nothing returns and unwinds the chain, which adds one stack frame per
            ' queued item.
            If DnTTsque.Count >= 0 Then

                DnStart_fromQue()
            End If
        End If

    End Sub
    Public Sub New()

    End Sub
    Public Shared Sub UploadFilePost_to186(savepath As String, fileName As String)
        ' In VB "\\" is two literal backslashes, so this collapses doubled separators into single
        ' ones.
        fileName = fileName.Replace("\\", "\")
        ' Missing files are skipped silently, which covers synthesis that failed or returned no
        ' audio.
        If IO.File.Exists(fileName) Then
        Else
            Exit Sub
        End If

        Dim url As String = "http://" & PostServerIP & "/clsupload/clsupload.aspx?"
        Dim cp As New Clswcy.Clswcp("<ENCRYPTION_KEY>")
        Dim param As String = String.Format("fioexestr={0}&savepath={1}", "upfile", cp.Encrypt(savepath))
        Using client As New WebClient()
            Dim uri As New Uri(url & param)

            client.UploadFile(uri, "POST", fileName)
        End Using

        Console.WriteLine("File upload started.")
    End Sub
    ''' <summary>
    ''' Tests only the first character's code against 65–122, which spans A–Z, a–z and the six
    ''' symbols between them. Empty input falls through and returns False.
    ''' </summary>
    Public Function isAlphabet(inStr As String) As Boolean
        If inStr <> "" Then
            If Asc(inStr) >= 65 And Asc(inStr) <= 122 Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    Private Sub DownForTr()
        ttsFileSave_Google(Maintext, nSaveFile, ns, ttssp)
    End Sub

    ''' <summary>
    ''' Sends a form post with the speaker's enum name, the speed as an integer from -5 to 5, and
    ''' URL-escaped text. The response body is streamed into SaveFile in 8 KB chunks, and any
    ''' failure is logged to SaveFile.error.
    ''' </summary>
    Public Sub ttsFileSave_depatched(ttssourcetext As String, nspeaker As Enum_Speacker, SaveFile As String, Optional speed As Enum_ttsSpeed = Enum_ttsSpeed.n)
        Try

            Dim request As HttpWebRequest = WebRequest.Create("https://naveropenapi.apigw.ntruss.com/voice/v1/tts")
            request.Headers.Add("X-NCP-APIGW-API-KEY-ID", "<NCP_API_KEY_ID>")
            request.Headers.Add("X-NCP-APIGW-API-KEY", "<NCP_API_KEY>")

            request.Method = "POST"
            Dim parameter As String = String.Format("speaker={0}&speed={1}&text={2}", nspeaker.ToString, CStr(speed), Uri.EscapeDataString(ttssourcetext))

            Dim byteParamaeter As Byte() = Text.Encoding.UTF8.GetBytes(parameter)

            request.ContentType = "application/x-www-form-urlencoded"
            request.ContentLength = byteParamaeter.Length

            Dim requestStream As Stream = request.GetRequestStream()

            requestStream.Write(byteParamaeter, 0, byteParamaeter.Length)
            requestStream.Close()

            Dim response As HttpWebResponse = request.GetResponse()
            Dim statusCode As String = response.StatusCode.ToString()

            Console.WriteLine("status=" & statusCode)
            Using output As Stream = File.OpenWrite(SaveFile)
                Using input As Stream = response.GetResponseStream()
                    Dim buffer As Byte() = New Byte(8191) {}
                    Dim bytesRead As Integer

                    Do
                        bytesRead = input.Read(buffer, 0, buffer.Length)
                        If bytesRead <= 0 Then Exit Do
                        output.Write(buffer, 0, bytesRead)
                    Loop
                End Using
            End Using

        Catch ex As Exception
            FC.TxtSave(SaveFile & ".error", ex.Message.ToString)

        End Try
    End Sub

    ''' <summary>
    ''' Empty text returns without any request. The speed argument is not sent; the JSON always uses
    ''' speakingRate 1.
    ''' </summary>
    Public Sub ttsFileSave_Google(ttssourcetext As String, SaveFile As String, Optional Engnspeaker As Enum_Speacker = Enum_Speacker.clara, Optional speed As Enum_ttsSpeed = Enum_ttsSpeed.n)
        If ttssourcetext = "" Then
            Exit Sub
        End If

        Try

            Dim mxapi As String = "<GOOGLE_API_KEY>"
            Dim httpWReqest = DirectCast(WebRequest.Create(String.Format(TtsServerUrl & "/v1/text:synthesize?key={0}", mxapi)), HttpWebRequest)
            httpWReqest.ContentType = "application/json; charset=utf-8"
            httpWReqest.Method = "POST"

            Using streamWriter As New StreamWriter(httpWReqest.GetRequestStream())
                Dim requestJson As String
                ' The enum is converted to Boolean. clara (-1) is True and selects the English
                ' voice, while mijin (0) is False and selects the Korean voice.
                If Engnspeaker Then
                    requestJson =
                        "{
                          ""input"":{
                            ""text"":""<REPLACE_TEXT>""
                          },
                          ""voice"":{
                            ""languageCode"":""en-US"",
                            ""name"":""en-US-Wavenet-H"",
                            ""ssmlGender"":2
                          },
                          ""audioConfig"":{
                            ""audioEncoding"":""MP3"",
                            ""pitch"": 0,
                            ""speakingRate"": 1
                          }
                        }"
                Else
                    requestJson =
                       "{
                          ""input"":{
                            ""text"":""<REPLACE_TEXT>""
                          },
                          ""voice"":{
                            ""languageCode"":""ko-KR"",
                            ""name"":""ko-KR-Wavenet-A"",
                            ""ssmlGender"":2
                          },
                          ""audioConfig"":{
                            ""audioEncoding"":""MP3"",
                            ""pitch"": 0,
                            ""speakingRate"": 1
                          }
                        }"
                End If
                ' JsonConvert.ToString adds its own quotes and escapes the text. That is why the
                ' quoted token is replaced whole, which keeps the JSON valid for text containing
                ' quotes or line breaks.
                requestJson = requestJson.Replace("""<REPLACE_TEXT>""", JsonConvert.ToString(ttssourcetext))

                streamWriter.Write(requestJson)
                streamWriter.Flush()
            End Using

            Dim httpResponse = DirectCast(httpWReqest.GetResponse(), HttpWebResponse)

            Using streamReader = New StreamReader(httpResponse.GetResponseStream())
                ' audioContent is base64-decoded, and only non-empty audio is written. With empty
                ' audio no file is created, so UploadFilePost_to186 later skips it.
                Dim ttsResult As GetContent = JsonConvert.DeserializeObject(Of GetContent)(streamReader.ReadToEnd())
                Dim rByte = Convert.FromBase64String(ttsResult.audioContent)

                If rByte.Length > 0 Then
                    IO.File.WriteAllBytes(SaveFile, rByte)
                End If
            End Using

        Catch ex As WebException
            FC.TxtSave(SaveFile & ".error", ex.Message.ToString)
        End Try
    End Sub

    Class GetContent
        Public audioContent As String
    End Class
#End Region

    ''' <summary>
    ''' clara is -1 so that it converts to True in the voice selection of ttsFileSave_Google.
    ''' </summary>
    Public Enum Enum_Speacker
        mijin = 0
        clara = -1
    End Enum

    ''' <summary>
    ''' Speed steps from -5 to 5 with n = 0 as the default. CStr sends the number itself in
    ''' ttsFileSave_depatched.
    ''' </summary>
    Public Enum Enum_ttsSpeed
        f5 = -5
        f4 = -4
        f3 = -3
        f2 = -2
        f1 = -1
        n = 0
        p1 = 1
        p2 = 2
        p3 = 3
        p4 = 4
        p5 = 5
    End Enum
End Class
