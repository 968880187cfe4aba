' Stand-in for Microsoft SQL Server, which this machine lacks: it serves the named instances that
' 002's conf.txt configures, so "(local)\<instance>" connects through System.Data.SqlClient
' unchanged. It answers SQL Server Browser (SSRP) requests on UDP 1434 with each instance's TCP
' port, speaks TDS on that port, and keeps every database as one SQLite file (Mono.Data.Sqlite).
' It handles only the statements 002 sends; see Engine.vb.
Imports System.Configuration
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports BELVONO.Framework.Core

Public Class Server
    Implements IDisposable

    Private mudp As UdpClient
    Private mlisteners As New List(Of TcpListener)
    Private mports As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Private mfolder As String, msaPassword As String

    ''' <summary>
    ''' dataFolder holds one sub-folder per instance; saPassword is the sa login's password.
    ''' </summary>
    Public Sub New(dataFolder As String, saPassword As String)
        mfolder = dataFolder
        msaPassword = saPassword
    End Sub

    ''' <summary>
    ''' Usage: SqlServerStandIn.exe [data folder]; settings SAPassword and DataFolder in its config.
    ''' </summary>
    Public Shared Sub Main(args() As String)
        Dim folder As String = If(args.Length > 0, args(0), ConfigurationManager.AppSettings("DataFolder"))
        If String.IsNullOrEmpty(folder) Then folder = Path.Combine(Path.GetTempPath(), "sqlserver-standin")
        Dim s As New Server(folder, ConfigurationManager.AppSettings("SAPassword"))
        s.Start()
        For Each p In s.mports
            Console.WriteLine("(local)\" & p.Key & " on 127.0.0.1," & p.Value & ", data in " & folder)
        Next
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Sub Start()
        For Each conf As Utility.Config In Singleton.GetInstance.Config.QuerySubConfs("/Instances/")
            Dim store As New DataStore(Path.Combine(mfolder, conf.Name), conf.Name, msaPassword)
            Dim listener As New TcpListener(IPAddress.Loopback, 0)
            listener.Start()
            mlisteners.Add(listener)
            mports(conf.Name) = CType(listener.LocalEndpoint, IPEndPoint).Port
            Background(Sub()
                           Try
                               Do
                                   Dim client As TcpClient = listener.AcceptTcpClient()
                                   Background(AddressOf New Session(client, store).Run)
                               Loop
                           Catch ex As SocketException ' stopped
                           End Try
                       End Sub)
        Next
        mudp = New UdpClient(New IPEndPoint(IPAddress.Loopback, 1434))
        Background(AddressOf AnswerBrowserRequests)
    End Sub

    ''' <summary>
    ''' SSRP: 04 + instance name + 00 asks for one instance; the answer is 05, a 2-byte length and
    ''' the instance's description with its TCP port.
    ''' </summary>
    Private Sub AnswerBrowserRequests()
        Try
            Do
                Dim from As New IPEndPoint(IPAddress.Any, 0)
                Dim req() As Byte = mudp.Receive(from)
                If req.Length < 2 OrElse req(0) <> 4 Then Continue Do
                Dim name As String = Encoding.ASCII.GetString(req, 1, req.Length - 1).TrimEnd(ChrW(0))
                If Not mports.ContainsKey(name) Then Continue Do
                Dim text() As Byte = Encoding.ASCII.GetBytes("ServerName;" & Environment.MachineName & ";InstanceName;" & name.ToUpper &
                    ";IsClustered;No;Version;" & DataStore.PRODUCT_VERSION & ";tcp;" & mports(name) & ";;")
                Dim answer As New List(Of Byte) From {5, CByte(text.Length And &HFF), CByte(text.Length >> 8)}
                answer.AddRange(text)
                mudp.Send(answer.ToArray, answer.Count, from)
            Loop
        Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException ' stopped
        End Try
    End Sub

    Private Shared Sub Background(work As ThreadStart)
        Dim t As New Thread(work)
        t.IsBackground = True
        t.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If mudp IsNot Nothing Then mudp.Close()
        For Each l In mlisteners
            l.Stop()
        Next
    End Sub
End Class
