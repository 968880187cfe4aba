' Shows an exception to the user through one shared instance: GetInstance creates it on the first
' call and returns that same object afterwards, and the Text set on it becomes the caption of
' every message box Show opens. An InformationalException gets a plain OK box. Any other exception
' gets an error box asking whether to see more, and Yes opens frmException as a dialog.
Namespace Utility
Public Class ExceptionUI

#Region "Instance Management"
    Private Shared minstance As ExceptionUI
    Private mtext As String
    Private Sub New()
        'must provide private ctor to prevent public ctor
    End Sub
    'Effectively create a Singleton
    Public Overloads Shared Function GetInstance() As ExceptionUI
        If minstance Is Nothing Then
            minstance = New ExceptionUI
        End If
        Return minstance
    End Function
#End Region
    Public Property Text() As String
        Get
            Return mtext
        End Get
        Set(ByVal Value As String)
            mtext = Value
        End Set
    End Property
    Public Sub Show(ByVal owner As System.Windows.Forms.Form, ByVal ex As Exception)
        Dim msg As String = ""
        ' When the call comes from a thread other than the owner's, a new Form is used as the
        ' owner instead of the original form.
        owner = IIf(owner.InvokeRequired, New Form(), owner)

        If Not TypeOf ex Is InformationalException Then   'This is not just an information exception.  Display specially
            ' Broken-rule exceptions get their own heading, since their Message already lists each
            ' rule.
            If TypeOf ex Is BrokenRuleException Then
                msg = "The following issues were found: " & ControlChars.NewLine & ControlChars.NewLine
            Else
                msg = "The following exception has occured: " & ControlChars.NewLine & ControlChars.NewLine
            End If
            msg &= ex.Message & ControlChars.NewLine & ControlChars.NewLine
            msg &= "Would you like to see more information about this error?"
            Dim result As DialogResult = MessageBox.Show(owner, msg, Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Error)
            If result = Windows.Forms.DialogResult.Yes Then
                Dim formE As New frmException(ex)
                formE.ShowDialog(owner)
            End If

        Else
            MessageBox.Show(owner, ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub
End Class
End Namespace
