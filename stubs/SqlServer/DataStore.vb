' Part of the SQL Server stand-in (see Server.vb): one instance's databases, each one SQLite file at
' its data-file path, with an empty file at its log path. master.mdf keeps the server's tables
' (__databases, __logins); every database file keeps __files, __principals, __schemas,
' __rolemembers and __procedures. The system views 002 reads are built over these tables per
' connection.
Friend Class DataStore
    Public Const PRODUCT_VERSION As String = "10.50.1600.1"

    ''' <summary>
    ''' The system views by their SQLite names (sys.x becomes sys_x); $m. is master's schema.
    ''' </summary>
    Public Shared ReadOnly Views As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"sysdatabases", "select name, mdf as filename, recovery_model, user_access_desc, state_desc from $m.__databases"},
        {"sys_databases", "select name, mdf as filename, recovery_model, user_access_desc, state_desc from $m.__databases"},
        {"syslogins", "select name, sid, default_database as dbname from $m.__logins"},
        {"sys_server_principals", "select name, sid, default_database as default_database_name from $m.__logins"},
        {"sysusers", "select name, sid, type from main.__principals"},
        {"sys_database_principals", "select name, sid, type, default_schema as default_schema_name from main.__principals"},
        {"sys_schemas", "select name from main.__schemas"},
        {"sysfiles", "select file_id as fileid, name, physical_name as filename, size from main.__files"},
        {"sys_database_files", "select file_id, type, name, physical_name, size from main.__files"},
        {"sys_tables", "select name collate nocase as name, name collate nocase as object_id from main.sqlite_master where type = 'table' and substr(name, 1, 2) <> '__'"},
        {"sys_views", "select name collate nocase as name, name collate nocase as object_id from main.sqlite_master where type = 'view'"},
        {"sys_syscolumns", "select c.name collate nocase as name, m.name collate nocase as id, case when instr(c.type, '(') > 0 then cast(substr(c.type, instr(c.type, '(') + 1) as integer) else 4 end as length " &
                           "from main.sqlite_master m join pragma_table_info(m.name, 'main') c where m.type = 'table'"}}

    Public ReadOnly Folder As String, Name As String, MasterPath As String
    ' sp_configure's values, and the values RECONFIGURE put in force.
    Public ReadOnly Config As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase) From {{"show advanced options", 0}, {"xp_cmdshell", 0}}
    Public ReadOnly RunValues As New Dictionary(Of String, Integer)(Config, StringComparer.OrdinalIgnoreCase)

    Public Sub New(folder As String, name As String, saPassword As String)
        Me.Folder = folder
        Me.Name = name
        MasterPath = Path.Combine(folder, "master.mdf")
        Directory.CreateDirectory(folder)
        If Not File.Exists(MasterPath) Then
            CreateFile(MasterPath, "master", Path.Combine(folder, "mastlog.ldf"), "mastlog", 512, 128)
            Exec(MasterPath, "create table __databases(name text collate nocase primary key, mdf text, ldf text, recovery_model int, user_access_desc text, state_desc text);" &
                 "create table __logins(name text collate nocase primary key, password text, sid text, default_database text);" &
                 "insert into __databases values('master', @p0, @p1, 3, 'MULTI_USER', 'ONLINE')", MasterPath, Path.Combine(folder, "mastlog.ldf"))
        End If
        Exec(MasterPath, "insert or replace into __logins values('sa', @p0, '01', 'master')", saPassword)
    End Sub

    Public Shared Function Open(file As String) As SqliteConnection
        Dim c As New SqliteConnection("Data Source=" & file)
        c.Open()
        Command(c, "pragma busy_timeout = 10000").ExecuteNonQuery()
        Return c
    End Function

    Public Shared Function Command(c As SqliteConnection, sql As String, ParamArray args() As Object) As SqliteCommand
        Dim cmd As New SqliteCommand(sql, c)
        For i As Integer = 0 To args.Length - 1
            cmd.Parameters.Add(New SqliteParameter("@p" & i, If(args(i), DBNull.Value)))
        Next
        Return cmd
    End Function

    Public Shared Function Exec(file As String, sql As String, ParamArray args() As Object) As Integer
        Using c As SqliteConnection = Open(file)
            Return Command(c, sql, args).ExecuteNonQuery()
        End Using
    End Function

    Public Shared Function Scalar(file As String, sql As String, ParamArray args() As Object) As Object
        Using c As SqliteConnection = Open(file)
            Return Command(c, sql, args).ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' A new database file with dbo, guest and the roles 002 adds members to, and its log file.
    ''' Sizes are in 8 KB pages.
    ''' </summary>
    Public Shared Sub CreateFile(mdf As String, dataName As String, ldf As String, logName As String, dataPages As Integer, logPages As Integer)
        Exec(mdf, "create table __files(file_id int, type int, name text collate nocase, physical_name text, size int);" &
             "create table __principals(name text collate nocase primary key, type text, sid text, default_schema text);" &
             "create table __schemas(name text collate nocase primary key, owner text collate nocase);" &
             "create table __rolemembers(role text collate nocase, member text collate nocase, primary key(role, member));" &
             "create table __procedures(name text collate nocase primary key, text text);" &
             "insert into __principals values('dbo', 'S', '01', 'dbo'), ('guest', 'S', null, 'guest'), ('public', 'R', null, null), ('db_owner', 'R', null, null), ('db_backupoperator', 'R', null, null);" &
             "insert into __schemas values('dbo', 'dbo'), ('guest', 'guest'), ('sys', 'sys'), ('INFORMATION_SCHEMA', 'INFORMATION_SCHEMA'), ('db_owner', 'db_owner'), ('db_backupoperator', 'db_backupoperator');" &
             "insert into __files values(1, 0, @p0, @p1, @p2), (2, 1, @p3, @p4, @p5)", dataName, mdf, dataPages, logName, ldf, logPages)
        File.WriteAllBytes(ldf, New Byte() {})
    End Sub

    ''' <summary>
    ''' Where a database's files now are, after an attach or a restore.
    ''' </summary>
    Public Shared Sub SetFiles(mdf As String, ldf As String)
        Exec(mdf, "update __files set physical_name = case type when 0 then @p0 else @p1 end", mdf, ldf)
        If Not File.Exists(ldf) Then File.WriteAllBytes(ldf, New Byte() {})
    End Sub

    Public Function PathOf(database As String) As String
        Return Scalar(MasterPath, "select mdf from __databases where name = @p0", database)
    End Function

    ''' <summary>
    ''' A path the client names: a Windows drive path lands in the data folder under its file name.
    ''' </summary>
    Public Function MapPath(p As String) As String
        p = p.Replace("\", "/")
        If Not Path.IsPathRooted(p) Then p = Path.Combine(Folder, Path.GetFileName(p))
        Return Path.GetFullPath(p)
    End Function

    ''' <summary>
    ''' Checks the login's password, and that it may open the database (master, or one where a user
    ''' has the login's SID). Returns the database's name.
    ''' </summary>
    Public Function CheckLogin(login As String, password As String, database As String) As String
        Dim sid As Object = Nothing
        Using c As SqliteConnection = Open(MasterPath), r As SqliteDataReader = Command(c, "select password, sid, default_database from __logins where name = @p0", login).ExecuteReader
            If Not r.Read OrElse CStr(r(0)) <> password Then Throw New SqlError(18456, "Login failed for user '" & login & "'.", 14)
            sid = r(1)
            If database = "" Then database = r(2)
        End Using
        Dim mdf As String = PathOf(database)
        If mdf IsNot Nothing AndAlso (database.ToLower = "master" OrElse CInt(Scalar(mdf, "select count(*) from __principals where sid = @p0", sid)) > 0) Then
            Return Scalar(MasterPath, "select name from __databases where name = @p0", database)
        End If
        Throw New SqlError(4060, "Cannot open database """ & database & """ requested by the login. The login failed.", 11)
    End Function
End Class
