Imports Microsoft.Win32

Public Class InstalledApplicationsTests
    ' Mono keeps key names lower-case, so the ids are written that way
    Private Const UNINSTALL As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\"

    ''' <summary>
    ''' xUnit builds a new instance for each test, so TestEnv.Init runs before any registry key is
    ''' written.
    ''' </summary>
    Public Sub New()
        TestEnv.Init()
    End Sub

    Private Shared Sub Install(ByVal root As String, ByVal id As String, ByVal name As String, ByVal version As String, ByVal location As String)
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(root & id)
            key.SetValue("DisplayName", name)
            key.SetValue("DisplayVersion", version)
            ' InstallLocation is stored in quotes. The class must strip them and add a trailing
            ' slash, as the assert on "other" shows.
            key.SetValue("InstallLocation", """" & location & """")
        End Using
    End Sub

    <Fact>
    Public Sub FindsTheSOSApplicationsInTheUninstallKeys()
        Dim dir As String = TestEnv.NewTempFolder("apps")
        Install(UNINSTALL, "{home2011}", "Switched-On Schoolhouse 2011 - Home Edition", "2011.1.0", dir & "/home2011")
        Install(UNINSTALL, "{home2012}", "Switched-On Schoolhouse 2012 - Home Edition", "2012.2.0", dir & "/home2012")
        Install(UNINSTALL, "{school2012}", "Switched-On Schoolhouse 2012 - School Edition", "2012.1.0", dir & "/school2012")
        ' This name is lower case and has no dash, yet it still counts among the SOS applications.
        Install(UNINSTALL, "{school2011}", "switched-on schoolhouse 2011 School Edition", "2011.1.0", dir & "/school2011")
        ' The database entry is kept out of GetSOSApplications and is found only by
        ' GetSOSDatabaseInstallations.
        Install(UNINSTALL, "{homedb2012}", "Switched-On Schoolhouse 2012 - Home Edition Database", "2012.2.0", dir & "/db2012")
        Install(UNINSTALL, "{other}", "Another Program", "1.0", dir & "/other")
        ' The 64-bit view's copy of a key already seen is skipped
        Install("SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\", "{home2011}", "Switched-On Schoolhouse 2009 - School Edition", "2009.1.0", dir & "/x86")

        Dim all As InstalledApplications = InstalledApplications.GetApplications()
        ' Name is the key id, not the DisplayName.
        Dim other As InstalledApplication = all.Cast(Of InstalledApplication).Single(Function(a) a.Name = "{other}")
        Assert.Equal(dir & "/other/", other.InstallLocation.FullName)
        ' A two-part version string parses to Version(1, 0).
        Assert.Equal(New Version(1, 0), other.Version)

        Dim sos As InstalledSOSApplications = InstalledApplications.GetSOSApplications()
        Assert.Equal({"{home2011}", "{home2012}", "{school2011}", "{school2012}"}, sos.Cast(Of InstalledSOSApplication).Select(Function(a) a.Name).OrderBy(Function(n) n))
        ' Latest picks {home2012}, the entry with the highest DisplayVersion of the four.
        Dim latest As InstalledSOSApplication = sos.Latest
        Assert.Equal("{home2012}", latest.Name)
        Assert.Equal(2012, latest.Year)
        Assert.True(latest.IsHome)
        Assert.Equal("HOME", latest.ProductType)
        Dim school As InstalledSOSApplication = sos.Cast(Of InstalledSOSApplication).Single(Function(a) a.Name = "{school2012}")
        Assert.True(school.IsSchool)
        Assert.Equal("SCHOOL", school.ProductType)
        Assert.Equal(2011, sos.Cast(Of InstalledSOSApplication).Single(Function(a) a.Name = "{school2011}").Year)
        Assert.Equal({"{home2011}", "{home2012}"}, sos.HomeApplications.Cast(Of InstalledApplication).Select(Function(a) a.Name).OrderBy(Function(n) n))
        ' The SOS application list holds no database entries, so its HomeDbApplications is empty.
        Assert.Empty(sos.HomeDbApplications)

        Dim db As InstalledSOSDatabaseApplication = InstalledApplications.GetSOSDatabaseInstallations().Cast(Of InstalledSOSDatabaseApplication).Single()
        Assert.Equal({"{homedb2012}"}, InstalledApplications.GetSOSDatabaseInstallations().HomeDbApplications.Cast(Of InstalledApplication).Select(Function(a) a.Name))
        ' The data folder is the install location plus Data/, and the file names use the
        ' sosHOME2012 form.
        Assert.Equal(dir & "/db2012/Data/", db.DataFolder.FullName)
        Assert.Equal(dir & "/db2012/Data/sosHOME2012.mdf", db.MDF.FullName)
        Assert.Equal(dir & "/db2012/Data/sosHOME2012_log.ldf", db.LDF.FullName)

        Dim home As New InstalledSOSHomeApplication(latest)
        ' StudentConfig throws IOException while the install folder doesn't exist. Once the config
        ' file is written, it resolves to that file.
        Assert.Throws(Of System.IO.IOException)(Function() home.StudentConfig)
        System.IO.Directory.CreateDirectory(dir & "/home2012")
        System.IO.File.WriteAllText(dir & "/home2012/SOSHStudentApp.exe.config",
            "<configuration><appSettings><add key=""ConnectionString"" value=""Data Source=(local)\SOSHOME;Initial Catalog=SOSHOME2012"" /></appSettings></configuration>")
        Assert.Equal(dir & "/home2012/SOSHStudentApp.exe.config", home.StudentConfig.FullName)
        Assert.False(home.IsClient())
        ' The catalog name is taken from Initial Catalog in the config's connection string.
        Assert.Equal("SOSHOME2012", home.Catalog.Name)
        Assert.Equal("{homedb2012}", home.DatabaseApplication.Name)
    End Sub
End Class
