' Contract for sized objects that can copy themselves to a FileSystemObject and raise AfterCopy
' with the source and destination.
Namespace Utility
    Public Interface ICopyable
        Inherits ISizable

        Delegate Sub AfterCopyEventHandler(ByVal src As ICopyable, ByVal dst As FileSystemObject)
        Event AfterCopy As AfterCopyEventHandler

        Sub CopyTo(ByVal fso As FileSystemObject)
        Sub CopyTo(ByVal fso As FileSystemObject, overwrite As Boolean)
        Function Exists(Optional refresh As Boolean = False) As Boolean

    End Interface
End Namespace
