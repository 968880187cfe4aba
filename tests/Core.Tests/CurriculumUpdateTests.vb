Imports System.Web.Services.Protocols

''' <summary>
''' Runs a callback in a new application domain whose configuration holds only the given
''' appSettings, so no test changes the settings every other test reads.
''' </summary>
Friend Module AppSettingsDomain
    ''' <summary>
    ''' The config file sits in a new temporary folder, and the domain shares this base directory so
    ''' it can load the test assemblies. The callback travels by SetData and runs there, and
    ''' whatever it stored under "result" is returned before the domain is unloaded.
    ''' </summary>
    Function Run(ByVal appSettings As String, ByVal callback As CrossAppDomainDelegate) As Object
        Dim config As String = System.IO.Path.Combine(TestEnv.NewTempFolder("config"), "app.config")
        System.IO.File.WriteAllText(config, "<configuration><appSettings>" & appSettings & "</appSettings></configuration>")
        Dim setup As New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, .ConfigurationFile = config}
        Dim domain As AppDomain = AppDomain.CreateDomain("settings", Nothing, setup)
        Try
            domain.SetData("callback", callback)
            domain.DoCallBack(AddressOf RunCallback)
            Return domain.GetData("result")
        Finally
            ' The domain is unloaded even when the callback throws.
            AppDomain.Unload(domain)
        End Try
    End Function

    ''' <summary>
    ''' Assertion exceptions cannot cross domains, so a failure comes back as its text.
    ''' </summary>
    Private Sub RunCallback()
        Try
            CType(AppDomain.CurrentDomain.GetData("callback"), CrossAppDomainDelegate)()
        Catch ex As Exception
            ' The full text, stack trace included, survives as a plain Exception.
            Throw New Exception(ex.ToString)
        End Try
    End Sub
End Module

Public Class CurriculumUpdateTests
    ''' <summary>
    ''' Runs in a domain of its own: under Mono the web service client puts System.Web's
    ''' configuration system in place of the domain's, after which appSettings and other sections
    ''' of the test configuration read empty.
    ''' </summary>
    <Fact>
    Public Sub AnswersTheSixOperationsFromTheStandIn()
        AppSettingsDomain.Run("", AddressOf CallEachOperation)
    End Sub

    Private Shared Sub CallEachOperation()
        Dim server As String = TestEnv.NewTempFolder("ws")
        ' Files are laid out as subject, unit, name, version, then file. The sci2012 file should
        ' not appear in answers to the math2012 queries.
        Put(server, "math2012\unit1\intro\1\file.swf", "swf one")
        Put(server, "math2012\unit1\intro\2\file.swf", "swf two")
        Put(server, "math2012\unit1\quiz\1\file.xml", "<quiz/>")
        Put(server, "sci2012\unit2\lesson\1\file.swf", "not asked for")
        ' Binding port 0 lets the system choose a free port, which is then released so the service
        ' can bind it.
        Dim port As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        port.Start()
        Dim free As Integer = CType(port.LocalEndpoint, Net.IPEndPoint).Port
        port.Stop()
        Using service As New Stubs.CurriculumRevisionsService(server, "secret", free)
            Dim ws As New CurriculumRevisionsWS.CurriculumUpdate
            ws.Url = service.Url
            Assert.True(ws.Login("secret"))
            Assert.False(ws.Login("wrong"))

            Dim client As New Revisions
            client.Add("math2012", "unit1", "intro", "swf", 1)
            ' One revision fits in the first chunk of 100, and that chunk's text is what the
            ' service operations take.
            Dim chunk As String = client.GetChunks(100)(0).ToString
            Dim local() As MMRevisionData = Nothing
            ' Asking about intro version 1 returns only version 2, with its contents.
            Revision.ConvertWs2Local(local, ws.GetMMRevisions(chunk, "secret"))
            Dim newer As New Revisions(local)
            Assert.Equal(1, newer.Count)
            Assert.Equal(2, newer(0).Version)
            Assert.Equal("swf two", newer(0).Contents)
            ' GetRevisions on the same chunk returns just the quiz file.
            Assert.Equal("quiz", ws.GetRevisions(chunk, "secret").Single.Filename)
            ' A wrong password makes the call throw SoapException.
            Assert.Throws(Of SoapException)(Function() ws.GetMMRevisions(chunk, "wrong"))

            Dim upload As New Revision("sci2012", "unit3", "essay", "swf", 4)
            ' Contents travel gzip-compressed as a string, and the service stores them plainly
            ' under subject, unit, name and version.
            upload.CompressedContents = System.Text.Encoding.ASCII.GetBytes("essay").GzipToString
            Dim sent() As CurriculumRevisionsWS.MMRevisionData = Nothing
            Revision.ConvertLocal2Ws(sent, {upload.MMRevisionData})
            ws.SetRevisions(sent)
            Assert.Equal("essay", System.IO.File.ReadAllText(System.IO.Path.Combine(server, "sci2012/unit3/essay/4/file.swf")))

            Dim asking As New Revisions
            ' Asking for the subject alone returns every sci2012 revision: the lesson put there at
            ' the start and the essay just uploaded.
            asking.Add("sci2012")
            Dim done As New Threading.ManualResetEvent(False)
            Dim completed As CurriculumRevisionsWS.GetMMRevisionsCompletedEventArgs = Nothing
            ' The handler only keeps the result and signals, and the test thread then waits up to
            ' 30 seconds for it.
            AddHandler ws.GetMMRevisionsCompleted, Sub(sender, e)
                                                       completed = e
                                                       done.Set()
                                                   End Sub
            ws.GetMMRevisionsAsync(asking.GetChunks(100)(0).ToString, "secret")
            Assert.True(done.WaitOne(30000))
            ' The names are sorted, so the order the service answers in does not matter.
            Assert.Equal({"essay", "lesson"}, completed.Result.Select(Function(r) r.Filename).OrderBy(Function(n) n))

            ' Both diagnostic calls must return at least one line and no empty ones.
            For Each lines As String() In {ws.GetConnections, ws.GetCacheStatistics}
                Assert.NotEmpty(lines)
                Assert.DoesNotContain(lines, Function(line) String.IsNullOrEmpty(line))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ProxySettingsComeFromAppSettings()
        Dim settings As String = "<add key=""ProxyAddress"" value=""http://proxy.example:8080""/><add key=""ProxyAuthenticate"" value=""YES""/>"
        ' With the settings, the expected result is RequiresConfiguration True, the address with a
        ' trailing slash, local addresses bypassed, and credentials present because
        ' ProxyAuthenticate is YES. Without them only "False" comes back, so GetServiceProxy
        ' returned Nothing.
        Assert.Equal("True http://proxy.example:8080/ True True", AppSettingsDomain.Run(settings, AddressOf ReadServiceProxy))
        Assert.Equal("False", AppSettingsDomain.Run("", AddressOf ReadServiceProxy))
    End Sub

    Private Shared Sub ReadServiceProxy()
        Dim proxy As Net.WebProxy = WSConfiguration.GetServiceProxy()
        Dim result As String = CStr(WSConfiguration.RequiresConfiguration())
        If proxy IsNot Nothing Then result &= " " & proxy.Address.ToString & " " & proxy.BypassProxyOnLocal & " " & (proxy.Credentials IsNot Nothing)
        ' The result is a string stored in domain data, which carries it back to
        ' AppSettingsDomain.Run.
        AppDomain.CurrentDomain.SetData("result", result)
    End Sub
End Class
