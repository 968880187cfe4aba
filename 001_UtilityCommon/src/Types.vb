' Wraps the two Windows Firewall COM models as concrete Rule types: RuleV5 over the
' authorized-application and open-port objects, and RuleV6 over INetFwRule. Each constructor
' copies the COM object's values into the Rule properties. Callers then edit those properties, and
' Save writes them back onto the held COM object. RuleV5 learns its kind from which COM object it
' holds. RuleV6 checks BrokenRules before saving and creates a new COM rule when it holds none. It
' keeps the domain, private and public flags as bits of one private Profiles mask.
Imports BELVONO.Framework.Core.Utility
Public Class RuleV5 : Inherits Rule : Implements IBreakable
    Private mapp As NetFwTypeLib.INetFwAuthorizedApplication = Nothing
    Private mport As NetFwTypeLib.INetFwOpenPort = Nothing
    Private mbuiltin As Boolean
    Private mipVer As NetFwTypeLib.NET_FW_IP_VERSION_
    Private mscope As NetFwTypeLib.NET_FW_SCOPE_

    ''' <summary>
    ''' Both factories pass init False, so the new COM object's values are not copied in and the
    ''' wrapper starts from its field defaults until Save writes them out.
    ''' </summary>
    Public Shared Function NewPortRule() As RuleV5
        Return New RuleV5(INetFW.NewPort, False)
    End Function

    Public Shared Function NewAppRule() As RuleV5
        Return New RuleV5(INetFW.NewAuthorizedApp, False)
    End Function

    ''' <summary>
    ''' The COM object is kept for Save in every case; Builtin is set only here, from the port's own
    ''' flag, and has no setter.
    ''' </summary>
    Public Sub New(ByVal port As NetFwTypeLib.INetFwOpenPort, Optional ByVal init As Boolean = True)
        Me.mport = port
        If Not init Then Return
        With Me
            .mbuiltin = port.BuiltIn
            .Enabled = port.Enabled
            .IpVersion = port.IpVersion
            .LocalPorts = port.Port
            .Name = port.Name
            ' The COM protocol value is converted to Proto by its number, so both enumerations
            ' must agree on values.
            .Protocol = CType(port.Protocol, Proto)
            .RemoteAddresses = port.RemoteAddresses
            .Scope = port.Scope
        End With
    End Sub

    ''' <summary>
    ''' Neither ports nor protocol are copied for applications, so LocalPorts stays Nothing and
    ''' Protocol keeps its default, the case the base Protocol getter turns into Proto.NULL on XP.
    ''' </summary>
    Public Sub New(ByVal app As NetFwTypeLib.INetFwAuthorizedApplication, Optional ByVal init As Boolean = True)
        Me.mapp = app
        If Not init Then Return
        With Me
            .Enabled = app.Enabled
            .Name = app.Name
            .ApplicationName = app.ProcessImageFileName
            .RemoteAddresses = app.RemoteAddresses
            .IpVersion = app.IpVersion
            .Scope = app.Scope
        End With
    End Sub

    ''' <summary>
    ''' The branch depends on which COM object is held: app rules go to AuthorizedApplications and
    ''' port rules to GloballyOpenPorts, and a wrapper holding neither writes nothing. IpVersion is
    ''' not written in either branch.
    ''' </summary>
    Public Overrides Sub Save()
        Dim profile = INetFW.GetINetFwProfile

        If IsAppRule Then
            With Me.mapp
                .Enabled = Me.Enabled
                .Name = Me.Name
                .ProcessImageFileName = Me.ApplicationName
                .RemoteAddresses = Me.RemoteAddresses
                .Scope = Me.Scope
            End With
            ' The held object is added on every Save, whether it was created by a factory or read
            ' from the firewall.
            profile.AuthorizedApplications.Add(Me.mapp)
        ElseIf IsPortRule Then
            With mport
                .Enabled = Me.Enabled
                .Name = Name
                ' A port rule must hold a single numeric port here; a list, a range or an
                ' empty value makes Integer.Parse throw.
                .Port = Integer.Parse(Me.LocalPorts)
                ' The value comes through Rule's Protocol getter and is converted back to the COM
                ' enumeration by number.
                .Protocol = CType(Me.Protocol, NetFwTypeLib.NET_FW_IP_PROTOCOL_)
                .RemoteAddresses = Me.RemoteAddresses
                .Scope = Me.Scope
            End With
            profile.GloballyOpenPorts.Add(Me.mport)
        End If
    End Sub

    Public ReadOnly Property IsAppRule() As Boolean
        Get
            Return Me.mapp IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property IsPortRule() As Boolean
        Get
            Return Me.mport IsNot Nothing
        End Get
    End Property

    Private Sub DemandApp()
        ' Throws a plain Exception when no authorized-application object is held; DemandPort does
        ' the same for port objects.
        If Not IsAppRule Then Throw New Exception("Operation invalid for non-app rule")
    End Sub

    Private Sub DemandPort()
        If Not IsPortRule Then Throw New Exception("Operation invalid for non-port rule")
    End Sub

    Public ReadOnly Property Builtin() As Boolean
        Get
            Return Me.mbuiltin
        End Get
    End Property

    Public Property IpVersion() As NetFwTypeLib.NET_FW_IP_VERSION_
        Get
            Return Me.mipVer
        End Get
        Set(ByVal value As NetFwTypeLib.NET_FW_IP_VERSION_)
            Me.mipVer = value
        End Set
    End Property

    Public Property Scope() As NetFwTypeLib.NET_FW_SCOPE_
        Get
            Return Me.mscope
        End Get
        Set(ByVal value As NetFwTypeLib.NET_FW_SCOPE_)
            Me.mscope = value
        End Set
    End Property

    ''' <summary>
    ''' Contains a true representation of whether the object is valid
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property IsValid() As Boolean
        Get
            Return Me.BrokenRules.Count() = 0
        End Get
    End Property

    ''' <summary>
    ''' Contains rule or reason this object is invalid
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property BrokenRules() As ArrayList
        Get
            ' Only the base list is copied in, and it is empty, so RuleV5 never reports a broken
            ' rule and IsValid is always True.
            Dim rules As New ArrayList
            rules.AddRange(MyBase.BrokenRules)
            Return rules
        End Get
    End Property

End Class

Public Class RuleV6
    Inherits Rule
    Implements IBreakable

    Private mrule As NetFwTypeLib.INetFwRule = Nothing
    Private maction As NetFwTypeLib.NET_FW_ACTION_
    Private mdesc As String
    Private mdirection As NetFwTypeLib.NET_FW_RULE_DIRECTION_
    Private medge As Boolean

    ''' <summary>
    ''' These defaults apply to rules made with the parameterless constructor: no group, ICMP unset,
    ''' interface types "ALL", local addresses "*", and empty remote ports and service name.
    ''' </summary>
    Private mgrouping As String = ""
    Private micmpTypesAndCodes As String = Nothing
    Private minterfaces As Object
    Private minterfaceTypes As String = "ALL"
    Private mlocalAddresses As String = "*"
    ''' <summary>
    ''' Bit mask of NET_FW_PROFILE_TYPE2_ values; Domain, Private_ and Public_ each test or change
    ''' one bit.
    ''' </summary>
    Private mprofiles As Integer
    Private mremotePorts As String = ""
    Private mserviceName As String = ""

    ''' <summary>
    ''' Every COM field is copied, so the wrapper starts from the firewall's current values,
    ''' including an existing ICMP string and profile mask.
    ''' </summary>
    Public Sub New(ByVal rule As NetFwTypeLib.INetFwRule, ByVal rules As Rules)
        Me.mrule = rule

        With Me
            .Action = rule.Action
            .ApplicationName = rule.ApplicationName
            .Description = rule.Description
            .Direction = rule.Direction
            .EdgeTraversal = rule.EdgeTraversal
            .Enabled = rule.Enabled
            .Grouping = rule.Grouping
            .IcmpTypesAndCodes = rule.IcmpTypesAndCodes
            .Interfaces = rule.Interfaces
            .InterfaceTypes = rule.InterfaceTypes
            .LocalAddresses = rule.LocalAddresses
            .LocalPorts = rule.LocalPorts
            .Name = rule.Name
            .Profiles = rule.Profiles
            .Protocol = CType(rule.Protocol, Proto)
            .RemoteAddresses = rule.RemoteAddresses
            .RemotePorts = rule.RemotePorts
            .ServiceName = rule.serviceName
        End With
    End Sub

    Public Overrides Sub Save()
        BrokenRuleException.DemandValid("Saved failed", Me)

        ' Rules made with the parameterless constructor get a fresh firewall rule object here, which
        ' is added to the firewall at the end; a rule it holds already takes the values as they are
        ' written.
        Dim isNew As Boolean = Me.mrule Is Nothing
        If isNew Then Me.mrule = DirectCast(CreateObject("HNetCfg.FwRule"), NetFwTypeLib.INetFwRule)
        With mrule
            ' Protocol is assigned before the port fields below, which are written only for TCP
            ' and UDP, as BrokenRules also requires.
            .Protocol = Me.Protocol
            .Action = Me.Action
            ' Written only when ApplicationName has text, and then in its trimmed, lower-cased
            ' form.
            If ApplicationFile IsNot Nothing Then .ApplicationName = ApplicationName
            .Description = Me.Description
            .Direction = Me.Direction
            .EdgeTraversal = Me.EdgeTraversal
            .Enabled = Me.Enabled
            .Grouping = Me.Grouping
            ' Nothing leaves the COM rule's ICMP setting unchanged; blank text is listed by
            ' BrokenRules instead.
            If Me.IcmpTypesAndCodes IsNot Nothing Then .IcmpTypesAndCodes = Me.IcmpTypesAndCodes
            .Interfaces = Me.Interfaces
            .InterfaceTypes = Me.InterfaceTypes
            .LocalAddresses = Me.LocalAddresses
            ' For other protocols neither port field is touched; for TCP and UDP LocalPorts is
            ' written even when empty, RemotePorts only when it has text.
            Select Case Me.Protocol
                Case Proto.TCP, Proto.UDP
                    .LocalPorts = Me.LocalPorts
                    If Not String.IsNullOrEmpty(Me.RemotePorts) Then .RemotePorts = Me.RemotePorts
            End Select
            .RemoteAddresses = Me.RemoteAddresses
            .Name = Me.Name
            .Profiles = Me.Profiles
            ' An empty ServiceName leaves the COM rule's service untouched.
            If Not String.IsNullOrEmpty(Me.ServiceName) Then .serviceName = Me.ServiceName
        End With

        ' Only a rule created in this call is added to the firewall's collection; a held rule was
        ' already changed in place through the With block.
        If isNew Then INetFW.GetINetFwRules.Add(Me.mrule)
    End Sub

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Contains a true representation of whether the object is valid
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property IsValid() As Boolean Implements IBreakable.IsValid
        Get
            Return Me.BrokenRules.Count = 0
        End Get
    End Property

    ''' <summary>
    ''' Contains rule or reason this object is invalid
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property BrokenRules() As ArrayList Implements IBreakable.BrokenRules
        Get
            Dim list As New ArrayList
            ' The check is numeric, so any value from Proto.HOPOPT to Proto.Any passes, whether or
            ' not it is a named member.
            If (Me.Protocol < Proto.HOPOPT) Or (Me.Protocol > Proto.Any) Then
                list.Add("Protocol is invalid")
            End If
            ' Nothing is allowed and means unset; an empty or all-space string is reported.
            If (Me.IcmpTypesAndCodes IsNot Nothing) AndAlso (Me.IcmpTypesAndCodes.Trim.Length = 0) Then
                list.Add("IcmpTypesAndCodes must have value")
            End If

            ' Any port text with a protocol other than TCP or UDP is reported, for example
            ' LocalPorts "80" with Proto.HOPOPT.
            If (Me.Protocol <> Proto.TCP) And (Me.Protocol <> Proto.UDP) Then
                If ((Me.LocalPorts IsNot Nothing) AndAlso Me.LocalPorts.Length > 0) Then
                    list.Add("LocalPorts can't be set using selected protocol")
                End If
                If ((Me.RemotePorts IsNot Nothing) AndAlso Me.RemotePorts.Length > 0) Then
                    list.Add("RemotePorts can't be set using selected protocol")
                End If
            End If

            ' Runs only when ApplicationName has text, and reports the fully resolved path that
            ' was missing.
            If (ApplicationFile IsNot Nothing) AndAlso (Not ApplicationFile.Exists) Then
                list.Add("The application file does not exist: " + ApplicationFile.FullName)
            End If

            Return list
        End Get
    End Property

    ''' <summary>
    ''' Reads the profile's current flag first, so setting a set bit or clearing a clear one leaves
    ''' Profiles alone. That guard is what makes the Xor act as a clear: with Domain and Private
    ''' set, clearing Domain removes only its bit.
    ''' </summary>
    Private Sub SetProfiles(ByVal include As Boolean, ByVal profile As NetFwTypeLib.NET_FW_PROFILE_TYPE2_)
        Dim current As Boolean
        Select Case profile
            Case NetFwTypeLib.NET_FW_PROFILE_TYPE2_.NET_FW_PROFILE2_DOMAIN
                current = Me.Domain
            Case NetFwTypeLib.NET_FW_PROFILE_TYPE2_.NET_FW_PROFILE2_PRIVATE
                current = Me.Private_
            Case NetFwTypeLib.NET_FW_PROFILE_TYPE2_.NET_FW_PROFILE2_PUBLIC
                current = Me.Public_
            ' For any other profile value current stays False, so include ORs the value in and
            ' exclusion changes nothing.
            Case Else
        End Select

        If (include And current = False) Then
            Me.Profiles = Me.Profiles Or profile
        End If

        If ((Not include) And current) Then
            Me.Profiles = Me.Profiles Xor profile
        End If
    End Sub

    Public Property Domain() As Boolean
        Get
            Return ((Me.Profiles And NetFwTypeLib.NET_FW_PROFILE_TYPE2_.NET_FW_PROFILE2_DOMAIN) <> 0)
        End Get
        Set(ByVal value As Boolean)
            Me.SetProfiles(value, NetFwTypeLib.NET_FW_PROFILE_TYPE2_.NET_FW_PROFILE2_DOMAIN)
        End Set
    End Property

    Public Property Private_() As Boolean
        Get
            Return ((Me.Profiles And NetFwTypeLib.NET_FW_PROFILE_TYPE2_.NET_FW_PROFILE2_PRIVATE) <> 0)
        End Get
        Set(ByVal value As Boolean)
            Me.SetProfiles(value, NetFwTypeLib.NET_FW_PROFILE_TYPE2_.NET_FW_PROFILE2_PRIVATE)
        End Set
    End Property

    Public Property Public_() As Boolean
        Get
            Return ((Me.Profiles And NetFwTypeLib.NET_FW_PROFILE_TYPE2_.NET_FW_PROFILE2_PUBLIC) <> 0)
        End Get
        Set(ByVal value As Boolean)
            Me.SetProfiles(value, NetFwTypeLib.NET_FW_PROFILE_TYPE2_.NET_FW_PROFILE2_PUBLIC)
        End Set
    End Property

    Public Property Action() As NetFwTypeLib.NET_FW_ACTION_
        Get
            Return Me.maction
        End Get
        Set(ByVal value As NetFwTypeLib.NET_FW_ACTION_)
            Me.maction = value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return Me.mdesc
        End Get
        Set(ByVal value As String)
            Me.mdesc = value
        End Set
    End Property

    Public Property Direction() As NetFwTypeLib.NET_FW_RULE_DIRECTION_
        Get
            Return Me.mdirection
        End Get
        Set(ByVal value As NetFwTypeLib.NET_FW_RULE_DIRECTION_)
            Me.mdirection = value
        End Set
    End Property

    Public Property EdgeTraversal() As Boolean
        Get
            Return Me.medge
        End Get
        Set(ByVal value As Boolean)
            Me.medge = value
        End Set
    End Property

    Public Property Grouping() As String
        Get
            Return Me.mgrouping
        End Get
        Set(ByVal value As String)
            Me.mgrouping = value
        End Set
    End Property

    Public Property IcmpTypesAndCodes() As String
        Get
            Return Me.micmpTypesAndCodes
        End Get
        Set(ByVal value As String)
            Me.micmpTypesAndCodes = value
        End Set
    End Property

    Public Property Interfaces() As Object
        Get
            Return Me.minterfaces
        End Get
        Set(ByVal value As Object)
            Me.minterfaces = value
        End Set
    End Property

    Public Property InterfaceTypes() As String
        Get
            Return Me.minterfaceTypes
        End Get
        Set(ByVal value As String)
            Me.minterfaceTypes = value
        End Set
    End Property

    Public Property LocalAddresses() As String
        Get
            Return Me.mlocalAddresses
        End Get
        Set(ByVal value As String)
            Me.mlocalAddresses = value
        End Set
    End Property

    ''' <summary>
    ''' Private, so profiles change only through Domain, Private_ and Public_ or the value copied
    ''' from the COM rule.
    ''' </summary>
    Private Property Profiles() As Integer
        Get
            Return Me.mprofiles
        End Get
        Set(ByVal value As Integer)
            Me.mprofiles = value
        End Set
    End Property

    Public Property RemotePorts() As String
        Get
            Return Me.mremotePorts
        End Get
        Set(ByVal value As String)
            Me.mremotePorts = value
        End Set
    End Property

    Public Property ServiceName() As String
        Get
            Return Me.mserviceName
        End Get
        Set(ByVal value As String)
            Me.mserviceName = value
        End Set
    End Property

End Class
