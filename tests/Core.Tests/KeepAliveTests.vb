Imports System.Data.SqlClient

''' <summary>
''' KeepAlive's named lock and Revisions.Commit, through the main catalog's procedures of the
''' shipped home-catalog.sql.
''' </summary>
<Collection("SqlServer")>
Public Class KeepAliveTests
    Private Function MainCatalog() As Catalog
        Dim main As Catalog = SqlServerFixture.NewSOSCatalog("SOSHOME2012", "2012.1.0")
        main.RecreateUser()
        Return main
    End Function

    <Fact>
    Public Sub HoldsANamedLockUntilReleased()
        Dim main As Catalog = MainCatalog()
        ' The name "update" is held after Ping; while it is held, a second KeepAlive for the same
        ' name must fail rather than wait.
        Dim held As New KeepAlive("update", 60)
        held.Ping()
        ' The failed attempt raises Trespass and names the holder. The holder here is this very
        ' machine and process, so computer, IP and pid must match LocalHost's NetBiosName,
        ' MainIpAddress and the current process id.
        Dim ex As KeepAliveException = Assert.Throws(Of KeepAliveException)(Function() New KeepAlive("update", 60))
        Assert.Equal(KeepAliveException.ProblemType.Trespass, ex.ExceptionType)
        Dim lh As LocalHost = LocalHost.GetInstance
        Assert.Equal({lh.NetBiosName, lh.MainIpAddress.ToString, CStr(Diagnostics.Process.GetCurrentProcess.Id)}, {ex.Computer, ex.Ip, CStr(ex.Pid)})
        ' Release both clears Alive and removes the holder's row, so the keepalive table in the
        ' main catalog ends up empty. The count is read as sa.
        held.Release()
        Assert.False(held.Alive)
        Assert.Equal(0, main.ExecuteScaler("select count(*) from keepalive", UserType.sa))
    End Sub

    <Fact>
    Public Sub APingAfterExpiryFailsAndFreesTheName()
        MainCatalog()
        ' A one-second lifetime followed by a two-second sleep puts the hold past expiry before
        ' its first Ping.
        Dim held As New KeepAlive("update", 1)
        Threading.Thread.Sleep(2000)
        ' A Ping that comes too late raises Expired and marks the holder dead instead of renewing
        ' the hold.
        Dim ex As KeepAliveException = Assert.Throws(Of KeepAliveException)(Sub() held.Ping())
        Assert.Equal(KeepAliveException.ProblemType.Expired, ex.ExceptionType)
        Assert.False(held.Alive)
        ' Taking and releasing the same name again shows that the expired holder no longer blocks
        ' it; a Trespass here would fail the test.
        Call New KeepAlive("update", 60).Release()
    End Sub

    <Fact>
    Public Sub CommitsXmlAndMultimediaRevisions()
        Dim main As Catalog = MainCatalog()
        Dim rev As RevisionCatalog = RevisionCatalog.EnsureDatabaseIsCorrect()
        rev.FixOrphanedUsers() ' RecreateUser made the SOS login anew
        ' Emptying the revision catalog's table means the later listing holds only rows this test
        ' inserts or Commit writes.
        rev.ExecuteNonQuery("delete from curriculum_revision", UserType.sa)
        ' Older revisions of a multimedia and an XML file, and cached output of three assignments.
        Using cn As SqlConnection = rev.NewConnection(UserType.sa)
            cn.Open()
            ' Multimedia revision 1 of math/unit1/intro lives in the revision catalog as binary
            ' contents.
            Dim cmd As New SqlCommand("insert into curriculum_revision values ('math', 'unit1', 'intro', 'swf', 1, @contents)", cn)
            cmd.Parameters.AddWithValue("@contents", New Byte() {1})
            cmd.ExecuteNonQuery()
        End Using
        ' XML revision 1 of lesson goes to the main catalog's xml column. Assignments 1 and 2 are
        ' math/unit1 and assignment 3 is sci/unit2. Output 1 names intro by its media path, output
        ' 2 is plain text, and output 3 names clip.mp3.
        main.ExecuteNonQuery("insert into curriculum_revision (namespace, folder, filename, revision, xml) values ('math', 'unit1', 'lesson', 1, '<old/>')" & vbCrLf &
            "insert into student_assignment values (1, 'math', 'unit1')" & vbCrLf & "insert into student_assignment values (2, 'math', 'unit1')" & vbCrLf &
            "insert into student_assignment values (3, 'sci', 'unit2')" & vbCrLf &
            "insert into presentation_output values (1, '<embed src=""media/intro/2/file.swf"">')" & vbCrLf &
            "insert into presentation_output values (2, '<p>text only</p>')" & vbCrLf &
            "insert into presentation_output values (3, '<audio src=""clip.mp3"">')", UserType.sa)

        Dim base As String = TestEnv.NewTempFolder("commit")
        ' Files sit at namespace\folder\filename\version\file.ext. Intro swf and lesson xml arrive
        ' at version 2 over the stored version 1, while clip mp3 1 and quiz xml 4 are new.
        Put(base, "math\unit1\intro\2\file.swf", "swf two")
        Put(base, "math\unit1\lesson\2\file.xml", "<lesson/>")
        Put(base, "sci\unit2\clip\1\file.mp3", "mp3 one")
        Put(base, "sci\unit2\quiz\4\file.xml", "<quiz/>")
        Dim revs As New Revisions(New Folder(base))
        ' Contents are cached from disk before Commit, which then writes them to the catalogs.
        For Each r As Revision In revs
            r.CacheFileContents()
        Next
        ' Commit runs under a KeepAlive named "commit" that is attached to the Revisions, and the
        ' hold is released once Commit returns.
        revs.KeepAlive = New KeepAlive("commit", 60)
        revs.Commit()
        revs.KeepAlive.Release()

        ' XML rows come from the main catalog, the others from the revision catalog.
        Dim found As Revisions = Revisions.GetAllRevisionsInDatabase(Revisions.LoadType.MetaDataOnly)
        ' Only the new versions are listed: the version 1 rows of intro and lesson no longer
        ' appear. The list is sorted so that row order does not matter.
        Assert.Equal({"math unit1 intro swf 2", "math unit1 lesson xml 2", "sci unit2 clip mp3 1", "sci unit2 quiz xml 4"},
                     found.Cast(Of Revision).Select(Function(r) r.Namespace_ & " " & r.Folder & " " & r.FileName & " " & r.Extension & " " & r.Version).OrderBy(Function(s) s))
        Assert.Equal("<quiz/>", main.ExecuteScaler("select xml from curriculum_revision where filename = 'quiz'", UserType.sa))
        ' The swf contents read back from the revision catalog equal the ASCII bytes of the new
        ' file.
        Assert.Equal(System.Text.Encoding.ASCII.GetBytes("swf two"), rev.ExecuteScaler("select contents from curriculum_revision where filename = 'intro'", UserType.sa))
        ' The output naming intro (by its path) and clip.mp3 is gone.
        Assert.Equal(1, main.ExecuteScaler("select count(*) from presentation_output", UserType.sa))
        ' Assignment 2 shares math/unit1 with assignment 1 yet keeps its output, so removal
        ' follows what the output text names, not the unit alone.
        Assert.Equal(2, main.ExecuteScaler("select student_assignment_id from presentation_output", UserType.sa))
    End Sub
End Class
