' Builds, detects, saves and deletes firewall rules that let SQL Server accept inbound
' connections, through one lazily created shared instance. GetSQLExceptionRules assembles the
' desired set: an application rule for the catalog's SQL service executable plus UDP 1434, TCP
' 1433 and TCP 1434 port rules. Each rule is built in an XP form or a newer form, depending on the
' local OS. SQLExceptionHaveBeenAdded compares that set with the rules found by program name and
' by ports 1433 and 1434. MakeRules saves a fresh desired set, and DeleteExistingSQLRules deletes
' whatever the search finds.
Imports BELVONO.Framework.Core.Utility
Imports Utility.Common
Imports NetFwTypeLib

Namespace FWConf

Public Class Engineer

    Private Shared minstance As Engineer

    Private Sub New()

    End Sub

    ''' <summary>
    ''' Creates the instance on the first call and returns that same object on every later call.
    ''' </summary>
    Public Shared Function GetInstance() As Engineer
        If minstance Is Nothing Then
            minstance = New Engineer
        End If

        Return minstance
    End Function

    Public Function GetExistingSQLRules() As Utility.Common.Rules

        Dim rules As Utility.Common.Rules = Utility.Common.Rules.GetRules
        ' Collects rules found by program name, then adds rules on 1433 and 1434 for any protocol.
        Dim result As Utility.Common.Rules = rules.WhereProgramIs("sqlservr.exe")

        result.Add(rules.WherePortIs(1433, Utility.Common.Proto.All))
        result.Add(rules.WherePortIs(1434, Utility.Common.Proto.All))

        Return result

    End Function

    Public Function SQLExceptionHaveBeenAdded() As Boolean

        Dim existingrules As Utility.Common.Rules = GetExistingSQLRules()
        Dim newrules As Utility.Common.Rules = GetSQLExceptionRules()
        Dim discoveredrules As New Utility.Common.Rules

        ' The desired set has four rules, so finding three or fewer returns False without matching
        ' anything.
        If existingrules.Count < newrules.Count Then
            Return False
        End If

        ' Each existing rule claims at most one desired rule. It takes the first one that shares
        ' its non-empty application path, or whose ports it contains with the same protocol.
        For Each r As Utility.Common.Rule In existingrules

            For Each r2 As Utility.Common.Rule In newrules

                If Not String.IsNullOrEmpty(r.ApplicationName) AndAlso r.ApplicationName = r2.ApplicationName Then
                    discoveredrules.Add(r2)
                    Exit For
                End If

                If r.ContainsPorts(r2.LocalPortsArray) Then
                    If r.Protocol = r2.Protocol Then
                        discoveredrules.Add(r2)
                        Exit For
                    End If
                End If

            Next

        Next

        ' Discovered entries are the desired rule objects themselves. A desired rule matched by
        ' two existing rules is added twice, so the outcome rests on how Rules.Equals treats such
        ' a collection.
        Return newrules.Equals(discoveredrules)


    End Function

    Public Sub DeleteExistingSQLRules()

        ' Deletes every rule the program-name and port search returns, whatever its name.
        Me.GetExistingSQLRules.Delete()

    End Sub

    Public Function GetSQLExceptionRules() As Utility.Common.Rules

        Dim result As New Utility.Common.Rules

        With result
            .Add(NewSQLRules())

            .Add(NewPortRule(1434, Utility.Common.Proto.UDP))
            .Add(NewPortRule(1433, Utility.Common.Proto.TCP))
            .Add(NewPortRule(1434, Utility.Common.Proto.TCP))
        End With

        Return result

    End Function

    Public Sub MakeRules()
        ' Builds a new desired set on each call and saves it without checking for rules that
        ' already exist.
        GetSQLExceptionRules.Save()
    End Sub

    Private Function NewPortRule(ByVal port As Integer, ByVal protocol As Utility.Common.Proto) As Utility.Common.Rule

        Dim portrule As Utility.Common.Rule

        ' XP gets a V5 rule fixed to IPv4 and all scopes. Other systems get an inbound allow V6
        ' rule for the domain, private and public profiles.
        If LocalHost.GetInstance.IsXP Then

            Dim xprule As Utility.Common.RuleV5 = Utility.Common.RuleV5.NewPortRule
            With xprule
                .IpVersion = NET_FW_IP_VERSION_.NET_FW_IP_VERSION_V4
                .Scope = NET_FW_SCOPE_.NET_FW_SCOPE_ALL
            End With
            portrule = xprule

        Else

            Dim vistarule As New Utility.Common.RuleV6
            With vistarule
                .Action = NET_FW_ACTION_.NET_FW_ACTION_ALLOW
                ' Protocol and port are joined with no separator. TCP and 1433 give a description
                ' ending in TCP1433 and the name SOS-TCP1433.
                .Description = "This rule allows inbound connections on " & protocol.ToString & port
                .Direction = NET_FW_RULE_DIRECTION_.NET_FW_RULE_DIR_IN
                .EdgeTraversal = False
                .Grouping = ""
                .IcmpTypesAndCodes = Nothing
                .Interfaces = Nothing
                .InterfaceTypes = "ALL"
                .LocalAddresses = ""
                .Domain = True
                .Public_ = True
                .Private_ = True
                .RemotePorts = ""
                .ServiceName = ""
            End With
            portrule = vistarule

        End If

        ' These settings come after the OS branch, so they apply to both rule types.
        With portrule
            .Enabled = True
            .LocalPorts = port
            .Name = "SOS-" & protocol.ToString & port
            .Protocol = protocol
            .RemoteAddresses = ""
        End With

        Return portrule
    End Function

    Private Function NewSQLRules() As Utility.Common.Rules

        Dim result As New Utility.Common.Rules
        Dim os As LocalHost = LocalHost.GetInstance
        Dim sqlservice As BELVONO.Framework.Core.Utility.NTService = Catalog.GetMainCatalog.Instance.NTService

        Dim sqlrule As Utility.Common.Rule

        If os.IsXP Then

            ' The rule is added before it is configured, so the returned collection holds the same
            ' object that the later settings change.
            Dim xprule As Utility.Common.RuleV5 = CType(result.Add(Utility.Common.RuleV5.NewAppRule), RuleV5)
            With xprule
                .IpVersion = NET_FW_IP_VERSION_.NET_FW_IP_VERSION_V4
                .Scope = NET_FW_SCOPE_.NET_FW_SCOPE_ALL
            End With
            sqlrule = xprule

        Else

            Dim vistarule As Utility.Common.RuleV6 = CType(result.Add(New RuleV6), RuleV6)
            With vistarule
                .Action = NET_FW_ACTION_.NET_FW_ACTION_ALLOW
                .Description = SQL_RULE_DESC
                .Direction = NET_FW_RULE_DIRECTION_.NET_FW_RULE_DIR_IN
                .EdgeTraversal = False
                .Grouping = ""
                .IcmpTypesAndCodes = Nothing
                .Interfaces = Nothing
                .InterfaceTypes = "ALL"
                .LocalAddresses = ""
                ' With no local ports and protocol Any, the application rule is not limited to any
                ' port.
                .LocalPorts = Nothing
                .Domain = True
                .Public_ = True
                .Private_ = True
                .Protocol = Utility.Common.Proto.Any
                .RemotePorts = ""
                .ServiceName = ""
            End With
            sqlrule = vistarule

        End If

        With sqlrule
            ' Requires the catalog's SQL service to be non-Nothing, which IsSQLServiceInstalled
            ' checks. The rule name becomes SOS- plus the service name.
            .ApplicationName = sqlservice.ImagePath.FullName
            .Enabled = True
            .Name = "SOS-" & sqlservice.ServiceName
            .RemoteAddresses = ""
        End With

        Return result

    End Function

    Public Function IsSQLServiceInstalled() As Boolean
        Dim sqlservice As BELVONO.Framework.Core.Utility.NTService = Catalog.GetMainCatalog.Instance.NTService
        Return Not sqlservice Is Nothing
    End Function

End Class
End Namespace
