' Contract for reporting a size in bytes and in larger units; each member takes an optional
' refresh flag that defaults to False.
Namespace Utility
    Public Interface ISizable
        Function Length(Optional refresh As Boolean = False) As Long
        Function Kilobytes(Optional refresh As Boolean = False) As Double
        Function Megabytes(Optional refresh As Boolean = False) As Double
        Function Gigabytes(Optional refresh As Boolean = False) As Double
        Function Terabytes(Optional refresh As Boolean = False) As Double
    End Interface

End Namespace
