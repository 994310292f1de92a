Imports IniFileVbTest
Class cInifile

    Function ReadValue(ByVal IniFile As String, ByRef Section As String, ByRef Key As String,
                    Optional ByRef DefaultValue As String = "") As String
        ' If file does not exist, return the value specified in DefaultValue. 
        ReadValue = DefaultValue
        If FC.FileReal(IniFile) = True Then

            ' If file exists, load it 
            Dim ini As New IniFile
            ini.Load(IniFile)

            ' Find entry value based on given section & key 
            ReadValue = ini.GetKeyValue(Section, Key)

            ' If value is not found, return the value specified by DefaultValue 
            If ReadValue = "" Then ReadValue = DefaultValue
        End If

    End Function

    'IniSaveValue:  Saves a value.
    '
    'Arguments: IniFile         Name of Ini File.
    '           Section         Header Label Under which to place entry.
    '           Key             Key label.
    '           Value           Key Value.
    '
    'Returns:   Nothing.
    Sub SaveValue(ByRef IniFile As String, ByRef Section As String,
                    ByRef Key As String, ByRef Value As String)

        ' If file exists, load it 
        Dim ini As New IniFile

        ' Loading first keeps the other sections and keys of an existing file in the object that
        ' is saved.
        If FC.FileReal(IniFile) = True Then
            ini.Load(IniFile)
        End If

        ' Find entry value based on given section & key 
        ini.AddSection(Section).AddKey(Key).Value = Value
        ini.Save(IniFile)

    End Sub

End Class
