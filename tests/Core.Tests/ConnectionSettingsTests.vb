Imports System.Data.SqlClient

<Collection("SqlServer")>
Public Class ConnectionSettingsTests
    <Fact>
    Public Sub SavesAndLoadsThePathFile()
        Dim cat As Catalog = SqlServerFixture.NewCatalog("SOSHOME2011")
        ' Save writes the catalog's file paths and instance to path.sos, and a second object reads
        ' them back through Load.
        Dim saved As New PathSOSFile(System.IO.Path.Combine(TestEnv.NewTempFolder("path"), "path.sos"))
        saved.MDF = cat.MDF
        saved.Catalog = cat
        saved.Save()

        Dim loaded As New PathSOSFile(saved.File.FullName)
        loaded.Load()
        ' The loaded paths come back in upper case, and the loaded LDF is the MDF path with .MDF
        ' replaced by _log.LDF. The saved object still holds the catalog's own LDF.
        Assert.Equal(cat.MDF.FullName.ToUpper, loaded.MDF.FullName)
        Assert.Equal(cat.MDF.FullName.ToUpper.Replace(".MDF", "_log.LDF"), loaded.LDF.FullName)
        Assert.Equal(cat.LDF.FullName, saved.LDF.FullName)
        Assert.Equal("SOSHOME", loaded.Instance.Name)
        Using cn As New SqlConnection(loaded.ConnectionString)
            cn.Open()
            Assert.Equal("SOSHOME2011", cn.Database)
        End Using
    End Sub

    <Fact>
    Public Sub NamesTheArchiveCatalog()
        ' The archive string names the main catalog with _ARCHIVE appended. A database created
        ' under that name reports IsArchive and is left out of SOSCatalogs.
        Dim archive As String = ArchiveSettings.GetArchiveConnectionString()
        Assert.Equal("Data Source=(local)\SOSHOME;Initial Catalog=SOSHOME2012_ARCHIVE", archive)
        Dim inst As New Instance(New SqlConnectionStringBuilder(archive).DataSource)
        Dim cat As Catalog = inst.CreateDatabase(New SqlConnectionStringBuilder(archive).InitialCatalog)
        Assert.True(cat.IsArchive)
        Assert.DoesNotContain(cat.Name, inst.SOSCatalogs.Cast(Of Catalog).Select(Function(c) c.Name))
        cat.Drop()
    End Sub
End Class
