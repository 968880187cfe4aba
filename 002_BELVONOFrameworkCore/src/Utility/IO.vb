' Copies directory trees and compares them by file length. CopyFiles walks src recursively and
' keeps files whose extension is in exts, or all files when exts is empty. It builds destination
' paths through NewFileInfo and NewDirectoryInfo and raises the Shared events, so handlers see
' copies made by every caller. Equals recurses over two trees in the same way.
Imports System.IO

Namespace Utility
Public Class IO
    Public Shared Event FileCopied(ByVal src As FileInfo, ByVal dest As FileInfo)
    Public Shared Event TestingFileForCopy(ByVal src As FileInfo, ByVal dest As FileInfo)
    Public Shared Sub CopyFiles(ByVal src As DirectoryInfo, _
                                ByVal dest As DirectoryInfo)
        CopyFiles(src, dest, False)
    End Sub
    ''' <summary>
    ''' Each ext needs its leading dot, as FileInfo.Extension has one; ".TXT" matches a.txt because
    ''' both sides are lowercased. dest must already exist for the files directly in src, while each
    ''' subfolder is created when the walk reaches it.
    ''' </summary>
    Public Shared Sub CopyFiles(ByVal src As DirectoryInfo, _
                                ByVal dest As DirectoryInfo, _
                                ByVal testLength As Boolean, ByVal ParamArray exts() As String)

        If Not src.Exists Then
            Throw New DirectoryNotFoundException( _
                "Source directory does not exist: " & src.FullName)
        End If

        Dim passesFilter As Boolean

        For Each i As FileSystemInfo In src.GetFileSystemInfos

            If TypeOf (i) Is FileInfo Then

                Dim finf As FileInfo = i
                passesFilter = exts.Length = 0
                For Each ext As String In exts
                    If finf.Extension.ToLower = ext.ToLower Then
                        passesFilter = True
                        Exit For
                    End If
                Next

                If passesFilter Then
                    'copy it:
                    Dim newFinf As FileInfo = NewFileInfo(dest, i.Name)
                    ' Raised for every file that passes the filter, before the length test, so
                    ' handlers also see files that end up skipped.
                    RaiseEvent TestingFileForCopy(i, newFinf)
                    ' An existing destination with the same byte count is skipped; the contents
                    ' themselves are not compared.
                    If testLength AndAlso newFinf.Exists AndAlso _
                            finf.Length = newFinf.Length Then
                        'do nothing

                    Else
                        finf.CopyTo(newFinf.FullName, True)
                        RaiseEvent FileCopied(i, newFinf)
                    End If

                End If
            Else
                'recurssive:
                'Create the new directory in the dest
                Dim destDir As DirectoryInfo = NewDirectoryInfo(dest, i.Name)
                ' Made even when no file inside passes the filter, so empty folders can appear in
                ' dest.
                destDir.Create()
                'Now copy recursively:
                CopyFiles(i, destDir, testLength, exts)
            End If
        Next
    End Sub

    Public Shared Function NewFileInfo(ByVal dir As DirectoryInfo, _
                                 ByVal subPath As String) As FileInfo
        ' Trimmed because Path.Combine returns a rooted second argument unchanged; \a.txt under
        ' C:\D gives C:\D\a.txt, not \a.txt.
        subPath = subPath.Trim("\".ToCharArray)
        Return New FileInfo(Path.Combine(dir.FullName, subPath))
    End Function
    Public Shared Function NewDirectoryInfo(ByVal dir As DirectoryInfo, _
                                        ByVal subDir As String) As DirectoryInfo
        subDir = subDir.Trim("\".ToCharArray)
        Return New DirectoryInfo(Path.Combine(dir.FullName, subDir))
    End Function

    ''' <summary>
    ''' The test runs one way: each entry of d0 must be found in d1 by name, subfolders must be
    ''' equal recursively and files must have equal length. Entries only in d1 are ignored, and an
    ''' empty d0 gives True.
    ''' </summary>
    Public Shared Function Equals(ByVal d0 As DirectoryInfo, _
                                  ByVal d1 As DirectoryInfo) As Boolean

        Dim fsi As FileSystemInfo()
        For Each di As FileSystemInfo In d0.GetFileSystemInfos
            fsi = d1.GetFileSystemInfos(di.Name)
            If fsi.Length = 0 Then
                Return False
            End If


            If TypeOf (di) Is DirectoryInfo Then
                If Not TypeOf fsi(0) Is DirectoryInfo OrElse _
                        Not Equals(DirectCast(di, DirectoryInfo), DirectCast(fsi(0), DirectoryInfo)) Then
                    Return False
                End If
            ElseIf TypeOf (di) Is FileInfo Then
                If DirectCast(di, FileInfo).Length <> _
                        DirectCast(fsi(0), FileInfo).Length Then
                    Return False
                End If
            End If

        Next

        Return True
    End Function

End Class
End Namespace
