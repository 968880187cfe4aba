''' <summary>
''' The program's jobs through Engineer, against the stand-ins as stubs/seed.sh leaves them. Mono
''' keeps registry key names lower-case, so the service, and the program rule's name, come back as
''' "mssql$soshome".
''' </summary>
Public Class EngineerTests
    Private ReadOnly meng As Engineer = Engineer.GetInstance

    Public Sub New()
        HostState.Seed()
    End Sub

    Private Shared Function NamesOf(ByVal found As Rules) As String()
        Return found.Cast(Of Rule).Select(Function(r) r.Name).ToArray
    End Function

    <Fact>
    Public Sub MakeRulesCreatesTheProgramRuleAndThePortRules()
        Assert.Equal(0, meng.GetExistingSQLRules.Count)
        Assert.False(meng.SQLExceptionHaveBeenAdded)

        meng.MakeRules()

        Dim existing As Rules = meng.GetExistingSQLRules
        Assert.Equal({"SOS-MSSQL$SOSHOME", "SOS-TCP1433", "SOS-UDP1434", "SOS-TCP1434"}, NamesOf(existing), StringComparer.OrdinalIgnoreCase)
        Dim program As Rule = existing.Cast(Of Rule).First
        Assert.EndsWith("/mssql/binn/sqlservr.exe", program.ApplicationName)
        Assert.True(System.IO.File.Exists(program.ApplicationName))
        Assert.Equal("Any", program.Protocol.ToString)
        Assert.True(meng.SQLExceptionHaveBeenAdded)
    End Sub

    <Fact>
    Public Sub APartialSetIsNotAllAddedUntilTheMissingRuleIsMade()
        meng.MakeRules()
        Rules.GetRules.WherePortIs(1434, Proto.UDP).Delete()
        Assert.False(meng.SQLExceptionHaveBeenAdded)

        ' As many rules as the required set, but TCP 1433 twice and no UDP 1434.
        Dim again As New RuleV6 With {.Name = "Other-TCP1433", .LocalPorts = "1433", .Protocol = Proto.TCP}
        again.Save()
        Assert.Equal(4, meng.GetExistingSQLRules.Count)
        Assert.False(meng.SQLExceptionHaveBeenAdded)

        ' Making the rules on top of the partial set, as "No" to deleting them first does.
        meng.MakeRules()
        Assert.Equal(8, meng.GetExistingSQLRules.Count)
        Assert.True(meng.SQLExceptionHaveBeenAdded)
    End Sub

    <Fact>
    Public Sub DeleteRemovesEverySQLRuleAndKeepsTheOthers()
        meng.MakeRules()
        Dim other As New RuleV6 With {.Name = "Other-TCP1433", .LocalPorts = "1433", .Protocol = Proto.TCP}
        other.Save()
        Dim web As New RuleV6 With {.Name = "Web", .LocalPorts = "80", .Protocol = Proto.TCP}
        web.Save()

        meng.DeleteExistingSQLRules()

        Assert.Equal(0, meng.GetExistingSQLRules.Count)
        Assert.Equal({"Web"}, NamesOf(Rules.GetRules))
    End Sub

    <Fact>
    Public Sub IsSQLServiceInstalledFollowsTheServicesInTheRegistry()
        Assert.True(meng.IsSQLServiceInstalled)
        HostState.Seed(withService:=False)
        Assert.False(meng.IsSQLServiceInstalled)
    End Sub
End Class
