Imports System.Data.SqlClient

<Collection("SqlServer")>
Public Class RevisionCatalogTests
    ''' <summary>
    ''' The main catalog (maincat=1, SOSHOME2012) with the SOS user, and a revision catalog.
    ''' </summary>
    Private Function PrepareRevisionCatalog() As RevisionCatalog
        Dim main As Catalog = SqlServerFixture.NewSOSCatalog("SOSHOME2012", "2012.1.0")
        main.RecreateUser()
        ' The revision catalog is ensured only after the main catalog's SOS user exists, which is
        ' the user the tests later connect as.
        Return RevisionCatalog.EnsureDatabaseIsCorrect()
    End Function

    <Fact>
    Public Sub EnsuresARevisionCatalogWithItsTable()
        Dim rev As RevisionCatalog = PrepareRevisionCatalog()
        Assert.StartsWith("MMUPDATE", rev.Name)
        Assert.NotNull(rev.Tables.Item(RevisionCatalog.CONTENTS_TABLE_NAME))
        ' The recovery model is read through a plain Catalog on the same name, and it must be
        ' Simple.
        Assert.Equal(RecoveryModel.Simple, New Catalog(rev.Name, rev.Instance).RecoveryModel)
        rev.TestConnection(UserType.SOS)
        ' Both GetHighestRevisionCatalog and a second Ensure call return the very same object, so
        ' no second catalog is made.
        Assert.Same(rev, RevisionCatalogs.GetHighestRevisionCatalog(False))
        Assert.Same(rev, RevisionCatalog.EnsureDatabaseIsCorrect())
    End Sub

    <Fact>
    Public Sub DownloadsNewerRevisionsToTheClientFolder()
        Dim rev As RevisionCatalog = PrepareRevisionCatalog()
        ' Emptying the table leaves only the version 3 row inserted below.
        rev.ExecuteNonQuery("delete from curriculum_revision", UserType.sa)
        Using cn As SqlConnection = rev.NewConnection(UserType.sa)
            cn.Open()
            Dim cmd As New SqlCommand("insert into curriculum_revision values ('math', 'unit1', 'intro', 'swf', 3, @contents)", cn)
            cmd.Parameters.AddWithValue("@contents", New Byte() {1, 2, 3})
            cmd.ExecuteNonQuery()
        End Using
        ' MMMetaDataOnly lists the multimedia row from the revision catalog without its contents.
        Dim found As Revisions = Revisions.GetAllRevisionsInDatabase(Revisions.LoadType.MMMetaDataOnly)
        Assert.Equal("math unit1 intro swf 3", String.Join(" ", found.Cast(Of Revision).Select(Function(r) r.Namespace_ & " " & r.Folder & " " & r.FileName & " " & r.Extension & " " & r.Version)))

        ' The locations file names the client folder; it lives in the machine's SOS data folder.
        Dim client As String = TestEnv.NewTempFolder("mm-revisions")
        WithClientFolders(
            Sub()
                ' Namespace "Math" matches the stored "math", and the download lands at
                ' math/unit1/intro/3/file.swf in the last folder of the locations file.
                Revisions.EnsureMMRevisionsAreUpToDate("Math")
                Dim downloaded As String = System.IO.Path.Combine(client, "math", "unit1", "intro", "3", "file.swf")
                Assert.Equal(New Byte() {1, 2, 3}, System.IO.File.ReadAllBytes(downloaded))
            End Sub, client)
    End Sub

    <Fact>
    Public Sub ReadsOneNamespaceAcrossTheCommonTableAndEachRevisionCatalog()
        Dim rev0 As RevisionCatalog = PrepareRevisionCatalog()
        Dim main As Catalog = Catalog.GetMainCatalog
        ' XML rows for math and sci go in the main catalog's common table.
        main.ExecuteNonQuery("insert into curriculum_revision (namespace, folder, filename, revision, xml) values ('math', 'unit1', 'intro', 1, '<math/>')" & vbCrLf &
            "insert into curriculum_revision (namespace, folder, filename, revision, xml) values ('sci', 'unit1', 'intro', 1, '<sci/>')", UserType.sa)
        ' A second revision catalog, MMUPDATE1, joins the shared list. Finally removes the last
        ' list entry and drops the database, so the list must not grow in between.
        Dim rev1 As New RevisionCatalog(SqlServerFixture.NewCatalog("MMUPDATE1"))
        RevisionCatalogs.All().Add(rev1)
        Try
            ' The columns follow the order that the positional inserts below rely on.
            rev1.ExecuteNonQuery("create table curriculum_revision(namespace varchar(100), folder varchar(100), filename varchar(100), extension varchar(10), revision int, contents varbinary(max))", UserType.sa)
            rev0.ExecuteNonQuery("delete from curriculum_revision", UserType.sa)
            For Each cat As Catalog In {rev0, rev1}
                Using cn As SqlConnection = cat.NewConnection(UserType.sa)
                    cn.Open()
                    For Each ns As String In {"math", "sci"}
                        ' Each catalog gets a math and a sci swf row at version 2. The folder is
                        ' the catalog's lower-case name and the contents are "namespace catalog",
                        ' so every row shows where it came from.
                        Dim cmd As New SqlCommand("insert into curriculum_revision values (@ns, @folder, 'intro', 'swf', 2, @contents)", cn)
                        cmd.Parameters.AddWithValue("@ns", ns)
                        cmd.Parameters.AddWithValue("@folder", cat.Name.ToLower)
                        cmd.Parameters.AddWithValue("@contents", System.Text.Encoding.ASCII.GetBytes(ns & " " & cat.Name.ToLower))
                        cmd.ExecuteNonQuery()
                    Next
                End Using
            Next

            Dim rows As New List(Of String)
            ' The metadata query for math combines the main catalog's XML row with the row from
            ' each revision catalog and leaves out every sci row, giving three rows.
            Using dr As SqlDataReader = main.ExecuteReader(Revisions.GetCurriculumRevisionsSql("math", Revisions.LoadType.MetaDataOnly), UserType.SOS, New SqlParameter("@namespace", "math"))
                While dr.Read
                    rows.Add(dr("namespace") & " " & dr("folder") & " " & dr("extension"))
                End While
            End Using
            Assert.Equal({"math mmupdate0 swf", "math mmupdate1 swf", "math unit1 xml"}, rows.OrderBy(Function(r) r))
            ' A curriculum_subject row for math is added before the candidates query. That query
            ' returns contents from both catalogs, and the unsorted assert expects mmupdate0
            ' first.
            main.ExecuteNonQuery("create table curriculum_subject(namespace varchar(100))" & vbCrLf & "insert into curriculum_subject values ('math')", UserType.sa)
            rows.Clear()
            Using dr As SqlDataReader = main.ExecuteReader(Revisions.GetCurriculumRevisionCandidatesSql("math", Revisions.LoadType.AllMMContent), UserType.SOS, New SqlParameter("@namespace", "math"))
                While dr.Read
                    rows.Add(dr("folder") & " " & System.Text.Encoding.ASCII.GetString(dr("contents")))
                End While
            End Using
            Assert.Equal({"mmupdate0 math mmupdate0", "mmupdate1 math mmupdate1"}, rows)

            Dim client As String = TestEnv.NewTempFolder("mm-namespace")
            ' The download writes the mmupdate1 row's file, and no sci folder is created because
            ' only math was asked for.
            WithClientFolders(Sub() Revisions.EnsureMMRevisionsAreUpToDate("Math"), client)
            Assert.Equal("math mmupdate1", System.IO.File.ReadAllText(System.IO.Path.Combine(client, "math", "mmupdate1", "intro", "2", "file.swf")))
            Assert.Equal({"math"}, System.IO.Directory.GetDirectories(client).Select(Function(d) System.IO.Path.GetFileName(d)))
        Finally
            ' RemoveAt on the last entry relies on rev1 having been the last one added.
            RevisionCatalogs.All().RemoveAt(RevisionCatalogs.All().Count - 1)
            rev1.Drop()
        End Try
    End Sub
End Class
