Imports System.Data.SqlClient

<Collection("SqlServer")>
Public Class ConnectionTests
    <Fact>
    Public Sub ConnectsAsSaAndAsTheSOSUser()
        Dim cat As Catalog = SqlServerFixture.NewCatalog("SOSHOME2011")
        cat.TestConnection(UserType.sa)

        ' Connecting as UserType.SOS first needs the login and the database user, while sa needs
        ' no setup.
        cat.Instance.EnsureLogin(cat.SOSUserName, cat.SOSUserPassword)
        cat.SOSUser.Create(cat.SOSLogin, cat.SOSSchema)
        cat.TestConnection(UserType.SOS)
        Using cn As SqlConnection = cat.NewConnection(UserType.SOS)
            cn.Open()
            Assert.Equal("SOSHOME2011", cn.Database)
        End Using
    End Sub

    <Fact>
    Public Sub AWrongPasswordFailsAtOnce()
        Dim inst As Instance = SqlServerFixture.SOSHome
        ' With a wrong sa password, error 18456 is thrown at once. The log gets "Connection not
        ' opened" but no retry entry, so a failed login is not retried.
        inst.SAPassword = "not-the-password"
        Dim logged As New List(Of String)
        Dim note As LogEntries.EntryAddedEventHandler = Sub(m, v) logged.Add(m)
        AddHandler inst.Master.Log.EntryAdded, note
        Try
            Dim ex As SqlException = Assert.Throws(Of SqlException)(Sub() inst.Master.OpenConnection(UserType.sa))
            Assert.Equal(18456, ex.Number)
        Finally
            ' The handler is removed even when the assertion fails, so it does not outlive the
            ' test.
            RemoveHandler inst.Master.Log.EntryAdded, note
        End Try
        Assert.Contains("Connection not opened", logged)
        Assert.DoesNotContain(logged, Function(m) m.StartsWith("Retrying connect"))
    End Sub

    <Fact>
    Public Sub RetriesUntilTheDatabaseIsThere()
        Dim inst As Instance = SqlServerFixture.SOSHome
        Dim late As New Catalog("LATECOMER", inst)
        If late.Exists Then late.Drop()
        ' With retries off, a missing database fails at once with 4060, SQL Server's
        ' cannot-open-database error.
        late.RetryFailedConnections = False
        Assert.Equal(4060, Assert.Throws(Of SqlException)(Sub() late.OpenConnection(UserType.sa)).Number)

        late.RetryFailedConnections = True
        ' Another thread creates the database after a second, so the OpenConnection below, with
        ' retries on, succeeds only by retrying until the database appears.
        Dim creator As New Threading.Thread(Sub()
                                                Threading.Thread.Sleep(1000)
                                                Call New Catalog("LATECOMER", inst).Create()
                                            End Sub)
        creator.Start()
        late.OpenConnection(UserType.sa)
        Assert.Equal(1, late.ExecuteScaler("select count(*) from sys.database_files where type = 0", UserType.sa))
        ' The creator thread is joined before the drop, so the drop cannot run ahead of the
        ' creation.
        creator.Join()
        late.Drop()
    End Sub
End Class
