' Holds the settings that firewall rule wrappers share: application path, enabled flag, name,
' local ports, remote addresses and protocol. Subclasses supply Save and the validity checks.
' Callers set the properties, check IsValid or BrokenRules through IBreakable, then call the
' subclass's Save. LocalPorts is kept as raw comma-separated text, and LocalPortsArray expands it
' into numbers on every read. ContainsPort and ContainsPorts search that expansion. On XP the
' Protocol getter casts the instance to RuleV5.
Imports BELVONO.Framework.Core.Utility
Public MustInherit Class Rule : Implements IBreakable
    Private mappName As String
    Private menabled As Boolean
    Private mname As String = ""
    Private mlocalPorts As String
    Private mremoteAddresses As String = ""
    Private mprotocol As Proto

    ''' <summary>
    ''' Save changes
    ''' </summary>
    ''' <remarks></remarks>
    Public MustOverride Sub Save()

    Public Property ApplicationName As String
        Get
            ' Trims and lower-cases on every read while the raw text stays stored; the ?. operator
            ' lets Nothing pass through unchanged, so ApplicationFile treats it as empty.
            Return Me.mappName?.Trim().ToLower()
        End Get
        Set(ByVal value As String)
            Me.mappName = value
        End Set
    End Property

    Public Property Enabled As Boolean
        Get
            Return Me.menabled
        End Get
        Set(ByVal value As Boolean)
            Me.menabled = value
        End Set
    End Property

    Public Property Name As String
        Get
            Return Me.mname
        End Get
        Set(ByVal value As String)
            Me.mname = value
        End Set
    End Property

    Public Property LocalPorts As String
        Get
            Return Me.mlocalPorts
        End Get
        Set(ByVal value As String)
            Me.mlocalPorts = value
        End Set
    End Property

    Public Property RemoteAddresses As String
        Get
            Return Me.mremoteAddresses
        End Get
        Set(ByVal value As String)
            Me.mremoteAddresses = value
        End Set
    End Property

    Public Overloads Property Protocol() As Proto
        Get
            ' On XP the instance is cast to RuleV5 to ask IsAppRule, so this path needs the rule
            ' to be a RuleV5.
            Dim rule As RuleV5
            If LocalHost.GetInstance().IsXP Then
                rule = DirectCast(Me, RuleV5)

                '// If XP and rule is for an application and protocol is set to 0 then return NULL
                If (Me.mprotocol = Proto.HOPOPT And rule.IsAppRule) Then Return Proto.NULL
            End If

            Return Me.mprotocol
        End Get
        Set(ByVal value As Proto)
            Me.mprotocol = value
        End Set
    End Property

    Public ReadOnly Property ApplicationFile() As System.IO.FileInfo
        Get
            ' Built from the trimmed, lower-cased name, so a relative name resolves against the
            ' process's current directory; a null or empty name gives Nothing.
            If Not String.IsNullOrEmpty(ApplicationName) Then Return New System.IO.FileInfo(ApplicationName)
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Contains a true representation of whether the object is valid
    ''' </summary>
    ''' <remarks></remarks>
    Public MustOverride ReadOnly Property IsValid() As Boolean Implements IBreakable.IsValid

    ''' <summary>
    ''' Contains rule or reason this object is invalid 
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property BrokenRules() As ArrayList Implements IBreakable.BrokenRules
        Get
            ' The base reports no broken rules and returns a new empty list on each read.
            Return New ArrayList
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds LocalPortsArray on every call and stops at the first match; because unparsable
    ''' entries become 0, ContainsPort(0) is True whenever LocalPorts holds one.
    ''' </summary>
    Public Function ContainsPort(ByVal port As Integer) As Boolean
        Dim myPort As Integer
        For Each myPort In Me.LocalPortsArray()
            If myPort = port Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' True if any given port matches; an empty array gives False, and LocalPorts is reparsed once
    ''' per element.
    ''' </summary>
    Public Function ContainsPorts(ByVal ports As Integer()) As Boolean
        Dim myPort As Integer
        For Each myPort In ports
            If Me.ContainsPort(myPort) Then
                Return True
            End If
        Next
        Return False
    End Function

    Public ReadOnly Property LocalPortsArray() As Integer()
        Get
            Dim isNumber As Boolean
            Dim i As Integer
            If String.IsNullOrEmpty(LocalPorts) Then Return New Integer() {}
            ' Example: "80,100-102,http" yields 80, 100, 101, 102, 0. Ranges are inclusive, and a
            ' reversed range such as "5-3" adds nothing. An item whose text before the dash is not
            ' a number goes whole to ResolvePort and becomes 0.
            Dim ports As String() = Me.LocalPorts.Split(New Char() {","c})
            Dim portList As New ArrayList
            Dim lastIndex As Integer = ports.Length - 1
            Dim index As Integer = 0
            Do While (index <= lastIndex)
                Dim range As String() = ports(index).Split(New Char() {"-"c})
                If (range.Length > 1) Then
                    Dim port As String = range(0)
                    isNumber = Int32.TryParse(port, Nothing)
                    If (isNumber = True) Then
                        Dim from As Integer = CInt(range(0))
                        Dim [to] As Integer = CInt(range(1))
                        For i = from To [to]
                            portList.Add(i)
                        Next
                    Else
                        portList.Add(Me.ResolvePort(ports(index)))
                    End If
                Else
                    portList.Add(Me.ResolvePort(ports(index)))
                End If
                index += 1
            Loop
            Dim portArray As Integer() = New Integer((portList.Count - 1)) {}
            ' Copies the boxed entries into a typed array in input order, keeping duplicates such
            ' as the two in "80,80".
            For i = 0 To portList.Count - 1
                portArray(i) = CInt(portList(i))
            Next
            Return portArray
        End Get
    End Property

    ''' <summary>
    ''' Service names, blanks and values beyond the 32-bit range all fail TryParse and map to 0.
    ''' </summary>
    Private Function ResolvePort(ByVal port As String) As Integer
        Dim isNumber As Boolean = False

        isNumber = Int32.TryParse(port, Nothing)

        If (isNumber = True) Then Return CInt(port)
        Return 0
    End Function

End Class
