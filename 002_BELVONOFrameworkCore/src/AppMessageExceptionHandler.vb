' Shows a fixed error message box for any exception routed to this Enterprise Library handler,
' then returns the same exception so the policy can go on with it.
Imports System.Collections.Specialized
Imports System.Windows.Forms
Imports Microsoft.Practices.EnterpriseLibrary.ExceptionHandling
Imports Microsoft.Practices.EnterpriseLibrary.ExceptionHandling.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Common.Configuration

<ConfigurationElementType(GetType(CustomHandlerData))> Public Class AppMessageExceptionHandler
    Implements IExceptionHandler

    ''' <summary>
    ''' The configuration-driven handler factory calls this constructor with the custom handler's
    ''' attributes, and none of them are used.
    ''' </summary>
    Public Sub New(ByVal ignore As NameValueCollection)
    End Sub

    Public Function HandleException(ByVal exception As System.Exception, ByVal handlingInstanceId As System.Guid) As System.Exception Implements IExceptionHandler.HandleException
        Dim result As DialogResult = ShowThreadExceptionDialog(exception)
        Return exception
    End Function

    Private Function ShowThreadExceptionDialog(ByVal e As Exception) As DialogResult

        ' The text shown comes from Utilities.ErrorMessage, not from e.
        Dim errorMsg As String = Utilities.ErrorMessage

        Return MessageBox.Show(errorMsg, "Application Error", _
                MessageBoxButtons.OK, MessageBoxIcon.Stop)
    End Function

End Class
