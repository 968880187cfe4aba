' Stand-in for the Windows Firewall objects that the code creates by ProgId (CreateObject finds
' these classes by their ProgId attribute). The firewall's state, that is the rules of the newer
' API and the XP profile's authorized applications and open ports, is kept in one file, so
' what one run saves the next one lists. NETFW_STANDIN_FILE names that file; by default it is
' netfw-standin.dat in the user's temporary folder.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' The firewall's state as the file keeps it; every change loads it, changes it and writes it back.
''' </summary>
<Serializable>
Public Class FirewallState
    Public Rules As New List(Of FwRule)
    Public AuthorizedApplications As New List(Of FwAuthorizedApplication)
    Public OpenPorts As New List(Of FwOpenPort)

    Private Shared ReadOnly Formatter As New BinaryFormatter

    Public Shared ReadOnly Property FileName As String
        Get
            Dim name As String = Environment.GetEnvironmentVariable("NETFW_STANDIN_FILE")
            If String.IsNullOrEmpty(name) Then name = Path.Combine(Path.GetTempPath(), "netfw-standin.dat")
            Return name
        End Get
    End Property

    Public Shared Function Load() As FirewallState
        If Not File.Exists(FileName) Then Return New FirewallState
        Using stream As FileStream = File.OpenRead(FileName)
            Return DirectCast(Formatter.Deserialize(stream), FirewallState)
        End Using
    End Function

    Public Sub Save()
        Using stream As FileStream = File.Create(FileName)
            Formatter.Serialize(stream, Me)
        End Using
    End Sub
End Class

''' <summary>
''' One list of the state: enumerating reads the file, Add and Remove change it.
''' </summary>
Public MustInherit Class FirewallList(Of T) : Implements IEnumerable
    Protected MustOverride Function Items(ByVal state As FirewallState) As List(Of T)

    Protected Sub AddItem(ByVal item As T)
        Dim state As FirewallState = FirewallState.Load()
        Items(state).Add(item)
        state.Save()
    End Sub

    ''' <summary>
    ''' Removes the first item that matches; with none, nothing changes.
    ''' </summary>
    Protected Sub RemoveItem(ByVal match As Predicate(Of T))
        Dim state As FirewallState = FirewallState.Load()
        Dim index As Integer = Items(state).FindIndex(match)
        If index < 0 Then Return
        Items(state).RemoveAt(index)
        state.Save()
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Items(FirewallState.Load()).GetEnumerator()
    End Function
End Class

<ProgId("HNetCfg.FwRule"), Serializable>
Public Class FwRule : Implements INetFwRule
    Public Property Name As String Implements INetFwRule.Name
    Public Property Description As String Implements INetFwRule.Description
    Public Property ApplicationName As String Implements INetFwRule.ApplicationName
    Public Property serviceName As String Implements INetFwRule.serviceName
    Public Property Protocol As Integer Implements INetFwRule.Protocol
    Public Property LocalPorts As String Implements INetFwRule.LocalPorts
    Public Property RemotePorts As String Implements INetFwRule.RemotePorts
    Public Property LocalAddresses As String Implements INetFwRule.LocalAddresses
    Public Property RemoteAddresses As String Implements INetFwRule.RemoteAddresses
    Public Property IcmpTypesAndCodes As String Implements INetFwRule.IcmpTypesAndCodes
    Public Property Direction As NET_FW_RULE_DIRECTION_ Implements INetFwRule.Direction
    Public Property Interfaces As Object Implements INetFwRule.Interfaces
    Public Property InterfaceTypes As String Implements INetFwRule.InterfaceTypes
    Public Property Enabled As Boolean Implements INetFwRule.Enabled
    Public Property Grouping As String Implements INetFwRule.Grouping
    Public Property Profiles As Integer Implements INetFwRule.Profiles
    Public Property EdgeTraversal As Boolean Implements INetFwRule.EdgeTraversal
    Public Property Action As NET_FW_ACTION_ Implements INetFwRule.Action
End Class

''' <summary>
''' The rules of the newer API; Remove takes the first rule of that name.
''' </summary>
Public Class FwRules : Inherits FirewallList(Of FwRule) : Implements INetFwRules
    Protected Overrides Function Items(ByVal state As FirewallState) As List(Of FwRule)
        Return state.Rules
    End Function

    Public Sub Add(ByVal rule As INetFwRule) Implements INetFwRules.Add
        AddItem(DirectCast(rule, FwRule))
    End Sub

    Public Sub Remove(ByVal name As String) Implements INetFwRules.Remove
        RemoveItem(Function(r) r.Name = name)
    End Sub
End Class

<ProgId("HNetCfg.FwPolicy2")>
Public Class FwPolicy2 : Implements INetFwPolicy2
    Public ReadOnly Property Rules As INetFwRules Implements INetFwPolicy2.Rules
        Get
            Return New FwRules
        End Get
    End Property
End Class

<ProgId("HNetCfg.FWOpenPort"), Serializable>
Public Class FwOpenPort : Implements INetFwOpenPort
    Public Property Name As String Implements INetFwOpenPort.Name
    Public Property IpVersion As NET_FW_IP_VERSION_ Implements INetFwOpenPort.IpVersion
    Public Property Protocol As NET_FW_IP_PROTOCOL_ Implements INetFwOpenPort.Protocol
    Public Property Port As Integer Implements INetFwOpenPort.Port
    Public Property Scope As NET_FW_SCOPE_ Implements INetFwOpenPort.Scope
    Public Property RemoteAddresses As String Implements INetFwOpenPort.RemoteAddresses
    Public Property Enabled As Boolean Implements INetFwOpenPort.Enabled

    ''' <summary>
    ''' Only the system's own ports are built in, and this firewall holds only ports added to it.
    ''' </summary>
    Public ReadOnly Property BuiltIn As Boolean Implements INetFwOpenPort.BuiltIn
        Get
            Return False
        End Get
    End Property
End Class

Public Class FwOpenPorts : Inherits FirewallList(Of FwOpenPort) : Implements INetFwOpenPorts
    Protected Overrides Function Items(ByVal state As FirewallState) As List(Of FwOpenPort)
        Return state.OpenPorts
    End Function

    Public Sub Add(ByVal port As INetFwOpenPort) Implements INetFwOpenPorts.Add
        AddItem(DirectCast(port, FwOpenPort))
    End Sub

    Public Sub Remove(ByVal portNumber As Integer, ByVal ipProtocol As NET_FW_IP_PROTOCOL_) Implements INetFwOpenPorts.Remove
        RemoveItem(Function(p) p.Port = portNumber AndAlso p.Protocol = ipProtocol)
    End Sub
End Class

<ProgId("HNetCfg.FwAuthorizedApplication"), Serializable>
Public Class FwAuthorizedApplication : Implements INetFwAuthorizedApplication
    Public Property Name As String Implements INetFwAuthorizedApplication.Name
    Public Property ProcessImageFileName As String Implements INetFwAuthorizedApplication.ProcessImageFileName
    Public Property IpVersion As NET_FW_IP_VERSION_ Implements INetFwAuthorizedApplication.IpVersion
    Public Property Scope As NET_FW_SCOPE_ Implements INetFwAuthorizedApplication.Scope
    Public Property RemoteAddresses As String Implements INetFwAuthorizedApplication.RemoteAddresses
    Public Property Enabled As Boolean Implements INetFwAuthorizedApplication.Enabled
End Class

''' <summary>
''' The XP profile's applications; Remove takes the one with that program file, whatever its case.
''' </summary>
Public Class FwAuthorizedApplications : Inherits FirewallList(Of FwAuthorizedApplication) : Implements INetFwAuthorizedApplications
    Protected Overrides Function Items(ByVal state As FirewallState) As List(Of FwAuthorizedApplication)
        Return state.AuthorizedApplications
    End Function

    Public Sub Add(ByVal app As INetFwAuthorizedApplication) Implements INetFwAuthorizedApplications.Add
        AddItem(DirectCast(app, FwAuthorizedApplication))
    End Sub

    Public Sub Remove(ByVal imageFileName As String) Implements INetFwAuthorizedApplications.Remove
        RemoveItem(Function(a) String.Equals(a.ProcessImageFileName, imageFileName, StringComparison.OrdinalIgnoreCase))
    End Sub
End Class

''' <summary>
''' The XP firewall's manager. This firewall has one local policy with one current profile, so the
''' manager serves as both.
''' </summary>
<ProgId("HNetCfg.FwMgr")>
Public Class FwMgr : Implements INetFwMgr, INetFwPolicy, INetFwProfile
    Public ReadOnly Property LocalPolicy As INetFwPolicy Implements INetFwMgr.LocalPolicy
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property CurrentProfile As INetFwProfile Implements INetFwPolicy.CurrentProfile
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property AuthorizedApplications As INetFwAuthorizedApplications Implements INetFwProfile.AuthorizedApplications
        Get
            Return New FwAuthorizedApplications
        End Get
    End Property

    Public ReadOnly Property GloballyOpenPorts As INetFwOpenPorts Implements INetFwProfile.GloballyOpenPorts
        Get
            Return New FwOpenPorts
        End Get
    End Property
End Class
