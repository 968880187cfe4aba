Imports System.Windows.Forms

Public Class CoreHelperTests
    <Fact>
    Public Sub SetsAndInvokesOnAControlFromAnotherThread()
        Dim form As Form = Nothing, box As TextBox = Nothing
        Dim shown As New Threading.ManualResetEvent(False)
        ' The form runs its own message loop on an STA thread, which Windows Forms requires, so
        ' every call from the test thread is cross-thread.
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
        ' The test waits up to 30 seconds for Shown, so the form's handle exists before Invoke is
        ' called, since Invoke fails without one.
        Assert.True(shown.WaitOne(30000))
        ' The text is read on the UI thread through form.Invoke rather than directly from this
        ' thread.
        Dim text As New Func(Of String)(Function() box.Text)

        ' SetVal sets a property by name and CrossthreadHelp.Invoke calls a method by name, both
        ' issued from this non-UI thread.
        CrossthreadHelp.SetVal(form, box, "Text", "set from a worker")
        Assert.Equal("set from a worker", form.Invoke(text))
        CrossthreadHelp.Invoke(form, box, "Clear")
        Assert.Equal("", form.Invoke(text))

        ' Closing the form through Invoke ends Application.Run, so Join returns.
        form.Invoke(New Action(AddressOf form.Close))
        ui.Join()
    End Sub

    <Fact>
    Public Sub UtilitiesEncryptAndConvertDecimals()
        Dim secret As String = "sospwd ü"
        Dim hex As String = Utilities.EncryptString(secret)
        ' EncryptString yields upper-case hex, two digits per byte, and DecryptString restores the
        ' non-ASCII character as well.
        Assert.Matches("^([0-9A-F]{2})+$", hex)
        Assert.Equal(secret, Utilities.DecryptString(hex))
        ' Decrypt(bytes) reads UTF-16 text under the same key.
        Dim utf16 As String = Utilities.EncryptString("S" & vbNullChar & "O" & vbNullChar & "S" & vbNullChar)
        ' The hex turns into bytes two digits at a time, with each pair parsed in base 16.
        Assert.Equal("SOS", Utilities.Decrypt(Enumerable.Range(0, utf16.Length \ 2).Select(Function(i) Convert.ToByte(utf16.Substring(i * 2, 2), 16)).ToArray))

        Dim plain As String = System.IO.Path.Combine(TestEnv.NewTempFolder("crypt"), "notes.txt")
        System.IO.File.WriteAllText(plain, "Unit 1 notes", System.Text.Encoding.Unicode)
        ' The encrypted copy is a sibling file with the given extension. Decrypting with a wrong
        ' key returns Nothing instead of throwing.
        Utilities.Encrypt(plain, "enc", "key12345", "iv123456")
        Dim encrypted As String = System.IO.Path.ChangeExtension(plain, "enc")
        Assert.NotEqual(System.IO.File.ReadAllBytes(plain), System.IO.File.ReadAllBytes(encrypted))
        Assert.Equal("Unit 1 notes", Utilities.Decrypt(encrypted, "key12345", "iv123456"))
        Assert.Null(Utilities.Decrypt(encrypted, "wrongkey", "iv123456"))
        ' An exclusive open succeeds, so Decrypt released the file. Encrypting the .enc file with
        ' extension enc then names its own path as output, and the call throws.
        System.IO.File.Open(encrypted, System.IO.FileMode.Open, System.IO.FileAccess.ReadWrite, System.IO.FileShare.None).Close()
        Assert.ThrowsAny(Of Exception)(Sub() Utilities.Encrypt(encrypted, "enc", "key12345", "iv123456"))

        Assert.Equal(1234.5D, Utilities.GetDecimalFromString("1234.5"))
        ' The decimal is rounded to two places: 1234.567 gives "1234.57".
        Assert.Equal("1234.57", Utilities.GetStringFromDecimal(1234.567D))
    End Sub
End Class
