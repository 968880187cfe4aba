Imports Microsoft.Win32

Public Class RegistryPathTests
    Public Sub New()
        TestEnv.Init()
    End Sub

    <Fact>
    Public Sub WritesReadsAndDeletesAKey()
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\CoreTests\App")
            key.SetValue("InstallLocation", "/opt/app")
            key.CreateSubKey("Child").Close()
        End Using

        ' One type addresses both a value, through its last segment, and a key; here
        ' InstallLocation is a value under App.
        Dim value As New RegistryPath("HKLM\SOFTWARE\CoreTests\App\InstallLocation")
        Assert.Equal("/opt/app", value.Value)
        Dim app As New RegistryPath("HKLM\SOFTWARE\CoreTests\App")
        ' GetSubKeys returns paths with the full hive name. They are compared ignoring case
        ' because Mono lowers key names.
        Assert.Equal({"HKEY_LOCAL_MACHINE\SOFTWARE\CoreTests\App\Child"}, app.GetSubKeys().Cast(Of RegistryPath).Select(Function(p) p.ToString), StringComparer.OrdinalIgnoreCase)

        value.Delete()
        ' A deleted value reads back as an empty string, and its key remains.
        Assert.Equal("", value.Value)
        Assert.True(app.Exists)

        ' The shared Delete removes the key together with its Child subkey.
        RegistryPath.Delete("HKLM\SOFTWARE\CoreTests\App")
        Assert.False(app.Exists)
        Assert.Null(Registry.LocalMachine.OpenSubKey("SOFTWARE\CoreTests\App\Child"))
    End Sub

    <Fact>
    Public Sub SettingValueWritesItUnderTheKeyCreatedWhenMissing()
        ' Deleting first ensures that setting Value has to create the Example key.
        RegistryPath.Delete("HKLM\SOFTWARE\Example")
        Dim location As New RegistryPath("HKLM\SOFTWARE\Example\InstallLocation")
        location.Value = "/opt/example"
        Assert.Equal("/opt/example", Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Example", "InstallLocation", Nothing))
    End Sub

    <Fact>
    Public Sub BacksUpKeysWithRegedit()
        PutRegeditOnPath()
        For Each name As String In {"one", "two"}
            Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\CoreTests\" & name)
                ' The empty name sets the key's default value, which is exported as @=.
                key.SetValue("", "Default of " & name)
                key.SetValue("Location", "C:\Apps\" & name)
                key.SetValue("Count", 42, RegistryValueKind.DWord)
                ' Mono writes a key to disk when it is closed: only then does regedit see it.
                Using subKey As RegistryKey = key.CreateSubKey("Sub")
                    subKey.SetValue("Inner", name)
                End Using
            End Using
        Next
        Dim dir As String = TestEnv.NewTempFolder("backup")

        ' Backup writes one.reg, named after the key, into the "single" folder, which does not
        ' exist yet.
        Dim one As New RegistryPath("HKLM\SOFTWARE\CoreTests\one") With {.BackupDirectory = New System.IO.DirectoryInfo(System.IO.Path.Combine(dir, "single"))}
        one.Backup()
        AssertExported(System.IO.Path.Combine(dir, "single", "one.reg"), "one")

        Dim both As New RegistryPaths()
        ' Add with a directory gives each listed path that backup folder, so both .reg files land
        ' in "both".
        both.Add(New RegistryPaths("HKLM\SOFTWARE\CoreTests\one", "HKLM\SOFTWARE\CoreTests\two"), New System.IO.DirectoryInfo(System.IO.Path.Combine(dir, "both")))
        both.Backup()
        AssertExported(System.IO.Path.Combine(dir, "both", "one.reg"), "one")
        AssertExported(System.IO.Path.Combine(dir, "both", "two.reg"), "two")
    End Sub

    <Fact>
    Public Sub BackupOfAMissingKeyRaisesShellException()
        PutRegeditOnPath()
        Dim missing As New RegistryPath("HKLM\SOFTWARE\CoreTests\Missing") With {.BackupDirectory = New System.IO.DirectoryInfo(TestEnv.NewTempFolder("backup"))}
        ' Backup of a missing key raises ShellException and leaves no file behind.
        Assert.Throws(Of ShellException)(Sub() missing.Backup())
        Assert.False(missing.BackupFile.Exists)
    End Sub

    ''' <summary>
    ''' The key's section holds its values (in any order), then comes its subkey's. Mono keeps key
    ''' names lower-case.
    ''' </summary>
    Private Sub AssertExported(ByVal file As String, ByVal name As String)
        Dim key As String = "[HKEY_LOCAL_MACHINE\software\coretests\" & name
        ' The split uses the Sub header; exactly two parts means that header occurs once.
        Dim parts() As String = System.IO.File.ReadAllText(file).Split({key & "\sub]" & vbCrLf}, StringSplitOptions.None)
        Assert.Equal(2, parts.Length)
        Assert.StartsWith("Windows Registry Editor Version 5.00" & vbCrLf & vbCrLf & key & "]" & vbCrLf, parts(0))
        ' Backslashes are doubled inside .reg strings, and 42 is written as dword:0000002a (0x2a =
        ' 42).
        For Each line As String In {"@=""Default of " & name & """", """Location""=""C:\\Apps\\" & name & """", """Count""=dword:0000002a"}
            Assert.Contains(vbCrLf & line & vbCrLf, parts(0))
        Next
        ' The subkey's section ends the file and holds only Inner followed by a blank line.
        Assert.Equal("""Inner""=""" & name & """" & vbCrLf & vbCrLf, parts(1))
    End Sub

    ''' <summary>
    ''' Shell finds regedit on PATH: here the stand-in's launcher in stubs/regedit.
    ''' </summary>
    Private Sub PutRegeditOnPath()
        ' The path climbs five levels from the test output folder, then descends into
        ' stubs/regedit.
        Dim stub As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs", "regedit"))
        Dim path As String = Environment.GetEnvironmentVariable("PATH")
        ' The folder is prepended only when it is not already first, so repeated calls do not keep
        ' lengthening PATH.
        If Not path.StartsWith(stub & System.IO.Path.PathSeparator) Then Environment.SetEnvironmentVariable("PATH", stub & System.IO.Path.PathSeparator & path)
    End Sub
End Class
