Imports System.Text

Namespace Utility
Public Class frmException

    Public Sub New(ByVal ex As Exception)
        Dim sb As New StringBuilder()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' ex must not be Nothing, because it is dereferenced here.
        Me.Text = ex.GetType.ToString
        lblTitle.Text = "An exception of type " & ex.GetType.ToString & " occured."
        txtMessage.Text = ex.Message
        ' Walks the InnerException chain outermost first, giving each exception's type, message
        ' and stack trace, separated by blank lines.
        Do While Not ex Is Nothing
            sb.AppendLine(ex.GetType.ToString)
            sb.AppendLine(ex.Message)
            sb.AppendLine(ex.StackTrace)
            sb.AppendLine()
            ex = ex.InnerException
        Loop
        txtAll.Text = sb.ToString
        ' Add any initialization after the InitializeComponent() call.

    End Sub
End Class
End Namespace
