' Holds one log message with its verbosity, a source text and the time it was created, and formats
' them as a single line.
Namespace Utility
Public Class LogEntry
    Private mstrSrcStamp As String
    Private mstrMsg As String
    Private mdtm As DateTime = DateTime.Now
    Private mintVerbose As Integer
    Sub New(ByVal strMsg As String, ByRef SrcObj As Object)
        Me.New(strMsg, Verbosity.Info, SrcObj)
    End Sub
    Sub New(ByVal strMsg As String, ByVal intVerbose As Integer, ByRef SrcObj As Object)
        mstrMsg = strMsg
        mintVerbose = intVerbose
        ' Only the source's text is kept, and SrcObj must not be Nothing.
        mstrSrcStamp = SrcObj.ToString
    End Sub
    Public Property SourceStamp() As String
        Get
            Return mstrSrcStamp
        End Get
        Set(ByVal Value As String)
            mstrSrcStamp = Value
        End Set
    End Property
    Public Overrides Function ToString() As String
        ' A value outside Verbosity has no name and shows as, for example, "(:9)". Both bracketed
        ' fields are padded to 15 characters, but longer ones are not cut.
        Dim strV As String = [Enum].GetName(GetType(Verbosity), mintVerbose)
        strV = ("(" & strV & ":" & mintVerbose.ToString & ")").PadRight(15)
        Dim strS As String = ("[" & SourceStamp & "]").PadRight(15)
        Return mdtm.ToLongTimeString & " " & strS & " " & strV & " " & mstrMsg
    End Function

    Public Enum Verbosity
        Err = 0
        Warn = 1
        Info = 2
        Chatty = 3
        Verbose = 4
        Debug = 5
        DevNull = 6
        STD = 7
    End Enum
End Class
End Namespace
