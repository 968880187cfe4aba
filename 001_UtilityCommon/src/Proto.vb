''' <summary>
''' The IP protocol of a firewall rule. HOPOPT, TCP, UDP and Any carry the firewall's protocol
''' numbers. NULL is what an XP application rule reports (shown as an empty cell), and All asks
''' Rules.WherePortIs for rules of every protocol; neither is a protocol a rule can be saved with.
''' </summary>
Public Enum Proto
    All = -2
    NULL = -1
    HOPOPT = 0
    TCP = 6
    UDP = 17
    Any = 256
End Enum
