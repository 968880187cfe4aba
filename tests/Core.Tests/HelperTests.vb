''' <summary>
''' Utility's small helpers: string extensions, ByteConverter, Util's file encryption, Safe,
''' ParameterLine, PathString and Drives.
''' </summary>
Public Class HelperTests

    <Fact>
    Public Sub StringExtensionsRoundTripAndTest()
        ' Encrypt gives this fixed hex text for this input, and Decrypt reverses it.
        Assert.Equal("3DB84B655745D09B", "secret".Encrypt)
        Assert.Equal("secret", "secret".Encrypt.Decrypt)
        Assert.Equal("some text", "some text".GZipToString.GunzipToString)
        ' An empty string gzips to an empty string.
        Assert.Equal("", "".GZipToString)
        ' ToLines keeps the empty line between the two breaks.
        Assert.Equal({"a", "", "b"}, ("a" & vbNewLine & vbNewLine & "b").ToLines.Cast(Of String))
        Assert.True("12.5".IsNumeric)
        Assert.False("12a".IsNumeric)
        ' Brackets are added only when the name needs them, as with the space here.
        Assert.Equal("[My Table]", "My Table".SqlIdentifier)
        Assert.Equal("Table", "Table".SqlIdentifier)
    End Sub

    <Fact>
    Public Sub ByteConverterParsesAndConvertsUnits()
        ' 1.5 × 1048576 gives 1572864. Lower-case units are accepted, and a bare number counts as
        ' bytes.
        Assert.Equal(1572864, New ByteConverter("1.5 MB").Bytes)
        Assert.Equal(2048, New ByteConverter("2 kb").Bytes)
        Assert.Equal(512, New ByteConverter("512").Bytes)
        ' 1610612736 / 1073741824 is 1.5 gigabytes.
        Assert.Equal(1.5, New ByteConverter(1610612736).Gigabytes)
        Assert.Equal(1024, New ByteConverter(1048576).Kilobytes)
        ' An unknown unit makes the constructor throw.
        Assert.Throws(Of Exception)(Function() New ByteConverter("1 PB"))
    End Sub

    <Fact>
    Public Sub UtilEncryptsAFileThatDecryptReads()
        Dim dir As String = TestEnv.NewTempFolder("util")
        Dim plain As String = System.IO.Path.Combine(dir, "data.csv")
        ' Unicode encoding writes a U+FEFF mark at the start, which survives the round trip and is
        ' trimmed before comparing.
        System.IO.File.WriteAllText(plain, "id,name", Text.Encoding.Unicode)
        Util.Encrypt(plain, "enc", "8bytekey", "initvect")
        Dim encrypted As String = System.IO.Path.ChangeExtension(plain, "enc")
        Assert.NotEqual(System.IO.File.ReadAllBytes(plain), System.IO.File.ReadAllBytes(encrypted))
        Assert.Equal("id,name", Util.Decrypt(encrypted, "8bytekey", "initvect").TrimStart(ChrW(&HFEFF)))
        ' A wrong key makes Decrypt return Nothing rather than throw.
        Assert.Null(Util.Decrypt(encrypted, "wrongkey", "initvect"))
        ' Decrypt has let go of the file.
        System.IO.File.Open(encrypted, System.IO.FileMode.Open, System.IO.FileAccess.ReadWrite, System.IO.FileShare.None).Close()
        ' Encrypting a file that doesn't exist throws FileNotFoundException.
        Assert.Throws(Of System.IO.FileNotFoundException)(Sub() Util.Encrypt(plain & ".none", "enc", "8bytekey", "initvect"))
    End Sub

    <Fact>
    Public Sub SafeInvokeCallsOrDryRuns()
        ' A type given by name has its static method called. An object instance has its instance
        ' method called, and exceptions from the target reach the caller.
        Assert.Equal(7, Safe.Invoke("System.Math", "Max", 3, 7))
        Dim sb As New Text.StringBuilder("ab")
        Safe.Invoke(sb, "Append", "c")
        Assert.Equal("abc", sb.ToString)
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() Safe.Invoke(New ArrayList, "RemoveAt", 5))
        ' SafetyOn is a Shared switch: while it is on, Invoke returns Nothing and the target is
        ' left unchanged. It is reset in Finally so other tests are unaffected.
        Safe.SafetyOn = True
        Try
            Assert.Null(Safe.Invoke(sb, "Append", "d"))
            Assert.Equal("abc", sb.ToString)
        Finally
            Safe.SafetyOn = False
        End Try
    End Sub

    <Fact>
    Public Sub PathsOptionsAndDrivesAreRead()
        Dim dir As String = TestEnv.NewTempFolder("paths")
        Dim file As String = System.IO.Path.Combine(dir, "a.txt")
        System.IO.File.WriteAllText(file, "a")
        Assert.True(New PathString("\\server\share").IsUNC)
        Assert.True(New PathString("http://server/a").IsURI)
        Assert.True(New PathString(dir).IsFolder)
        Assert.False(New PathString(dir).IsFile)
        Assert.True(New PathString(file).IsFile)
        Assert.False(New PathString(file & ".none").Exists)

        ' The test host is started with "--port <number>".
        Dim args As New ParameterLine
        Assert.True(CBool(args.DoesOptionExist("--port")))
        Assert.Matches("^[0-9]+$", args.GetValueFor("--port"))
        ' A missing option yields an empty string, not Nothing.
        Assert.Equal("", args.GetValueFor("no-such-option"))
        Assert.False(CBool(args.DoesOptionExist("no-such-option")))

        ' The drive of the temp folder must appear in both drive lists.
        Dim root As String = New Folder(dir).Drive.Name
        Assert.Contains(root, Drives.GetDrives.Cast(Of Drive).Select(Function(d) d.Name))
        Assert.Contains(root, Drives.GetInstance.Cast(Of Drive).Select(Function(d) d.Name))
    End Sub

    <Fact>
    Public Sub AppIsTheRunningProgramFromAnyFolder()
        Dim here As String = Environment.CurrentDirectory
        ' The working folder is moved so the asserts show App reads the executable's path, not the
        ' current directory. It is restored in Finally.
        Environment.CurrentDirectory = TestEnv.NewTempFolder("app")
        Try
            Assert.Equal(Windows.Forms.Application.ExecutablePath, App.Path.FullName)
            Assert.True(App.Folder.Equals(New Folder(System.IO.Path.GetDirectoryName(Windows.Forms.Application.ExecutablePath))))
        Finally
            Environment.CurrentDirectory = here
        End Try
    End Sub
End Class
