Imports System.Windows.Forms
Imports Microsoft.Practices.EnterpriseLibrary.ExceptionHandling

''' <summary>A custom handler of the test policies in app.config: keeps what it is handed.</summary>
Public Class RecordingHandler
    Implements IExceptionHandler

    ''' <summary>
    ''' This list is Shared across tests, so each test clears it first.
    ''' </summary>
    Public Shared ReadOnly Handled As New List(Of Exception)

    ''' <summary>
    ''' Enterprise Library builds custom handlers through a constructor that takes the configured
    ''' NameValueCollection. The settings go unused here.
    ''' </summary>
    Public Sub New(ByVal settings As System.Collections.Specialized.NameValueCollection)
    End Sub

    Public Function HandleException(ByVal exception As Exception, ByVal handlingInstanceId As Guid) As Exception Implements IExceptionHandler.HandleException
        Handled.Add(exception)
        ' The same exception is returned, so the next handler in the chain receives it unchanged.
        Return exception
    End Function
End Class

Public Class ExceptionPublisherTests
    <Fact>
    Public Sub PublishRunsItsPolicyAndDropsTheRethrow()
        RecordingHandler.Handled.Clear()
        Dim ex As New InvalidOperationException("catalog missing")
        ' "Log Only Policy" asks for a rethrow; Publish does not throw.
        ExceptionXMLPublisher.Publish(ex)
        Assert.Same(ex, RecordingHandler.Handled.Single())
    End Sub

    <Fact>
    Public Sub PublishAndCeaseShowsTheErrorBox()
        RecordingHandler.Handled.Clear()
        Dim captions As New List(Of String)
        ' The timer closes every open form on each tick and logs its caption, so PublishAndCease
        ' cannot wait on a person.
        Dim closer As New Timer With {.Interval = 300}
        AddHandler closer.Tick, Sub()
                                    For Each box As Form In Application.OpenForms.Cast(Of Form).ToList()
                                        captions.Add(box.Text)
                                        box.Close()
                                    Next
                                End Sub
        closer.Start()
        Dim ex As New Exception("disk full")
        ExceptionXMLPublisher.PublishAndCease(ex)
        ' The timer is stopped once PublishAndCease returns, so it closes nothing in later tests.
        closer.Stop()

        Assert.Equal({"Application Error"}, captions)
        ' AppMessageExceptionHandler hands the same exception on to the next handler.
        Assert.Same(ex, RecordingHandler.Handled.Single())
    End Sub
End Class
