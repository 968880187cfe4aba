''' <summary>
''' The window's jobs. Needs a display: the test command runs under xvfb-run. A timer on the test's
''' thread answers each message box the window opens, so no run waits on a person.
''' </summary>
Public Class FrmMainTests
    ' Message boxes carry the program's file name as caption.
    Private Shared ReadOnly question As String = "MessageBoxForm '" & System.IO.Path.GetFileName(Application.ExecutablePath) & "': Yes | No"
    Private Shared ReadOnly notice As String = "MessageBoxForm '" & System.IO.Path.GetFileName(Application.ExecutablePath) & "': OK"

    Public Sub New()
        HostState.Seed()
    End Sub

    ''' <summary>
    ''' Runs act, noting each dialog it opens as "kind 'caption': buttons"; clicks the button named
    ''' answer where there is one and closes the dialog otherwise.
    ''' </summary>
    Private Shared Function Answering(ByVal answer As String, ByVal act As Action) As List(Of String)
        Dim seen As New List(Of String)
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick,
                Sub()
                    For Each dialog As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Visible AndAlso Not TypeOf f Is frmMain).ToList
                        Dim buttons As Button() = dialog.Controls.OfType(Of Button).ToArray
                        seen.Add(dialog.GetType.Name & " '" & dialog.Text & "': " & String.Join(" | ", buttons.Select(Function(b) b.Text.Replace("&", ""))))
                        Dim chosen As Button = buttons.FirstOrDefault(Function(b) b.Text.Replace("&", "") = answer)
                        If chosen IsNot Nothing Then chosen.PerformClick() Else dialog.Close()
                    Next
                End Sub
            timer.Start()
            act()
        End Using
        Return seen
    End Function

    Private Shared Function Find(Of T As Control)(ByVal form As frmMain, ByVal name As String) As T
        Return form.Controls.Find(name, True)(0)
    End Function

    Private Shared Function Names(ByVal form As frmMain) As String()
        Return Find(Of ListView)(form, "lstRules").Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray
    End Function

    Private Shared Function Click(ByVal form As frmMain, ByVal button As String, ByVal answer As String) As List(Of String)
        Return Answering(answer, AddressOf Find(Of Button)(form, button).PerformClick)
    End Function

    <Fact>
    Public Sub LoadListsTheRulesAndWhetherAllHaveBeenAdded()
        Engineer.GetInstance.MakeRules()

        Using form As New frmMain
            form.Show()
            Application.DoEvents()
            Dim list As ListView = Find(Of ListView)(form, "lstRules")
            Dim added As Label = Find(Of Label)(form, "lblRulesHaveBeenAdded")

            Assert.Equal(4, list.Items.Count)
            Assert.Equal({"SOS-UDP1434", "1434", "UDP", ""}, list.Items(2).SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text))
            Assert.Equal("Any", list.Items(0).SubItems(2).Text)
            Assert.Equal("True", added.Text)
            Assert.Equal(Color.Green, added.ForeColor)
        End Using
    End Sub

    <Fact>
    Public Sub WithoutTheSQLServiceTheWarningShowsAndTheWindowStillOpens()
        HostState.Seed(withService:=False)
        Dim other As New RuleV6 With {.Name = "Other-TCP1433", .LocalPorts = "1433", .Protocol = Proto.TCP}
        other.Save()
        Using form As New frmMain
            Dim seen As List(Of String) = Answering("No", AddressOf form.Show)
            Assert.Equal(notice, seen(0))
            Assert.True(form.Visible)
            Assert.Equal({"Other-TCP1433"}, Names(form))
        End Using
    End Sub

    <Fact>
    Public Sub CreateExceptionsAsksBeforeTouchingExistingRules()
        Using form As New frmMain
            form.Show()

            ' None exist: created without a question.
            Assert.Empty(Click(form, "btnCreate", "No"))
            Assert.Equal({"SOS-MSSQL$SOSHOME", "SOS-TCP1433", "SOS-UDP1434", "SOS-TCP1434"}, Names(form), StringComparer.OrdinalIgnoreCase)
            Assert.Equal("True", Find(Of Label)(form, "lblRulesHaveBeenAdded").Text)

            ' All exist: No to recreating leaves them, and says so.
            Assert.Equal({question, notice}, Click(form, "btnCreate", "No"))
            Assert.Equal(4, Names(form).Length)

            ' Some exist: No to deleting them first keeps them and adds the set.
            Rules.GetRules.WherePortIs(1434, Proto.UDP).Delete()
            Assert.Equal({question}, Click(form, "btnCreate", "No"))
            Assert.Equal(7, Names(form).Length)

            ' Some exist: Yes deletes them and creates the set afresh.
            Rules.GetRules.WherePortIs(1434, Proto.UDP).Delete()
            Assert.Equal({question}, Click(form, "btnCreate", "Yes"))
            Assert.Equal(4, Names(form).Length)
            Assert.Equal("True", Find(Of Label)(form, "lblRulesHaveBeenAdded").Text)
        End Using
    End Sub

    <Fact>
    Public Sub DeleteExceptionsAsksFirstAndSaysWhenThereAreNone()
        Engineer.GetInstance.MakeRules()
        Using form As New frmMain
            form.Show()

            Assert.Equal({question}, Click(form, "btnDelete", "No"))
            Assert.Equal(4, Names(form).Length)

            Assert.Equal({question}, Click(form, "btnDelete", "Yes"))
            Assert.Empty(Names(form))
            Assert.Equal(0, Engineer.GetInstance.GetExistingSQLRules.Count)
            Assert.Equal("False", Find(Of Label)(form, "lblRulesHaveBeenAdded").Text)

            Assert.Equal({notice}, Click(form, "btnDelete", "Yes"))
        End Using
    End Sub

    <Fact>
    Public Sub F5ReloadsTheList()
        Using form As New frmMain
            form.Show()
            Assert.Empty(Names(form))
            Engineer.GetInstance.MakeRules()

            ' F5 as the list receives it (WM_KEYDOWN); the form sees it first, as KeyPreview is set.
            Dim list As ListView = Find(Of ListView)(form, "lstRules")
            GetType(Control).GetMethod("WndProc", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(list, {Message.Create(list.Handle, &H100, New IntPtr(Keys.F5), IntPtr.Zero)})

            Assert.Equal(4, Names(form).Length)
            Assert.Equal("True", Find(Of Label)(form, "lblRulesHaveBeenAdded").Text)
        End Using
    End Sub
End Class
