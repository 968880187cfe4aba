Imports Microsoft.Win32
Imports System.ServiceProcess

''' <summary>
''' Exercises NTService and the SQL service lookup against service entries written straight into the
''' registry under SYSTEM\CurrentControlSet\Services, each pointing at an empty program file in a
''' scratch folder. The constructor calls TestEnv.Init first, so every registry write lands in the
''' test registry. One test drives a plain service through exist, status, start, stop, toggle,
''' terminate and delete. The other registers an MSSQL$SOSHOME service and checks that the
''' program-name search, LocalHost, Instance and SqlNTService all resolve it and the folders around
''' its program.
''' </summary>
Public Class ServicesTests
    Public Sub New()
        TestEnv.Init()
    End Sub

    ''' <summary>
    ''' Registers a stopped service with the services stand-in; Mono keeps key names lower-case.
    ''' </summary>
    Private Shared Function Install(ByVal name As String, ByVal program As String) As String
        Dim path As String = System.IO.Path.Combine(TestEnv.NewTempFolder("services"), program)
        ' program may name subfolders, as in bin/coretestsvc.exe, so they are made before the file
        ' is written.
        System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(path))
        System.IO.File.WriteAllText(path, "")
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("SYSTEM\CurrentControlSet\Services\" & name)
            ' The image path is the quoted program path followed by -s and the service name, which
            ' GetCommandLine is expected to return unchanged.
            key.SetValue("imagepath", """" & path & """ -s" & name)
        End Using
        Return path
    End Function

    <Fact>
    Public Sub StartsStopsTogglesAndDeletesAService()
        Dim program As String = Install("coretestsvc", "bin/coretestsvc.exe")
        ' Lookups ignore case: the key was made as coretestsvc, yet CoreTestSvc is found.
        Assert.True(NTService.Exists("CoreTestSvc"))
        Assert.False(NTService.Exists("coretestmissing"))
        Assert.Equal(ServiceControllerStatus.Stopped, NTService.GetService("CoreTestSvc").Status)
        Assert.Null(NTService.GetService("coretestmissing"))
        Assert.Equal("""" & program & """ -scoretestsvc", NTService.GetCommandLine(New ServiceController("coretestsvc")))

        NTService.Start("coretestsvc")
        Assert.True(NTService.IsRunning("coretestsvc"))
        ' Name keeps the casing passed to the constructor, not the lower-case key name.
        Dim svc As New NTService("CoreTestSvc")
        Assert.Equal("CoreTestSvc", svc.Name)
        Assert.Equal(program, svc.ImagePath.FullName)
        svc.Stop_()
        Assert.False(svc.IsRunning)
        svc.Start(5)
        Assert.True(svc.IsRunning)
        ' Terminate ends the service just as a stop does, as IsRunning shows afterwards.
        NTService.Terminate("coretestsvc")
        Assert.False(svc.IsRunning)

        NTService.Toggle("coretestsvc")
        Assert.True(svc.IsRunning)
        NTService.Toggle("coretestsvc")
        Assert.False(svc.IsRunning)
        ' Toggling a missing service returns quietly, unlike Terminate, which throws.
        NTService.Toggle("coretestmissing")

        Dim ex As Exception = Assert.Throws(Of Exception)(Sub() NTService.Terminate("coretestmissing"))
        Assert.Equal("Failed to terminate service coretestmissing because it doesn't exist.", ex.Message)

        Install("coretestsvc2", "bin/coretestsvc2.exe")
        NTService.Start("coretestsvc")
        ' DeleteServices removes a running service and a stopped one in one call.
        NTService.DeleteServices(New String() {"coretestsvc", "coretestsvc2"})
        Assert.False(NTService.Exists("coretestsvc"))
        Assert.False(NTService.Exists("coretestsvc2"))
    End Sub

    <Fact>
    Public Sub FindsAndRunsTheSqlServiceOfTheConfiguredInstance()
        Dim sqlservr As String = Install("MSSQL$SOSHOME", "mssql11.soshome/mssql/binn/sqlservr.exe")
        Dim mssql As String = System.IO.Path.GetDirectoryName(System.IO.Path.GetDirectoryName(sqlservr))
        Try
            ' The search matches sqlservr.exe despite the different case and the trailing space.
            Dim found As ArrayList = NTService.GetServiceByProgramName("SqlServr.exe ", False)
            Assert.Equal({"mssql$soshome"}, found.Cast(Of ServiceController).Select(Function(s) s.ServiceName))
            Assert.Equal({"mssql$soshome"}, LocalHost.GetInstance.SQLServices.Cast(Of ServiceController).Select(Function(s) s.ServiceName))
            Assert.Equal(sqlservr, NTService.GetImagePath(found(0), False).FullName)

            Dim inst As Instance = Instance.GetCurrentSOSInstance()
            Assert.Equal("MSSQL$SOSHOME", inst.ServiceName)
            Dim sql As SqlNTService = inst.NTService
            ' The folders derive from the image path. Two levels up from mssql/binn/sqlservr.exe
            ' gives the mssql folder, and data and template data sit beneath it, each with a
            ' trailing slash.
            Assert.Equal(mssql & "/", sql.MSSQLFolder.FullName)
            Assert.Equal(mssql & "/data/", sql.DataFolder.FullName)
            Assert.Equal(mssql & "/template data/", sql.TemplateDataFolder.FullName)

            inst.StartService()
            Assert.True(sql.IsRunning)
            inst.StopService()
            Assert.False(sql.IsRunning)
        Finally
            ' Deleting in Finally keeps the service from reaching later tests when an assertion
            ' fails.
            NTService.Delete("MSSQL$SOSHOME")
        End Try
        ' Once the service is gone, the instance still resolves but has no NT service.
        Assert.Null(Instance.GetCurrentSOSInstance().NTService)
    End Sub
End Class
