' Reads the list of folders where revisions are kept from a text file in the local host's general
' SOS data folder. Folders turns the file into Folder objects, one line at a time. GetFolders
' builds a new instance on each call, so each call reads the file again.
Imports BELVONO.Framework.Core.Utility
Public Class MMRevisionsLocationsFile
    Inherits File

    Private Const FILE_NAME As String = "mm-revisions-locations"

    Public Sub New()
        MyBase.New(LocalHost.GetInstance().GeneralSOSDataFolder.NewFile(FILE_NAME))
    End Sub

    ''' <summary>
    ''' Returns all the folders where revisions should be located.
    ''' Each line is interpreted as a separate folder path
    ''' </summary>
    Public ReadOnly Property Folders() As FileSystemObjects
        Get
            Dim path_line As String
            Dim ret_val As New FileSystemObjects
            ' A missing file is not an error: the result is then an empty collection. Lines that
            ' are blank or hold only whitespace are skipped.
            If Exists(False) Then
                Dim i As Integer = 0
                For i = 0 To Lines.Count() - 1
                    path_line = CStr(Lines(i))
                    If path_line.Trim() = "" Then
                        Continue For
                    End If
                    Try
                        If Not FileSystemObject.IsFullyQualified(path_line) Then
                            Throw New System.IO.IOException("Paths in " & Name & " must be fully qualified")
                        End If
                        ret_val.Add(New Folder(path_line))
                    Catch ex As Exception
                        Throw New Exception("Error in '" & FullName & " at line " & (i + 1) & ". " & ex.Message, ex)
                    End Try
                Next
            End If
            Return ret_val
        End Get
    End Property

    Public Shared Function GetFolders() As FileSystemObjects
        Return New MMRevisionsLocationsFile().Folders
    End Function

End Class
