Namespace Utility
Public Class InstalledSOSApplication
    Inherits InstalledApplication
    Private myear As String = ""
    Private misHome As Boolean
    Public Sub New(ByVal app As InstalledApplication)
        MyBase.New(app)
    End Sub
    Public ReadOnly Property Year() As Integer
        Get
            SetParsedProperties()
            ' CInt("") throws, so this fails when DisplayName does not fit the pattern.
            Return CInt(myear)
        End Get
    End Property
    Public ReadOnly Property IsSchool() As Boolean
        Get
            SetParsedProperties()
            Return Not IsHome
        End Get
    End Property
    Public ReadOnly Property IsHome() As Boolean
        Get
            SetParsedProperties()
            Return misHome
        End Get
    End Property
    Public ReadOnly Property ProductType() As String
        Get
            Return IIf(IsHome, "HOME", "SCHOOL")
        End Get
    End Property
    Private Sub SetParsedProperties()
        ' This match ignores case, as the filters that select these entries do, and the dash is
        ' optional. "(....)" is any four characters. For example, "Switched-On Schoolhouse 2011 -
        ' Home Edition" gives Year 2011 and IsHome True.
        Dim r As String = "Switched-On Schoolhouse (....) (?:- )?(\w+) Edition"
        ' An empty year means the name has not been parsed yet. A failed match leaves it empty, so
        ' parsing is retried on every access.
        If myear = "" Then
            Dim m As Text.RegularExpressions.Match
            m = Text.RegularExpressions.Regex.Match(DisplayName, r, Text.RegularExpressions.RegexOptions.IgnoreCase)
            myear = m.Groups(1).Value
            misHome = m.Groups(2).Value.ToLower = "home"
        End If
    End Sub
End Class
End Namespace
