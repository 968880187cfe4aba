''' <summary>
''' Checks the two settings-file readers on files written to scratch folders. NameValuePairFile
''' reads key = value text with comments, blank lines and a broken line. XMLFile reads XML both with
''' and without three leading bytes before the declaration.
''' </summary>
Public Class SettingsFileTests
    Private Shared Function WriteFile(ByVal name As String, ByVal bytes As Byte()) As String
        Dim path As String = System.IO.Path.Combine(TestEnv.NewTempFolder("files"), name)
        System.IO.File.WriteAllBytes(path, bytes)
        Return path
    End Function

    <Fact>
    Public Sub NameValuePairFileReadsChecksAndAppends()
        ' Five lines: a comment, a pair with a trailing comment, a blank, a pair whose value holds
        ' '=', and a line without '='.
        Dim file As New NameValuePairFile(WriteFile("site.txt", System.Text.Encoding.ASCII.GetBytes(
            "# site settings" & vbNewLine & "server = (local)\SOSHOME # the instance" & vbNewLine & vbNewLine & "a=b=c" & vbNewLine & "broken line" & vbNewLine)))
        Assert.Equal("(local)\SOSHOME", file.GetValue("server"))
        Assert.Equal("", file.GetValue("missing"))
        ' Passing True turns a missing key from an empty string into a ConfigurationException.
        Assert.Throws(Of System.Configuration.ConfigurationException)(Function() file.GetValue("missing", True))
        ' Only the server pair is counted, so the a=b=c line is not kept as a pair.
        Assert.Equal(1, file.ToHashTable.Count)
        Assert.Equal({"Missing '=' in config file at line: 5"}, file.BrokenRules.Cast(Of String))
        Assert.False(file.IsValid)

        file.AppendLine("catalog", "SOSHOME2012")
        Assert.Equal("SOSHOME2012", file.GetValue("catalog"))
    End Sub

    <Fact>
    Public Sub XMLFileReadsPastTheByteOrderMark()
        Dim xml As Byte() = System.Text.Encoding.ASCII.GetBytes("<?xml version=""1.0""?><configuration><add key=""a"" /></configuration>")
        Dim file As New XMLFile(WriteFile("bom.xml", {239, 187, 191}.Select(Function(b) CByte(b)).Concat(xml).ToArray))
        Assert.True(file.StartsWithUTF8BOM)
        Assert.StartsWith("<?xml", file.ContentsWithoutBOM)
        Assert.True(file.IsWellFormed)
        Assert.Equal("a", file.XmlDocument.SelectSingleNode("/configuration/add/@key").Value)
        Using reader As System.Xml.XmlTextReader = file.GetXmlTextReader()
            reader.MoveToContent()
            Assert.Equal("configuration", reader.Name)
        End Using

        Dim broken As New XMLFile(WriteFile("broken.xml", System.Text.Encoding.ASCII.GetBytes("<configuration>")))
        Assert.False(broken.StartsWithUTF8BOM)
        ' Without the leading bytes, the contents come back whole.
        Assert.Equal("<configuration>", broken.ContentsWithoutBOM)
        Assert.False(broken.IsWellFormed)
    End Sub
End Class
