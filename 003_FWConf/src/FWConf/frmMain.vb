' Lists the SQL Server firewall rules and lets the user delete or recreate them through the shared
' Engineer instance, which does all firewall work. Each handler sets the wait cursor, runs in a
' Try, sends failures to ExceptionUI and restores the cursor in Finally. ShowRules is the single
' place that rebuilds the list and status label, and it is called again after every change.
Imports System.Windows.Forms
Imports BELVONO.Framework.Core.Utility
Imports Utility.Common

Namespace FWConf
Public Class frmMain
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Wait()
            ' The exception dialog title becomes the lowercased executable name, for example
            ' "FWConf.exe" gives "fwconf.exe".
            ExceptionUI.GetInstance.Text = System.IO.Path.GetFileName(Application.ExecutablePath).ToLower

            ' This only warns; loading continues and the rules are still shown.
            CheckThatSQLIsInstalled()

            Try
                ShowRules()
            Catch ex As System.Runtime.InteropServices.COMException
                ' The firewall's COM error is wrapped in a readable message; the original stays as
                ' the inner exception for ExceptionUI.
                Throw New Exception("Failed to access the Windows Firewall. Restart the Windows Firewall service and try again.", ex)
            End Try
        Catch ex As Exception
            ExceptionUI.GetInstance.Show(Me, ex)
        Finally
            Done()
        End Try
    End Sub

    Private Sub CheckThatSQLIsInstalled()
        If Engineer.GetInstance.IsSQLServiceInstalled = False Then
            ' The service name is "MSSQL$" plus the main catalog's instance name, for example
            ' instance "SOS" gives "MSSQL$SOS".
            Dim svc As String = "MSSQL$" & Catalog.GetMainCatalog.Instance.Name

            Dim s As String
            s = "The SQL Service """ & svc & """ is not installed. "
            s += "This utility will not be able to create all necessary firewall exceptions until "
            s += "this service has been installed."

            MessageBox.Show(Me, s, Constants.APP_NAME, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub

    Private Sub ShowRules()
        Dim e As Engineer = Engineer.GetInstance

        ' Clearing first keeps refreshes from F5, create and delete from duplicating rows.
        lstRules.Items.Clear()

        For Each r As Rule In e.GetExistingSQLRules
            Dim li As New ListViewItem
            li.Text = r.Name
            ' Proto.NULL, the protocol of an XP application rule, is shown as an empty cell.
            Dim p As String = IIf(r.Protocol = Proto.NULL, "", r.Protocol.ToString)

            With li
                ' Each row carries its Rule in Tag, and the sub-items are added in column order:
                ' ports, protocol, application.
                .Tag = r
                .SubItems.Add(r.LocalPorts)
                .SubItems.Add(p)
                .SubItems.Add(r.ApplicationName)
            End With

            lstRules.Items.Add(li)
        Next

        Dim exceptionsHaveBeenAdded As Boolean = e.SQLExceptionHaveBeenAdded
        ' The Boolean is converted to text, so the label reads "True" or "False": green when true,
        ' red when false.
        lblRulesHaveBeenAdded.Text = exceptionsHaveBeenAdded
        lblRulesHaveBeenAdded.ForeColor = IIf(exceptionsHaveBeenAdded, Color.Green, Color.Red)
    End Sub

    Private Sub Wait()
        Cursor = Cursors.WaitCursor
    End Sub

    Private Sub Done()
        Cursor = Cursors.Default
    End Sub

    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        Dim eng As Engineer
        Dim s As String
        Dim rslt As DialogResult

        Try
            Wait()
            eng = Engineer.GetInstance

            If eng.GetExistingSQLRules.Count > 0 Then
                s = "Are you sure you want to delete all existing SOS SQL Server exceptions?"
                rslt = MessageBox.Show(Me, s, Constants.APP_NAME, MessageBoxButtons.YesNo, MessageBoxIcon.Question)

                If rslt = Windows.Forms.DialogResult.No Then
                    ' Exit Sub inside the Try still runs Finally, so the cursor is restored on
                    ' every early return.
                    Exit Sub
                End If
            Else
                MessageBox.Show(Me, "There are no exceptions to delete.", Constants.APP_NAME, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                Exit Sub
            End If

            eng.DeleteExistingSQLRules()
            ShowRules()

        Catch ex As Exception
            ExceptionUI.GetInstance.Show(Me, ex)
        Finally
            Done()
        End Try
    End Sub

    Private Sub btnCreate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCreate.Click
        Dim eng As Engineer
        Dim s As String
        Dim rslt As DialogResult

        Try
            Wait()
            eng = Engineer.GetInstance

            If eng.SQLExceptionHaveBeenAdded = True Then
                s = "Exceptions have already been added. Do you want to delete these and recreate?"
                rslt = MessageBox.Show(Me, s, Constants.APP_NAME, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                If rslt <> Windows.Forms.DialogResult.Yes Then
                    MessageBox.Show(Me, "OK, the operation will not be performed.", Constants.APP_NAME, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Exit Sub
                End If

                ' A "No" to this second prompt does not cancel: existing rules stay and MakeRules
                ' still adds its own.
                DeleteAndWait()
            Else
                If eng.GetExistingSQLRules.Count > 0 Then
                    s = "Some exceptions have aleady been added. Do you want me to delete these first?"
                    rslt = MessageBox.Show(Me, s, Constants.APP_NAME, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                    If rslt = Windows.Forms.DialogResult.Yes Then
                        DeleteAndWait()
                    End If
                End If
            End If

            ' Reached only after any chosen deletion, so the new rules are made after the old ones
            ' are removed.
            eng.MakeRules()
            ShowRules()

        Catch ex As Exception
            ExceptionUI.GetInstance.Show(Me, ex)
        Finally
            Done()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the rules and empties the list at once, then repaints with the wait cursor and
    ''' blocks the UI thread for 500 ms before the caller goes on.
    ''' </summary>
    Public Sub DeleteAndWait()
        Dim eng As Engineer = Engineer.GetInstance

        eng.DeleteExistingSQLRules()
        lstRules.Items.Clear()
        Wait()
        Application.DoEvents()
        Threading.Thread.Sleep(500)
    End Sub

    Private Sub frmMain_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Try
            Wait()

            ' Every key press briefly sets the wait cursor, but only F5 reloads the rules.
            If e.KeyCode = Keys.F5 Then
                ShowRules()
            End If
        Catch ex As Exception
            ExceptionUI.GetInstance.Show(Me, ex)
        Finally
            Done()
        End Try
    End Sub
End Class
End Namespace
