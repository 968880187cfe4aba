Imports System.Data.SqlClient

<Collection("SqlServer")>
Public Class RevisionCatalogTests
    ''' <summary>
    ''' The main catalog (maincat=1, SOSHOME2012) with the SOS user, and a revision catalog.
    ''' </summary>
    Private Function PrepareRevisionCatalog() As RevisionCatalog
        Dim main As Catalog = SqlServerFixture.NewSOSCatalog("SOSHOME2012", "2012.1.0")
        main.RecreateUser()
        Return RevisionCatalog.EnsureDatabaseIsCorrect()
    End Function

    <Fact>
    Public Sub EnsuresARevisionCatalogWithItsTable()
        Dim rev As RevisionCatalog = PrepareRevisionCatalog()
        Assert.StartsWith("MMUPDATE", rev.Name)
        Assert.NotNull(rev.Tables.Item(RevisionCatalog.CONTENTS_TABLE_NAME))
        Assert.Equal(RecoveryModel.Simple, New Catalog(rev.Name, rev.Instance).RecoveryModel)
        rev.TestConnection(UserType.SOS)
        Assert.Same(rev, RevisionCatalogs.GetHighestRevisionCatalog(False))
        Assert.Same(rev, RevisionCatalog.EnsureDatabaseIsCorrect())
    End Sub

    <Fact>
    Public Sub DownloadsNewerRevisionsToTheClientFolder()
        Dim rev As RevisionCatalog = PrepareRevisionCatalog()
        rev.ExecuteNonQuery("delete from curriculum_revision", UserType.sa)
        Using cn As SqlConnection = rev.NewConnection(UserType.sa)
            cn.Open()
            Dim cmd As New SqlCommand("insert into curriculum_revision values ('math', 'unit1', 'intro', 'swf', 3, @contents)", cn)
            cmd.Parameters.AddWithValue("@contents", New Byte() {1, 2, 3})
            cmd.ExecuteNonQuery()
        End Using
        Dim found As Revisions = Revisions.GetAllRevisionsInDatabase(Revisions.LoadType.MMMetaDataOnly)
        Assert.Equal("math unit1 intro swf 3", String.Join(" ", found.Cast(Of Revision).Select(Function(r) r.Namespace_ & " " & r.Folder & " " & r.FileName & " " & r.Extension & " " & r.Version)))

        ' The locations file names the client folder; it lives in the machine's SOS data folder.
        Dim client As String = TestEnv.NewTempFolder("mm-revisions")
        WithClientFolders(
            Sub()
                Revisions.EnsureMMRevisionsAreUpToDate("Math")
                Dim downloaded As String = System.IO.Path.Combine(client, "math", "unit1", "intro", "3", "file.swf")
                Assert.Equal(New Byte() {1, 2, 3}, System.IO.File.ReadAllBytes(downloaded))
            End Sub, client)
    End Sub
End Class
