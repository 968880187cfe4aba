Imports System.Windows.Forms
Namespace Utility
Public Class App
    Public Shared ReadOnly Property Path() As ExecutableFile
        Get
            ' Builds a new ExecutableFile from the running program's path on every read.
            Return New ExecutableFile(System.Windows.Forms.Application.ExecutablePath)
        End Get
    End Property

    Public Shared ReadOnly Property Folder() As Folder
        Get
            ' Goes through Path, so each read also builds a fresh ExecutableFile.
            Return Path.Parent
        End Get
    End Property
End Class
End Namespace
