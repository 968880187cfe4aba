' Gives lazy, cached access to a file's contents as an XmlDocument. The first load skips any bytes
' before the first '<' and keeps the resulting document. IsWellFormed runs the same load without
' throwing and reports whether it failed.
Imports System.Xml

Namespace Utility
Public Class XMLFile
    Inherits File
    Private mdoc As XmlDocument
    Private mloadException As Exception
    Sub New(ByVal path As String)
        MyBase.New(path)
    End Sub
    Sub New(ByVal file As File)
        MyBase.New(file)
    End Sub
    Public ReadOnly Property XmlDocument() As System.Xml.XmlDocument
        Get
            If mdoc Is Nothing Then
                Load()
            End If
            Return mdoc
        End Get
    End Property
    Public ReadOnly Property IsWellFormed() As Boolean
        Get
            ' Once mdoc exists Load does nothing, so the outcome of the first load decides every
            ' later answer.
            Load(True)
            Return mloadException Is Nothing
        End Get
    End Property
    Public ReadOnly Property StartsWithUTF8BOM() As Boolean
        Get
            Return Me.BinaryContents.StartsWith(New Integer() {239, 187, 191})
        End Get
    End Property

    Public ReadOnly Property ContentsWithoutBOM() As String
        Get
            If StartsWithUTF8BOM Then
                Return Contents.Substring(1)
            Else
                Return Contents
            End If
        End Get
    End Property

    Private Overloads Sub Load()
        Me.Load(False)
    End Sub
    Private Overloads Sub Load(ByVal dontThrowException As Boolean)
        Try
            If mdoc Is Nothing Then
                mdoc = New XmlDocument
                ' External DTDs and entities named in the file are not fetched.
                mdoc.XmlResolver = Nothing
                'Look for the bg
                Dim bgs() As Byte = BinaryContents
                Dim i As Integer
                ' Finds the first '<' byte. Anything before it, such as a byte order mark, is cut
                ' off before LoadXml; Contents reads UTF-8, so the bytes are counted as characters.
                For i = 0 To bgs.Length - 1
                    If Chr(bgs(i)) = "<" Then
                        Exit For
                    End If
                Next
                ' For a BOM followed by '<', i is 3 and those three bytes decode to one character,
                ' so the text is cut with Substring(1). With no '<' at all, i ends at the length
                ' and LoadXml receives an empty string, which it rejects.
                mdoc.LoadXml(Me.Contents.Substring(System.Text.Encoding.UTF8.GetCharCount(bgs, 0, i)))
            End If
        Catch ex As Exception
            mloadException = ex
            If Not dontThrowException Then
                Throw ex
            End If
        End Try
    End Sub

    Public Function GetXmlTextReader() As XmlTextReader
        ' Opens a new reader on the file on disk, separate from the cached document; the caller
        ' must close it.
        Dim rdr As New XmlTextReader(Me.FullName)
        rdr.XmlResolver = Nothing
        Return rdr
    End Function

End Class
End Namespace
