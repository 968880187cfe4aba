' Keeps an ordered list of RegistryPath objects and applies Delete or Backup to each one in
' insertion order. Every Add overload ends in Add(RegistryPath), which appends the object itself.
' The overloads that take a directory first set it as that path's BackupDirectory, so Backup
' writes BaseName.reg into it.
Imports BELVONO.Framework.Core.Utility
Imports BELVONO.Framework.Core.Utility.IO
Imports Microsoft.Win32
Namespace Utility
Public Class RegistryPaths
    Inherits CollectionBase

    Public Sub New(ByVal ParamArray regPaths() As String)
        For Each Path As String In regPaths
            Me.Add(Path)
        Next
    End Sub
    ''' <summary>
    ''' Sets the directory on the objects of regPaths themselves, which then sit in both
    ''' collections; it returns regPaths, not this collection.
    ''' </summary>
    Public Function Add(ByVal regPaths As RegistryPaths, ByVal bkDir As System.IO.DirectoryInfo) As RegistryPaths
        For Each Path As RegistryPath In regPaths
            Me.Add(Path, bkDir)
        Next
        Return regPaths
    End Function
    Public Function Add(ByVal regPath As RegistryPath, ByVal bkDir As System.IO.DirectoryInfo) As RegistryPath
        regPath.BackupDirectory = bkDir
        Return Me.Add(regPath)
    End Function
    Public Function Add(ByVal regPath As String) As RegistryPath
        Return Me.Add(New RegistryPath(regPath))
    End Function
    Public Function Add(ByVal regPath As RegistryPath) As RegistryPath
        Me.List.Add(regPath)
        Return regPath
    End Function
    Public Function Add(ByVal bkFile As System.IO.FileInfo, ByVal regPath As String) As RegistryPath
        Return Me.Add(New RegistryPath(bkFile, regPath))
    End Function
    Public Sub Delete()
        For Each regPath As RegistryPath In Me.List
            regPath.Delete()
        Next
    End Sub
    Public Sub Backup()
        For Each key As RegistryPath In Me.List
            key.Backup()
        Next
    End Sub

End Class
End Namespace
