Imports System.Text

''' <summary>
''' The file, content and copy jobs of Utility's File, Folder, FileSystemObjects, CopyJob(s) and IO,
''' each on a tree made in a temporary folder.
''' </summary>
Public Class FileSystemTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own temp folder.
    ''' </summary>
    Private ReadOnly mRoot As New Folder(TestEnv.NewTempFolder("files"))

    Private Function NewTextFile(ByVal subPath As String, ByVal text As String) As File
        ' NewFile only makes the object. The parent folder is created first, because WriteAllText
        ' does not create folders.
        Dim f As File = mRoot.NewFile(subPath)
        f.Parent.Create()
        System.IO.File.WriteAllText(f.FullName, text)
        Return f
    End Function

    ''' <summary> Makes src\a.txt (5 bytes), src\deep\b.log (6 bytes) and an empty dst; returns a.txt. </summary>
    Private Function NewTree() As File
        ' The tree totals 11 bytes (5 + 6). mRoot then holds five objects: src, deep, dst, a.txt
        ' and b.log.
        NewTextFile("src\deep\b.log", "world!")
        mRoot.NewSubFolder("dst").Create()
        Return NewTextFile("src\a.txt", "hello")
    End Function

    <Fact>
    Public Sub FileAndFolderObjectsWalkQueryAndDeleteTheTree()
        Dim a As File = NewTree()
        Dim src As Folder = mRoot.NewSubFolder("src")

        Assert.True(a.Parent.Equals(src))
        Assert.True(a.Grandparent.Equals(mRoot))
        Assert.Null(a.Root.Parent)
        Assert.True(a.IsUnder(mRoot))
        Assert.False(mRoot.IsUnder(src))
        ' Remove gives the path relative to the folder passed in.
        Assert.Equal(System.IO.Path.Combine("src", "a.txt"), a.Remove(mRoot))
        Assert.True(a.NameEquals("A.TXT"))
        ' Plain concatenation works here because FullName of a folder ends with the separator.
        Assert.True(src.Equals(New Folder(mRoot.FullName & "src")))
        Assert.Equal(mRoot.Drive.Name, a.Drive.Name)

        Assert.Equal({"a.txt"}, src.GetFiles("*.txt", True).Cast(Of FileSystemObject).Select(Function(f) f.Name))
        ' With True the search recurses into deep and finds both files. Without it, only a.txt is
        ' found.
        Assert.Equal(2, src.GetFiles(True).Count)
        Assert.Equal(1, src.GetFiles().Count)
        Assert.Equal({"deep"}, mRoot.GetFolders("de*", True).Cast(Of FileSystemObject).Select(Function(f) f.Name))
        Assert.Equal(5, mRoot.GetFileSystemObjects(True).Count)
        Assert.Equal(11, mRoot.Length)
        ' The value is compared to 6 decimal places.
        Assert.Equal(11 / 1024, mRoot.Kilobytes, 6)

        Dim all As FileSystemObjects = mRoot.GetFiles(True)
        ' Extension is given without its dot.
        Dim logs As FileSystemObjects = all.Where(Function(f As File) f.Extension = "log")
        Assert.Equal(1, logs.Count)
        ' Or is a union that drops the duplicate b.log, giving 2. The + operator concatenates,
        ' giving 3.
        Assert.Equal(2, (all Or logs).Count)
        Assert.Equal(3, (all + logs).Count)

        Dim made As File = mRoot.NewSubFolder("x", "y").NewFile("c.dat")
        made.Parent.Create()
        made.Create()
        Assert.True(made.Exists(True))
        Assert.True(made.IsEmpty)
        ' Delete with True also removed the now-empty x and y folders, while mRoot, which still
        ' holds src and dst, remains.
        made.Delete(True)
        Assert.False(mRoot.NewSubFolder("x").Exists(True))
        Assert.True(mRoot.Exists(True))

        ' b.log is listed twice
        Dim twice As FileSystemObjects = all + logs
        ' Delete copes with the same file appearing twice and leaves the list empty.
        twice.Delete()
        Assert.Equal(0, twice.Count)
        Assert.Equal(0, src.GetFiles(True).Count)
        src.Delete(True)
        Assert.False(src.Exists(True))
    End Sub

    <Fact>
    Public Sub LengthRefreshContainsAndToStringCaseReadTheFile()
        Dim late As File = mRoot.NewFile("src\late notes")
        ' Length(True) rereads the disk each time: 0 while the file is missing, then 3, then 5
        ' after the append.
        Assert.Equal(0, late.Length(True))
        NewTextFile("src\late notes", "abc")
        Assert.Equal(3, late.Length(True))
        System.IO.File.AppendAllText(late.FullName, "de")
        Assert.Equal(5, late.Length(True))

        NewTextFile("src\deep\late notes", "x")
        ' Contains with True finds the name in the deep subfolder too.
        Assert.True(mRoot.Contains("late notes", True))

        late.ToStringPathStyle = PathStyle.Name
        late.ToStringCase = StringCase.Capitalize
        Assert.Equal("Late Notes", late.ToString)
    End Sub

    <Fact>
    Public Sub FileContentsSaveCompressAndEncryptRoundTrip()
        Dim f As File = NewTextFile("notes.txt", "one" & vbNewLine)
        ' AppendLine changes only the in-memory lines. Save writes them, and Reload reads the file
        ' back.
        f.AppendLine("two")
        Assert.Equal({"one", "two"}, f.Lines.Cast(Of String))
        f.Save()
        f.Reload()
        Assert.Equal("one" & vbNewLine & "two" & vbNewLine, f.Contents)
        Dim accents As File = NewTextFile("accents.txt", "Grüße" & vbNewLine)
        accents.AppendLine("café")
        accents.Save()
        ' Non-ASCII text must survive Save unchanged.
        Assert.Equal("Grüße" & vbNewLine & "café" & vbNewLine, System.IO.File.ReadAllText(accents.FullName))

        ' Clone swaps only the extension on a new object. The original keeps txt.
        Dim gz As File = f.Clone("gz")
        Assert.Equal("notes.gz", gz.Name)
        Assert.Equal("txt", f.Extension)
        gz.BinaryContents = f.BinaryContents
        gz.EnsureCompressed()
        ' Calling it twice must not compress twice. After Save, the first byte is the gzip
        ' header's first byte.
        gz.EnsureCompressed()
        gz.Save()
        Assert.Equal(&H1F, System.IO.File.ReadAllBytes(gz.FullName)(0))
        ' IsCompressed tells a freshly loaded file that its bytes are compressed. A second
        ' EnsureDecompressed must again change nothing.
        Dim back As New File(gz.FullName) With {.IsCompressed = True}
        back.EnsureDecompressed()
        back.EnsureDecompressed()
        Assert.Equal(f.Contents, back.Contents)

        ' Encrypting in place must change Contents, and decrypting with the same key must restore
        ' them.
        f.SOSEncrypt("8bytekey")
        Assert.NotEqual(back.Contents, f.Contents)
        f.SOSDecrypt("8bytekey")
        Assert.Equal(back.Contents, f.Contents)

        Dim encrypted As File = mRoot.NewFile("notes.bin")
        Dim decrypted As File = mRoot.NewFile("notes.out")
        f.EncryptToFile(encrypted, "8bytekey")
        ' The file-to-file round trip decodes as ASCII, which fits the plain text of notes.txt.
        encrypted.DecryptToFile(decrypted, "8bytekey", Encoding.ASCII)
        Assert.Equal(f.Contents, System.IO.File.ReadAllText(decrypted.FullName))
    End Sub

    <Fact>
    Public Sub FilesAndFoldersCopyWithOverwriteAndLengthTests()
        Dim a As File = NewTree()
        Dim dst As Folder = mRoot.NewSubFolder("dst")

        a.CopyTo(dst)
        Assert.Equal("hello", System.IO.File.ReadAllText(dst.NewFile("a.txt").FullName))
        ' Without overwrite, copying onto an existing file throws IOException.
        Assert.Throws(Of System.IO.IOException)(Sub() a.CopyTo(dst))
        Dim same As File = NewTextFile("dst\same.txt", "HELLO")
        ' With the size test on, the 5-byte "HELLO" stays because it is as long as the source
        ' "hello". Without the size test, the next copy overwrites it.
        a.CopyTo(same, True, True)
        Assert.Equal("HELLO", System.IO.File.ReadAllText(same.FullName))
        a.CopyTo(same, True)
        Assert.Equal("hello", System.IO.File.ReadAllText(same.FullName))

        ' Copying a folder brings the folder itself and its subtree, so src\deep\b.log appears
        ' under dst.
        mRoot.NewSubFolder("src").CopyTo(dst)
        Assert.True(dst.NewFile("src\deep\b.log").Exists(True))

        Dim filtered As New System.IO.DirectoryInfo(mRoot.NewSubFolder("filtered").FullName)
        Dim events As New List(Of String)
        Dim tested As Utility.IO.TestingFileForCopyEventHandler = Sub(s, d) events.Add("testing " & s.Name)
        Dim copied As Utility.IO.FileCopiedEventHandler = Sub(s, d) events.Add("copied " & d.Name)
        AddHandler Utility.IO.TestingFileForCopy, tested
        AddHandler Utility.IO.FileCopied, copied
        Try
            Dim srcDir As New System.IO.DirectoryInfo(mRoot.NewSubFolder("src").FullName)
            ' The extension filter matches regardless of case. The first call tests and copies
            ' b.log. The second tests it again but copies nothing.
            Utility.IO.CopyFiles(srcDir, filtered, True, ".LOG")
            Utility.IO.CopyFiles(srcDir, filtered, True, ".log")
            Assert.Equal({"testing b.log", "copied b.log", "testing b.log"}, events)
            ' Equals is one-sided: filtered holds only b.log, so src is not matched by it, but
            ' every file of filtered is found in src.
            Assert.False(Utility.IO.Equals(srcDir, filtered))
            Assert.True(Utility.IO.Equals(filtered, srcDir))
        Finally
            ' The events are Shared, so the handlers are removed even on failure to keep them out
            ' of other tests.
            RemoveHandler Utility.IO.TestingFileForCopy, tested
            RemoveHandler Utility.IO.FileCopied, copied
        End Try
    End Sub

    <Fact>
    Public Sub CopyJobsCheckTheirRulesAndRunAlone()
        Dim a As File = NewTree()
        Dim dst As Folder = mRoot.NewSubFolder("dst")

        Dim jobs As New CopyJobs With {.Destination = dst}
        jobs.Add(a)
        jobs.Add(mRoot.NewSubFolder("src", "deep"))
        Dim missing As CopyJob = jobs.Add(mRoot.NewFile("none.txt"))
        Assert.False(jobs.IsValid)
        ' Only the job with a missing source breaks a rule. Removing that job makes the set valid
        ' again.
        Assert.Equal({"Source doesn't exist so it can't be copied: " & mRoot.NewFile("none.txt").FullName}, jobs.BrokenRules.Cast(Of String))
        jobs.Remove(missing)
        Assert.True(jobs.IsValid)

        Dim copies As New List(Of String)
        ' The folder job copies its files under the folder's own name, so b.log lands at
        ' deep\b.log.
        AddHandler jobs.AfterCopy, Sub(s, d) copies.Add(d.Remove(dst))
        jobs.Run()
        Assert.Equal({"a.txt", System.IO.Path.Combine("deep", "b.log")}, copies)
        ' 11 bytes is 5 for a.txt plus 6 for b.log. The second run with Overwrite reports 11
        ' again, not 22.
        Assert.Equal(11, jobs.BytesCopied)
        Assert.Throws(Of System.IO.IOException)(Sub() jobs.Run())
        jobs.Overwrite = True
        jobs.Run()
        Assert.Equal(11, jobs.BytesCopied)

        ' A job on its own reads no CopyJobs: it neither tests sizes nor overwrites.
        Dim alone As New CopyJob(a, mRoot.NewFile("alone.txt"))
        alone.Run()
        Assert.Equal("hello", System.IO.File.ReadAllText(mRoot.NewFile("alone.txt").FullName))
        Assert.Throws(Of System.IO.IOException)(Sub() alone.Run())
        alone.Overwrite = True
        alone.Run()
    End Sub

    <Fact>
    Public Sub CopyJobsTestSizeAgainstTheFileInTheDestinationFolder()
        Dim a As File = NewTree()
        NewTextFile("dst\a.txt", "HELLO")
        ' The destination folder now holds 5 + 2 = 7 bytes, the same length as the 7-byte c.txt
        ' added next.
        NewTextFile("dst\b.txt", "12")
        Dim jobs As New CopyJobs(mRoot.NewSubFolder("dst")) With {.TestSize = True, .Overwrite = True}
        jobs.Add(a)
        jobs.Add(NewTextFile("src\c.txt", "seven!!"))
        jobs.Run()
        ' a.txt is the same size there and stays; c.txt, as long as the whole folder, is copied.
        Assert.Equal("HELLO", System.IO.File.ReadAllText(mRoot.NewFile("dst\a.txt").FullName))
        Assert.Equal("seven!!", System.IO.File.ReadAllText(mRoot.NewFile("dst\c.txt").FullName))
    End Sub
End Class
