Namespace Utility
  Public Class ExecutableFile
    Inherits File
    Public Sub New(ByVal path As String)
      MyBase.New(path)
    End Sub
    Sub Run()
      Dim sh As New Shell
      ' Quotes FullName so that a path containing spaces reaches the shell as one item.
      sh.Execute("""" & FullName & """", False)

    End Sub
  End Class
End Namespace
