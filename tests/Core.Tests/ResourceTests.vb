''' <summary>
''' The resource job on Sample.txt, which this test assembly embeds, and on 002's own conf.txt.
''' </summary>
Public Class ResourceTests
    Private Const SampleText As String = "Embedded in Core.Tests for the resource job." & vbLf

    <Fact>
    Public Sub ResourcesAreReadCopiedAndStreamedFromTheirAssembly()
        Dim asm As Reflection.Assembly = GetType(ResourceTests).Assembly
        ' The Resource takes a file name, the assembly and the manifest name. Length equals the
        ' character count because the text is ASCII.
        Dim sample As New Resource("sample.txt", asm, "Core.Tests.Sample.txt")
        Assert.Equal(SampleText, sample.Content)
        Assert.Equal(SampleText.Length, sample.Length)

        Dim dir As New Folder(TestEnv.NewTempFolder("resources"))
        Dim copy As File = sample.GetResourceAsTempFile(dir)
        ' The temporary copy is named by the resource's file name inside the given folder.
        Assert.True(copy.Equals(dir.NewFile("sample.txt")))
        Assert.Equal(SampleText, System.IO.File.ReadAllText(copy.FullName))
        Dim longer As File = dir.NewFile("longer.txt")
        System.IO.File.WriteAllText(longer.FullName, SampleText & SampleText)
        ' CopyTo overwrites by default and truncates the longer file. With False it refuses an
        ' existing file, and copying onto a folder throws even with True.
        sample.CopyTo(longer)
        Assert.Equal(SampleText, System.IO.File.ReadAllText(longer.FullName))
        Assert.Throws(Of System.IO.IOException)(Sub() sample.CopyTo(longer, False))
        Assert.Throws(Of System.IO.IOException)(Sub() sample.CopyTo(dir, True))
        Assert.Throws(Of Exception)(Function() New Resource("none.txt", asm, "Core.Tests.None.txt").Bytes)

        ' The lookup ignores case, since SAMPLE.TXT finds Sample.txt. ResourceToStream finds the
        ' resource through the assembly's file path and returns Nothing when it is absent.
        Using reader As System.IO.StreamReader = Util.ReadResource("SAMPLE.TXT")
            Assert.Equal(SampleText, reader.ReadToEnd)
        End Using
        Using reader As New System.IO.StreamReader(Util.ResourceToStream("sample.txt", asm.Location))
            Assert.Equal(SampleText, reader.ReadToEnd)
        End Using
        Assert.Null(Util.ResourceToStream("none.txt", asm.Location))

        ' GetResourceContents reads the library's own assembly.
        Assert.Contains("SOSHOME2012", Util.GetResourceContents("BELVONO.Framework.Core.conf.txt"))
        Assert.Null(Util.GetResourceContents("none.txt", "", False))
    End Sub
End Class
