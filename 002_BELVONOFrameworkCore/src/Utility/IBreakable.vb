Namespace Utility
#Region " Interface IBreakable "
    ''' <summary>
    ''' The members use an untyped ArrayList, so callers must cast each broken rule themselves.
    ''' </summary>
    Public Interface IBreakable
        'Do not use Generics to keep this interface compatible with .NET 1.1 and 1.0
        ReadOnly Property BrokenRules As ArrayList
        ReadOnly Property IsValid As Boolean
    End Interface
#End Region
End Namespace
