Module RegistryRW
    ''' <summary>
    ''' The string value named by the last part of Path, under the key the rest names; the first part
    ''' names the hive, HKCU. A missing key or value reads "". Silent swallows errors; CreateKey
    ''' creates a missing key when writing, else a write to a missing key does nothing.
    ''' </summary>
    Property RegistryRW_STR(Path As String, Silent As Boolean, CreateKey As Boolean) As String
        Get
            Try
                Using Key As RegistryKey = OpenKey(Path, False, False)
                    If Key IsNot Nothing Then Return CStr(Key.GetValue(Mid(Path, InStrRev(Path, "\") + 1), ""))
                End Using
            Catch ex As Exception When Silent
            End Try
            Return ""
        End Get
        Set(value As String)
            Try
                Using Key As RegistryKey = OpenKey(Path, True, CreateKey)
                    If Key IsNot Nothing Then Key.SetValue(Mid(Path, InStrRev(Path, "\") + 1), value)
                End Using
            Catch ex As Exception When Silent
            End Try
        End Set
    End Property

    Private Function OpenKey(Path As String, Writable As Boolean, Create As Boolean) As RegistryKey
        Dim Parts() As String = Split(Path, "\")
        If UCase(Parts(0)) <> "HKCU" Then Throw New ArgumentException("Only HKCU is served: " & Path)
        Dim Name As String = Join(Parts.Skip(1).Take(Parts.Length - 2).ToArray(), "\")
        If Create Then Return Registry.CurrentUser.CreateSubKey(Name)
        Return Registry.CurrentUser.OpenSubKey(Name, Writable)
    End Function
End Module
