' Stand-in for Windows' regedit, which 002's RegistryPath.Backup, RegistryPaths.Backup and
' LocalHost.BackupRegistry run as `regedit /e file [key]`. It does only that export, from Mono's
' registry (MONO_REGISTRY_PATH): the key, its subkeys and their values, or with no key
' HKEY_LOCAL_MACHINE and HKEY_CURRENT_USER, written to file in regedit's export format. Only string
' and DWORD values are written. A key that does not exist gives a message and exit code 1.
Public Module Regedit

    Public Function Main(ByVal args() As String) As Integer
        If args.Length < 2 OrElse args.Length > 3 OrElse args(0).ToLower <> "/e" Then
            Console.Error.WriteLine("Usage: regedit /e file [key]")
            Return 1
        End If

        Dim keys As New List(Of RegistryKey)
        If args.Length = 2 Then
            keys.Add(Registry.LocalMachine)
            keys.Add(Registry.CurrentUser)
        Else
            Dim key As RegistryKey = OpenKey(args(2))
            If key Is Nothing Then
                Console.Error.WriteLine("Cannot export " & args(1) & ": the key " & args(2) & " does not exist.")
                Return 1
            End If
            keys.Add(key)
        End If

        Dim text As New System.Text.StringBuilder("Windows Registry Editor Version 5.00" & vbCrLf & vbCrLf)
        For Each key As RegistryKey In keys
            Export(key, key.Name, text)
        Next
        ' regedit writes version 5.00 files in UTF-16 with a byte order mark.
        System.IO.File.WriteAllText(args(1), text.ToString, System.Text.Encoding.Unicode)
        Return 0
    End Function

    Private Function OpenKey(ByVal name As String) As RegistryKey
        Dim parts() As String = name.Split(New Char() {"\"c}, 2)
        Dim hive As RegistryKey
        Select Case parts(0).ToUpper
            Case "HKEY_CLASSES_ROOT" : hive = Registry.ClassesRoot
            Case "HKEY_CURRENT_USER" : hive = Registry.CurrentUser
            Case "HKEY_LOCAL_MACHINE" : hive = Registry.LocalMachine
            Case "HKEY_USERS" : hive = Registry.Users
            Case Else : Return Nothing
        End Select
        If parts.Length = 1 Then Return hive
        Return hive.OpenSubKey(parts(1))
    End Function

    ''' <summary>
    ''' One [name] section with the key's values, then each subkey's, depth first.
    ''' </summary>
    Private Sub Export(ByVal key As RegistryKey, ByVal name As String, ByVal text As System.Text.StringBuilder)
        text.Append("[" & name & "]" & vbCrLf)
        For Each valueName As String In key.GetValueNames
            Dim entry As String = If(valueName = "", "@", Quote(valueName)) & "="
            Select Case key.GetValueKind(valueName)
                Case RegistryValueKind.String
                    text.Append(entry & Quote(CStr(key.GetValue(valueName))) & vbCrLf)
                Case RegistryValueKind.DWord
                    text.Append(entry & "dword:" & CInt(key.GetValue(valueName)).ToString("x8") & vbCrLf)
            End Select
        Next
        text.Append(vbCrLf)
        For Each subKeyName As String In key.GetSubKeyNames
            Using subKey As RegistryKey = key.OpenSubKey(subKeyName)
                Export(subKey, name & "\" & subKeyName, text)
            End Using
        Next
    End Sub

    Private Function Quote(ByVal s As String) As String
        Return """" & s.Replace("\", "\\").Replace("""", "\""") & """"
    End Function

End Module
