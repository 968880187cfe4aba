' A typed list of CurriculumAssignment objects built on CollectionBase.
Imports System.Security.Permissions

Public Class CurriculumAssignmentCollection
    Inherits CollectionBase

    <StrongNameIdentityPermission(SecurityAction.LinkDemand, PublicKey:="0024000004800000940000000602000000240000525341310004000001000100CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D975352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203FFF6C936A1")> _
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Items keep whatever ParentUnit they had; Add does not set it.
    ''' </summary>
    Public Sub Add(ByVal assignment As CurriculumAssignment)
        List.Add(assignment)
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As CurriculumAssignment
        Get
            Return CType(List(index), CurriculumAssignment)
        End Get
    End Property

    Public Sub Remove(ByVal index As Integer)
        ' Indexes outside 0 to Count - 1 are ignored instead of raising an error.
        If index > Count - 1 Or index < 0 Then
        Else
            List.RemoveAt(index)
        End If
    End Sub

    ''' <summary>
    ''' ByRef is never used to change the caller's variable. An assignment not in the list is
    ''' skipped, which avoids CollectionBase's ArgumentException.
    ''' </summary>
    Public Sub Remove(ByRef assignment As CurriculumAssignment)
        If List.Contains(assignment) Then
            List.Remove(assignment)
        End If
    End Sub

End Class
