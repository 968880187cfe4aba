' The tests share process-wide state (the registry, the singletons), so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Points Mono's registry (MONO_REGISTRY_PATH) at a temporary folder before the first use, so no
''' test touches the machine's own registry, and makes scratch folders.
''' </summary>
Public Module TestEnv
    Private mRegistry As String

    Public Sub Init()
        If mRegistry IsNot Nothing Then Return
        mRegistry = NewTempFolder("registry")
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", mRegistry)
    End Sub

    Public Function NewTempFolder(ByVal name As String) As String
        Dim path As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "coretests-" & name & "-" & Guid.NewGuid.ToString("N"))
        System.IO.Directory.CreateDirectory(path)
        Return path
    End Function
End Module
