''' <summary>
''' Checks that SerialNumber rejects bad serials. Malformed ones, set through a subclass that skips
''' the constructor, fail both the format and overall checks. The constructor throws on a malformed
''' one. A well-formed but wrong one is trimmed and upper-cased, yet fails the sequence check.
''' </summary>
Public Class SerialNumberTests
    ''' <summary>
    ''' Takes a serial without the constructor's format demand, so a malformed one can be asked.
    ''' </summary>
    Private Class UncheckedSerial : Inherits SerialNumber
        Sub New(ByVal sn As String)
            SetYear(2012)
            SetSerialNumber(sn)
        End Sub
    End Class

    <Fact>
    Public Sub RefusesMalformedAndWrongSerials()
        For Each malformed As String In {"ABCD-EFGH-IJKL-MN", "ABCD-EFGH-IJKL-MN*P", "ABCD-EFGH-IJKL-MNOPQ"}
            Dim sn As New UncheckedSerial(malformed)
            Assert.False(sn.IsFormatValid)
            Assert.False(sn.IsValid)
        Next
        ' The message carries the upper-cased serial even though lower case was passed, so the
        ' constructor upper-cases the input before rejecting it.
        Assert.Contains("ABCD-EFGH-IJKL-MN", Assert.Throws(Of FormatException)(Function() New SerialNumber("abcd-efgh-ijkl-mn", 2012)).Message)

        Dim wrong As New SerialNumber(" abcd-efgh-ijkl-mnop ", 2012)
        Assert.True(wrong.IsFormatValid)
        Assert.False(wrong.IsSequenceValid)
        Assert.False(wrong.IsValid)
        Assert.Equal("ABCD-EFGH-IJKL-MNOP", wrong.ToString)
    End Sub
End Class
