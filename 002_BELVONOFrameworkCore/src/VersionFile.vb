' Models a version marker file next to a copy job's destination. Its name is the destination's
' full name plus ".stageversion" and the version, which is the numeric name of the source file's
' parent folder. IsUpdateRequired is True when the marker or the destination is missing.
' CleanOldVersionsAndCreate deletes the matching markers in the staging list and then creates this
' one.
Imports BELVONO.Framework.Core.Utility

Public Class VersionFile : Inherits Utility.File
    Private Const EXTENSION_PREFIX As String = "stageversion"
    Private mstagingFolderFiles As FileSystemObjects
    Private mcj As CopyJob

    Public Sub New(ByVal cj As CopyJob, ByVal stageDirFiles As FileSystemObjects)
        mcj = cj
        mstagingFolderFiles = stageDirFiles
        Dim sysFile As Utility.File = CType(cj.Destination, Utility.File).Clone()
        sysFile.FullName &= "." & EXTENSION_PREFIX & Version
        SetFso(sysFile)
    End Sub

    Function IsUpdateRequired() As Boolean
        Return Not Exists(False) Or Not CopyJob.Destination.Exists(False)
    End Function

    ReadOnly Property RelatedVersionFiles() As FileSystemObjects
        Get
            Return mstagingFolderFiles.Where(Function(f As Utility.File) f.NameWithoutExtension = NameWithoutExtension And f.Extension.StartsWith(EXTENSION_PREFIX))
        End Get
    End Property

    Sub CleanOldVersionsAndCreate()
        Try
            ' Create runs in Finally, so the new marker is written even if deleting the old ones
            ' fails; the delete's error still propagates afterwards.
            RelatedVersionFiles.Delete()
        Finally
            Create()
        End Try
    End Sub

    Property CopyJob() As CopyJob
        Get
            Return mcj
        End Get
        Set(ByVal Value As CopyJob)
            mcj = Value
        End Set
    End Property

    ReadOnly Property Version() As Integer
        Get
            ' The parent folder name is converted with CInt, so a folder name that is not numeric
            ' throws.
            Return CInt(CType(CopyJob.Source, Utility.File).Parent.Name)
        End Get
    End Property
End Class
