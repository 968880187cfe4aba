''' <summary>
''' SwfFile and DlaFile wrap framework files and find each other as files of the same name in the
''' same folder with the other extension. DlaFile also collects the attribute and text values in its
''' XML that look like file names.
''' </summary>
Public Class SwfFile
    Inherits Framework.Core.Utility.File

    Public Sub New(ByVal file As Utility.File)
        MyBase.New(file)
    End Sub

    Public ReadOnly Property DlaFile() As DlaFile
        Get
            Dim f As Utility.File = Parent.GetFile(Me.NameWithoutExtension & ".dla")
            ' Nothing when the folder has no matching .dla file.
            Return If(f Is Nothing, Nothing, New DlaFile(f))
        End Get
    End Property

End Class

Public Class DlaFile
    Inherits Framework.Core.Utility.XMLFile

    Public Sub New(ByVal file As Utility.File)
        MyBase.New(file)
    End Sub

    Public ReadOnly Property Files() As ArrayList
        Get
            ' The Static local makes the scan run once per instance, on first read.
            Static m_files As ArrayList = GetFiles(XmlDocument)
            Return m_files
        End Get
    End Property

    Private Function GetFiles(ByVal node As Xml.XmlNode) As ArrayList
        ' Shared by all recursive calls of one instance. The call on the parentless document node
        ' resets and returns it, while calls on descendants only add to it and return Nothing.
        Static m_arrFiles As ArrayList

        If node.ParentNode Is Nothing Then
            m_arrFiles = New ArrayList
        End If

        If node.NodeType = Xml.XmlNodeType.Element Then
            For Each objAttr As Xml.XmlAttribute In node.Attributes
                If Revisions.LooksLikeAFilename(objAttr.Value, Nothing) Then
                    ' Values are lowercased and trimmed, and duplicates are kept.
                    m_arrFiles.Add(objAttr.Value.ToLower.Trim)
                End If
            Next

        ElseIf node.NodeType = Xml.XmlNodeType.Text Then
            If Revisions.LooksLikeAFilename(node.Value, Nothing) Then
                m_arrFiles.Add(node.Value.ToLower.Trim)
            End If
        End If

        For Each objChild As Xml.XmlNode In node.ChildNodes
            GetFiles(objChild)
        Next

        If node.ParentNode Is Nothing Then
            Return m_arrFiles
        End If

        Return Nothing
    End Function

    Public ReadOnly Property SwfFile() As SwfFile
        Get
            Dim f As Utility.File = Parent.GetFile(Me.NameWithoutExtension & ".swf")
            Return If(f Is Nothing, Nothing, New SwfFile(f))
        End Get
    End Property

End Class
