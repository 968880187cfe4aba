' Wraps a path string and classifies it with simple text tests, while Exists, IsFile and IsFolder
' ask the file system.
Imports System.IO

Namespace Utility
Public Class PathString

    Private mpath As String
    Sub New(ByVal path As String)
        mpath = path
    End Sub

    Public ReadOnly Property IsUNC() As Boolean
        Get
            Return mpath.StartsWith("\\")
        End Get
    End Property

    Public ReadOnly Property IsURI() As Boolean
        Get
            Return mpath.Contains("://")
        End Get
    End Property

    Public ReadOnly Property IsDOS() As Boolean
        Get
            Return mpath.Contains(":\")
        End Get
    End Property

    Public ReadOnly Property IsNT() As Boolean
        Get
            ' A path rooted at "/" is this machine's own local form under Mono.
            Return IsDOS OrElse IsUNC OrElse mpath.StartsWith("/")
        End Get
    End Property

    Public ReadOnly Property Exists() As Boolean
        Get
            ' True for an existing file or folder; a path that is missing or can't be reached
            ' gives False.
            Return IsFile OrElse IsFolder
        End Get
    End Property

    Public ReadOnly Property IsFolder() As Boolean
        Get
            Return Directory.Exists(mpath)
        End Get
    End Property
    Public ReadOnly Property IsFile() As Boolean
        Get
            Return System.IO.File.Exists(mpath)
        End Get
    End Property

End Class
End Namespace
