Imports System.Windows.Forms

Public Class CoreHelperTests
    <Fact>
    Public Sub SetsAndInvokesOnAControlFromAnotherThread()
        Dim form As Form = Nothing, box As TextBox = Nothing
        Dim shown As New Threading.ManualResetEvent(False)
        Dim ui As New Threading.Thread(
            Sub()
                form = New Form
                box = New TextBox
                form.Controls.Add(box)
                AddHandler form.Shown, Sub() shown.Set()
                Application.Run(form)
            End Sub)
        ui.SetApartmentState(Threading.ApartmentState.STA)
        ui.Start()
        Assert.True(shown.WaitOne(30000))
        Dim text As New Func(Of String)(Function() box.Text)

        CrossthreadHelp.SetVal(form, box, "Text", "set from a worker")
        Assert.Equal("set from a worker", form.Invoke(text))
        CrossthreadHelp.Invoke(form, box, "Clear")
        Assert.Equal("", form.Invoke(text))

        form.Invoke(New Action(AddressOf form.Close))
        ui.Join()
    End Sub

    <Fact>
    Public Sub ArchiveConnectionStringNamesTheArchiveCatalog()
        Dim settings As String = "<add key=""ConnectionString"" value=""Data Source=(local)\SOSHOME;Initial Catalog=SOSHOME2012;Integrated Security=SSPI""/>"
        Assert.Equal("Data Source=(local)\SOSHOME;Initial Catalog=SOSHOME2012_ARCHIVE;Integrated Security=SSPI", AppSettingsDomain.Run(settings, AddressOf ReadArchiveConnectionString))
    End Sub

    Private Shared Sub ReadArchiveConnectionString()
        AppDomain.CurrentDomain.SetData("result", ArchiveSettings.GetArchiveConnectionString())
    End Sub
End Class
