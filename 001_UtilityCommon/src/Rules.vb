Imports BELVONO.Framework.Core.Utility
''' <summary>
''' A set of firewall rules: those the firewall holds (GetRules), a selection of them, or new
''' rules to save.
''' </summary>
Public Class Rules : Inherits CollectionBase

    ''' <summary>
    ''' Every rule the firewall holds: on XP the current profile's authorized applications and
    ''' globally open ports as RuleV5, elsewhere the rules of the newer firewall as RuleV6.
    ''' </summary>
    Public Shared Function GetRules() As Rules
        Return GetRules(LocalHost.GetInstance.IsXP)
    End Function

    Public Shared Function GetRules(ByVal xp As Boolean) As Rules
        Dim result As New Rules
        If xp Then
            Dim profile As NetFwTypeLib.INetFwProfile = INetFW.GetINetFwProfile
            For Each app As NetFwTypeLib.INetFwAuthorizedApplication In profile.AuthorizedApplications
                result.Add(New RuleV5(app))
            Next
            For Each port As NetFwTypeLib.INetFwOpenPort In profile.GloballyOpenPorts
                result.Add(New RuleV5(port))
            Next
        Else
            For Each rule As NetFwTypeLib.INetFwRule In INetFW.GetINetFwRules
                result.Add(New RuleV6(rule, result))
            Next
        End If
        Return result
    End Function

    ''' <summary>
    ''' The rules whose program file has this name, compared case-insensitively.
    ''' </summary>
    Public Function WhereProgramIs(ByVal fileName As String) As Rules
        Dim result As New Rules
        For Each r As Rule In Me
            If r.ApplicationFile IsNot Nothing AndAlso r.ApplicationFile.Name.ToLower = fileName.ToLower Then result.Add(r)
        Next
        Return result
    End Function

    ''' <summary>
    ''' The rules that open this port for this protocol; Proto.All takes every protocol.
    ''' </summary>
    Public Function WherePortIs(ByVal port As Integer, ByVal protocol As Proto) As Rules
        Dim result As New Rules
        For Each r As Rule In Me
            If r.ContainsPort(port) AndAlso (protocol = Proto.All OrElse r.Protocol = protocol) Then result.Add(r)
        Next
        Return result
    End Function

    Public Function Add(ByVal r As Rule) As Rule
        List.Add(r)
        Return r
    End Function

    Public Sub Add(ByVal rs As Rules)
        For Each r As Rule In rs
            Add(r)
        Next
    End Sub

    ''' <summary>
    ''' Saves each rule in turn; an invalid rule stops the rest with BrokenRuleException.
    ''' </summary>
    Public Sub Save()
        For Each r As Rule In Me
            r.Save()
        Next
    End Sub

    ''' <summary>
    ''' Removes each rule from the firewall: a RuleV6 by its name, an XP application by its
    ''' program file and an XP port by its number and protocol.
    ''' </summary>
    Public Sub Delete()
        For Each r As Rule In Me
            If TypeOf r Is RuleV5 AndAlso DirectCast(r, RuleV5).IsAppRule Then
                INetFW.GetINetFwProfile.AuthorizedApplications.Remove(r.ApplicationName)
            ElseIf TypeOf r Is RuleV5 Then
                INetFW.GetINetFwProfile.GloballyOpenPorts.Remove(CInt(r.LocalPorts), CType(r.Protocol, NetFwTypeLib.NET_FW_IP_PROTOCOL_))
            Else
                INetFW.GetINetFwRules.Remove(r.Name)
            End If
        Next
    End Sub

    ''' <summary>
    ''' True when both hold the same rule objects, whatever their order or repeats.
    ''' </summary>
    Public Overloads Function Equals(ByVal other As Rules) As Boolean
        For Each r As Rule In Me
            If Not other.List.Contains(r) Then Return False
        Next
        For Each r As Rule In other
            If Not List.Contains(r) Then Return False
        Next
        Return True
    End Function

End Class
