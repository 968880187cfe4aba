' Holds one assignment as loaded for a student: its ids and titles, its subject and unit,
' sequencing and work flags, and optional custom XML. The file and folder properties turn FileName
' into framework file objects once per instance and cache them. CreateCustomXML builds a document
' with one section and one essay problem from presentation XML and a file name.
' CustomPresentationHTML and CustomFilename read those two pieces back out of CustomXML.
' StagingFolder places the assignment under the current client staging folder by subject namespace
' and unit folder.
Imports System.Security.Permissions

Public Class Assignment
    Private mguidId As Guid
    Private mstrTitle As String
    Private mAssignmentType As eAssignmentType
    Private mstrFileName As String
    Public ReadOnly Property File() As Utility.File
        Get
            ' A Static local in an instance property is kept per instance, so the File object is
            ' built from FileName on first read, and later FileName changes are not reflected.
            Static objFile As Utility.File = Nothing
            If objFile Is Nothing Then
                objFile = New Utility.File(FileName)
            End If

            Return objFile
        End Get
    End Property

    Private mguidSubjectId As Guid
    Private mstrSubjectNamespace As String
    Private mstrSubjectTitle As String

    Private mguidUnitId As Guid
    Private mstrUnitFolder As String
    Private mstrUnitTitle As String
    Private mintUnitSequence As Integer
    Private mintSequence As Integer
    Private mguidCurriculumAssignmentId As Guid
    Private mintTimeToWork As Integer
    Private mobjParentUnit As Unit
    ''' <summary>
    ''' Created with the instance, so SkippedProblems never returns Nothing.
    ''' </summary>
    Private marrSkippedProblems As New ProblemCollection
    Private mblnAvailableToWork As Boolean
    Private mintCdNumber As Integer = 1
    Private mobjRevisionXMLDoc As System.Xml.XmlDocument

    Private mblnDefault As Boolean = True
    ''' <summary>
    ''' Starts empty rather than Nothing, so the Equals checks in CustomPresentationHTML and
    ''' CustomFilename work before any custom XML is set.
    ''' </summary>
    Private mstrCustomXML As String = String.Empty
    Private mdtLastUnitCompletedDate As Date

    Public Property Id() As Guid
        Get
            Return mguidId
        End Get
        Set(ByVal Value As Guid)
            mguidId = Value
        End Set
    End Property

    Public Property Title() As String
        Get
            Return mstrTitle
        End Get
        Set(ByVal Value As String)
            mstrTitle = Value
        End Set
    End Property

    Public Property Type() As eAssignmentType
        Get
            Return mAssignmentType
        End Get
        Set(ByVal Value As eAssignmentType)
            mAssignmentType = Value
        End Set
    End Property

    Public Property FileName() As String
        Get
            Return mstrFileName
        End Get
        Set(ByVal Value As String)
            mstrFileName = Value
        End Set
    End Property

    Public Property SubjectId() As Guid
        Get
            Return mguidSubjectId
        End Get
        Set(ByVal Value As Guid)
            mguidSubjectId = Value
        End Set
    End Property

    Public Property SubjectNamespace() As String
        Get
            ' Trimmed on read while the stored value keeps its whitespace; the field has no
            ' initial value, so it must be set before it is read.
            Return mstrSubjectNamespace.Trim
        End Get
        Set(ByVal Value As String)
            mstrSubjectNamespace = Value
        End Set
    End Property

    Public Property SubjectTitle() As String
        Get
            Return mstrSubjectTitle
        End Get
        Set(ByVal Value As String)
            mstrSubjectTitle = Value
        End Set
    End Property

    Public Property UnitId() As Guid
        Get
            Return mguidUnitId
        End Get
        Set(ByVal Value As Guid)
            mguidUnitId = Value
        End Set
    End Property

    Public Property UnitFolder() As String
        Get
            Return mstrUnitFolder
        End Get
        Set(ByVal Value As String)
            mstrUnitFolder = Value
        End Set
    End Property

    Public Property UnitTitle() As String
        Get
            Return mstrUnitTitle
        End Get
        Set(ByVal Value As String)
            mstrUnitTitle = Value
        End Set
    End Property

    ''' <summary>
    ''' Exposed as String but stored as Integer, so assigning a non-numeric string throws
    ''' InvalidCastException, and reading returns the number's text, e.g. "3".
    ''' </summary>
    Public Property UnitSequence() As String
        Get
            Return mintUnitSequence
        End Get
        Set(ByVal Value As String)
            mintUnitSequence = Value
        End Set
    End Property

    Public Property Sequence() As Integer
        Get
            Return mintSequence
        End Get
        Set(ByVal Value As Integer)
            mintSequence = Value
        End Set
    End Property

    Public Property CurriculumAssignmentId() As Guid
        Get
            Return mguidCurriculumAssignmentId
        End Get
        Set(ByVal Value As Guid)
            mguidCurriculumAssignmentId = Value
        End Set
    End Property

    Public Property TimeToWork() As Integer
        Get
            Return mintTimeToWork
        End Get
        Set(ByVal Value As Integer)
            mintTimeToWork = Value
        End Set
    End Property

    Public Property ParentUnit() As Unit
        Get
            Return mobjParentUnit
        End Get
        Set(ByVal Value As Unit)
            mobjParentUnit = Value
        End Set
    End Property

    ''' <summary>
    ''' Goes through Folder and so through File, so FileName must be set before the first read.
    ''' </summary>
    Public ReadOnly Property Files() As Utility.FileSystemObjects
        Get
            Return Folder.Files
        End Get
    End Property

    Public ReadOnly Property Folder() As Utility.Folder
        Get
            ' Cached per instance like File; it is the parent of File at the first read.
            Static objFolder As Utility.Folder = Nothing
            If objFolder Is Nothing Then
                objFolder = File.Parent
            End If

            Return objFolder
        End Get
    End Property

    Public ReadOnly Property SkippedProblems() As ProblemCollection
        Get
            Return marrSkippedProblems
        End Get
    End Property


    Public Property AvailableToWork() As Boolean
        Get
            Return mblnAvailableToWork
        End Get
        Set(ByVal Value As Boolean)
            mblnAvailableToWork = Value
        End Set
    End Property

    Public Property CdNumber() As Integer
        Get
            Return mintCdNumber
        End Get
        Set(ByVal Value As Integer)
            mintCdNumber = Value
        End Set
    End Property

    Public Property DefaultAssignment() As Boolean
        Get
            Return mblnDefault
        End Get
        Set(ByVal Value As Boolean)
            mblnDefault = Value
        End Set
    End Property


    Public Property CustomXML() As String
        Get
            Return mstrCustomXML
        End Get
        Set(ByVal Value As String)
            mstrCustomXML = Value
        End Set
    End Property


    Public ReadOnly Property CustomPresentationHTML() As String
        Get
            Dim strHTML As String

            strHTML = String.Empty
            ' Returns empty when no custom XML is set. Otherwise CustomXML must be well-formed and
            ' have section/presentation under its root, as CreateCustomXML produces, or LoadXml or
            ' the node lookup throws.
            If Not (mstrCustomXML.Equals(String.Empty)) Then
                Dim objXML As New System.Xml.XmlDocument
                ' Whitespace is kept so the returned markup matches what was stored.
                objXML.PreserveWhitespace = True
                objXML.LoadXml(mstrCustomXML)

                ' InnerXml gives the presentation's contents as markup, without the presentation
                ' tag itself.
                strHTML = objXML.DocumentElement.SelectSingleNode("section/presentation").InnerXml
            End If

            Return strHTML
        End Get
    End Property
    Public ReadOnly Property CustomFilename() As String
        Get
            Dim strFilename As String

            strFilename = String.Empty
            If Not (mstrCustomXML.Equals(String.Empty)) Then
                Dim objXML As New System.Xml.XmlDocument
                objXML.LoadXml(mstrCustomXML)

                ' Reads the file name that CreateCustomXML writes into the essay problem's
                ' link_to_file element.
                strFilename = objXML.DocumentElement.SelectSingleNode("section/problem/essay/link_to_file").InnerText

            End If

            Return strFilename
        End Get
    End Property

    ''' <summary>
    ''' LinkDemand with StrongNameIdentityPermission requires the immediate caller to be signed with
    ''' the given public key.
    ''' </summary>
    <StrongNameIdentityPermission(SecurityAction.LinkDemand, PublicKey:="0024000004800000940000000602000000240000525341310004000001000100CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D975352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203FFF6C936A1")> _
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Wraps the root content of strXML as the presentation of a single section and adds one essay
    ''' problem pointing at strFilename. It returns the new root's outer XML, or Nothing if any step
    ''' throws, e.g. on malformed strXML.
    ''' </summary>
    Public Shared Function CreateCustomXML(ByVal strXML As String, ByVal strFilename As String) As String
        Dim objXML, objXMLOut As System.Xml.XmlDocument
        Dim objSection, objProblem As System.Xml.XmlElement
        Dim objNodeList As System.Xml.XmlNodeList
        Dim objNode, objFirstChild, objAttr As System.Xml.XmlNode
        Dim strNS As String

        Try
            objXML = New System.Xml.XmlDocument
            objXML.PreserveWhitespace = True
            objXML.LoadXml(strXML)

            objXMLOut = New System.Xml.XmlDocument
            ' Only the root's OuterXml is returned at the end, so this declaration is not part of
            ' the result.
            objXMLOut.AppendChild(objXMLOut.CreateXmlDeclaration("1.0", Nothing, Nothing))

            objXMLOut.AppendChild(objXMLOut.CreateElement("assignment"))
            ' Identity and classification attributes are left empty, and sectioncount is fixed at
            ' 1 to match the single section appended below.
            With objXMLOut.DocumentElement
                .SetAttribute("ident", "")
                .SetAttribute("title", "")
                .SetAttribute("sectioncount", "1")
                .SetAttribute("type", "")
                .SetAttribute("subject", "")
                .SetAttribute("unit", "")


                ' Setting InnerXml here makes references the root's first child, so the section
                ' appended later follows it.
                .InnerXml = "<references></references>"
            End With


            objSection = objXMLOut.CreateElement("section")
            With objSection
                .SetAttribute("ident", "0001")
                .SetAttribute("problemcount", "1")

                ' Selects every element below the input's root, so the root itself is never
                ' checked as a link.
                objNodeList = objXML.DocumentElement.SelectNodes("//*")
                objFirstChild = objXML.FirstChild
                ' The namespace bound to prefix p on the input's first node is used for the target
                ' attributes added below.
                strNS = objFirstChild.GetNamespaceOfPrefix("p")

                For Each objNode In objNodeList
                    ' Only elements whose qualified name is exactly a, with no prefix, get
                    ' target="_blank", so those links open in a new window.
                    If objNode.Name.Equals("a") Then
                        objAttr = objXML.CreateNode(Xml.XmlNodeType.Attribute, "target", strNS)
                        objAttr.Value = "_blank"
                        objNode.Attributes.Append(CType(objAttr, System.Xml.XmlAttribute))

                    End If
                Next

                ' Newlines become line feeds and the result is trimmed before it is wrapped. Element
                ' names here and under problem must stay in step with CustomPresentationHTML and
                ' CustomFilename.
                .InnerXml = "<presentation>" & objXML.DocumentElement.InnerXml.Replace(Environment.NewLine, vbLf).Trim & "</presentation>"
            End With
            objXMLOut.DocumentElement.AppendChild(objSection)

            objProblem = objXMLOut.CreateElement("problem")
            With objProblem

                .SetAttribute("ident", "1")
                .SetAttribute("type", "essay")
                .SetAttribute("autograded", "no")
                .SetAttribute("pointvalue", "1")

                objFirstChild = objXMLOut.CreateElement("essay")
                ' strFilename is inserted as raw markup, so it must not hold unescaped characters
                ' such as < or &, or the assignment throws and the method returns Nothing.
                objFirstChild.InnerXml = "<essay_instructions /><link_to_file>" & strFilename & "</link_to_file>"
                objProblem.AppendChild(objFirstChild)

                objFirstChild = objXMLOut.CreateElement("teacher_only")
                objProblem.AppendChild(objFirstChild)

                objFirstChild = objXMLOut.CreateElement("instructions")
                objProblem.AppendChild(objFirstChild)

                objFirstChild = objXMLOut.CreateElement("problemfeedback")
                objProblem.AppendChild(objFirstChild)

                objFirstChild = objXMLOut.CreateElement("correct_message")
                ' Both messages are found through the problemfeedback element appended just above,
                ' so that append must come first.
                objProblem.SelectSingleNode("problemfeedback").AppendChild(objFirstChild)

                objFirstChild = objXMLOut.CreateElement("incorrect_message")
                objProblem.SelectSingleNode("problemfeedback").AppendChild(objFirstChild)
            End With
            objSection.AppendChild(objProblem)

            Return objXMLOut.DocumentElement.OuterXml
        Catch ex As Exception
            ' Any exception is swallowed here, so callers must check for Nothing.
            Return Nothing
        End Try

    End Function

    Public Property LastUnitCompletedDate() As Date
        Get
            Return mdtLastUnitCompletedDate
        End Get

        Set(ByVal Value As Date)
            mdtLastUnitCompletedDate = value
        End Set
    End Property

    Public ReadOnly Property StagingFolder() As Utility.Folder
        Get
            Dim objFolder As Utility.Folder = Revisions.CurrentClientMMStagingFolder

            ' The path adds the lowercase subject namespace and unit folder under the current
            ' client staging folder, so both must be set first.
            Return objFolder.NewSubFolder(SubjectNamespace.ToLower, UnitFolder.ToLower)
        End Get
    End Property

End Class
