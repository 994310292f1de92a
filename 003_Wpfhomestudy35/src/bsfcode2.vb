' Provides two reversible string encodings. The first is a Base64-style scheme whose 64 output
' symbols come from the MAP_INIT alphabet rather than the standard one. The second is standard
' Base64 over UTF-16 bytes. The constructor must fill encMap and its inverse decMap before Encode
' and Decode work, and SetEncode and SetDecode call those two and also keep the latest result in
' strValue.
Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json

Public Class bsfcode2
    Private MAP_INIT
    ''' <summary>
    ''' encMap turns a 6-bit value 0–63 into an alphabet character; decMap is indexed by a
    ''' character's Asc code 0–127 and gives the 6-bit value back.
    ''' </summary>
    Dim encMap(63), decMap(127)
    Private strValue
    ' 문자열 변환시 인코딩 방법 선택하여 변환
    Public WriteOnly Property SetValue(ByVal value1)
        Set(value)
            ' Stores the property argument value1, turning Nothing into an empty string.
            If value1 Is Nothing Then
                strValue = ""
            Else
                strValue = value1
            End If
        End Set
    End Property
    Public Sub New()
        Dim i

        MAP_INIT = "j$lm%uvwxyzoFGH#Jcde-ghi)123[5KLMN(PQRSTUV6]8WXYZa@9+/pqr*t~BCDE"

        ' Relies on MAP_INIT holding exactly 64 single-byte characters, so that every index 0–63
        ' of encMap is filled.
        For i = 0 To Len(MAP_INIT) - 1
            ''암호화 시키기 위한 포맷
            encMap(i) = Mid(MAP_INIT, i + 1, 1)
        Next

        For i = 0 To Len(MAP_INIT) - 1
            ''복호화 시키기위한 포맷
            ''암호화된 문자열 하나를 복호화 포맷이 가지고 있고 그문자열 Asc코드가 인덱스로 되어있음
            ''그 인덱스 값이 원래 문자열임
            decMap(Asc(encMap(i))) = i

        Next
    End Sub

    Public Function SetEncode(ByRef str As String) As String
        strValue = Encode(str)
        SetEncode = strValue
    End Function



    Public Function SetDecode(ByRef str As Object) As Object
        strValue = Decode(str)
        SetDecode = strValue
    End Function
    Private Function Encode(ByRef plain As String) As String
        Dim out
        If Len(plain) = 0 Then Return ""

        out = ""

        Dim length As Object
        ' Largest multiple of three not above the input length; seven characters give 6, leaving
        ' one for the tail step.
        length = Len(plain) \ 3 * 3

        Dim i As Object
        Dim c1 As Object, c2 As Object, c3 As Object
        i = 1
        While (i <= length)


            c1 = Asc(Mid(plain, i + 0, 1))
            c2 = Asc(Mid(plain, i + 1, 1))
            c3 = Asc(Mid(plain, i + 2, 1))

            ' Splits 24 bits into four 6-bit indices; for "Man" (77, 97, 110) they are 19, 22, 5
            ' and 46. Only the low eight bits of each Asc code are kept, so characters with larger
            ' codes do not round-trip.
            out = out & encMap(((c1 \ 4) And 63))
            out = out & encMap((((c1 * 16) And 48) + ((c2 \ 16) And 15)))
            out = out & encMap((((c2 * 4) And 60) + ((c3 \ 64) And 3)))
            out = out & encMap((c3 And 63))
            i += 3
        End While

        ' One leftover character yields two symbols plus "==", and two leftovers yield three
        ' symbols plus "=", keeping the output length a multiple of four.
        If (length < Len(plain)) Then
            c1 = Asc(Mid(plain, i + 0, 1))


            out = out & encMap((c1 \ 4) And 63)
            If (Len(plain) Mod 3 = 2) Then

                c2 = Asc(Mid(plain, i + 1, 1))

                out = out & encMap((((c1 * 16) And 48) + ((c2 \ 16) And 15)))
                out = out & encMap(((c2 * 4) And 60))
            Else

                out = out & encMap(((c1 * 16) And 48))
                out = out & "="
            End If
            out = out & "="
        End If


        Encode = out


    End Function
    ''' <summary>
    ''' Reverses Encode: trailing "=" signs are stripped, each full group of four symbols rebuilds
    ''' three characters with Chr, and a tail of two or three symbols rebuilds one or two.
    ''' </summary>
    Private Function Decode(ByVal scrambled)

        If Len(scrambled) = 0 Then Return ""

        Dim p As Object, out As Object
        p = Len(scrambled)

        While (Mid(scrambled, p, 1) = "=")
            p = p - 1
        End While


        out = ""


        Dim length As Object, i As Object
        Dim c1 As Object, c2 As Object, c3 As Object, c4 As Object

        ' Counts only the symbols that lie in complete four-symbol groups.
        length = (p \ 4) * 4

        i = 1
        While (i <= length)


            ' Each symbol's Asc code must be below 128 to index decMap.
            c1 = decMap(Asc(Mid(scrambled, i + 0, 1)))
            c2 = decMap(Asc(Mid(scrambled, i + 1, 1)))
            c3 = decMap(Asc(Mid(scrambled, i + 2, 1)))
            c4 = decMap(Asc(Mid(scrambled, i + 3, 1)))

            ' For indices 19, 22, 5 and 46 this gives 19*4 + 22\16 = 77, then 96 + 1 = 97 and 64 +
            ' 46 = 110, which is "Man".
            out = out & Chr(((c1 * 4) And 255) + ((c2 \ 16) And 3))
            out = out & Chr(((c2 * 16) And 255) + ((c3 \ 4) And 15))
            out = out & Chr(((c3 * 64) And 255) + (c4 And 63))
            i += 4
        End While

        ' A tail of one symbol (p Mod 4 = 1) leaves i equal to p and is ignored, because six bits
        ' cannot form a character.
        If (i < p) Then

            c1 = decMap(Asc(Mid(scrambled, i + 0, 1)))
            c2 = decMap(Asc(Mid(scrambled, i + 1, 1)))

            out = out & Chr(((c1 * 4) And 255) + ((c2 \ 16) And 3))
            If ((p Mod 4) = 3) Then
                c3 = decMap(Asc(Mid(scrambled, i + 2, 1)))
                out = out & Chr(((c2 * 16) And 255) + ((c3 \ 4) And 15))
            End If
        End If


        Decode = out

    End Function

    ''' <summary>
    ''' Standard Base64 read as UTF-16 little-endian bytes, so it reverses Encode64bit: "QQA=" gives
    ''' "A". Invalid input shows the exception and returns Nothing.
    ''' </summary>
    Public Function Decode64bit(ByVal sEncodedString As String) As String
        Dim btChunk() As Byte
        Dim stChunk As String
        Try
            btChunk = Convert.FromBase64String(sEncodedString)
            stChunk = New String(System.Text.Encoding.Unicode.GetChars(btChunk))
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try
        Decode64bit = stChunk

    End Function
    Public Function Encode64bit(ByVal sDecodedString As String) As String
        Dim btDecoded() As Byte
        Dim stEncoded As String
        Try
            ' Each character becomes two bytes before Base64, so "A" encodes as "QQA=".
            btDecoded = System.Text.Encoding.Unicode.GetBytes(sDecodedString)
            stEncoded = Convert.ToBase64String(btDecoded)
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try
        Encode64bit = stEncoded

    End Function

End Class
