' The registry, the stand-ins' state and the program's singletons are process-wide, so the tests
' run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Seeds the stand-ins with stubs/seed.sh, as the start command does, in one temporary folder for
''' the test run, and points this process at what it exports. Mono reads MONO_REGISTRY_PATH once,
''' so the folder stays; each seeding empties the firewall.
''' </summary>
Public Module HostState
    Private ReadOnly mstate As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "fwconftests-" & Guid.NewGuid.ToString("N"))

    Public Sub Seed(Optional ByVal withService As Boolean = True)
        Dim script As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs", "seed.sh")
        Dim start As New ProcessStartInfo("bash", "-c '. ""$0"" ""$1"" && echo ""$MONO_REGISTRY_PATH"" && echo ""$NETFW_STANDIN_FILE""' """ & script & """ " & IIf(withService, "", "--no-service"))
        start.UseShellExecute = False
        start.RedirectStandardOutput = True
        start.EnvironmentVariables("FWCONF_STATE") = mstate
        Using seeding As Process = Process.Start(start)
            Dim exported As String() = seeding.StandardOutput.ReadToEnd.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
            seeding.WaitForExit()
            Assert.Equal(0, seeding.ExitCode)
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", exported(0))
            Environment.SetEnvironmentVariable("NETFW_STANDIN_FILE", exported(1))
            System.IO.File.Delete(exported(1))
        End Using
    End Sub
End Module
