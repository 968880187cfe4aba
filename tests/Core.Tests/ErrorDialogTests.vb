Imports System.Windows.Forms

''' <summary>
''' The error dialogs, shown under Xvfb. A timer on the test's thread answers each modal dialog:
''' it notes the dialog's caption and texts, then clicks Yes where there is one and closes it
''' otherwise, so no run waits on a person.
''' </summary>
Public Class ErrorDialogTests

    ''' <summary>
    ''' An IBreakable that is always invalid and carries two fixed rules. It drives both
    ''' frmBrokenRules and BrokenRuleException below.
    ''' </summary>
    Private Class Invalid : Implements IBreakable
        Public ReadOnly Property BrokenRules As ArrayList Implements IBreakable.BrokenRules
            Get
                Return New ArrayList({"Name is required", "Year must be 2011 or later"})
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean Implements IBreakable.IsValid
            Get
                Return False
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A Windows Forms Timer raises Tick only while the thread pumps messages, which the modal loop
    ''' inside show() does. Each tick logs every visible form in the order seen, and disposing the
    ''' timer at the end of Using stops it.
    ''' </summary>
    Private Shared Function Answering(ByVal show As Action) As List(Of String)
        Dim seen As New List(Of String)
        Using timer As New Timer With {.Interval = 300}
            AddHandler timer.Tick,
                Sub()
                    ' ToList takes a snapshot, because clicking or closing a dialog changes
                    ' OpenForms during the loop.
                    For Each dialog As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Visible).ToList
                        seen.Add(dialog.GetType.Name & " '" & dialog.Text & "': " & String.Join(" | ", dialog.Controls.Cast(Of Control).Select(Function(c) c.Text).Where(Function(t) t <> "")))
                        ' The & mnemonic markers are stripped so that a button shown as "&Yes"
                        ' still matches.
                        Dim yes As Button = dialog.Controls.OfType(Of Button).FirstOrDefault(Function(b) b.Text.Replace("&", "") = "Yes")
                        If yes IsNot Nothing Then yes.PerformClick() Else dialog.Close()
                    Next
                End Sub
            timer.Start()
            show()
        End Using
        Return seen
    End Function

    <Fact>
    Public Sub ExceptionUIAndBrokenRulesShowTheirDialogs()
        Dim owner As New Form()
        ExceptionUI.GetInstance.Text = "Core tests"
        ' Two dialogs appear: a Yes/No box first, then, once Yes is clicked, the exception form,
        ' which shows the outer and the inner exception.
        Dim seen As List(Of String) = Answering(Sub() ExceptionUI.GetInstance.Show(owner, New Exception("Outer failure", New System.IO.IOException("Inner disk failure"))))
        Assert.Equal(2, seen.Count)
        Assert.Equal("MessageBoxForm 'Core tests': Yes | No", seen(0))
        Assert.StartsWith("frmException 'System.Exception': An exception of type System.Exception occured. | System.Exception" & Environment.NewLine & "Outer failure" & Environment.NewLine, seen(1))
        Assert.Contains("System.IO.IOException" & Environment.NewLine & "Inner disk failure", seen(1))

        seen = Answering(Sub() ExceptionUI.GetInstance.Show(owner, New InformationalException("Just so you know")))
        ' An InformationalException gets only an OK box and no exception form.
        Assert.Equal({"MessageBoxForm 'Core tests': OK"}, seen)

        Dim shown As Boolean
        seen = Answering(Sub() shown = frmBrokenRules.Show(New Invalid))
        Assert.True(shown)
        Assert.Equal(1, seen.Count)
        Assert.Contains("- Name is required" & vbNewLine & "- Year must be 2011 or later" & vbNewLine, seen(0))
        ' This call sits outside Answering: a valid object must return False without a modal
        ' dialog, or the test would block.
        Assert.False(frmBrokenRules.Show(New CopyJobs))

        Dim ex As BrokenRuleException = Assert.Throws(Of BrokenRuleException)(Sub() BrokenRuleException.DemandValid("Save failed", New Invalid))
        ' The message joins the type, the given text and each rule prefixed with "- ", separated
        ' by vbNewLine.
        Assert.Equal(GetType(Invalid).ToString & " is invalid." & vbNewLine & "Save failed" & vbNewLine & "- Name is required" & vbNewLine & "- Year must be 2011 or later", ex.Message)
        seen = Answering(Sub() ExceptionUI.GetInstance.Show(owner, ex))
        Assert.Equal(2, seen.Count)
        Assert.StartsWith("frmException '" & GetType(BrokenRuleException).ToString & "'", seen(1))
        ' For a valid object DemandValid returns without throwing.
        BrokenRuleException.DemandValid("Never thrown", New CopyJobs)
    End Sub
End Class
