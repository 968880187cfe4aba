Imports System.IO.Path

''' <summary>
''' Writes revision files, and points the mm-revisions-locations file at a test's client folders.
''' </summary>
Friend Module RevisionFiles
    Function Put(ByVal base As String, ByVal relativePath As String, ByVal content As String) As String
        ' Backslashes become "/" so callers can write Windows-style relative paths. Missing parent
        ' folders are created, and the full path is returned.
        Dim path As String = Combine(base, relativePath.Replace("\"c, "/"c))
        System.IO.Directory.CreateDirectory(GetDirectoryName(path))
        System.IO.File.WriteAllText(path, content)
        Return path
    End Function

    ''' <summary>
    ''' Runs action while the locations file lists folders, the last being the current client folder.
    ''' </summary>
    Sub WithClientFolders(ByVal action As Action, ByVal ParamArray folders() As String)
        Dim locations As New MMRevisionsLocationsFile
        ' An existing locations file is saved as bytes and restored afterwards; one that did not
        ' exist is deleted afterwards.
        Dim saved() As Byte = If(locations.Exists(True), System.IO.File.ReadAllBytes(locations.FullName), Nothing)
        ' The parent data folder may not exist in the test environment, so it is created first.
        locations.Parent.Create()
        ' Folders are written one per line, in the order given, so the last argument becomes the
        ' current client folder.
        System.IO.File.WriteAllLines(locations.FullName, folders)
        Try
            action()
        Finally
            If saved Is Nothing Then System.IO.File.Delete(locations.FullName) Else System.IO.File.WriteAllBytes(locations.FullName, saved)
        End Try
    End Sub
End Module

Public Class RevisionsTests
    ''' <summary>
    ''' Each test gets its own folder, since xUnit builds a new instance for every test.
    ''' </summary>
    Private ReadOnly mBase As String = TestEnv.NewTempFolder("revisions")

    <Fact>
    Public Sub LoadsARevisionsFolder()
        Put(mBase, "math2012\unit1\intro\1\file.swf", "swf one")
        Put(mBase, "math2012\unit1\intro\2\file.swf", "swf two")
        Put(mBase, "sci2012\unit2\lesson\3\file.xml", "<lesson/>")
        Dim revs As New Revisions(New Folder(mBase))
        ' Each version file counts as one revision: two intro versions plus one lesson make 3.
        Assert.Equal(3, revs.Count)
        Assert.Equal({"math2012", "sci2012"}, revs.DistinctNamespaces.Cast(Of String).OrderBy(Function(n) n))

        Dim newest As New Revisions
        For Each r As Revision In revs
            ' Add with True keeps only the newest version per file, so version 2 replaces version
            ' 1 of intro and Count drops to 2.
            newest.Add(r, True)
        Next
        Assert.Equal(2, newest.Count)
        ' Where matches the namespace ignoring case and the trailing space, so "Math2012 " finds
        ' math2012.
        Dim swf As Revision = newest.Where("Math2012 ", "unit1", "intro", "swf")(0)
        Assert.Equal(2, swf.Version)
        ' Contents are read only after CacheFileContents. Contents gives the text and
        ' BinaryContents the raw bytes.
        swf.CacheFileContents()
        Assert.Equal("swf two", swf.Contents)
        Assert.Equal("swf two", System.Text.Encoding.ASCII.GetString(swf.BinaryContents))

        ' A Revision rebuilt from its MMRevisionData or RevisionData carries its contents along,
        ' and setting Contents replaces the text.
        Dim copy As New Revision(swf.MMRevisionData)
        Assert.Equal(swf.ToString, copy.ToString)
        Assert.Equal("swf two", copy.Contents)
        Dim xml As New Revision(newest.Where("sci2012")(0).RevisionData)
        Assert.Equal("<lesson/>", xml.Contents)
        xml.Contents = "<lesson n=""2""/>"
        Assert.Equal("<lesson n=""2""/>", xml.Contents)

        Dim local() As MMRevisionData = newest.MMRevisionData
        Dim ws() As CurriculumRevisionsWS.MMRevisionData = Nothing
        Dim back() As MMRevisionData = Nothing
        ' Both arrays start as Nothing and are filled through the calls, so a round trip from
        ' local to ws and back must give equal elements.
        Revision.ConvertLocal2Ws(ws, local)
        Revision.ConvertWs2Local(back, ws)
        Assert.Equal(local, back)

        ' The service gets one builder per chunk; a namespace is never split.
        Dim chunks As ArrayList = revs.GetChunks(3)
        Assert.Equal(2, chunks.Count)
        Assert.Contains(vbTab & "sci2012" & Environment.NewLine & "unit2\lesson\3\xml" & Environment.NewLine, chunks.Cast(Of Object).Select(Function(c) c.ToString))

        ' Remove with a predicate returns the removed revisions, here only the version 1 swf;
        ' removing swf afterwards leaves just the lesson.
        Assert.Equal(1, revs.Remove(Function(r) r.Version = 1).Count)
        revs.Remove(swf)
        Assert.Equal(1, revs.Count)
    End Sub

    <Fact>
    Public Sub ComparesVersions()
        ' Revisions compare by Version: equal versions are not less than each other but are less
        ' than or equal.
        Dim one As New Revision("ns", "f", "a", "swf", 1), sameOne As New Revision("ns", "f", "a", "swf", 1), two As New Revision("ns", "f", "a", "swf", 2)
        Assert.False(one < sameOne)
        Assert.True(one <= sameOne)
        Assert.True(one < two)
        Assert.False(two <= one)
    End Sub

    <Fact>
    Public Sub WritesWhereTheRevisionIsFoundAgain()
        Dim rev As New Revision(New Folder(mBase), "math2012", "unit1", "intro", "xml", 1) With {.BinaryContents = System.Text.Encoding.ASCII.GetBytes("<one/>")}
        ' WriteFile puts the contents at base/namespace/folder/file/version/file.ext, and
        ' UpdateServerFile copies them to the same relative path under the server folder.
        rev.WriteFile()
        Dim server As String = TestEnv.NewTempFolder("server")
        rev.UpdateServerFile(New Folder(server))
        Assert.Equal("<one/>", System.IO.File.ReadAllText(Combine(server, "math2012/unit1/intro/1/file.xml")))

        ' A revision of no known version is written where GetFile looks.
        Dim unknown As New Revision(New Folder(mBase), "sci2012", "unit2", "lesson", "xml") With {.BinaryContents = System.Text.Encoding.ASCII.GetBytes("<new/>")}
        unknown.WriteFile()
        Assert.Equal("<new/>", System.IO.File.ReadAllText(unknown.GetFile().FullName))
    End Sub

    <Fact>
    Public Sub UpdatesClientFilesAndMirrorsServerFiles()
        Dim older As String = TestEnv.NewTempFolder("client-old"), current As String = TestEnv.NewTempFolder("client")
        Dim oldSwf As String = Put(older, "math2012\unit1\intro\1\file.swf", "swf one")
        Put(current, "sci2012\unit2\lesson\3\file.xml", "<lesson/>")
        WithClientFolders(
            Sub()
                Dim client As New Revisions
                ' Reload reads every folder in the locations file, old and current alike, giving 2
                ' revisions.
                client.Reload()
                Assert.Equal(2, client.Count)
                Dim incoming As New Revision("math2012", "unit1", "intro", "swf", 2)
                incoming.BinaryContents = System.Text.Encoding.ASCII.GetBytes("swf two")
                client.Add(incoming)

                ' Version 2 is written to the current folder and the version 1 file in the older
                ' folder is deleted. Count stays 2 because version 2 replaces version 1.
                client.UpdateClientFiles()
                Assert.Equal(2, client.Count)
                Assert.False(System.IO.File.Exists(oldSwf))
                Assert.Equal("swf two", System.IO.File.ReadAllText(Combine(current, "math2012/unit1/intro/2/file.swf")))

                Dim server As String = TestEnv.NewTempFolder("server")
                Put(server, "old2011\unit9\gone\1\file.swf", "stale")
                ' UpdateServerFiles mirrors the list: the stale old2011 file is removed, so the
                ' server ends up with exactly the two listed files.
                Call New Revisions(client.MMRevisionData).UpdateServerFiles(New Folder(server))
                Assert.Equal({"math2012/unit1/intro/2/file.swf", "sci2012/unit2/lesson/3/file.xml"},
                             System.IO.Directory.GetFiles(server, "*", System.IO.SearchOption.AllDirectories).Select(Function(f) f.Substring(server.Length + 1)).OrderBy(Function(f) f))
            End Sub, older, current)
    End Sub

    <Fact>
    Public Sub StagesChangedSwfAndDlaFiles()
        Dim client As String = TestEnv.NewTempFolder("client"), lessons As String = TestEnv.NewTempFolder("assignment")
        ' The same dla text links intro.swf both in the assignment folder and beside the new
        ' revision.
        Dim link As String = "<dla><media src=""intro.swf""/></dla>"
        Put(lessons, "intro.swf", "old swf")
        Put(lessons, "intro.dla", link)
        Put(client, "math2012\unit1\intro\2\file.swf", "new swf")
        Put(client, "math2012\unit1\intro\2\file.dla", link)
        WithClientFolders(
            Sub()
                ' The namespace and unit are given in mixed case, while the staging folder is
                ' lower case.
                Dim ass As New Assignment With {.FileName = Put(lessons, "lesson.xml", "<a/>"), .SubjectNamespace = "Math2012", .UnitFolder = "Unit1"}
                Dim changed As New Revisions(New Folder(client))
                ' StageRevisions copies the new swf into STAGING/namespace/unit under the client
                ' folder, named by the revision's file name.
                changed.StageRevisions(ass)
                Dim staging As String = Combine(client, "STAGING/math2012/unit1")
                Assert.Equal("new swf", System.IO.File.ReadAllText(Combine(staging, "intro.swf")))
                ' GetFiles(True, ass) lists the staged files plus .stageversion2 files named after
                ' revision 2. GetFiles() lists the revision files themselves.
                Assert.Equal({"intro.dla", "intro.dla.stageversion2", "intro.swf", "intro.swf.stageversion2"},
                             changed.GetFiles(True, ass).Cast(Of File).Select(Function(f) f.Name).OrderBy(Function(n) n))
                Assert.Equal({"file.dla", "file.swf"}, changed.GetFiles().Cast(Of File).Select(Function(f) f.Name).OrderBy(Function(n) n))
            End Sub, client)
    End Sub

    <Fact>
    Public Sub PairsSwfAndDlaFiles()
        Dim swf As New SwfFile(New File(Put(mBase, "intro.swf", "swf")))
        Put(mBase, "intro.dla", "<dla><media src=""intro.swf""/></dla>")
        ' The swf finds the .dla with its base name. The dla lists its media src values and leads
        ' back to the same swf.
        Dim dla As DlaFile = swf.DlaFile
        Assert.Equal({"intro.swf"}, dla.Files.Cast(Of String))
        Assert.Equal(swf.FullName, Assert.IsType(Of SwfFile)(dla.SwfFile).FullName)
    End Sub
End Class
