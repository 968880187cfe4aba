''' <summary>
''' Creates the Windows Firewall objects by ProgId: the XP firewall's manager, open ports and
''' authorized applications, and the newer firewall's policy.
''' </summary>
Public Class INetFW

    Public Shared Function NewPort() As NetFwTypeLib.INetFwOpenPort
        Return DirectCast(CreateObject("HNetCfg.FWOpenPort"), NetFwTypeLib.INetFwOpenPort)
    End Function

    Public Shared Function NewAuthorizedApp() As NetFwTypeLib.INetFwAuthorizedApplication
        Return DirectCast(CreateObject("HNetCfg.FwAuthorizedApplication"), NetFwTypeLib.INetFwAuthorizedApplication)
    End Function

    ''' <summary>
    ''' The XP firewall's current profile, which holds its authorized applications and open ports.
    ''' </summary>
    Public Shared Function GetINetFwProfile() As NetFwTypeLib.INetFwProfile
        Dim manager As NetFwTypeLib.INetFwMgr = DirectCast(CreateObject("HNetCfg.FwMgr"), NetFwTypeLib.INetFwMgr)
        Return manager.LocalPolicy.CurrentProfile
    End Function

    ''' <summary>
    ''' The rules of the newer firewall.
    ''' </summary>
    Public Shared Function GetINetFwRules() As NetFwTypeLib.INetFwRules
        Dim policy As NetFwTypeLib.INetFwPolicy2 = DirectCast(CreateObject("HNetCfg.FwPolicy2"), NetFwTypeLib.INetFwPolicy2)
        Return policy.Rules
    End Function

End Class
