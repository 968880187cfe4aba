' Wraps a Windows Forms WebBrowser to parse an HTML string so that its body can be read, replaced
' and serialized back. Text going into the browser has the colon after a classid's clsid prefix
' swapped for a marker, and text coming out has the marker turned back into a colon. Body and
' ToString both depend on that round trip. Dispose releases the browser.
Imports System.Text.RegularExpressions

Public Class HTMLDoc : Implements IDisposable

    Private mwb As New Windows.Forms.WebBrowser
    Sub New(ByVal html As String)
        html = Replace(html, True)
        mwb.DocumentText = html
        mwb.Document.Write(html)
    End Sub

    Public Property Body() As String
        Get
            Return Replace(mwb.Document.Body.InnerHtml, False)
        End Get
        Set(ByVal value As String)
            mwb.Document.Body.InnerHtml = Replace(value, True)
        End Set
    End Property

    Public Overrides Function ToString() As String
        ' Serializes the whole html element, not just the body, and restores any marked colons.
        Return Replace(mwb.Document.GetElementsByTagName("html")(0).OuterHtml, False)
    End Function

    Private Function Replace(ByVal str As String, ByVal intoWb As Boolean) As String
        If intoWb Then
            ' The match ignores case; for example, classid="clsid:ABC" becomes
            ' classid="clsid__SOSCOLON__ABC", and the reverse branch restores the colon.
            Return Regex.Replace(str, "(classid\s*=(\s*['""]|)*clsid):", "$1__SOSCOLON__", RegexOptions.IgnoreCase)
        Else
            Return str.Replace("__SOSCOLON__", ":")
        End If
    End Function

    Public Function GetElementById(ByVal id As String) As Windows.Forms.HtmlElement
        Return mwb.Document.GetElementById(id)
    End Function

    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' The browser is released only on an explicit Dispose, and a second Dispose does
                ' nothing.
                mwb.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
