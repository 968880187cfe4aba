Imports Microsoft.Win32

Public Class RegistryPathTests
    Public Sub New()
        TestEnv.Init()
    End Sub

    <Fact>
    Public Sub WritesReadsAndDeletesAKey()
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\CoreTests\App")
            key.SetValue("InstallLocation", "/opt/app")
            key.CreateSubKey("Child").Close()
        End Using

        Dim value As New RegistryPath("HKLM\SOFTWARE\CoreTests\App\InstallLocation")
        Assert.Equal("/opt/app", value.Value)
        Dim app As New RegistryPath("HKLM\SOFTWARE\CoreTests\App")
        Assert.Equal({"HKEY_LOCAL_MACHINE\SOFTWARE\CoreTests\App\Child"}, app.GetSubKeys().Cast(Of RegistryPath).Select(Function(p) p.ToString), StringComparer.OrdinalIgnoreCase)

        value.Delete()
        Assert.Equal("", value.Value)
        Assert.True(app.Exists)

        RegistryPath.Delete("HKLM\SOFTWARE\CoreTests\App")
        Assert.False(app.Exists)
        Assert.Null(Registry.LocalMachine.OpenSubKey("SOFTWARE\CoreTests\App\Child"))
    End Sub

    <Fact>
    Public Sub SettingValueWritesItUnderTheKeyCreatedWhenMissing()
        RegistryPath.Delete("HKLM\SOFTWARE\Example")
        Dim location As New RegistryPath("HKLM\SOFTWARE\Example\InstallLocation")
        location.Value = "/opt/example"
        Assert.Equal("/opt/example", Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Example", "InstallLocation", Nothing))
    End Sub
End Class
