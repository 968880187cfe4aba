Imports System.Data.SqlClient

''' <summary>
''' Tests in the same xUnit collection never run in parallel, so these share the server with the
''' other "SqlServer" classes one at a time.
''' </summary>
<Collection("SqlServer")>
Public Class ApplicationDataTests
    <Fact>
    Public Sub MigratesAndTracksTheDatabaseVersion()
        ' The 2012 catalog starts as a copy of the 2011 one.
        Dim cat As Catalog = SqlServerFixture.NewSOSCatalog("SOSHOME2012", "2011.1.0")
        ' The catalog is created at 2011.1.0, below the latest configured version, so it starts
        ' out not current.
        Assert.Equal("2011.1.0", cat.DBVersion)
        Assert.False(cat.IsDBVersionLatest)

        ' Given the previous catalog, MigrationScripts returns the single 2011-to-2012 script.
        ' Running its body as sa makes the version latest, and asking a catalog against itself
        ' then yields nothing.
        Dim scripts As ArrayList = cat.MigrationScripts(New Catalog("SOSHOME2011", cat.Instance))
        Assert.Equal({"home-update2011-2012"}, scripts.Cast(Of Script).Select(Function(s) s.Name))
        For Each s As Script In scripts
            cat.ExecuteNonQuery(s.Body, UserType.sa)
        Next
        Assert.True(cat.IsDBVersionLatest)
        Assert.Empty(cat.MigrationScripts(cat))

        ' A dotted version is accepted. "2012" alone throws InformationalException and leaves the
        ' earlier value in place.
        cat.DBVersion = "2012.0.9"
        Assert.Throws(Of InformationalException)(Sub() cat.DBVersion = "2012")
        Assert.Equal("2012.0.9", cat.DBVersion)
        ' After the update, IsDBVersionLatest is true, yet the app_version column holds the short
        ' form "2012".
        cat.UpdateDBVersionToLatest()
        Assert.True(cat.IsDBVersionLatest)
        Assert.Equal("2012", cat.ExecuteScaler("select app_version from application_settings", UserType.sa))
    End Sub

    <Fact>
    Public Sub EncryptsPasswordsOnceAndEnablesTheApp()
        Dim cat As Catalog = SqlServerFixture.NewSOSCatalog("SOSHOME2012", "2012.1.0")
        ' The second user has an empty password, to show that only non-empty passwords are
        ' encrypted.
        cat.ExecuteNonQuery("insert into [user] values ('admin', 'secret', 'A')" & vbCrLf & "insert into [user] values ('kid', '', 'S')", UserType.sa)
        cat.EncryptPasswords(True)
        ' The stored value equals the string's Encrypt extension, while the empty password ends up
        ' NULL rather than as encrypted text.
        Assert.Equal("secret".Encrypt, cat.ExecuteScaler("select password from [user] where user_id = 'admin'", UserType.sa))
        Assert.IsType(Of DBNull)(cat.ExecuteScaler("select password from [user] where user_id = 'kid'", UserType.sa))
        ' A second call throws InformationalException, so passwords are encrypted once only.
        Assert.Throws(Of InformationalException)(Sub() cat.EncryptPasswords(True))

        ' After [user] is recreated empty with a 16-character password column, the next call fails
        ' with an exception.
        cat.ExecuteNonQuery("drop table [user]" & vbCrLf & "create table [user](user_id varchar(20), password varchar(16), user_type char(1))", UserType.sa)
        Assert.Throws(Of Exception)(Sub() cat.EncryptPasswords(True))

        cat.EnableApp()
        Using dr As SqlDataReader = cat.ExecuteReader("select show_registration_ind, registration_completed_ind, app_enabled_ind from application_settings", UserType.sa)
            dr.Read()
            ' EnableApp leaves registration hidden and marks it completed and the app enabled.
            Assert.Equal({0, 1, 1}, {dr(0), dr(1), dr(2)})
        End Using
        cat.CloseReader()
    End Sub

    <Fact>
    Public Sub CreatesTablesAndRecreatesViews()
        Dim cat As Catalog = SqlServerFixture.NewSOSCatalog("SOSHOME2012", "2012.1.0")
        Dim tbl As New Table("grade")
        ' The numbers 20 and Column.MAX size the varchar columns, while "0" becomes the score's
        ' default, as the insert that omits the score shows.
        tbl.Columns.Add("student", "varchar", True, 20).IsPrimaryKey = True
        tbl.Columns.Add("score", "int", True, "0")
        tbl.Columns.Add("note", "varchar", False, Column.MAX)
        ' The True argument makes Add create the table on the server at once.
        cat.Tables.Add(tbl, True)
        cat.ExecuteNonQuery("insert into grade (student) values ('ann')", UserType.sa)
        Assert.Equal(0, cat.ExecuteScaler("select score from grade", UserType.sa))
        ' 2627 is SQL Server's primary-key violation, which proves student became the key.
        Assert.Equal(2627, Assert.Throws(Of SqlException)(Sub() cat.ExecuteNonQuery("insert into grade (student) values ('ann')", UserType.sa)).Number)
        ' A fresh Catalog object finds the table under upper-case "GRADE", so it exists on the
        ' server and not only in this object's list.
        Assert.NotNull(New Catalog("SOSHOME2012", cat.Instance).Tables.Item("GRADE"))
        ' The single-argument Add lists a table that already exists without creating it
        cat.Tables.Add(New Table("grade"))
        ' The score still reads 0, so the existing table and its row were kept.
        Assert.Equal(0, cat.ExecuteScaler("select score from grade", UserType.sa))
        ' A table with no primary key column is created as well.
        Dim keyless As New Table("log")
        keyless.Columns.Add("id", "int", True)
        keyless.Columns.Add("text", "varchar", True, 200)
        cat.Tables.Add(keyless, True)
        cat.ExecuteNonQuery("insert into log values (1, 'started')", UserType.sa)
        Assert.Equal("started", cat.ExecuteScaler("select text from log where id = 1", UserType.sa))

        Dim v As View = cat.Views.Add("passing")
        v.Sql = "select student from grade where score >= 0"
        v.Recreate()
        ' Recreating a view that already exists succeeds.
        v.Recreate()
        Assert.Equal("ann", cat.ExecuteScaler("select student from passing", UserType.sa))
        Assert.NotNull(New Catalog("SOSHOME2012", cat.Instance).Views.Item("passing"))
    End Sub
End Class
