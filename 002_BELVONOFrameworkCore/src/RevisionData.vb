''' <summary>
''' Serializable value-type record of a revision's content, location, filename and version number.
''' </summary>
<Serializable()> _
Public Structure RevisionData
    Public Content As String
    Public NameSpace_ As String
    Public Folder As String
    Public Filename As String
    Public Version As Integer
End Structure
