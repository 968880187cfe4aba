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

    Public Shared Function SOSHome() As Instance
        Return New Instance("(local)\SOSHOME")
    End Function

    ''' <summary>
    ''' A catalog of the configured instance, created anew on the server.
    ''' </summary>
    Public Shared Function NewCatalog(name As String) As Catalog
        Dim cat As New Catalog(name, SOSHome)
        If cat.Exists Then cat.Drop()
        cat.Create(True)
        Return cat
    End Function

    ''' <summary>
    ''' A new SOS catalog holding the application tables 002 reads and writes, at dbVersion: a few
    ''' made here, and the shipped home-catalog.sql's tables and procedures, run as the installer does.
    ''' </summary>
    Public Shared Function NewSOSCatalog(name As String, dbVersion As String) As Catalog
        Dim cat As Catalog = NewCatalog(name)
        cat.ExecuteNonQuery("create table application_settings(db_version varchar(20), app_version varchar(10), show_registration_ind int, registration_completed_ind int, app_enabled_ind int)" & vbCrLf &
            "insert into application_settings values ('" & dbVersion & "', '', 1, 0, 0)" & vbCrLf &
            "create table [user](user_id varchar(20), password varchar(32), user_type char(1))" & vbCrLf &
            "create table term(id int)" & vbCrLf & "create table student_subject(id int)" & vbCrLf &
            "create table student_unit(id int)", UserType.sa)
        Using script As New System.IO.StreamReader(GetType(SqlServerFixture).Assembly.GetManifestResourceStream("home-catalog.sql"))
            cat.ExecuteNonQuery(script.ReadToEnd, UserType.sa)
        End Using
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
