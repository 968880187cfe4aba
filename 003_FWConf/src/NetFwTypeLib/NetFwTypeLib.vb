' Declares local copies of the Windows Firewall COM enumerations. Each TypeIdentifier attribute
' ties its enum to the firewall type library, so the numbers must match the library.
Namespace NetFwTypeLib
<System.Runtime.InteropServices.TypeIdentifierAttribute("58fbcf7c-e7a9-467c-80b3-fc65e8fcca08", "NetFwTypeLib.NET_FW_ACTION_")>  _
Public Enum NET_FW_ACTION_
    NET_FW_ACTION_BLOCK = 0
    NET_FW_ACTION_ALLOW = 1
    ''' <summary>
    ''' In every enum here, the MAX member is one past the last real value, for example V4 0 through
    ''' ANY 2 gives MAX 3.
    ''' </summary>
    NET_FW_ACTION_MAX = 2
End Enum

<System.Runtime.InteropServices.TypeIdentifierAttribute("58fbcf7c-e7a9-467c-80b3-fc65e8fcca08", "NetFwTypeLib.NET_FW_IP_VERSION_")>  _
Public Enum NET_FW_IP_VERSION_
    NET_FW_IP_VERSION_V4 = 0
    NET_FW_IP_VERSION_V6 = 1
    NET_FW_IP_VERSION_ANY = 2
    NET_FW_IP_VERSION_MAX = 3
End Enum

<System.Runtime.InteropServices.TypeIdentifierAttribute("58fbcf7c-e7a9-467c-80b3-fc65e8fcca08", "NetFwTypeLib.NET_FW_RULE_DIRECTION_")>  _
Public Enum NET_FW_RULE_DIRECTION_
    ''' <summary>
    ''' Direction starts at 1, unlike the other enums, which start at 0.
    ''' </summary>
    NET_FW_RULE_DIR_IN = 1
    NET_FW_RULE_DIR_OUT = 2
    NET_FW_RULE_DIR_MAX = 3
End Enum

<System.Runtime.InteropServices.TypeIdentifierAttribute("58fbcf7c-e7a9-467c-80b3-fc65e8fcca08", "NetFwTypeLib.NET_FW_SCOPE_")>  _
Public Enum NET_FW_SCOPE_
    NET_FW_SCOPE_ALL = 0
    NET_FW_SCOPE_LOCAL_SUBNET = 1
    NET_FW_SCOPE_CUSTOM = 2
    NET_FW_SCOPE_MAX = 3
End Enum

End Namespace
