''' <summary>
''' Starts the SQL Server stand-in (stubs/SqlServer) on a new data folder, serving the instance the
''' shipped conf.txt configures, (local)\SOSHOME.
''' </summary>
Public Class SqlServerFixture
    Implements IDisposable

    Private mserver As SqlServerStandIn.Server

    Public Sub New()
        TestEnv.Init()
        mserver = New SqlServerStandIn.Server(TestEnv.NewTempFolder("sqlserver"), "SOS-sa-password")
        mserver.Start()
    End Sub

    ''' <summary>
    ''' A catalog of the configured instance, created anew on the server.
    ''' </summary>
    Public Shared Function NewCatalog(name As String) As Catalog
        Dim cat As New Catalog(name, New Instance("(local)\SOSHOME"))
        If cat.Exists Then cat.Drop()
        cat.Create(True)
        Return cat
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        mserver.Dispose()
    End Sub
End Class

<CollectionDefinition("SqlServer")>
Public Class SqlServerCollection
    Implements ICollectionFixture(Of SqlServerFixture)
End Class
