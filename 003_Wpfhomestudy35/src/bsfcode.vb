''' <summary>
''' Converts strings to and from standard Base64 text, treating each character's Asc code as one
''' byte. The constructor fills a forward table (6-bit index to symbol) and a reverse table (symbol
''' code to index), and Encode and Decode read both, so they must be built first. SetEncode and
''' SetDecode run the private routines and store the result in strValue before returning it.
''' </summary>
Public Class bsfcode
    Dim MAP_INIT
    Dim encMap(63)
    ''' <summary>
    ''' Reverse table indexed by character code; only the 64 alphabet codes get entries, so "A" (65)
    ''' maps to 0 and "/" (47) maps to 63.
    ''' </summary>
    Dim decMap(127)
    Dim strValue

    Public WriteOnly Property SetValue(ByVal value1) '設定プロパティ
        Set
            If value1 IsNot Nothing Then
                strValue = value1
            Else
                strValue = ""
            End If
        End Set
    End Property

    Public Sub New()
        MAP_INIT = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789+/"
        Dim i
        For i = 0 To Len(MAP_INIT) - 1
            encMap(i) = Mid(MAP_INIT, i + 1, 1)
        Next
        For i = 0 To Len(MAP_INIT) - 1
            decMap(Asc(encMap(i))) = i
        Next

    End Sub

    Public Function SetEncode(ByRef str As String) As String
        strValue = Encode(str)
        Return strValue
    End Function


    Public Function SetDecode(ByRef str) As Object
        strValue = Decode(str)
        Return strValue
    End Function

    Private Function Encode(ByRef plain As String) As String
        If Len(plain) = 0 Then Return ""

        Dim encoded = ""
        ' Counts characters in complete groups of three; a length of 7 gives 6, leaving one
        ' character for the tail.
        Dim trip = Len(plain) \ 3 * 3
        Dim i
        For i = 1 To trip Step 3
            Dim c = Asc(Mid(plain, i + 0, 1))
            Dim d = Asc(Mid(plain, i + 1, 1))
            Dim e = Asc(Mid(plain, i + 2, 1))

            ' Splits three 8-bit codes into four 6-bit indices, so "Man" (77, 97, 110) becomes 19,
            ' 22, 5, 46, which is "TWFu".
            encoded = encoded & encMap(c \ 4 And 63)
            encoded = encoded & encMap((c * 16 And 48) + (d \ 16 And 15))
            encoded = encoded & encMap((d * 4 And 60) + (e \ 64 And 3))
            encoded = encoded & encMap(e And 63)
        Next
        ' After the loop, i points at the first leftover character.
        If trip < Len(plain) Then
            Dim c = Asc(Mid(plain, i + 0, 1))
            encoded = encoded & encMap(c \ 4 And 63)

            ' Two leftover characters give three symbols plus one "=", and one leftover gives two
            ' symbols plus "==".
            If Len(plain) Mod 3 = 2 Then
                Dim d = Asc(Mid(plain, i + 1, 1))

                encoded = encoded & encMap((c * 16 And 48) + (d \ 16 And 15))
                encoded = encoded & encMap(d * 4 And 60)

            Else
                encoded = encoded & encMap(c * 16 And 48)
                encoded = encoded & "="
            End If
            encoded = encoded & "="
        End If
        Return encoded
    End Function

    Private Function Decode(ByVal scrambled) As Object
        If Len(scrambled) = 0 Then Return ""

        Dim i = Len(scrambled)
        ' Strips the padding so that i counts data symbols; "TWE=" gives 3.
        While Mid(scrambled, i, 1) = "="
            i = i - 1
        End While

        Dim decoded = ""
        Dim k
        For k = 1 To i \ 4 * 4 Step 4
            Dim c = decMap(Asc(Mid(scrambled, k + 0, 1)))
            Dim d = decMap(Asc(Mid(scrambled, k + 1, 1)))
            Dim e = decMap(Asc(Mid(scrambled, k + 2, 1)))
            Dim f = decMap(Asc(Mid(scrambled, k + 3, 1)))
            ' And 255 drops bits shifted above one byte.
            decoded = decoded & Chr((c * 4 And 255) + (d \ 16 And 3))
            decoded = decoded & Chr((d * 16 And 255) + (e \ 4 And 15))
            decoded = decoded & Chr((e * 64 And 255) + (f And 63))
        Next

        ' The remaining 2 or 3 symbols yield 1 or 2 characters; for "TWE", 19 and 22 give 77
        ' ("M"), and then 22 and 4 give 97 ("a").
        If k < i Then
            Dim c = decMap(Asc(Mid(scrambled, k + 0, 1)))
            Dim d = decMap(Asc(Mid(scrambled, k + 1, 1)))
            decoded = decoded & Chr((c * 4 And 255) + (d \ 16 And 3))
            If i Mod 4 = 3 Then
                Dim e = decMap(Asc(Mid(scrambled, k + 2, 1)))
                decoded = decoded & Chr((d * 16 And 255) + (e \ 4 And 15))
            End If
        End If
        Return decoded
    End Function


End Class
