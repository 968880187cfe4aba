Namespace Utility
''' <summary>
''' Message is rebuilt from the IBreakable's current BrokenRules on each read.
''' </summary>
Public Class BrokenRuleException : Inherits Exception
    Private mmsg As String
    Private mshowType As Boolean
    Private mbreakable As IBreakable
    Public Sub New(ByVal message As String, ByVal breakable As IBreakable)
        Me.New(message, breakable, True)
    End Sub
    Public Sub New(ByVal message As String, ByVal breakable As IBreakable, ByVal showType As Boolean)
        ' No message is passed to the base class; the text comes from the Message override.
        MyBase.New()
        mbreakable = breakable
        mmsg = message
        mshowType = showType
    End Sub

    Public ReadOnly Property BrokenRules() As ArrayList
        Get
            Return mbreakable.BrokenRules
        End Get
    End Property
    ''' <summary>
    ''' Example: showType True, message "Save failed", rules {"Name required"} gives "&lt;type&gt;
    ''' is invalid.", "Save failed" and "- Name required" on three lines. TrimEnd drops the last
    ''' newline. message must not be Nothing.
    ''' </summary>
    Public Overrides ReadOnly Property Message() As String
        Get
            Dim msg As String = ""
            If mshowType Then
                msg = mbreakable.GetType.ToString & " is invalid." & ControlChars.NewLine
            End If
            msg += IIf(mmsg.Length > 0, mmsg & ControlChars.NewLine, "")
            For Each brokenRule As String In mbreakable.BrokenRules
                msg += "- " & brokenRule & ControlChars.NewLine
            Next
            Return msg.TrimEnd
        End Get
    End Property
#Region "Helper Functions"
    'This simplifies the setter process on an object.
    'Simply call this function to demand that setValue is valid, whatever it is that you are setting to.
    'set_X(someValue)
    'BrokenRuleException.DemandValid("Your Error Message Here", Me)
    'Me.mvalue = someValue
    Public Shared Sub DemandValid(ByVal errMsg As String, ByVal breakable As IBreakable)
        ' Throws only when IsValid is False, with showType True.
        If Not breakable.IsValid Then
            Throw New BrokenRuleException(errMsg, breakable)
        End If
    End Sub
#End Region
End Class
End Namespace
