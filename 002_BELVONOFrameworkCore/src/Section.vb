' Holds one section's presentation HTML and XML document along with the problems it contains, and
' can replace the body of that HTML in place. Body is write-only: setting it parses
' PresentationOutput in an HTMLDoc, swaps in the new body, and writes the whole serialized
' document back to PresentationOutput.
Imports System.Security.Permissions

Public Class Section
    ''' <summary>
    ''' Both output strings start empty rather than Nothing.
    ''' </summary>
    Private mstrPresentationOutput As String = ""
    Private mstrUnhighlightedPresentationOutput As String = ""
    Private mobjPresentationDoc As Xml.XmlDocument
    Private mobjProblemCollection As New ProblemCollection
    ''' <summary>
    ''' Nothing means no load sequence has been set, which Integer? keeps distinct from 0.
    ''' </summary>
    Private mintLoadSeq As Integer? = Nothing


    Property PresentationOutput() As String
        Get
            Return mstrPresentationOutput
        End Get
        Set(ByVal Value As String)
            mstrPresentationOutput = Value
        End Set
    End Property

    Property LoadSequence() As Integer?
        Get
            Return mintLoadSeq
        End Get
        Set(ByVal Value As Integer?)
            mintLoadSeq = Value
        End Set
    End Property

    Property PresentationDoc() As Xml.XmlDocument
        Get
            Return mobjPresentationDoc
        End Get
        Set(ByVal Value As Xml.XmlDocument)
            mobjPresentationDoc = Value
        End Set
    End Property

    ReadOnly Property Problems() As ProblemCollection
        Get
            Return mobjProblemCollection
        End Get
    End Property

    ''' <summary>
    ''' Indexed overload, so Problems(2) returns the same item as Problems()(2); a bad index throws
    ''' from the collection.
    ''' </summary>
    ReadOnly Property Problems(ByVal i As Integer) As Problem
        Get
            Return mobjProblemCollection(i)
        End Get
    End Property

    WriteOnly Property Body() As String
        Set(ByVal Value As String)
            ' The Using block disposes the browser that HTMLDoc creates once the new output has
            ' been read back.
            Using h As New HTMLDoc(PresentationOutput)
                h.Body = Value
                PresentationOutput = h.ToString
            End Using
        End Set
    End Property

    Public Sub AddProblem(ByVal problemItem As Problem)
        mobjProblemCollection.Add(problemItem)
    End Sub

    <StrongNameIdentityPermission(SecurityAction.LinkDemand, PublicKey:="0024000004800000940000000602000000240000525341310004000001000100CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D975352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203FFF6C936A1")> _
    Sub New()
    End Sub
End Class
