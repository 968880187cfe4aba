Imports System.Data.SqlClient

''' <summary>
''' xUnit runs the tests of the SqlServer collection one after another, never in parallel, because
''' they all work on the one server instance reached through SqlServerFixture.
''' </summary>
<Collection("SqlServer")>
Public Class DatabaseLifecycleTests
    <Fact>
    Public Sub CreatesListsAndDropsDatabases()
        Dim inst As Instance = SqlServerFixture.SOSHome
        Dim cat As Catalog = inst.CreateDatabase("Lifecycle")
        ' The catalog name comes back upper-cased, while the MDF file keeps the case that was
        ' passed in, as the EndsWith check shows.
        Assert.Equal("LIFECYCLE", cat.Name)
        Assert.True(cat.IsAttached)
        Assert.EndsWith("Lifecycle.mdf", cat.MDF.FullName)
        Assert.True(cat.MDF.Exists AndAlso cat.LDF.Exists)
        ' SOSCatalogs is a filtered list: the catalog made through the fixture shows up in it, but
        ' the LIFECYCLE catalog just created does not.
        SqlServerFixture.NewCatalog("SOSHOME2012")
        Dim sos As IEnumerable(Of String) = inst.SOSCatalogs.Cast(Of Catalog).Select(Function(c) c.Name)
        Assert.Contains("SOSHOME2012", sos)
        Assert.DoesNotContain("LIFECYCLE", sos)
        Dim logged As New List(Of String)
        ' The handler records the message of each entry added to master's log.
        Dim note As LogEntries.EntryAddedEventHandler = Sub(m, v) logged.Add(m)
        ' The handler is attached only around the Catalogs call, so that just the entries produced
        ' by listing the databases are captured. It is removed before the assert so later work on
        ' master adds nothing.
        AddHandler inst.Master.Log.EntryAdded, note
        Assert.Contains("MASTER", inst.Catalogs.Cast(Of Catalog).Select(Function(c) c.Name))
        RemoveHandler inst.Master.Log.EntryAdded, note
        ' The connection that listed the databases is closed again.
        Assert.Contains("Disconnecting from MASTER", logged)
        ' Creating the same name again, this time in upper case, fails with a SqlException whose
        ' number is checked.
        Assert.Equal(1801, Assert.Throws(Of SqlException)(Sub() inst.CreateDatabase("LIFECYCLE")).Number)

        ' The MDF is kept before the drop. A new File built from its path is then asked, so the
        ' check doesn't depend on the object used before the drop.
        Dim mdf As File = cat.MDF
        ' The drop must remove the catalog, its lookup by name and the data file on disk.
        cat.Drop()
        Assert.False(cat.Exists)
        Assert.Null(inst.GetCatalog("Lifecycle"))
        Assert.False(New File(mdf.FullName).Exists)
    End Sub

    <Fact>
    Public Sub DetachesAndAttachesTheFiles()
        Dim cat As Catalog = SqlServerFixture.NewCatalog("ATTACHING")
        ' A known row, 7, is written so that each re-attach below can be proven by reading it
        ' back.
        cat.ExecuteNonQuery("create table kept(v int)" & vbCrLf & "insert into kept values (7)", UserType.sa)
        ' Both file objects are taken while the catalog is attached, because every later attach
        ' needs them.
        Dim mdf As File = cat.MDF, ldf As File = cat.LDF

        ' Detaching leaves the MDF on disk, which is what lets Attach bring the same data back.
        cat.Detach()
        Assert.False(cat.IsAttached)
        Assert.True(mdf.Exists)
        cat.Attach(mdf, ldf)
        Assert.Equal(7, cat.ExecuteScaler("select v from kept", UserType.sa))

        ' The detach goes through the stored-procedure wrapper this time. The log file is then
        ' deleted, so the single-file attach has to rebuild it.
        sp_detach_db.Exec(cat)
        ldf.Delete()
        Dim singleFile As New sp_attach_single_file_db(cat.Name, mdf)
        ' The attach procedures are run on master, because the catalog itself is detached at this
        ' point.
        singleFile.Execute(cat.Master)
        Assert.True(New File(ldf.FullName).Exists, "the log is rebuilt")

        sp_detach_db.Exec(cat)
        ' VB needs Call to invoke a method on a New expression used as a statement.
        Call New sp_attach_db(cat.Name, mdf, ldf).Execute(cat.Master)
        Assert.Equal(7, cat.ExecuteScaler("select v from kept", UserType.sa))
        ' Attaching a catalog that is already attached fails with a SqlException.
        Assert.Equal(1801, Assert.Throws(Of SqlException)(Sub() cat.Attach(mdf)).Number)
    End Sub

    <Fact>
    Public Sub RestoresWhatItBackedUp()
        Dim cat As Catalog = SqlServerFixture.NewCatalog("RESTORING")
        cat.ExecuteNonQuery("create table t(v varchar(10))" & vbCrLf & "insert into t values ('before')", UserType.sa)
        ' The backup goes into a fresh temp folder, so no earlier .bak file can make the Exists
        ' check pass.
        Dim bak As New File(System.IO.Path.Combine(TestEnv.NewTempFolder("backup"), "restoring.bak"))
        cat.Backup(bak)
        Assert.True(New File(bak.FullName).Exists)

        cat.ExecuteNonQuery("update t set v = 'after'", UserType.sa)
        ' Each restore must undo the update made after the backup and bring back 'before'.
        cat.Restore(bak)
        Assert.Equal("before", cat.ExecuteScaler("select v from t", UserType.sa))

        cat.ExecuteNonQuery("update t set v = 'after'", UserType.sa)
        ' The two-argument form is checked the same way.
        cat.Restore(bak, True)
        Assert.Equal("before", cat.ExecuteScaler("select v from t", UserType.sa))
        ' A fresh Catalog object reads the server's current state, which shows the database back
        ' in MULTI_USER access after the restore.
        Assert.Equal("MULTI_USER", New Catalog("RESTORING", SqlServerFixture.SOSHome).SysDatabase.UserAccessDesc)
    End Sub

    <Fact>
    Public Sub ReportsFilesRecoveryModelAndSizeLimit()
        Dim cat As Catalog = SqlServerFixture.NewCatalog("SETTINGS")
        ' The logical names are the catalog name and the catalog name plus _log. Sizes come back
        ' as strings, not numbers.
        Assert.Equal("SETTINGS", cat.MDFLogicalName)
        Assert.Equal("SETTINGS_log", cat.LDFLogicalName)
        Assert.Equal("2097152", cat.MDFSize)
        Assert.Equal("1048576", cat.LDFSize)
        Assert.EndsWith("SETTINGS_log.ldf", cat.LDF.FullName)

        Assert.Equal(RecoveryModel.Simple, cat.RecoveryModel)
        cat.RecoveryModel = RecoveryModel.Full
        ' A second Catalog object proves that the setter wrote the recovery model to the server,
        ' and not just to the first object.
        Dim again As New Catalog("SETTINGS", SqlServerFixture.SOSHome)
        Assert.Equal(RecoveryModel.Full, again.RecoveryModel)
        Assert.Equal("ONLINE", again.SysDatabase.StateDesc)

        ' The instance's MDF size limit must equal 10 GB as parsed by ByteConverter.
        Assert.Equal(New ByteConverter("10 GB").Bytes, SqlServerFixture.SOSHome.MDFSizeLimit)
    End Sub

    <Fact>
    Public Sub RunsShellCommandsAndChecks()
        Dim master As Catalog = SqlServerFixture.SOSHome.Master
        Dim shell As New xp_cmdshell("echo 1 file copied")
        ' Output containing "copied" is marked as allowed before the command runs. Output of
        ' "Access is denied" makes Exec raise DbCommandException instead.
        shell.AllowSubstringInOutput("copied")
        shell.Execute(master)
        Assert.Equal("1 file copied" & vbCrLf, shell.Output)
        Assert.Throws(Of DbCommandException)(Sub() xp_cmdshell.Exec(master, "echo Access is denied"))
        ' Execute turns xp_cmdshell off again.
        Assert.Equal(15281, Assert.Throws(Of SqlException)(Sub() master.ExecuteNonQuery("exec xp_cmdshell 'echo x'", UserType.sa)).Number)

        Dim cat As Catalog = SqlServerFixture.NewCatalog("CHECKED")
        ' DBCC takes its target catalog as a property but runs on master. Its output must contain
        ' 8989, and afterwards the catalog must be back in MULTI_USER access.
        Dim check As New DBCC With {.Catalog = cat}
        check.Execute(master)
        Assert.True(check.DoesOutputContain("8989"))
        Assert.Equal("MULTI_USER", cat.SysDatabase.UserAccessDesc)
        ' The shared Exec form must also run without throwing.
        DBCC.Exec(master, cat)
    End Sub
End Class
