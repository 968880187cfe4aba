Imports Microsoft.Win32

Public Class LocalHostTests
    ''' <summary>
    ''' The initializer runs before the constructor body, so GetInstance is called before
    ''' TestEnv.Init on each new test instance.
    ''' </summary>
    Private ReadOnly host As LocalHost = LocalHost.GetInstance

    Public Sub New()
        TestEnv.Init()
    End Sub

    <Fact>
    Public Sub ReportsTheMachine()
        Assert.Equal(Environment.MachineName, host.Name)
        ' Free RAM must be at least 1 and no more than TotalRAM.
        Assert.InRange(host.FreeRAM, 1, host.TotalRAM)
        Assert.NotEqual("", host.OSName)
        Assert.NotEmpty(host.Drives)
        ' Every drive's free space lies between zero and that of FreestHDD, so FreestHDD is a
        ' drive with the most free space.
        Assert.All(host.Drives.Cast(Of Drive), Sub(d) Assert.InRange(d.TotalFreeSpace, 0, host.FreestHDD.TotalFreeSpace))

        ' CPUName and CPUSpeed come from this registry key. The test writes known values first,
        ' with ~mhz stored as a DWORD, so the properties can be checked against them.
        Using cpu As RegistryKey = Registry.LocalMachine.CreateSubKey("HARDWARE\DESCRIPTION\System\CentralProcessor\0")
            cpu.SetValue("processornamestring", "Core Tests CPU")
            cpu.SetValue("~mhz", 2400, RegistryValueKind.DWord)
        End Using
        Assert.Equal("Core Tests CPU", host.CPUName)
        Assert.Equal(2400, host.CPUSpeed)
    End Sub

    <Fact>
    Public Sub FindsTheSpecialAndSOSFolders()
        Dim programFiles As String = TestEnv.NewTempFolder("programfiles")
        Dim temp As String = TestEnv.NewTempFolder("temp")
        ' ProgramFiles and TEMP are saved here and restored in Finally, so later tests see the
        ' original values even when an assert fails.
        Dim saved As String() = {Environment.GetEnvironmentVariable("ProgramFiles"), Environment.GetEnvironmentVariable("TEMP")}
        Environment.SetEnvironmentVariable("ProgramFiles", programFiles)
        Environment.SetEnvironmentVariable("TEMP", temp)
        Try
            ' ProgramFilesDirectory has no trailing separator, while ProgramFilesFolder and the
            ' other Folder properties end in "/".
            Assert.Equal(programFiles, host.ProgramFilesDirectory.FullName)
            Assert.Equal(programFiles & "/", host.ProgramFilesFolder.FullName)
            Assert.Equal(programFiles & "/Microsoft SQL Server", host.SQLServerDirectory.FullName)
            Assert.Equal(temp & "/", host.TempFolder.FullName)
            Dim common As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            Assert.Equal(common & "/", host.CommonApplicationDataFolder.FullName)
            ' The data folders nest: common application data, then BELVONO, then Switched-On
            ' Schoolhouse, then mm-revisions.
            Assert.Equal(common & "/BELVONO/", host.BELVONODataFolder.FullName)
            Assert.Equal(common & "/BELVONO/Switched-On Schoolhouse/", host.GeneralSOSDataFolder.FullName)
            Assert.Equal(common & "/BELVONO/Switched-On Schoolhouse/mm-revisions/", host.DefaultMMRevisionsFolder.FullName)

            ' Switched-On Schoolhouse folders are found under both "belvono" and "belvono (x86)",
            ' and the sibling "Other" is not listed.
            For Each d As String In {"belvono/Switched-On Schoolhouse 2012", "belvono (x86)/Switched-On Schoolhouse 2011", "belvono/Other"}
                System.IO.Directory.CreateDirectory(System.IO.Path.Combine(programFiles, d))
            Next
            Assert.Equal({"Switched-On Schoolhouse 2011", "Switched-On Schoolhouse 2012"}, host.SOSDirectories.Cast(Of System.IO.DirectoryInfo).Select(Function(d) d.Name).OrderBy(Function(n) n))
        Finally
            Environment.SetEnvironmentVariable("ProgramFiles", saved(0))
            Environment.SetEnvironmentVariable("TEMP", saved(1))
        End Try
    End Sub

    <Fact>
    Public Sub ReadsAndWritesItsRegistrySettings()
        ' Both flags are false in the test registry and turn true once their keys exist.
        Assert.False(host.HasSQL2005)
        Assert.False(host.HasFramework)
        Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Microsoft SQL Server 2005 Redist").Close()
        Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\.NETFramework\policy\v1.1").Close()
        Assert.True(host.HasSQL2005)
        Assert.True(host.HasFramework)

        host.ForceGuest = True
        Assert.True(host.ForceGuest)
        host.ForceGuest = False
        Assert.False(host.ForceGuest)

        ' Subkeys a, b and c carry a DisplayName and d has none. ScanRegistry returns only the
        ' DisplayName values that match "SOS", so "Other" and d are left out.
        For Each app In {({"a", "SOS 2012"}), ({"b", "Other"}), ({"c", "SOS 2011"})}
            Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\CoreTests\Scan\" & app(0))
                key.SetValue("DisplayName", app(1))
            End Using
        Next
        Registry.LocalMachine.CreateSubKey("SOFTWARE\CoreTests\Scan\d").Close()
        Dim found As ArrayList = host.ScanRegistry(Registry.LocalMachine, "SOFTWARE\CoreTests\Scan", "DisplayName", "SOS")
        Assert.Equal({"SOS 2011", "SOS 2012"}, found.Cast(Of String).OrderBy(Function(s) s))
        ' The scan tree is deleted so that later runs start from an empty key.
        RegistryPath.Delete("HKLM\SOFTWARE\CoreTests\Scan")
    End Sub
End Class
