''' <summary>
''' Needs a display: the test command runs under xvfb-run.
''' </summary>
Public Class FrmMainTests
    Public Sub New()
        HostState.Seed()
    End Sub

    <Fact>
    Public Sub LoadListsTheRulesAndWhetherAllHaveBeenAdded()
        Engineer.GetInstance.MakeRules()

        Using form As New frmMain
            form.Show()
            Application.DoEvents()
            Dim list As ListView = form.Controls.Find("lstRules", True)(0)
            Dim added As Label = form.Controls.Find("lblRulesHaveBeenAdded", True)(0)

            Assert.Equal(4, list.Items.Count)
            Assert.Equal({"SOS-UDP1434", "1434", "UDP", ""}, list.Items(2).SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text))
            Assert.Equal("Any", list.Items(0).SubItems(2).Text)
            Assert.Equal("True", added.Text)
            Assert.Equal(Color.Green, added.ForeColor)
        End Using
    End Sub
End Class
