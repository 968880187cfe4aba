''' <summary>
''' Value-type record of a revision's content, location, filename, extension and version number.
''' </summary>
Public Structure MMRevisionData
    Public Content As String
    Public NameSpace_ As String
    Public Folder As String
    Public Filename As String
    Public Extension As String
    Public Version As Integer
End Structure
