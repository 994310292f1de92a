''' <summary>
''' Addresses of the servers the program calls, beside ModBasic's WinServerIP and Tot1ServerIP.
''' Each starts as the address the code named; LoadServerSettings reads them all from the
''' [Server] section of set.ini when the program starts, so a set.ini can point them elsewhere.
''' </summary>
Module ModServer
    Public Server103IP As String = "203.0.113.12"
    Public Server103Port As String = "33306"
    Public TorvaniaServerIP As String = "203.0.113.13"
    Public MediaServerIP As String = "203.0.113.30"
    Public UploadServerIP As String = "203.0.113.150"
    Public PostServerIP As String = "203.0.113.186"
    Public TtsServerUrl As String = "https://texttospeech.googleapis.com"

    Sub LoadServerSettings(iniPath As String)
        WinServerIP = Cini.ReadValue(iniPath, "Server", "WinServerIP", WinServerIP)
        Tot1ServerIP = Cini.ReadValue(iniPath, "Server", "Tot1ServerIP", Tot1ServerIP)
        Server103IP = Cini.ReadValue(iniPath, "Server", "Server103IP", Server103IP)
        Server103Port = Cini.ReadValue(iniPath, "Server", "Server103Port", Server103Port)
        TorvaniaServerIP = Cini.ReadValue(iniPath, "Server", "TorvaniaServerIP", TorvaniaServerIP)
        MediaServerIP = Cini.ReadValue(iniPath, "Server", "MediaServerIP", MediaServerIP)
        UploadServerIP = Cini.ReadValue(iniPath, "Server", "UploadServerIP", UploadServerIP)
        PostServerIP = Cini.ReadValue(iniPath, "Server", "PostServerIP", PostServerIP)
        TtsServerUrl = Cini.ReadValue(iniPath, "Server", "TtsServerUrl", TtsServerUrl)
    End Sub
End Module
