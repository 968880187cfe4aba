Imports System.Data.SqlClient

<Collection("SqlServer")>
Public Class LoginAndUserTests
    <Fact>
    Public Sub CreatesDropsAndRecreatesLogins()
        Dim cat As Catalog = SqlServerFixture.NewCatalog("SOSHOME2011")
        Dim inst As Instance = SqlServerFixture.SOSHome
        Dim login As New SqlLogin(inst, "CLERK", cat)
        ' The test drops the login first so it starts without CLERK whatever an earlier run left;
        ' Drop on a missing login must not throw.
        login.Drop()
        Assert.False(login.Exists)
        login.Create("first-password")
        Assert.True(login.Exists)
        ' Creating an existing login raises SqlException 15025, whereas Recreate succeeds over
        ' one.
        Assert.Equal(15025, Assert.Throws(Of SqlException)(Sub() login.Create("again")).Number)
        login.Recreate("second-password")
        login.Enable()
        Assert.True(login.Exists)
        login.Drop()
        Assert.False(login.Exists)

        ' EnsureLogin can be called again for an existing login with another password without
        ' error, but a Nothing password throws.
        inst.EnsureLogin("CLERK", "third-password")
        inst.EnsureLogin("CLERK", "fourth-password")
        Assert.True(login.Exists)
        Assert.Throws(Of Exception)(Sub() inst.EnsureLogin("CLERK", Nothing))
    End Sub

    <Fact>
    Public Sub CreatesUsersRolesAndSchemas()
        Dim cat As Catalog = SqlServerFixture.NewSOSCatalog("SOSHOME2011", "2011.1.0")
        ' The SOS login must exist before the user is created over it.
        cat.Instance.EnsureLogin(cat.SOSUserName, cat.SOSUserPassword)
        Dim user As SosSqlUser = cat.SOSUser
        Assert.False(user.Exists)
        ' Login is Nothing while the user does not exist.
        Assert.Null(user.Login)
        user.Create(cat.SOSLogin, cat.SOSSchema)
        Assert.True(user.Exists)
        Assert.Equal("SOSUSER", user.Login.Name)
        user.AddRoles()
        ' AddRole with an unknown role raises SqlException 15014.
        Assert.Equal(15014, Assert.Throws(Of SqlException)(Sub() user.AddRole("no_such_role")).Number)
        user.Recreate(cat.SOSLogin, cat.SOSSchema)
        user.Drop()
        Assert.False(user.Exists)

        ' sp_adduser gives the user a schema of its own name.
        cat.RecreateUser()
        ' The user cannot be dropped (15138) while the schema it was given remains, so the schema
        ' goes first and the user second.
        Assert.True(cat.SOSSchema.Exists)
        Assert.Equal(15138, Assert.Throws(Of SqlException)(Sub() cat.SOSUser.Drop()).Number)
        cat.SOSSchema.Drop()
        Assert.False(cat.SOSSchema.Exists)
        cat.SOSUser.Drop()
        Assert.False(New SqlUser(cat, "SOSUSER").Exists)
    End Sub

    <Fact>
    Public Sub RecreatesTheSOSUserAndItsLogin()
        Dim cat As Catalog = SqlServerFixture.NewSOSCatalog("SOSHOME2011", "2011.1.0")
        cat.RecreateUser()
        cat.TestConnection(UserType.SOS)

        ' A login made anew has another SID, so the user is orphaned until it is mapped again.
        cat.SOSLogin.Recreate(cat.SOSUserPassword)
        ' The orphaned user's connection fails with 4060 until FixOrphanedUsers maps it to the new
        ' login.
        Assert.Equal(4060, Assert.Throws(Of SqlException)(Sub() cat.TestConnection(UserType.SOS)).Number)
        cat.FixOrphanedUsers()
        cat.TestConnection(UserType.SOS)

        ' RecreateLogin leaves a working SOS connection without a separate FixOrphanedUsers call.
        cat.RecreateLogin()
        cat.TestConnection(UserType.SOS)

        Dim other As Catalog = SqlServerFixture.NewCatalog("SOSHOME2012")
        ' After the SOS user is added to SOSHOME2012 and associated with its login, a freshly
        ' built Catalog for that database connects as SOS.
        other.AddSOSUser(cat)
        other.AssociateLoginToUser()
        Call New Catalog("SOSHOME2012", other.Instance).TestConnection(UserType.SOS)
    End Sub
End Class
