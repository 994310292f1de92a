''' <summary>
''' Stand-in for the outside IniFileVbTest library, which can't be had: reads and writes an INI file
''' of [sections] and key=value lines, keeping every section and key it loaded.
''' </summary>
Public Class IniFile
    Private ReadOnly sections As New List(Of IniSection)

    Public Sub Load(path As String)
        Dim current As IniSection = Nothing
        For Each raw In File.ReadAllLines(path)
            Dim line = raw.Trim()
            If line = "" OrElse line.StartsWith(";") Then Continue For
            If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                current = AddSection(line.Substring(1, line.Length - 2).Trim())
            ElseIf current IsNot Nothing AndAlso line.Contains("=") Then
                Dim eq = line.IndexOf("="c)
                current.AddKey(line.Substring(0, eq).Trim()).Value = line.Substring(eq + 1).Trim()
            End If
        Next
    End Sub

    Public Function GetKeyValue(section As String, key As String) As String
        Dim k = FindSection(section)?.FindKey(key)
        Return If(k Is Nothing, "", k.Value)
    End Function

    Private Function FindSection(name As String) As IniSection
        Return sections.Find(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Function AddSection(name As String) As IniSection
        Dim s = FindSection(name)
        If s Is Nothing Then
            s = New IniSection With {.Name = name}
            sections.Add(s)
        End If
        Return s
    End Function

    Public Sub Save(path As String)
        Using w As New StreamWriter(path)
            For Each s In sections
                w.WriteLine("[" & s.Name & "]")
                For Each k In s.Keys
                    w.WriteLine(k.Name & "=" & k.Value)
                Next
            Next
        End Using
    End Sub

    Public Class IniSection
        Public Property Name As String
        Public ReadOnly Property Keys As New List(Of IniKey)

        Friend Function FindKey(name As String) As IniKey
            Return Keys.Find(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function AddKey(name As String) As IniKey
            Dim k = FindKey(name)
            If k Is Nothing Then
                k = New IniKey With {.Name = name}
                Keys.Add(k)
            End If
            Return k
        End Function
    End Class

    Public Class IniKey
        Public Property Name As String
        Public Property Value As String = ""
    End Class
End Class
