''' <summary>
''' A real Subversion repository in a temporary folder (svnadmin create, file:// URL): revision 1
''' makes /trunk, revision 2 ("setup") adds a.txt and sub/b.txt, and Wc is a working copy of /trunk.
''' </summary>
Public Class TestRepository
    Implements IDisposable

    ''' <summary>
    ''' Dispose deletes this folder recursively, so the repository and the working copy both live
    ''' under it.
    ''' </summary>
    Public ReadOnly Root As String
    Public ReadOnly Url As String
    Public ReadOnly Wc As String

    Public Sub New()
        ' The GUID in "N" format gives each instance its own folder, so instances never share a
        ' repository.
        Root = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "svntests-" & Guid.NewGuid.ToString("N"))
        System.IO.Directory.CreateDirectory(Root)
        Run("svnadmin", "create", Root & "/repo")
        Url = "file://" & Root & "/repo"
        Wc = Root & "/wc"
        Svn("mkdir", "-m", "init", Url & "/trunk")
        Svn("checkout", Url & "/trunk", Wc)
        Write("a.txt", "a")
        Write("sub/b.txt", "b")
        ' Adding the "sub" directory also schedules sub/b.txt, because svn add recurses by
        ' default.
        Svn("add", Path("a.txt"), Path("sub"))
        Svn("commit", "-m", "setup", Wc)
    End Sub

    Public Function Path(ByVal relative As String) As String
        Return Wc & "/" & relative
    End Function

    Public Sub Write(ByVal relative As String, ByVal text As String)
        ' CreateDirectory makes missing parents such as "sub" before the write, and does nothing
        ' when they already exist.
        System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(Path(relative)))
        System.IO.File.WriteAllText(Path(relative), text)
    End Sub

    ''' <summary>The first column of svn status for one item (" " when it has no local change).</summary>
    Public Function StatusOf(ByVal relative As String) As String
        ' The appended space turns empty status output for an unchanged item into " ", so
        ' Substring(0, 1) never fails.
        Return (Svn("status", "--depth", "empty", Path(relative)) & " ").Substring(0, 1)
    End Function

    Public Function Svn(ByVal ParamArray args() As String) As String
        ' --non-interactive makes svn fail rather than wait for a prompt.
        Return Run("svn", {"--non-interactive"}.Concat(args).ToArray())
    End Function

    Private Shared Function Run(ByVal exe As String, ByVal ParamArray args() As String) As String
        Dim psi As New ProcessStartInfo(exe, String.Join(" ", args.Select(Function(a) """" & a & """")))
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        ' The C locale keeps svn's messages in untranslated English.
        psi.EnvironmentVariables("LC_ALL") = "C"
        Using p As Process = Process.Start(psi)
            Dim stdout As String = p.StandardOutput.ReadToEnd()
            Dim stderr As String = p.StandardError.ReadToEnd()
            p.WaitForExit()
            ' A nonzero exit code throws with the quoted command line and svn's error text.
            If p.ExitCode <> 0 Then Throw New Exception(exe & " " & psi.Arguments & ": " & stderr)
            Return stdout
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        System.IO.Directory.Delete(Root, True)
    End Sub
End Class
