' Sends an exception through the Enterprise Library exception-handling block under either "Log
' Only Policy" or "Global Policy". Both a rethrow that the policy asks for and any error raised by
' the block are swallowed, so callers never see an exception.
Imports Microsoft.Practices.EnterpriseLibrary.ExceptionHandling

Public Class ExceptionXMLPublisher

    Public Shared Sub Publish(ByVal ex As Exception)
        Try
            If ExceptionPolicy.HandleException(ex, "Log Only Policy") Then
                Throw New Exception(ex.Message)
            End If
        Catch exnew As Exception
        End Try
    End Sub
    Public Shared Sub PublishAndCease(ByVal ex As Exception)
        Try
            If ExceptionPolicy.HandleException(ex, "Global Policy") Then
                Throw New Exception(ex.Message)
            End If
        Catch exnew As Exception
        End Try
    End Sub
End Class
