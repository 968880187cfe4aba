' Stand-in for the Windows Firewall type library (NetFwTypeLib), which these machines lack: the
' interfaces and enums that 001_UtilityCommon and 003_FWConf use, with only the members they call.
' Enum values follow the type library; Firewall.vb holds the objects behind the interfaces. The
' first four enums repeat 003's NetFwTypeLib/NetFwTypeLib.vb without its TypeIdentifier attributes:
' the compiler does not take embedded interop types from a referenced assembly.

Public Enum NET_FW_ACTION_
    NET_FW_ACTION_BLOCK = 0
    NET_FW_ACTION_ALLOW = 1
    NET_FW_ACTION_MAX = 2
End Enum

Public Enum NET_FW_IP_VERSION_
    NET_FW_IP_VERSION_V4 = 0
    NET_FW_IP_VERSION_V6 = 1
    NET_FW_IP_VERSION_ANY = 2
    NET_FW_IP_VERSION_MAX = 3
End Enum

Public Enum NET_FW_RULE_DIRECTION_
    NET_FW_RULE_DIR_IN = 1
    NET_FW_RULE_DIR_OUT = 2
    NET_FW_RULE_DIR_MAX = 3
End Enum

Public Enum NET_FW_SCOPE_
    NET_FW_SCOPE_ALL = 0
    NET_FW_SCOPE_LOCAL_SUBNET = 1
    NET_FW_SCOPE_CUSTOM = 2
    NET_FW_SCOPE_MAX = 3
End Enum

Public Enum NET_FW_IP_PROTOCOL_
    NET_FW_IP_PROTOCOL_TCP = 6
    NET_FW_IP_PROTOCOL_UDP = 17
    NET_FW_IP_PROTOCOL_ANY = 256
End Enum

Public Enum NET_FW_PROFILE_TYPE2_
    NET_FW_PROFILE2_DOMAIN = 1
    NET_FW_PROFILE2_PRIVATE = 2
    NET_FW_PROFILE2_PUBLIC = 4
End Enum

''' <summary>A rule of the newer firewall API (HNetCfg.FwRule).</summary>
Public Interface INetFwRule
    Property Name As String
    Property Description As String
    Property ApplicationName As String
    Property serviceName As String
    Property Protocol As Integer
    Property LocalPorts As String
    Property RemotePorts As String
    Property LocalAddresses As String
    Property RemoteAddresses As String
    Property IcmpTypesAndCodes As String
    Property Direction As NET_FW_RULE_DIRECTION_
    Property Interfaces As Object
    Property InterfaceTypes As String
    Property Enabled As Boolean
    Property Grouping As String
    Property Profiles As Integer
    Property EdgeTraversal As Boolean
    Property Action As NET_FW_ACTION_
End Interface

Public Interface INetFwRules : Inherits IEnumerable
    Sub Add(ByVal rule As INetFwRule)
    Sub Remove(ByVal name As String)
End Interface

Public Interface INetFwPolicy2
    ReadOnly Property Rules As INetFwRules
End Interface

''' <summary>A globally open port of the XP firewall (HNetCfg.FWOpenPort).</summary>
Public Interface INetFwOpenPort
    Property Name As String
    Property IpVersion As NET_FW_IP_VERSION_
    Property Protocol As NET_FW_IP_PROTOCOL_
    Property Port As Integer
    Property Scope As NET_FW_SCOPE_
    Property RemoteAddresses As String
    Property Enabled As Boolean
    ReadOnly Property BuiltIn As Boolean
End Interface

Public Interface INetFwOpenPorts : Inherits IEnumerable
    Sub Add(ByVal port As INetFwOpenPort)
    Sub Remove(ByVal portNumber As Integer, ByVal ipProtocol As NET_FW_IP_PROTOCOL_)
End Interface

''' <summary>An application the XP firewall admits (HNetCfg.FwAuthorizedApplication).</summary>
Public Interface INetFwAuthorizedApplication
    Property Name As String
    Property ProcessImageFileName As String
    Property IpVersion As NET_FW_IP_VERSION_
    Property Scope As NET_FW_SCOPE_
    Property RemoteAddresses As String
    Property Enabled As Boolean
End Interface

Public Interface INetFwAuthorizedApplications : Inherits IEnumerable
    Sub Add(ByVal app As INetFwAuthorizedApplication)
    Sub Remove(ByVal imageFileName As String)
End Interface

Public Interface INetFwProfile
    ReadOnly Property AuthorizedApplications As INetFwAuthorizedApplications
    ReadOnly Property GloballyOpenPorts As INetFwOpenPorts
End Interface

Public Interface INetFwPolicy
    ReadOnly Property CurrentProfile As INetFwProfile
End Interface

''' <summary>The XP firewall's manager (HNetCfg.FwMgr).</summary>
Public Interface INetFwMgr
    ReadOnly Property LocalPolicy As INetFwPolicy
End Interface
