' Collects file, folder, text and string helpers for the rest of the program. They mix System.IO,
' the Visual Basic file functions, late-bound Scripting.FileSystemObject objects and direct Win32
' and shell calls declared below. The class keeps no fields, so each method works only on its
' arguments; the only state carried across calls is what callers pass back in, such as the marker
' arrays the ...GetNotUsedidx methods fill so repeated calls hand out unused indices. Walks over
' folders and long files call DoEvent, which needs a running WPF application to pump its
' dispatcher. Name helpers reshape file names, and EngToHanTo maps Latin letters to Hangul jamo
' and composes them into syllables.
Imports System.IO

''' <summary>
''' Only constants, interop structures and Declare statements sit at class level, so instances are
''' interchangeable and no call depends on an earlier one.
''' </summary>
Friend Class FileClass
    ''' <summary>
    ''' Code page number for UTF-8 in the form WideCharToMultiByte takes.
    ''' </summary>
    Const CP_utf8 = 65001
    ''' <summary>
    ''' Window message id that CloseWindows sends to ask a window to close itself.
    ''' </summary>
    Private Const WM_CLOSE = &H10L
    'Struktur
    Private Structure FILETIME
        Dim dwLowDateTime As Integer
        Dim dwHighDateTime As Integer
    End Structure

    ''' <summary>
    ''' Passed ByRef to SHFileOperation, so fAnyOperationsAborted is read back after the call. wFunc
    ''' takes one FO_ code, fFlags an Or of FOF_ bits, and pFrom and pTo are NUL-separated lists
    ''' that the shell expects to end with two NULs. Handle fields are Integer, which fits 32-bit
    ''' handles.
    ''' </summary>
    Private Structure SHFILEOPSTRUCT
        Dim hWnd As Integer
        Dim wFunc As Integer
        Dim pFrom As String
        Dim pTo As String
        Dim fFlags As Short
        Dim fAnyOperationsAborted As Integer
        Dim hNameMappings As Integer
        Dim lpszProgressTitle As String
    End Structure

    ''' <summary>
    ''' Filled by the ANSI FindFirstFile and FindNextFile declarations. The two name arrays are
    ''' fixed at 260 and 14 characters so the marshaller copies them as inline buffers of the native
    ''' structure's size.
    ''' </summary>
    Private Structure WIN32_FIND_DATA
        Dim dwFileAttributes As Integer
        Dim ftCreationTime As FILETIME
        Dim ftLastAccessTime As FILETIME
        Dim ftLastWriteTime As FILETIME
        Dim nFileSizeHigh As Integer
        Dim nFileSizeLow As Integer
        Dim dwReserved0 As Integer
        Dim dwReserved1 As Integer
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=260)>
        <VBFixedString(260)> Dim cFileName() As Char
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=14)>
        <VBFixedString(14)> Dim cAlternate() As Char
    End Structure

    'Funktionen
    Private Declare Sub CopyMemory Lib "KERNEL32" Alias "RtlMoveMemory" (ByRef Destination As Byte, ByRef Source As Byte, ByVal Length As Integer)
    ''' <summary>
    ''' The byte buffers are declared ByRef As Byte so that passing the first element of a byte
    ''' array hands the native function a pointer to the whole array.
    ''' </summary>
    Private Declare Function WideCharToMultiByteArray Lib "kernel32" Alias "WideCharToMultiByte" (ByVal codepage As Integer, ByVal dwFlags As Integer, ByRef lpWideCharStr As Byte, ByVal cchWideChar As Integer, ByRef lpMultiByteStr As Byte, ByVal cchMultiByte As Integer, ByVal lpDefaultChar As Integer, ByVal lpUsedDefaultChar As Integer) As Integer

    Private Declare Function GetDesktopWindow Lib "user32" Alias "GetDesktopWindow" () As Integer
    ''' <summary>
    ''' ANSI ShellExecute. Results of 32 or below are error codes, such as SE_ERR_NOASSOC when no
    ''' program is associated with the file.
    ''' </summary>
    Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hWnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer

    ''' <summary>
    ''' With a null class name, FindWindow matches a top-level window by its caption alone, whatever
    ''' its class.
    ''' </summary>
    Private Declare Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As Integer
    ''' <summary>
    ''' SendMessage waits until the target window has handled the message, while PostMessage below
    ''' only queues it and returns at once.
    ''' </summary>
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Public Declare Function PostMessage Lib "user32" Alias "PostMessageA" (ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

    Private Declare Function SetWindowPos Lib "user32" (ByVal hWnd As Integer, ByVal hWndInsertAfter As Integer, ByVal x As Integer, ByRef y As Object, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer

    Private Const TOPMOST_FLAGS As Boolean = SWP_NOMOVE Or SWP_NOSIZE

    ''' <summary>
    ''' FOF_ values are bit flags combined with Or into SHFILEOPSTRUCT.fFlags.
    ''' </summary>
    Private Const FOF_MULTIDESTFILES = &H1S
    Private Const FOF_CONFIRMMOUSE = &H2S
    Private Const FOF_SILENT = &H4S
    Private Const FOF_RENAMEONCOLLISION = &H8S
    Private Const FOF_NOCONFIRMATION = &H10S
    Private Const FOF_WANTMAPPINGHANDLE = &H20S
    Private Const FOF_CREATEPROGRESSDLG = &H0S
    '=============================================
    'Neuer Ordner erstellen unterdrücken
    Private Const FOF_NOCONFIRMMKDIR = &H200S


    Private Const FOF_ALLOWUNDO = &H40S
    Private Const FOF_FILESONLY = &H80S
    Private Const FOF_SIMPLEPROGRESS = &H100S

    ''' <summary>
    ''' FO_ values are operation codes for wFunc, so exactly one is set per call; they are not
    ''' combined.
    ''' </summary>
    Private Const FO_MOVE = &H1S
    Private Const FO_COPY = &H2S
    Private Const FO_DELETE = &H3S
    Private Const FO_RENAME = &H4S

    Private Const SW_SHOWNORMAL = 1
    Private Const SW_SHOWMAXIMIZED = 3
    Private Const SW_SHOWDEFAULT = 10
    Private Const SE_ERR_NOASSOC = 31

    Private Const FILE_ATTRIBUTE_DIRECTORY = &H10S

    ''' <summary>
    ''' Special window handles and SWP_ flags for SetWindowPos, which places a window above or below
    ''' the topmost band.
    ''' </summary>
    Private Const HWND_TOPMOST = -1S
    Private Const HWND_NOTOPMOST = -2S
    Private Const SWP_NOMOVE = &H2S
    Private Const SWP_NOSIZE = &H1S
    Private Const SWP_NOACTIVATE = &H10S
    Private Const SWP_SHOWWINDOW = &H40S


    Private Declare Function SHFileOperation Lib "shell32.dll" Alias "SHFileOperation" (ByRef lpFileOp As SHFILEOPSTRUCT) As Integer

    ''' <summary>
    ''' FindFirstFile returns a search handle, -1 on failure, that is advanced with FindNextFile and
    ''' must be released with FindClose.
    ''' </summary>
    Private Declare Function FindFirstFile Lib "KERNEL32" Alias "FindFirstFileA" (ByVal lpFileName As String, ByRef lpFindFileData As WIN32_FIND_DATA) As Integer
    Private Declare Function FindNextFile Lib "KERNEL32" Alias "FindNextFileA" (ByVal hFindFile As Integer, ByRef lpFindFileData As WIN32_FIND_DATA) As Integer
    Private Declare Function FindClose Lib "KERNEL32" Alias "FindClose" (ByVal hFindFile As Integer) As Integer

    Private Const GENERIC_WRITE = &H40000000

    Private Const OPEN_EXISTING = 3S

    Private Const FILE_BEGIN = 0S

    ''' <summary>
    ''' CreateFile returns -1 when the file cannot be opened; StripEOFNull checks for that before
    ''' touching the handle.
    ''' </summary>
    Private Declare Function CreateFile Lib "KERNEL32" Alias "CreateFileA" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As Integer, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer
    Private Declare Function SetFilePointer Lib "KERNEL32" Alias "SetFilePointer" (ByVal hFile As Integer, ByVal lDistanceToMove As Integer, ByVal lpDistanceToMoveHigh As Integer, ByVal dwMoveMethod As Integer) As Integer
    Private Declare Function SetEndOfFile Lib "KERNEL32" Alias "SetEndOfFile" (ByVal hFile As Integer) As Integer
    Private Declare Function CloseHandle Lib "KERNEL32" Alias "CloseHandle" (ByVal hObject As Integer) As Integer

    ''' <summary>
    ''' Waits num milliseconds while keeping the UI responsive, by pumping the dispatcher in a tight
    ''' loop instead of sleeping.
    ''' </summary>
    Public Sub Delay(ByVal num As Single)
        Dim startTime As Single

        ' Timer counts seconds since midnight as a Single, so the elapsed time is a difference of
        ' two such readings.
        startTime = Timer

        ' The loop runs while elapsed < num/1000; Delay(250) spins until 0.25 s have passed. After
        ' midnight Timer restarts at 0, so the difference drops far below -20000 (start 86399.9,
        ' now 0.1 gives -86399.8) and the loop ends instead of waiting a day.
        Do
            DoEvent()
        Loop While Not (Timer - startTime < -20000) AndAlso Timer - startTime < num / 1000

    End Sub

    ''' <summary>
    ''' Runs a no-op through Dispatcher.Invoke at Background priority. Invoke blocks until the
    ''' delegate has run, and Background ranks below input and rendering, so pending input and
    ''' render work is processed first. Requires Application.Current to be set; the lambda's return
    ''' value is discarded.
    ''' </summary>
    Public Sub DoEvent()
        System.Windows.Application.Current.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, New Action(Function()
                                                                                                                                  Return 7
                                                                                                                              End Function))
    End Sub

    ''' <summary>
    ''' Returns the byte length of an existing file. A missing file or any exception from FileInfo,
    ''' such as a malformed path, gives 0, so callers cannot tell an empty file from a missing one.
    ''' </summary>
    Public Function Filelen_Renamed(ByVal strFileName As String) As Integer
        Try
            Dim file As New FileInfo(strFileName)
            If file.Exists Then
                Return file.Length
            Else
                Return 0
            End If
        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Cuts trailing zero bytes off a file in place. It counts them from the end with VB binary
    ''' reads, then truncates with Win32 calls. A 10-byte file whose last 3 bytes are 0 ends up 7
    ''' bytes long.
    ''' </summary>
    Public Sub StripEOFNull(ByRef strFileName As Object)
        Dim I As Short
        Dim File As Object
        Dim Dummy As Byte
        Dim Length As Double

        Dim hFile As Integer

        If FileReal(strFileName) = False Then Exit Sub
        If Filelen_Renamed(strFileName) = 0 Then Exit Sub

        Length = 0
        File = FreeFile()
        I = 0
        ' Binary mode makes the record number in FileGet a 1-based byte position, so LOF(File) - 0
        ' is the last byte.
        FileOpen(File, strFileName, OpenMode.Binary, OpenAccess.Read, OpenShare.Default)

        While LOF(CInt(File)) - I
            ' Reads one byte moving toward the start; any nonzero byte ends the scan, because only
            ' the run of zeros at the very end is removed.
            FileGet(CInt(File), Dummy, LOF(CInt(File)) - I)
            If Dummy Then
                Exit While
            End If
            Length = Length + 1
            I = I + 1
            If I > 4096 Then
                Exit While
            End If
        End While

        ' Turns the zero count into the new file length, e.g. LOF 10 minus 3 zeros gives 7.
        Length = LOF(CInt(File)) - Length
        ' The VB handle must be closed first, because CreateFile below opens with share mode 0
        ' (exclusive) and would fail while the file is still open.
        FileClose(CInt(File))


        hFile = CreateFile(strFileName, GENERIC_WRITE, 0, 0, OPEN_EXISTING, 0, 0)
        If hFile <> -1 Then
            ' Moving the pointer to the new length and calling SetEndOfFile truncates the file
            ' there. The high-order distance is passed as 0, so the offset is a plain 32-bit
            ' value.
            Call SetFilePointer(hFile, Length, 0, FILE_BEGIN)
            Call SetEndOfFile(hFile)
            Call CloseHandle(hFile)
        End If

    End Sub


    ''' <summary>
    ''' Returns the text before the first NUL, as in fixed-size buffers filled by native calls;
    ''' "abc" &amp; vbNullChar &amp; "def" gives "abc", and text without a NUL is returned whole.
    ''' </summary>
    Public Function StripNull(ByVal strt As String) As String
        Dim intPos As Integer

        intPos = InStr(1, strt, vbNullChar)
        If intPos = 0 Then
            StripNull = strt
        Else
            StripNull = Left(strt, intPos - 1)
        End If

    End Function

    ''' <summary>
    ''' Ensures exactly one trailing backslash is present for appending a name: "C:\data" becomes
    ''' "C:\data\", "C:\data\" is kept, and "" becomes "\".
    ''' </summary>
    Public Function CheckFolder(ByVal strt As String) As String
        If Right(strt, 1) = "\" Then
            CheckFolder = strt
        Else
            CheckFolder = strt & "\"
        End If

    End Function

    ''' <summary>
    ''' Renames or moves OldName to NewName with the VB Rename statement. Empty names are ignored,
    ''' and so is an existing destination file, so nothing is overwritten. Errors from Rename are
    ''' not caught here and reach the caller.
    ''' </summary>
    Public Sub ReName_Renamed(ByRef OldName As String, ByRef NewName As String)


        If OldName = "" Or NewName = "" Then
            Exit Sub
        End If

        ' Only files are checked; FileReal does not report folders, so an existing folder at
        ' NewName is left for Rename to reject.
        If FileReal(NewName) = True Then
            Exit Sub
        End If

        Rename(OldName, NewName)

    End Sub

    ''' <summary>
    ''' NewName is joined to CW.OnlyFolderName(OldFullName) with a backslash, so it
    ''' should be a name without a folder part.
    ''' </summary>
    Public Sub ReName_Filename(ByRef OldFullName As String, ByRef NewName As String)

        If OldFullName = "" Or NewName = "" Then Exit Sub


        ' Refuses to rename when a file with the new name already exists in the same folder, so
        ' the rename can never replace it.
        If FileReal(CW.OnlyFolderName(OldFullName) & "\" & NewName) = True Then Exit Sub

        ' The source may be either a folder (PathExists) or a file (FileReal); only when it is
        ' neither is the rename skipped.
        If PathExists(OldFullName) = False And FileReal(OldFullName) = False Then Exit Sub

        Rename(OldFullName, CW.OnlyFolderName(OldFullName) & "\" & NewName)

    End Sub

    ' 0은 보지마 0-1-...002.MP3
    ' 1집 01 - Title.MP3
    Public Function FileIDNameTrim(ByRef txt As String, Optional ByRef gubun As String = "") As String
        ' Reduces a music-style file name to dash-separated tokens with the default gubun "-". For
        ' example "1집 01 - Title.MP3" loses "1집", its dot becomes "-", " -" and "- " collapse,
        ' giving "01-Title-MP3". A gubun is appended and then stripped from both ends. On Error
        ' Resume Next means a failing step is skipped rather than raised.
        Dim I As Integer

        ' 제목부분은 숨긴다....


        '1집의 퍼져 나가다.MP3 -> 2-1집의 퍼져 나가다.MP3
        On Error Resume Next

        ' An empty separator becomes "-". txt and gubun are ByRef, so the caller's variables also
        ' receive the default and the edited text.
        If gubun = "" Then gubun = "-"

        Dim j As Integer

        Dim ReStr As String
        Dim ChageFirst As String

        ' Counts down from 20 so that "11집" is removed as a whole; counting up would first remove
        ' "1집" from inside it and leave a stray "1".
        For j = 20 To 1 Step -1 ' 1~20 지자ㅣ
            If InStr(txt, j & "집") Then
                txt = Replace(txt, j & "집", "")
            End If
        Next

        ' Brackets, parentheses, underscore and dot all become the separator, including the dot
        ' before the extension.
        txt = Replace(txt, "[", gubun) ' - - 를 공백으로
        txt = Replace(txt, "]", gubun) ' - - 를 공백으로
        txt = Replace(txt, "(", gubun) ' - - 를 공백으로
        txt = Replace(txt, ")", gubun) ' - - 를 공백으로

        txt = Replace(txt, "_", gubun) ' - - 를 공백으로
        txt = Replace(txt, ".", gubun) ' - - 를 공백으로

        ReStr = ""
        ' Rebuilds the string one character at a time, turning each separator into "-".
        ' Apostrophes and every other character are copied unchanged by the remaining branches.
        For I = 1 To Len(txt)

            If Mid(txt, I, 1) = (gubun) Then
                ReStr = ReStr & "-"
            ElseIf Mid(txt, I, 1) = ("'") Then
                ReStr = ReStr & Mid(txt, I, 1)
            Else
                If (Asc(Mid(txt, I, 1)) >= 33 And Asc(Mid(txt, I, 1)) <= 64) Then
                    ReStr = ReStr & Mid(txt, I, 1) ' 한글 영어를 제외하고는 공백으로
                Else
                    ReStr = ReStr & Mid(txt, I, 1) ' 한글 영어를 제외하고는 공백으로
                End If
            End If

        Next

        ' Collapses dashes with surrounding spaces into a single separator, so "01 - Title"
        ' becomes "01-Title". Word_Trim then repeats the "--" replacement until none remain.
        ReStr = Replace(ReStr, "- -", gubun) ' - - 를 공백으로
        ReStr = Replace(ReStr, "-  -", gubun) ' - - 를 공백으로
        ReStr = Replace(ReStr, " -", gubun) ' - - 를 공백으로
        ReStr = Replace(ReStr, "- ", gubun) ' - - 를 공백으로

        '빈칸 제거...........
        ReStr = Word_Trim(ReStr, "--", gubun) ' - - 를 공백으로
        ReStr = Trim(ReStr)

        '=============================================================================================
        '1-0001-(秋思).mp3 같은 문자가 연속되어있으면...한개로 줄여준다..
        If Mid(ReStr, 1, 1) = Mid(ReStr, 2, 1) And Mid(ReStr, 2, 1) = Mid(ReStr, 3, 1) And Mid(ReStr, 3, 1) = Mid(ReStr, 4, 1) Then
            ' When the first four characters are the same, the whole leading run shrinks to one
            ' copy: "0000012" gives "0" plus "12", that is "012".
            ReStr = Mid(ReStr, 1, 1) & ReStr.TrimStart(CChar(Mid(ReStr, 1, 1)))
        End If
        '=============================================================================================

        ChageFirst = ""

        ' ChageFirst is empty, so this appends just the separator, which Word_Side_Trim on the
        ' next step removes again along with any others at either end.
        FileIDNameTrim = (Trim(ReStr) & gubun & ChageFirst)


        FileIDNameTrim = Word_Side_Trim(FileIDNameTrim, gubun)
    End Function

    '문자열 앞뒤에 그 문차열만 있는면 삭제.....한글자일때......
    Public Function Word_Side_Trim(ByRef txt As String, ByRef TrimChar As String) As String
        ' Strips TrimChar from both ends, one character at a time, while the end character equals
        ' it; with "-", "--ab-" becomes "ab". Only a one-character TrimChar can ever match, since
        ' a single character is compared.
        Dim ReStr As String

        ReStr = txt
        Do While Left(ReStr, 1) = TrimChar
            ReStr = Mid(ReStr, 2)
        Loop

        Do While Right(ReStr, 1) = TrimChar
            ReStr = Mid(ReStr, 1, Len(ReStr) - 1)
        Loop

        Word_Side_Trim = ReStr
    End Function

    '문자열 중 그 문차열이 있으면 삭제........ 한자로 바꿔준다.....
    Public Function Word_Trim(ByRef txt As String, ByRef TrimChar As String, ByRef ChageChar As String) As String
        Dim ReStr As String

        ReStr = txt

        ' Repeats the replacement until the pattern no longer matches, so "----" with "--" to "-"
        ' goes "--" then "-". ChageChar must not contain TrimChar, or the text always matches and
        ' the loop does not end. Characters such as * ? # [ in TrimChar act as Like wildcards.
        While ReStr Like "*" & TrimChar & "*"
            ReStr = Replace(ReStr, TrimChar, ChageChar)
        End While

        Word_Trim = ReStr

    End Function

    'src 폴더의 모든 파일리스트를 string변수로 설정
    Public Function Folder_ALL_File(ByVal Source_folder As String) As String
        ' Lists one folder level: each file path, then each direct subfolder path, each followed
        ' by a NUL. For files a.txt and folder sub the result is "C:\f\a.txt" & NUL & "C:\f\sub" &
        ' NUL. Splitting it on NUL leaves an empty last element.
        Dim dirs, subdir, dirfile As Object
        Dim Allfilelist As String
        Dim Fso, fld As Object

        Fso = CreateObject("scripting.filesystemobject")
        fld = Fso.GetFolder(Source_folder)
        dirs = fld.Files

        Allfilelist = ""

        For Each dirfile In dirs
            DoEvent()
            ' The UI is pumped once per file so that large folders do not freeze the window while
            ' the string grows.
            Allfilelist = Allfilelist & dirfile.Path & vbNullChar
        Next dirfile

        ' Subfolders are listed by path only; their contents are not walked.
        subdir = fld.Subfolders

        For Each dirfile In subdir
            Allfilelist = Allfilelist & dirfile.Path & vbNullChar
        Next dirfile

        Folder_ALL_File = Allfilelist

    End Function

    ''' <summary>
    ''' Returns the text after the last backslash: "C:\a\b.mp3" gives "b.mp3", a name without a
    ''' backslash is returned as is, and a path ending in "\" gives "".
    ''' </summary>
    Public Function OnlyFileName(ByRef strFileName As String) As String

        If strFileName = "" Or strFileName Like "*\*" = False Then
            OnlyFileName = strFileName
        Else
            OnlyFileName = Split(strFileName, "\")(UBound(Split(strFileName, "\")))
        End If
    End Function

    ''' <summary>
    ''' Copies through the shell, which copies files or whole folder trees. Unlike the move helpers,
    ''' the strings are passed unchanged, so callers must end each one with the two NULs
    ''' SHFileOperation expects.
    ''' </summary>
    Public Function CopyFolder(ByVal strSource As String, ByVal strDest As String) As Boolean
        Dim SHFileStruct As SHFILEOPSTRUCT


        ' No prompts for creating folders or replacing files, and ALLOWUNDO lets the shell keep
        ' undo information.
        SHFileStruct.fFlags = FOF_NOCONFIRMMKDIR Or FOF_ALLOWUNDO Or FOF_NOCONFIRMATION
        SHFileStruct.wFunc = FO_COPY
        SHFileStruct.pFrom = strSource
        SHFileStruct.pTo = strDest

        Call SHFileOperation(SHFileStruct)

        ' Success is judged only by the abort flag the shell writes back into the structure; the
        ' function's own return code is not checked.
        CopyFolder = Not CBool(SHFileStruct.fAnyOperationsAborted)

    End Function

    ' Make sure that each strSource and strDest string terminates with
    ' two null characters (Chr$(0))
    Public Function SHMoveFileSilent(ByVal strSource As String, ByVal strDest As String) As Boolean
        ' Moves through the shell without any dialog at all: FOF_SILENT hides the progress window
        ' in addition to the usual confirmations. The double-NUL terminators are added here, so
        ' callers pass plain paths.
        Dim SHFileStruct As SHFILEOPSTRUCT


        ' Compared with SHMoveFile, only FOF_SILENT differs.
        SHFileStruct.fFlags = FOF_NOCONFIRMMKDIR Or FOF_ALLOWUNDO Or FOF_SILENT Or FOF_NOCONFIRMATION
        SHFileStruct.wFunc = FO_MOVE
        SHFileStruct.pFrom = strSource & vbNullChar & vbNullChar
        SHFileStruct.pTo = strDest & vbNullChar & vbNullChar

        Call SHFileOperation(SHFileStruct)

        SHMoveFileSilent = Not CBool(SHFileStruct.fAnyOperationsAborted)

    End Function

    ''' <summary>
    ''' Same move as SHMoveFileSilent but with the shell's progress dialog shown. Returns False when
    ''' the user or the shell aborted part of the operation.
    ''' </summary>
    Public Function SHMoveFile(ByVal strSource As String, ByVal strDest As String) As Boolean
        Dim SHFileStruct As SHFILEOPSTRUCT


        SHFileStruct.fFlags = FOF_NOCONFIRMMKDIR Or FOF_ALLOWUNDO Or FOF_NOCONFIRMATION
        SHFileStruct.wFunc = FO_MOVE
        SHFileStruct.pFrom = strSource & vbNullChar & vbNullChar
        SHFileStruct.pTo = strDest & vbNullChar & vbNullChar

        Call SHFileOperation(SHFileStruct)

        SHMoveFile = Not CBool(SHFileStruct.fAnyOperationsAborted)

    End Function

    ''' <summary>
    ''' Copies through the shell and reports nothing back. Only the folder-creation prompt is
    ''' suppressed, so the shell may still ask before replacing an existing file.
    ''' </summary>
    Public Sub SHCopyFile(ByVal from_file As String, ByVal to_file As String)
        Dim file_op As SHFILEOPSTRUCT

        ' Define a SHFILEPOSTRUCT to copy file_from to file_to.
        file_op.hWnd = 0
        file_op.wFunc = FO_COPY
        file_op.pFrom = from_file & vbNullChar & vbNullChar
        file_op.pTo = to_file & vbNullChar & vbNullChar
        file_op.fFlags = FOF_NOCONFIRMMKDIR

        ' Copy the file.
        Call SHFileOperation(file_op)
    End Sub

    ''' <summary>
    ''' Replaces characters Windows forbids in file names: / ? " * | become gubun (a space by
    ''' default), &lt; and &gt; become parentheses. Backslash and colon are kept so full paths
    ''' survive; "a?b&lt;c&gt;.txt" becomes "a b(c).txt".
    ''' </summary>
    Public Function FileTrimName(ByRef txt As String, Optional ByRef gubun As String = "") As String
        Dim tempstr As String

        If gubun = "" Then gubun = " "

        '탐색기에서..이름을 바꿀수 있도록
        tempstr = Replace(txt, "/", gubun) ' - - 를 공백으로
        tempstr = Replace(tempstr, "?", gubun) ' - - 를 공백으로
        tempstr = Replace(tempstr, "<", "(") ' - - 를 공백으로
        tempstr = Replace(tempstr, ">", ")") ' - - 를 공백으로
        tempstr = Replace(tempstr, """", gubun) ' - - 를 공백으로
        tempstr = Replace(tempstr, "*", gubun) ' - - 를 공백으로
        tempstr = Replace(tempstr, "|", gubun) ' - - 를 공백으로
        FileTrimName = Trim(tempstr)
    End Function

    Public Sub Save(ByRef FileName As String)

    End Sub


    ''' <summary>
    ''' Reports True only for an existing file; folders give False. The error handler shows a
    ''' message box and the function then returns its default False.
    ''' </summary>
    Public Function FileReal(ByRef filespec As String) As Boolean
        On Error GoTo NoFile
        If System.IO.File.Exists(filespec) Then Return True
        Return False

NoFile:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Program Error: " & CStr(Err.Number))
    End Function


    ''' <summary>
    ''' True only for an existing folder, checked late-bound through FileSystemObject.FolderExists;
    ''' a file path gives False.
    ''' </summary>
    Public Function PathExists(ByVal Path As String) As Boolean
        Dim tempWork As Object

        tempWork = CreateObject("Scripting.FileSystemObject")
        If tempWork.FolderExists(Path) = True Then
            PathExists = True
        Else
            PathExists = False
        End If

    End Function

    ''' <summary>
    ''' Appends myText plus a line break to a file, creating the file when it is missing. Empty file
    ''' names or empty text write nothing.
    ''' </summary>
    Public Sub AppendFile(ByRef FileName As String, ByRef myText As String)
        Dim intFile As Short
        Dim myPath As String

        If FileName = "" Then
            Exit Sub
        End If

        If myText = "" Then Exit Sub

        myPath = CW.OnlyFolderName(FileName)

        ' When FC.PathExists returns False for the containing folder, FC.MakeDIR is called with it
        ' before the file is opened, because Append mode does not create folders.
        If FC.PathExists(myPath) = False Then
            FC.MakeDIR(CW.OnlyFolderName(FileName))
        End If
        '파일에 붙여넣기....
        intFile = FreeFile()

        FileOpen(intFile, FileName, OpenMode.Append)

        ' PrintLine adds a line terminator after the text, so each call adds a separate line.
        PrintLine(intFile, myText)

        FileClose(intFile)

    End Sub

    ''' <summary>
    ''' Opens a file or URL with the "Open" verb and the associated program, as if double-clicked.
    ''' </summary>
    Public Sub RunShellExecute(ByRef sFile As Object)
        Dim hWnd As Integer
        Dim m_Vstring As String
        Dim m_Nstring As String

        ' The desktop window serves as owner for any dialog the shell shows. The ShellExecute
        ' result is discarded, so failures such as a missing association are not reported.
        hWnd = GetDesktopWindow()
        m_Vstring = "Open"
        m_Nstring = sFile

        Call ShellExecute(hWnd, m_Vstring, m_Nstring, vbNullString, vbNullString, SW_SHOWNORMAL)

    End Sub

    ''' <summary>
    ''' Recursively adds every file under Path whose extension matches to ListControl. Extensions
    ''' are compared case-insensitively and without the dot, e.g. "mp3". ListControl and
    ''' LabelControl are late-bound, so they only need AddItem and Caption members.
    ''' </summary>
    Public Sub Dosearch(ByRef Path As Object, ByRef extention As Object, ByRef ListControl As Object, ByRef LabelControl As Object)
        Dim Fso, Folder, FileCollection, file, SubFolders, SubFolder As Object
        Fso = CreateObject("scripting.filesystemobject")
        Folder = Fso.GetFolder(Path)
        FileCollection = Folder.files

        LabelControl.Caption = "검색중 : " & Path


        For Each file In FileCollection
            DoEvent()

            ' GetExtensionName returns the extension without its dot, so extention must be passed
            ' the same way for a match.
            If (UCase(Fso.GetExtensionName(file.Path)) = UCase(extention)) Then
                ListControl.AddItem(file.Path)
            End If
        Next file

        SubFolders = Folder.Subfolders

        For Each SubFolder In SubFolders
            DoEvent()
            ' Depth first: all files of a folder are checked before its subfolders, and the label
            ' then shows the folder being entered.
            Dosearch(SubFolder.Path, extention, ListControl, LabelControl)
        Next SubFolder


    End Sub

    ''' <summary>
    ''' Returns the size in kilobytes as text. Sizes of 1024 bytes or more are divided and rounded,
    ''' 1 to 1023 bytes give "1", and 0 or a missing file gives "0". Math.Round rounds halves to
    ''' even, so 1536 bytes give "2" and 2560 bytes also give "2".
    ''' </summary>
    Public Function GetFileSize(ByRef FileName As String) As String
        On Error GoTo NoFileSize
        GetFileSize = CStr(Filelen_Renamed(FileName))

        If Val(GetFileSize) >= CDbl("1024") Then
            GetFileSize = CStr(System.Math.Round(Val(GetFileSize) / 1024))
        ElseIf Val(GetFileSize) = 0 Then
            GetFileSize = CStr(0)
        Else
            GetFileSize = CStr(1)
        End If

        Exit Function

NoFileSize:
        GetFileSize = "0"
    End Function

    ''' <summary>
    ''' Returns the size in kilobytes as an Integer: 0 bytes or a missing file give 0, 1 to 1023
    ''' bytes give 1, and larger sizes are divided by 1024. CInt rounds halves to even, so 1536
    ''' gives 2 and 2560 gives 2.
    ''' </summary>
    Public Function KFileSize(ByRef FileName As Object) As Integer
        Dim strtmp As String

        On Error GoTo NoFileSize
        strtmp = CStr(Filelen_Renamed(CStr(FileName)))

        If strtmp = "" Then KFileSize = 0 : Exit Function

        If CDbl(strtmp) >= CDbl("1024") Then
            strtmp = CStr(CDbl(strtmp) / 1024)
        ElseIf CDbl(strtmp) >= CDbl(1024 * 1024) Then
            strtmp = CStr(CDbl(strtmp) / (1024 * 1024))
        ElseIf CDbl(strtmp) = 0 Then
            strtmp = CStr(0)
        Else
            strtmp = CStr(1)
        End If

        KFileSize = CInt(strtmp)

        Exit Function

NoFileSize:
        KFileSize = CInt("0")

    End Function

    ''' <summary>
    ''' Names a single attribute of a file or folder, or returns "Unknown" when the path exists as
    ''' neither or an error occurs.
    ''' </summary>
    Public Function GetAttrib(ByRef FileName As Object) As String
        On Error GoTo NoAttrib

        If FileReal(CStr(FileName)) = False And PathExists(CStr(FileName)) = False Then
            GetAttrib = "Unknown"
            Exit Function
        End If

        ' GetAttr returns the sum of all set flags, so only an exact single value becomes a name;
        ' ReadOnly plus Archive comes back as "33".
        GetAttrib = CStr(GetAttr(CStr(FileName)))

        If GetAttrib = "64" Then GetAttrib = "Alias"
        If GetAttrib = "32" Then GetAttrib = "Archive"
        If GetAttrib = "16" Then GetAttrib = "Directory"
        If GetAttrib = "2" Then GetAttrib = "Hidden"
        If GetAttrib = "0" Then GetAttrib = "Normal"
        If GetAttrib = "1" Then GetAttrib = "ReadOnly"
        If GetAttrib = "4" Then GetAttrib = "System"
        If GetAttrib = "8" Then GetAttrib = "Volume"

        Exit Function
NoAttrib:
        GetAttrib = "Unknown"

    End Function

    ''' <summary>
    ''' SetAttr replaces the whole attribute set rather than adding to it, so each of these Set...
    ''' methods clears any other flag (making a read-only file hidden drops ReadOnly). Errors are
    ''' ignored.
    ''' </summary>
    Public Sub SetHidden(ByRef FileName As String)
        On Error Resume Next
        SetAttr(FileName, FileAttribute.Hidden)
    End Sub

    Public Sub SetReadOnly(ByRef FileName As String)
        On Error Resume Next
        SetAttr(FileName, FileAttribute.ReadOnly)
    End Sub

    Public Sub SetSystem(ByRef FileName As String)
        On Error Resume Next
        SetAttr(FileName, FileAttribute.System)
    End Sub

    Public Sub SetNormal(ByRef FileName As String)
        On Error Resume Next
        SetAttr(FileName, FileAttribute.Normal)
    End Sub


    ''' <summary>
    ''' Finds the nearest dot within the last five characters and returns the 1 to 4 characters
    ''' after it: "song.mp3" gives "mp3" and "a.jpeg" gives "jpeg". A longer extension or no dot
    ''' gives "Unknown".
    ''' </summary>
    Public Function GetFileExtension(ByRef FileName As String) As Object
        On Error Resume Next
        Dim Tempstr As String
        Tempstr = Right(FileName, 2)

        If Left(Tempstr, 1) = "." Then
            GetFileExtension = Right(FileName, 1)
            Exit Function
        Else
            Tempstr = Right(FileName, 3)
        End If

        If Left(Tempstr, 1) = "." Then
            GetFileExtension = Right(FileName, 2)
            Exit Function
        Else
            Tempstr = Right(FileName, 4)
        End If

        If Left(Tempstr, 1) = "." Then
            GetFileExtension = Right(FileName, 3)
            Exit Function
        Else
            Tempstr = Right(FileName, 5)
        End If

        If Left(Tempstr, 1) = "." Then
            GetFileExtension = Right(FileName, 4)
            Exit Function
        End If

        GetFileExtension = "Unknown"

    End Function

    ''' <summary>
    ''' Returns the last-modified time as text in the current culture's format. On an error the line
    ''' is skipped and the result stays Nothing.
    ''' </summary>
    Public Function GetFileDate(ByRef FileName As String) As String
        On Error Resume Next

        GetFileDate = FileDateTime(FileName)
    End Function

    ''' <summary>
    ''' Deletes a file only when it exists, and any error from Kill is swallowed by jumping to the
    ''' exit label.
    ''' </summary>
    Public Sub DeleteFile(ByRef FileName As String)
        On Error GoTo NoDelete

        If FileReal(FileName) Then Kill(FileName)
NoDelete:
        Exit Sub
    End Sub

    ''' <summary>
    ''' Reads every line of a text file and discards it, pumping the UI after each 1000 lines.
    ''' Nothing is returned.
    ''' </summary>
    Public Sub txtlineRead(ByRef FileName As String)

        Dim intFile As Short
        Dim lngLine As Integer
        intFile = FreeFile()
        FileOpen(intFile, FileName, OpenMode.Input, OpenAccess.Default, OpenShare.Default)
        ' 전체 줄을 다 읽으면 EOF 함수는 True가 됨
        While Not EOF(intFile)
            LineInput(intFile)
            lngLine = lngLine + 1
            ' 1000의 배수로 라인이 증가하면 DoEvents 실행
            If (lngLine Mod 1000) = 0 Then DoEvent()
        End While
        FileClose(intFile)
    End Sub


    ''' <summary>
    ''' Empties a folder: every file is deleted, then every subfolder with all its contents, while
    ''' the folder itself remains.
    ''' </summary>
    Public Sub DeleteALL(ByRef FolderName As String, Optional ByRef extention As String = "")
        Dim Fso, Folder, FileCollection, file, SubFolders, SubFolder As Object
        Fso = CreateObject("scripting.filesystemobject")
        Folder = Fso.GetFolder(FolderName)
        FileCollection = Folder.files

        For Each file In FileCollection
            DoEvent()
            Kill(file.Path)
        Next file

        SubFolders = Folder.SubFolders

        For Each SubFolder In SubFolders
            DoEvent()
            ' The second argument of Directory.Delete makes it recursive; without it a non-empty
            ' subfolder would throw.
            Directory.Delete(SubFolder.Path, True)

        Next

    End Sub

    ''' <summary>
    ''' Copies one file through FileSystemObject to Destination, trimming surrounding spaces from
    ''' the destination first.
    ''' </summary>
    Public Sub CopyFile(ByRef Source As String, ByRef Destination As String)
        Dim Fso As Object
        On Error GoTo NoCopy
        Fso = CreateObject("scripting.filesystemobject")
        ' When Destination is an existing folder it must end with "\", otherwise FileSystemObject
        ' treats it as a file name.
        Fso.getFile(Source).Copy(Trim(Destination))

        '--- # Allows repainting and resizing while processing
        DoEvent()
        Exit Sub

NoCopy:
        ' Re-raises the same error, so callers of CopyFile see the original failure rather than a
        ' message box.
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Sub

    ''' <summary>
    ''' Moves by copy then delete, which works across drives. A failed copy jumps to the message box
    ''' before Kill runs, so the source is kept.
    ''' </summary>
    Public Sub MoveFile(ByRef Source As String, ByRef Destination As String)
        On Error GoTo NoMove
        CopyFile(Source, Destination)
        ' Runs only after the copy finished without raising an error.
        Kill(Source)
        Exit Sub

NoMove:
        MsgBox("Error moving File")
    End Sub

    ''' <summary>
    ''' Creates every missing folder along Path, one segment at a time. For "C:\a\b" it checks and
    ''' creates "C:\a" and then "C:\a\b". Paths without a backslash do nothing, and any error stops
    ''' quietly.
    ''' </summary>
    Public Sub MakeDIR(ByRef Path As String)
        On Error GoTo NoMakeDir
        If InStr(Path, "\") > 0 Then
            Dim myStr() As String
            Dim I As Short
            Dim sP As String
            myStr = Split(Path, "\")
            ' The first segment, usually a drive such as "C:", is taken as already existing and is
            ' never created.
            sP = myStr(0)
            For I = 1 To UBound(myStr)
                ' sP grows by one segment per step whether or not the folder had to be created, so
                ' later segments build on the full path.
                If PathExists(sP & "\" & myStr(I)) = False Then
                    sP = sP & "\" & myStr(I)
                    MkDir(sP)
                Else
                    sP = sP & "\" & myStr(I)
                End If
            Next
        End If
NoMakeDir:
    End Sub

    ''' <summary>
    ''' Reset closes every file opened with the VB FileOpen functions in this process; errors are
    ''' ignored.
    ''' </summary>
    Public Sub CloseAllFiles()
        On Error Resume Next
        Reset()
        Exit Sub

    End Sub

    ''파일 이름과 저장 문자열....
    Public Sub TxtSave(ByRef strFileName As String, ByRef txt As String)
        ' Writes txt to a text file, replacing any existing content. Empty text writes nothing,
        ' and errors show a message box instead of being raised.
        Dim objFSO As Object

        Dim objTS As Object
        Try
            If txt = "" Then
                Exit Sub
            End If
            ' strFileName is ByRef, so the caller's variable also receives the cleaned name
            ' returned by FileTrimName.
            strFileName = FileTrimName(strFileName)

            objFSO = CreateObject("Scripting.FileSystemObject")
            objTS = objFSO.CreateTextFile(strFileName, True)
            objTS.Write(txt)
            objTS.Close()
        Catch ex As Exception
            MsgBox("Text Save error")
            If objTS IsNot Nothing Then objTS.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Returns the whole file as text, each line followed by vbNewLine, so a file with lines "a"
    ''' and "b" gives "a", CRLF, "b", CRLF. An empty name or missing file gives "". With AfterDel
    ''' the file is deleted once it has been read.
    ''' </summary>
    Public Function txtread(ByRef strFileName As String, Optional ByRef AfterDel As Boolean = False) As String
        Dim TextLine As String

        Try


            TextLine = ""

            If strFileName = "" Or (FileReal(strFileName) = False) Then
                TextLine = ""
                Return TextLine
            End If

            Dim handle = FreeFile()

            If FileReal(strFileName) = False Then
                TextLine = ""
                Return TextLine
            End If

            FileOpen(handle, strFileName, OpenMode.Input)
            TextLine = ""
            ' Loop until end of file.
            Do While Not EOF(handle)
                ' Read line into variable.
                Dim Line As String = LineInput(handle)
                ' Line breaks are normalized: whatever terminator LineInput removed, CRLF is added
                ' back.
                TextLine = TextLine & Line & vbNewLine
            Loop
            FileClose(handle)

            ' Deletion happens after FileClose, since an open handle would make Kill fail.
            If AfterDel = True Then
                DeleteFile(strFileName)
            End If

        Catch ex As Exception
            MsgBox("Text Read error")
        End Try

        Return TextLine

    End Function


    ''' <summary>
    ''' Deletes a folder with its contents and returns True. It returns False when the folder does
    ''' not exist or deletion fails, and a failure also shows a message box. With Force, read-only
    ''' files are removed too.
    ''' </summary>
    Public Function DeleteFolder(ByVal FolderSpec As String, Optional ByRef Force As Boolean = False) As Boolean
        On Error GoTo DeleteFolderError
        If PathExists(FolderSpec) = False Then
            Exit Function
        End If

        ' Late-bound FileSystemObject call; the object is created for this single call and then
        ' dropped.
        CreateObject("scripting.filesystemobject").DeleteFolder(FolderSpec, Force)
        Return True
DeleteFolderExit:
        Exit Function

DeleteFolderError:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Program Error: " & CStr(Err.Number))
        Resume DeleteFolderExit
    End Function

    ''' <summary>
    ''' Values 0, 1 and 2 match the codes FileSystemObject.GetSpecialFolder takes for the Windows,
    ''' system and temporary folders.
    ''' </summary>
    Public Enum spFolder
        WindowsFolder
        SystemFolder
        TemporaryFolder
    End Enum

    Public Function SpecialFolder(ByRef FolderSpec As spFolder) As String
        On Error GoTo BadFolder
        ' The Folder object returned is converted to its path string through its default property.
        SpecialFolder = CreateObject("scripting.filesystemobject").GetSpecialFolder(FolderSpec)
BadFolderExit:
        Exit Function

BadFolder:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Program Error: " & CStr(Err.Number))
        Resume BadFolderExit
    End Function

    '드라이브 시작 알파벳 넘기면됨.

    Public Function DiskTotalSpace(ByRef drvletter As String) As Double
        ' Takes a drive letter such as "C" and returns the drive's total size in kilobytes,
        ' rounded to a whole number by FormatNumber. Returns 0 when the drive root does not exist.
        Dim Fs

        If PathExists(drvletter & ":\") Then
            Fs = CreateObject("Scripting.FileSystemObject")
            DiskTotalSpace = FormatNumber(Fs.GetDrive(Fs.GetDriveName(drvletter & ":\")).TotalSize / 1024, 0)
        End If
    End Function

    ''' <summary>
    ''' Same as DiskTotalSpace but reports free space in kilobytes; 0 when the drive root does not
    ''' exist.
    ''' </summary>
    Public Function DiskFreeSpace(ByRef drvletter As String) As Double
        Dim Fs

        If PathExists(drvletter & ":\") Then
            Fs = CreateObject("Scripting.FileSystemObject")

            DiskFreeSpace = FormatNumber(Fs.GetDrive(Fs.GetDriveName(drvletter & ":\")).FreeSpace / 1024, 0)
        End If

    End Function

    Public Sub Han(ByVal intxt As String)

    End Sub

    ''' <summary>
    ''' True when intxt occurs in the list of Hangul compatibility jamo below; in practice a single
    ''' jamo character is tested.
    ''' </summary>
    Public Function CheckHan(ByVal intxt As String) As Boolean
        Dim Ischeck As Boolean
        Ischeck = False

        ' The empty check matters because InStr with an empty search string returns 1, which would
        ' make "" count as a jamo.
        If intxt <> "" Then
            If InStr("ㄱㄲㄴㄷㄸㄹㅁㅂㅃㅅㅆㅇㅈㅉㅊㅋㅌㅍㅎㅏㅐㅑㅒㅓㅔㅕㅖㅗㅘㅙㅚㅛㅜㅝㅞㅟㅠㅡㅢㅣㄱㄲㄳㄴㄵㄶㄷㄹㄺㄻㄼㄽㄾㄿㅀㅁㅂㅄㅅㅆㅇㅈㅊㅋㅌㅍㅎ", intxt) > 0 Then
                Ischeck = True
            Else
                Ischeck = False
            End If
        End If

        Return Ischeck
    End Function

    ''' <summary>
    ''' Same test as CheckHan, but against the letter string that EngToHanTo also uses to decide
    ''' whether a following letter can join a vowel.
    ''' </summary>
    Public Function CheckMoEum(ByVal inEngtxt As String) As Boolean
        Dim Ischeck As Boolean
        Ischeck = False

        If inEngtxt <> "" Then
            If InStr("koiojpuPhhkhohlynnpnPnlbmmll", inEngtxt) > 0 Then
                Ischeck = True
            Else
                Ischeck = False
            End If
        End If

        Return Ischeck
    End Function

    '영문을 한글로......
    Function EngToHanTo(ByRef intxt As String) As String
        ' Maps each Latin letter to a Hangul jamo, then composes runs of initial, medial and
        ' optional final into syllables by Unicode arithmetic. "ekfrrh" becomes jamo ㄷㅏㄹㄱㄱㅗ and
        ' then "닭고". Characters with no mapping pass through unchanged.
        Dim i As Integer
        Dim SyllableBase As Integer
        ' First Hangul syllable code point; each syllable is SyllableBase + initial*588 +
        ' medial*28 + final, where 588 = 21 medials * 28 finals.
        SyllableBase = &HAC00

        Dim HanenOk As String
        Dim HanchOs, Initials, Medials As String
        Dim ChHanii As String
        Dim Eng As String
        Dim Finals As String

        '''초성
        HanenOk = ""
        HanchOs = ""
        ChHanii = ""
        ' Initials, Medials and Finals follow the Unicode order of their jamo. The
        ' syllable arithmetic depends on every position, so none of these strings may be
        ' reordered or shortened.
        Initials = "ㄱㄲㄴㄷㄸㄹㅁㅂㅃㅅㅆㅇㅈㅉㅊㅋㅌㅍㅎ"

        '''중성
        Medials = "ㅏㅐㅑㅒㅓㅔㅕㅖㅗㅘㅙㅚㅛㅜㅝㅞㅟㅠㅡㅢㅣ"

        ' Used only for membership tests with InStr: the letter after h, m, n, H, M or N is looked
        ' up here to decide whether the pair forms one compound vowel.
        Eng = "koiojpuPhhkhohlynnpnPnlbmmll"

        '0 - 18 / 19 * 21 = 399
        '19 - 19 / 0 * 21 = 0
        '21 - 0 / 1 * 21 = 0
        '22 - 0 (22 - 1) = 0
        'U11B0 = 19
        Finals = " ㄱㄲㄳㄴㄵㄶㄷㄹㄺㄻㄼㄽㄾㄿㅀㅁㅂㅄㅅㅆㅇㅈㅊㅋㅌㅍㅎ"

        Dim tempchar As String
        ' Pass one: letters become jamo in HanchOs. Changing i inside the loop skips the next
        ' letter, which is how a two-letter compound vowel is consumed as one.
        For i = 1 To Len(intxt)
            tempchar = Mid(intxt, i, 1)


            Select Case (tempchar)
                ' Lowercase letters give the plain consonants and vowels.
                Case "a"
                    HanchOs = HanchOs & "ㅁ" '소문자 a는 한글 "자음ㅁ" 에 대용함
                    '한글은 초성+중성+종성..(0~18) * 21 * 28 + (0~20) * 28 + (0~27) + 0xAC00
                Case "b"
                    HanchOs = HanchOs & "ㅠ" '소문자 b는 한글 "자음ㅠ" 에 대용함
                Case "c"
                    HanchOs = HanchOs & "ㅊ" '소문자 c는 한글 "자음ㅊ" 에 대용함
                Case "d"
                    HanchOs = HanchOs & "ㅇ" '소문자 d는 한글 "자음ㅇ" 에 대용함
                Case "e"
                    HanchOs = HanchOs & "ㄷ" '소문자 e는 한글 "자음ㄷ" 에 대용함
                Case "f"
                    HanchOs = HanchOs & "ㄹ" '소문자 f는 한글 "자음ㄹ" 에 대용함
                Case "g"
                    HanchOs = HanchOs & "ㅎ" '소문자 g는 한글 "자음ㅎ" 에 대용함
                    '아래항에 정의된 것을 제외하고는 을 사용하지 않음
                Case "h" '모음                    '도로록'
                    ' The <> "" test is needed because InStr returns 1 for an empty search string,
                    ' so at the last letter Mid gives "" and would otherwise count as a listed
                    ' letter; a final h therefore gives plain ㅗ. h followed by k, o or l gives ㅘ,
                    ' ㅙ or ㅚ.
                    If InStr(Eng, Mid(intxt, i + 1, 1)) > 0 And Mid(intxt, i + 1, 1) <> "" Then
                        ChHanii = Mid(intxt, i + 1, 1)
                        Select Case (ChHanii) '
                            Case "k"
                                HanchOs = HanchOs & "ㅘ"
                            Case "o"
                                HanchOs = HanchOs & "ㅙ"
                            Case "l"
                                HanchOs = HanchOs & "ㅚ"
                        End Select
                        i = i + 1
                    Else
                        HanchOs = HanchOs & "ㅗ"
                    End If
                Case "i"
                    HanchOs = HanchOs & "ㅑ"
                Case "j"
                    HanchOs = HanchOs & "ㅓ"
                Case "k"
                    HanchOs = HanchOs & "ㅏ"
                Case "l"
                    HanchOs = HanchOs & "ㅣ"
                ' m followed by l gives ㅢ and consumes the l; m with no listed letter after it
                ' gives ㅡ.
                Case "m"
                    '들름'
                    If InStr(Eng, Mid(intxt, i + 1, 1)) > 0 And Mid(intxt, i + 1, 1) <> "" Then
                        If Mid(intxt, i + 1, 1) = "l" Then
                            HanchOs = HanchOs & "ㅢ"
                            i = i + 1
                        End If
                    Else
                        HanchOs = HanchOs & "ㅡ"
                    End If
                    '비꼬임'
                Case "n"
                    ' n followed by j, p or l gives ㅝ, ㅞ or ㅟ; a following listed letter is
                    ' consumed in every case.
                    If InStr(Eng, Mid(intxt, i + 1, 1)) > 0 And Mid(intxt, i + 1, 1) <> "" Then

                        Select Case (Mid(intxt, i + 1, 1))
                            Case "j"
                                HanchOs = HanchOs & "ㅝ"
                            Case "p"
                                HanchOs = HanchOs & "ㅞ"
                            Case "l"
                                HanchOs = HanchOs & "ㅟ"
                            Case Else
                        End Select

                        i = i + 1
                    Else
                        HanchOs = HanchOs & "ㅜ"
                    End If
                Case "o"
                    HanchOs = HanchOs & "ㅐ"
                Case "p"
                    HanchOs = HanchOs & "ㅔ"
                Case "q"
                    HanchOs = HanchOs & "ㅂ"
                Case "r"
                    HanchOs = HanchOs & "ㄱ"
                Case "s"
                    HanchOs = HanchOs & "ㄴ"
                Case "t"
                    HanchOs = HanchOs & "ㅅ"
                Case "u"
                    HanchOs = HanchOs & "ㅕ"
                Case "v"
                    HanchOs = HanchOs & "ㅍ"
                Case "w"
                    HanchOs = HanchOs & "ㅈ"
                Case "x"
                    HanchOs = HanchOs & "ㅌ"
                Case "y"
                    HanchOs = HanchOs & "ㅛ"
                Case "z"
                    HanchOs = HanchOs & "ㅋ"
                ' Uppercase mostly gives the same jamo as lowercase; E, O, P, Q, R, T and W
                ' instead give the doubled or other forms ㄸ ㅒ ㅖ ㅃ ㄲ ㅆ ㅉ.
                Case "A"
                    HanchOs = HanchOs & "ㅁ" '대문자 A는 한글 "자음ㅁ" 에 대용함
                Case "B"
                    HanchOs = HanchOs & "ㅠ" '대문자 B는 한글 "자음ㅠ" 에 대용함
                Case "C"
                    HanchOs = HanchOs & "ㅊ" '대문자 C는 한글 "자음ㅊ" 에 대용함
                Case "D"
                    HanchOs = HanchOs & "ㅇ" '대문자 D는 한글 "자음ㅇ" 에 대용함
                Case "E"
                    HanchOs = HanchOs & "ㄸ" '대문자 E는 한글 "자음ㄷ" 에 대용함
                Case "F"
                    HanchOs = HanchOs & "ㄹ" '대문자 F는 한글 "자음ㄹ" 에 대용함
                Case "G"
                    HanchOs = HanchOs & "ㅎ" '대문자 G는 한글 "자음ㅎ" 에 대용함
                    '아래항에 정의된 것을 제외하고는 을 사용하지 않음
                Case "H" '모음
                    If InStr(Eng, Mid(intxt, i + 1, 1)) > 0 And Mid(intxt, i + 1, 1) <> "" Then
                        ChHanii = Mid(intxt, i + 1, 1)
                        Select Case (ChHanii) '
                            Case "k"
                                HanchOs = HanchOs & "ㅘ"
                            Case "o"
                                HanchOs = HanchOs & "ㅙ"
                            Case "l"
                                HanchOs = HanchOs & "ㅚ"
                        End Select
                        i = i + 1
                    Else
                        HanchOs = HanchOs & "ㅗ"
                    End If
                Case "I"
                    HanchOs = HanchOs & "ㅑ"
                Case "J"
                    HanchOs = HanchOs & "ㅓ"
                Case "K"
                    HanchOs = HanchOs & "ㅏ"
                Case "L"
                    HanchOs = HanchOs & "ㅣ"
                Case "M"
                    '들름'
                    If InStr(Eng, Mid(intxt, i + 1, 1)) > 0 And Mid(intxt, i + 1, 1) <> "" Then
                        If Mid(intxt, i + 1, 1) = "l" Then
                            HanchOs = HanchOs & "ㅢ"
                            i = i + 1
                        End If
                    Else
                        HanchOs = HanchOs & "ㅡ"
                    End If
                    '비꼬임'
                Case "N"
                    If InStr(Eng, Mid(intxt, i + 1, 1)) > 0 And Mid(intxt, i + 1, 1) <> "" Then
                        Select Case (Mid(intxt, i + 1, 1))
                            Case "j"
                                HanchOs = HanchOs & "ㅝ"
                            Case "p"
                                HanchOs = HanchOs & "ㅞ"
                            Case "l"
                                HanchOs = HanchOs & "ㅟ"
                            Case Else
                        End Select

                        i = i + 1
                    Else
                        HanchOs = HanchOs & "ㅜ"
                    End If
                Case "O"
                    HanchOs = HanchOs & "ㅒ"
                Case "P"
                    HanchOs = HanchOs & "ㅖ"
                Case "Q"
                    HanchOs = HanchOs & "ㅃ"
                Case "R"
                    HanchOs = HanchOs & "ㄲ"
                Case "S"
                    HanchOs = HanchOs & "ㄴ"
                Case "T"
                    HanchOs = HanchOs & "ㅆ"
                Case "U"
                    HanchOs = HanchOs & "ㅕ"
                Case "W"
                    HanchOs = HanchOs & "ㅉ"
                Case "X"
                    HanchOs = HanchOs & "ㅌ"
                Case "Y"
                    HanchOs = HanchOs & "ㅛ"
                Case "Z"
                    HanchOs = HanchOs & "ㅋ"
                ' Digits, spaces, punctuation and any letter without a case are copied as they are
                ' and take part in pass two as non-jamo.
                Case Else
                    HanchOs = HanchOs & Mid(intxt, i, 1)
            End Select

        Next

        '모음전까지 앞에있는거...........
        Dim tempUni As String
        ' Declared as an enum type but used as plain integers; an index set to Nothing becomes 0
        ' in the sum.
        Dim InitialIdx, MedialIdx, FinalIdx As VariantType
        '모음전 한번에 해결하기 힘들어 중간에 있는것 먼저해결.
        '뺀음으로서 앞쪽에 '+' '-'기호 붙는것 방지.....
        Dim t As Integer = Len(HanchOs)

        ' Moves any leading vowels with no initial before them into HanenOk, and cuts HanchOs to
        ' start at the first non-vowel. The leading vowels are prepended unchanged at the end.
        For i = 1 To t
            If InStr(Medials, Mid(HanchOs, i, 1)) > 0 Then
                HanenOk = HanenOk & Mid(HanchOs, i, 1)
            Else
                HanchOs = Mid(HanchOs, i)
                Exit For
            End If
        Next


        ' Equal only when nothing was cut, i.e. every character was a vowel or the input was
        ' empty; the vowels are then returned as bare jamo.
        If HanenOk = HanchOs Then
            EngToHanTo = HanenOk
        Else
            ' Pass two walks the jamo. Consonants collect in tempUni as the pending initial, and
            ' each vowel closes a syllable, taking along a final consonant when the characters
            ' after it allow.
            For i = 1 To Len(HanchOs)
                If InStr(Medials, Mid(HanchOs, i, 1)) > 0 Then
                    ' The vowel takes a final when the next character is in Finals (a space
                    ' counts, and so does the end, since InStr of "" is 1) and the one after is an
                    ' initial, blank or not a jamo. That keeps a consonant that is followed by a
                    ' vowel as the next syllable's initial.
                    If InStr(Finals, Mid(HanchOs, i + 1, 1)) > 0 And (InStr(Initials, Mid(HanchOs, i + 2, 1)) > 0 Or
                  Trim(Mid(HanchOs, i + 2, 1)) = "" Or CheckHan(Trim(Mid(HanchOs, i + 2, 1))) = False) Then
                        ' A further initial three places on means two consonants sit between this
                        ' vowel and the next syllable, so they may form a compound final: ㄷㅏㄹㄱㄱㅗ
                        ' turns ㄹㄱ into ㄺ. At the end of the text, InStr of "" is 1, so this
                        ' branch is also taken there.
                        If InStr(Initials, Mid(HanchOs, i + 3, 1)) > 0 Then
                            tempUni = tempUni & Mid(HanchOs, i, 1)

                            ' Known pairs become one compound final and both consonants are
                            ' consumed by advancing i by 2.
                            Select Case (Mid(HanchOs, i + 1, 2))
                                Case "ㄱㅅ"
                                    tempUni = tempUni & "ㄳ"
                                    i = i + 2
                                Case "ㄴㅈ"
                                    tempUni = tempUni & "ㄵ"
                                    i = i + 2
                                Case "ㄴㅎ"
                                    tempUni = tempUni & "ㄶ"
                                    i = i + 2
                                Case "ㄹㄱ"
                                    tempUni = tempUni & "ㄺ"
                                    i = i + 2
                                Case "ㄹㅁ"
                                    tempUni = tempUni & "ㄻ"
                                    i = i + 2
                                Case "ㄹㅂ"
                                    tempUni = tempUni & "ㄼ"
                                    i = i + 2
                                Case "ㄹㅅ"
                                    tempUni = tempUni & "ㄽ"
                                    i = i + 2
                                Case "ㄹㅌ"
                                    tempUni = tempUni & "ㄾ"
                                    i = i + 2
                                Case "ㄹㅍ"
                                    tempUni = tempUni & "ㄿ"
                                    i = i + 2
                                Case "ㄹㅎ"
                                    tempUni = tempUni & "ㅀ"
                                    i = i + 2
                                Case "ㅂㅅ"
                                    tempUni = tempUni & "ㅄ"
                                    i = i + 2
                                ' For a pair that is not a compound, both consonants are appended
                                ' but only the first three characters of tempUni are read. Since i
                                ' advances by just 1, the second consonant is visited again and
                                ' becomes the next initial.
                                Case Else
                                    tempUni = tempUni & Mid(HanchOs, i + 1, 2)
                                    i = i + 1
                            End Select
                        Else
                            ' Single final followed by a vowel-starting syllable: ㄱㅏㄹㄱㅗ keeps ㄹ on
                            ' the first syllable (갈) and leaves ㄱ to start the next.
                            tempUni = tempUni & Mid(HanchOs, i, 2)
                            i = i + 1
                        End If
                    Else
                        ' No final fits, e.g. the next consonant begins a new syllable, so the
                        ' syllable is composed from initial and vowel alone.
                        tempUni = tempUni & Mid(HanchOs, i, 1)
                    End If

                    ' Each part becomes its index in its own list: Initials for the initial (0 to
                    ' 18), Medials for the medial (0 to 20) and Finals for the final (0 to 27,
                    ' where the leading space counts as 0, no final). A part that is not found
                    ' is set to Nothing, which counts as 0 in the sum.
                    InitialIdx = InStr(Initials, Mid(tempUni, 1, 1)) - 1
                    If (InitialIdx < 0) Then
                        InitialIdx = Nothing
                    End If

                    MedialIdx = InStr(Medials, Mid(tempUni, 2, 1)) - 1

                    If (MedialIdx < 0) Then
                        MedialIdx = Nothing
                    End If

                    FinalIdx = InStr(Finals, Mid(tempUni, 3, 1)) - 1
                    If FinalIdx < 0 Then FinalIdx = Nothing


                    ' A space in the final position gives final index 0 and is then written back
                    ' after the syllable, so "rk rk" becomes "가 가".
                    If Mid(tempUni, 3, 1) = " " Then

                        ' Worked case "rks": initial ㄱ 0, medial ㅏ 0, final ㄴ 4 (space 0, ㄱ 1, ㄲ
                        ' 2, ㄳ 3, ㄴ 4), so &HAC00 + 4 gives 간.
                        EngToHanTo = EngToHanTo & ChrW(SyllableBase + (InitialIdx * 588) + (MedialIdx * 28) + (FinalIdx)) & " "

                    Else
                        EngToHanTo = EngToHanTo & ChrW(SyllableBase + (InitialIdx * 588) + (MedialIdx * 28) + (FinalIdx))
                    End If
                    tempUni = ""
                Else
                    ' A consonant is held as a pending initial only when it is a jamo and i is
                    ' below the input length; otherwise it is written out as a bare jamo, and
                    ' other characters are written out directly.
                    If CheckHan(Mid(HanchOs, i, 1)) And i < Len(intxt) Then
                        tempUni = tempUni & Mid(HanchOs, i, 1)
                    Else
                        EngToHanTo = EngToHanTo & Mid(HanchOs, i, 1)
                    End If
                End If
            Next
            ' Leading vowels saved by the first loop are put back in front of the composed text.
            EngToHanTo = HanenOk & EngToHanTo


        End If

    End Function

    Public Function RawKeyBoardUcase(ByVal intxt As String) As String
        intxt = LCase(intxt)
        Dim i As Long
        Dim tempstr As String
        i = 0
        tempstr = ""

        For i = 1 To Len(intxt)
            If (Mid(intxt, i, 1) = "@") Then
                Do While Mid(intxt, i, 1) = "@"
                    i = i + 1
                Loop
                tempstr = tempstr & UCase(Mid(intxt, i, 1))
            Else
                tempstr = tempstr & Mid(intxt, i, 1)
            End If
        Next

        Return tempstr

    End Function

    ''' <summary>
    ''' Hands out a slot index between sp and ep that is not yet marked in arrtemp, and marks it.
    ''' arrtemp is caller-owned, 1-based (0 free, 1 used) and must cover ep. An empty collection
    ''' returns 1 without touching the array.
    ''' </summary>
    Public Function ColGetNotUsedidx(ByRef Col As Collection, subidxnotuse As Integer, ByRef arrtemp() As Byte, Optional ByVal CheckFull As Boolean = False, Optional sp As Integer = 1, Optional ep As Integer = 1, Optional ByVal sequence As Boolean = False) As Integer
        Dim I As Integer
        Dim tempidx As Integer

        If Col.Count <= 0 Then
            tempidx = 1 ' 1 Or 0?
            Return tempidx
        End If

        Dim itemcount As Integer
        itemcount = Col.Count
        ' ep = 1 is read as "not given" and widened to the item count, so a range ending exactly
        ' at 1 cannot be requested.
        If ep = 1 Then
            ep = itemcount
        End If

        tempidx = 1

        If sequence = False Then
            Randomize(Now.Second)
            ' Rnd is below 1, so the random pick runs from sp to ep - 1; with sp 1 and ep 10 it is
            ' 1 to 9. In sequence mode tempidx stays 1 whatever sp is.
            tempidx = Int((ep - sp) * Rnd()) + sp
        End If

        ColGetNotUsedidx = tempidx

        ' A free candidate is taken directly. A used one triggers a scan: upward from sp for odd
        ' candidates or sequence mode, downward from ep for even ones. Candidate 6 taken with ep
        ' 10 scans 10, 9, 8...
        If arrtemp(tempidx) = 0 Then
            arrtemp(tempidx) = 1
        Else
            ' When every slot in the range is marked, neither scan finds one and the already used
            ' candidate is returned.
            If sequence = True Or ((tempidx Mod 2) = 1) Then
                'index is odd index +
                For I = sp To ep
                    If arrtemp(I) = 0 Then
                        ColGetNotUsedidx = I
                        arrtemp(I) = 1
                        Exit For
                    End If
                Next
            Else
                'index is even index -
                For I = ep To sp Step -1
                    If arrtemp(I) = 0 Then
                        ColGetNotUsedidx = I
                        arrtemp(I) = 1
                        Exit For
                    End If
                Next
            End If

        End If

    End Function


    ''' <summary>
    ''' Zero-based twin of ColGetNotUsedidx for a ListView: slots run 0 to ep and arrtemp must cover
    ''' ep. An empty list returns the default 0 without marking anything.
    ''' </summary>
    Public Function LVGetNotUsedidx(ByRef LV As System.Windows.Forms.ListView, subidx As Integer, ByRef arrtemp() As Integer, Optional ByVal CheckFull As Boolean = False, Optional sp As Integer = 0, Optional ep As Integer = 0, Optional ByVal sequence As Boolean = False) As Integer
        Dim I As Integer
        Dim tempidx As Integer

        If LV.Items.Count <= 0 Then
            tempidx = 0 ' 1 Or 0?
            Exit Function
        End If

        Dim itemcount As Integer
        itemcount = LV.Items.Count

        ' ep = 0 means "not given" and becomes the last item index; with 5 items ep is 4.
        If ep = 0 Then
            ep = itemcount - 1
        End If

        tempidx = 0

        If sequence = False Then
            Randomize(Now.Second)
            ' Picks from sp to ep - 1, so with 5 items and sp 0 the random candidate is 0 to 3.
            ' Index 4 is only reached through the scans.
            tempidx = Int((ep - sp) * Rnd()) + sp
        End If

        LVGetNotUsedidx = tempidx

        If arrtemp(tempidx) = 0 Then
            arrtemp(tempidx) = 1
        Else

            If sequence = True Or ((tempidx Mod 2) = 1) Then
                'index is odd index +
                For I = sp To ep
                    If arrtemp(I) = 0 Then
                        LVGetNotUsedidx = I
                        arrtemp(I) = 1
                        Exit For
                    End If
                Next
            Else
                'index is even index -
                For I = ep To sp Step -1
                    If arrtemp(I) = 0 Then
                        LVGetNotUsedidx = I
                        arrtemp(I) = 1
                        Exit For
                    End If
                Next
            End If


        End If

    End Function

    ''' <summary>
    ''' Appends every item of sourceLV to destLV in order, without keys. Existing items in destLV
    ''' stay, and a Nothing collection on either side makes it do nothing.
    ''' </summary>
    Public Sub ColitemCopyAll(ByRef sourceLV As Collection, ByRef destLV As Collection)
        Dim I As Integer

        If sourceLV Is Nothing Then
            Exit Sub
        End If

        If destLV Is Nothing Then
            Exit Sub
        End If

        With sourceLV
            For I = 1 To .Count
                destLV.Add(sourceLV.Item(I))
            Next
        End With

    End Sub

    ''' <summary>
    ''' Turns a database null into "" and returns any other value converted to a String.
    ''' </summary>
    Public Function DbNullF(ByRef tempstr As Object) As String

        If tempstr Is DBNull.Value Then
            Return ""
        Else
            Return tempstr
        End If

    End Function

    ''' <summary>
    ''' Closes up to 11 top-level windows whose caption is exactly CaptionName, one per pass,
    ''' stopping as soon as none is found. ClassName is left unassigned, so FindWindow matches by
    ''' caption only.
    ''' </summary>
    Public Sub CloseWindows(ByVal CaptionName As String)
        Dim RC As Integer
        Dim newh As Integer
        Dim i As Integer
        Dim ClassName As String

        For i = 0 To 10
            ' Searched again on each pass because the previous window may have closed or another
            ' with the same caption may now be found first.
            RC = FindWindow(ClassName, CaptionName)
            If RC > 0 Then
                newh = FindWindow(ClassName, CaptionName)
                ' SendMessage returns only after the window has handled WM_CLOSE; the 50 ms Delay
                ' then gives it time to go away while the UI keeps running.
                RC = SendMessage(newh, WM_CLOSE, 0, 0)
                Delay(50)
            Else
                Exit Sub
            End If

        Next i

    End Sub

    ''' <summary>
    ''' Swaps list separators between "#" and "$" forms: Recall turns "$|" and "$/" into "#|",
    ''' otherwise "#|" and "#/" become "$|". So "a#|b" becomes "a$|b"; a "/" form never comes back,
    ''' since both directions produce "|".
    ''' </summary>
    Public Function LvSharpTrim(ByVal SharTrimText As String, Optional ByRef Recall As Boolean = False) As String
        Dim tempstr As String


        If Recall = True Then '$샵+   6$|ver/
            'listview저장....
            tempstr = SharTrimText.Replace("$|", "#|")
            tempstr = tempstr.Replace("$/", "#|")
        Else
            tempstr = SharTrimText.Replace("#|", "$|")
            tempstr = tempstr.Replace("#/", "$|")

        End If

        Return tempstr
    End Function

    ''' <summary>
    ''' Zero-based picker over all ListView items that also handles a full array: when every slot is
    ''' marked it returns 65000 with CheckFull, or clears the marks and starts a new round without
    ''' it. arrtemp must hold at least one slot per item.
    ''' </summary>
    Public Function LVGetNotUsedidxS(LV As System.Windows.Forms.ListView, subidx As Integer, ByRef arrtemp() As Byte, Optional ByVal CheckFull As Boolean = False) As Integer
        Dim I As Integer
        Dim tempidx As Integer

        Dim itemcount As Integer
        Dim filledcount As Integer

        If LV.Items.Count <= 0 Then
            tempidx = 0 ' 1 Or 0?
            Exit Function
        End If

        itemcount = LV.Items.Count
        filledcount = 0

        ' Counts marked slots; once the count reaches the item count, every index has been handed
        ' out.
        For I = 0 To LV.Items.Count - 1
            If (arrtemp((I)) = "1") Then
                filledcount = filledcount + 1
            End If
        Next
        If filledcount >= itemcount Then
            If CheckFull = True Then
                ' 65000 is returned as the "all used" signal, so callers must test for it before
                ' using the result as an index.
                LVGetNotUsedidxS = 65000
                Exit Function
            Else
                ' Clearing every mark lets the next picks repeat indices from the start of a fresh
                ' round.
                For I = 0 To LV.Items.Count - 1
                    arrtemp((I)) = 0
                Next
            End If

        End If

        ' An index is chosen and marked only when CheckFull is False; with CheckFull set and free
        ' slots left, the result is the default 0.
        If CheckFull = False Then
            I = 0
            Randomize(Now.Second)
            ' Int((Count - 1) * Rnd()) yields 0 to Count - 2; with 5 items the random pick is 0 to
            ' 3, and the last item is reached only through the scans.
            I = Int((LV.Items.Count - 1) * Rnd())
            LVGetNotUsedidxS = I

            If arrtemp(I) = 0 Then
                arrtemp(I) = 1
            Else
                ' A used candidate is replaced by scanning from 0 upward when it is odd, or from
                ' the last index downward when it is even, taking the first unmarked slot.
                If (I Mod 2) = 1 Then
                    'index is odd index +
                    For I = 0 To LV.Items.Count - 1
                        If arrtemp(I) = 0 Then
                            LVGetNotUsedidxS = I
                            arrtemp(I) = 1
                            Exit For
                        End If
                    Next
                Else
                    'index is even index -
                    For I = LV.Items.Count - 1 To 0 Step -1
                        If arrtemp(I) = 0 Then
                            LVGetNotUsedidxS = I
                            arrtemp(I) = 1
                            Exit For
                        End If
                    Next
                End If
            End If


        End If
    End Function

End Class
