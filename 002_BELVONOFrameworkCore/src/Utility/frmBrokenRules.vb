' Lists the broken rules of one or more IBreakable objects in a modal form, one "- rule" line
' each. Show builds the text only to learn whether any rule is broken. The form's constructor then
' fills its textbox again through Update_txtBrokenRules.
Imports System.Text

Namespace Utility
Public Class frmBrokenRules
    Private mbreakables() As IBreakable

    Sub New(ByVal ParamArray breakables() As IBreakable)
        MyBase.New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        mbreakables = breakables
        Update_txtBrokenRules()
    End Sub
    Public Sub Update_txtBrokenRules()
        For Each breakable As IBreakable In mbreakables
            For Each strBR As String In breakable.BrokenRules
                txtBrokenRules.AppendText("- " & strBR & ControlChars.NewLine)
            Next
        Next
    End Sub
    Public Shared Function Show(ByVal ParamArray breakables() As IBreakable) As Boolean
        Dim msg As New StringBuilder()
        For Each breakable As IBreakable In breakables
            For Each brokenRule As String In breakable.BrokenRules
                msg.Append("- " & brokenRule & ControlChars.NewLine)
                msg.Append(ControlChars.NewLine)
            Next
        Next
        ' Length stays zero only when no object reports a broken rule, and then no form opens and
        ' False is returned.
        If msg.Length > 0 Then
            Dim form As New frmBrokenRules(breakables)
            form.ShowDialog()
            form.Dispose()
            Return True
        Else
            Return False
        End If
    End Function


    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub
End Class
End Namespace
