Imports System.IO
Imports BELVONO.Framework.Core.Utility

' The firewall stand-in's file is named by a process-wide setting, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test starts with an empty firewall: the stand-in's file in a new temporary folder.
''' </summary>
Public Class RulesTests
    ''' <summary>
    ''' The folder name comes from a new GUID, and xUnit builds a new instance for each test, so no
    ''' test sees another test's program file or firewall file.
    ''' </summary>
    Private ReadOnly mfolder As String = Path.Combine(Path.GetTempPath(), "commontests-" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' The program file only has to exist: a rule naming a path that does not exist is refused, as
    ''' the invalid-rules test shows.
    ''' </summary>
    Private ReadOnly msqlservr As String = Path.Combine(mfolder, "sqlservr.exe")

    ''' <summary>
    ''' This runs before every test. It points NETFW_STANDIN_FILE at a firewall file that has not
    ''' been created yet, so each test starts with no rules and the count checks can expect zero.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(mfolder)
        System.IO.File.WriteAllText(msqlservr, "")
        Environment.SetEnvironmentVariable("NETFW_STANDIN_FILE", Path.Combine(mfolder, "firewall.dat"))
    End Sub

    ''' <summary>
    ''' The four rules are in the order the first test expects back. The first is a program rule
    ''' with Proto.Any and no ports. Two port rules share 1434 and differ only in protocol, so the
    ''' WherePortIs checks can tell the protocol filter apart from port matching.
    ''' </summary>
    Private Function NewSQLRules() As Rules
        Dim created As New Rules
        created.Add(New RuleV6 With {.Name = "SOS-SQL", .ApplicationName = msqlservr, .Protocol = Proto.Any, .Enabled = True})
        created.Add(New RuleV6 With {.Name = "SOS-TCP1433", .LocalPorts = "1433", .Protocol = Proto.TCP, .Enabled = True})
        created.Add(New RuleV6 With {.Name = "SOS-UDP1434", .LocalPorts = "1434", .Protocol = Proto.UDP, .Enabled = True})
        created.Add(New RuleV6 With {.Name = "SOS-TCP1434", .LocalPorts = "1434", .Protocol = Proto.TCP, .Enabled = True})
        Return created
    End Function

    ''' <summary>
    ''' Names keep the collection's enumeration order, so every assertion on them checks order as
    ''' well as content.
    ''' </summary>
    Private Shared Function NamesOf(ByVal found As Rules) As String()
        Return found.Cast(Of Rule).Select(Function(r) r.Name).ToArray
    End Function

    <Fact>
    Public Sub SavedRulesAreListedAndPicked()
        NewSQLRules.Save()

        Dim found As Rules = Rules.GetRules
        Dim listed As List(Of Rule) = found.Cast(Of Rule).ToList
        Assert.Equal({"SOS-SQL", "SOS-TCP1433", "SOS-UDP1434", "SOS-TCP1434"}, NamesOf(found))
        ' Fields left unset come back as Nothing, not as empty strings. This holds for LocalPorts
        ' on the program rule and ApplicationName on the port rules.
        Assert.Equal({Nothing, "1433", "1434", "1434"}, listed.Select(Function(r) r.LocalPorts))
        Assert.Equal({"Any", "TCP", "UDP", "TCP"}, listed.Select(Function(r) r.Protocol.ToString))
        Assert.Equal({msqlservr, Nothing, Nothing, Nothing}, listed.Select(Function(r) r.ApplicationName))

        ' The rule holds a full lower-case path, and the query is the bare file name in upper
        ' case. The match therefore ignores the folder and the letter case.
        Assert.Equal({"SOS-SQL"}, NamesOf(found.WhereProgramIs("SQLSERVR.EXE")))
        ' Proto.All accepts any protocol, so 1434 yields both of its rules in saved order.
        ' Proto.UDP narrows them to one.
        Assert.Equal({"SOS-TCP1433"}, NamesOf(found.WherePortIs(1433, Proto.All)))
        Assert.Equal({"SOS-UDP1434", "SOS-TCP1434"}, NamesOf(found.WherePortIs(1434, Proto.All)))
        Assert.Equal({"SOS-UDP1434"}, NamesOf(found.WherePortIs(1434, Proto.UDP)))

        ' Saving rules read from the firewall adds no second copy of them.
        found.Save()
        ' The arrays are compared in order, so this also shows that saving the read-back rules
        ' keeps their sequence.
        Assert.Equal(NamesOf(found), NamesOf(Rules.GetRules))
    End Sub

    <Fact>
    Public Sub DeleteRemovesExactlyTheGivenRules()
        NewSQLRules.Save()
        Dim web As New RuleV6 With {.Name = "Web", .LocalPorts = "80", .Protocol = Proto.TCP}
        ' A rule saved by itself lands after the rules saved as a collection.
        web.Save()

        ' Only the two 1434 rules match. The remaining list shows that Delete left every other
        ' rule, including the one saved later, where it was.
        Rules.GetRules.WherePortIs(1434, Proto.All).Delete()

        Assert.Equal({"SOS-SQL", "SOS-TCP1433", "Web"}, NamesOf(Rules.GetRules))
    End Sub

    <Fact>
    Public Sub InvalidRulesAreRefusedAndNotAdded()
        ' Each rule breaks exactly one check: ports with Proto.Any, a program missing from the
        ' test folder, and Proto.NULL.
        Dim portsWithAny As New RuleV6 With {.Name = "ports", .LocalPorts = "80", .Protocol = Proto.Any}
        Dim missingProgram As New RuleV6 With {.Name = "program", .ApplicationName = Path.Combine(mfolder, "missing.exe"), .Protocol = Proto.Any}
        Dim badProtocol As New RuleV6 With {.Name = "protocol", .Protocol = Proto.NULL}

        Assert.Equal({"LocalPorts can't be set using selected protocol"}, portsWithAny.BrokenRules.Cast(Of String))
        ' Only the fixed start of this message is compared.
        Assert.StartsWith("The application file does not exist: ", missingProgram.BrokenRules(0))
        Assert.Equal({"Protocol is invalid"}, badProtocol.BrokenRules.Cast(Of String))
        ' Save throws BrokenRuleException for each rule, and the count that follows confirms none
        ' of them reached the firewall file.
        Assert.Throws(Of BrokenRuleException)(Sub() portsWithAny.Save())
        Assert.Throws(Of BrokenRuleException)(Sub() missingProgram.Save())
        Assert.Throws(Of BrokenRuleException)(Sub() badProtocol.Save())
        Assert.Equal(0, Rules.GetRules.Count)
    End Sub

    <Fact>
    Public Sub XPRulesAreSavedIntoTheProfileAndReadBack()
        ' XP-style rules come from two factories, one for port rules and one for program rules.
        ' GetRules(True) reads them, while GetRules(False) does not see them.
        Dim port As RuleV5 = RuleV5.NewPortRule
        port.Name = "SOS-TCP1433" : port.LocalPorts = "1433" : port.Protocol = Proto.TCP : port.Enabled = True
        Dim app As RuleV5 = RuleV5.NewAppRule
        app.Name = "SOS-SQL" : app.ApplicationName = msqlservr : app.Enabled = True
        port.Save()
        app.Save()

        Dim found As Rules = Rules.GetRules(True)
        Dim listed As List(Of RuleV5) = found.Cast(Of RuleV5).ToList
        ' They come back as SOS-SQL then SOS-TCP1433, not in save order, and the indexes below
        ' rely on that order.
        Assert.Equal({"SOS-SQL", "SOS-TCP1433"}, NamesOf(found))
        Assert.True(listed(0).IsAppRule)
        Assert.Equal(msqlservr, listed(0).ApplicationName)
        Assert.True(listed(1).IsPortRule)
        Assert.Equal("1433", listed(1).LocalPorts)
        Assert.Equal(Proto.TCP, listed(1).Protocol)
        Assert.Equal(0, Rules.GetRules(False).Count)

        ' Deleting the collection that was read empties the XP list.
        found.Delete()
        Assert.Equal(0, Rules.GetRules(True).Count)

        ' A port list is refused, not read as one number (80,81 -> 8081).
        Dim list As RuleV5 = RuleV5.NewPortRule
        list.Name = "Web" : list.LocalPorts = "80,81" : list.Protocol = Proto.TCP
        ' Save throws FormatException before anything is written, as the count after it confirms.
        Assert.Throws(Of FormatException)(Sub() list.Save())
        Assert.Equal(0, Rules.GetRules(True).Count)
    End Sub

    <Fact>
    Public Sub PortListsExpandRangesAndCountOtherEntriesAsZero()
        ' "8000-8002" expands to both ends and everything between, so the whole list gives 80,
        ' 8000, 8001 and 8002.
        Dim r As New RuleV6 With {.LocalPorts = "80,8000-8002"}
        Assert.Equal({80, 8000, 8001, 8002}, r.LocalPortsArray)
        ' One listed port is enough: 8001 matches though 81 does not. With 81 and 0 nothing
        ' matches, and an empty array never matches.
        Assert.True(r.ContainsPorts({81, 8001}))
        Assert.False(r.ContainsPorts({81, 0}))
        Assert.False(r.ContainsPorts({}))

        ' Entries that are not numbers, such as RPC-EPMap and *, each count as 0, so
        ' ContainsPort(0) matches.
        r.LocalPorts = "RPC-EPMap,*"
        Assert.Equal({0, 0}, r.LocalPortsArray)
        Assert.True(r.ContainsPort(0))
    End Sub
End Class
