' Typed list of Problem objects built on CollectionBase, with typed indexing and removal by index
' that ignores out-of-range indexes.
Imports System.Security.Permissions

Public Class ProblemCollection : Inherits CollectionBase

    Default Public ReadOnly Property Item(ByVal index As Integer) As Problem
        Get
            Return CType(Me.List(index), Problem)
        End Get
    End Property

    Public Sub Add(ByVal problem As Problem)
        Me.List.Add(problem)
    End Sub

    Public Sub Remove(ByVal index As Integer)
        ' Remove(-1) and Remove(Count) return without change, but Item with a bad index still
        ' throws.
        If index > Count - 1 Or index < 0 Then
            ' Do nothing,  can't remove what isn't there
        Else
            List.RemoveAt(index)
        End If
    End Sub

    <StrongNameIdentityPermission(SecurityAction.LinkDemand, PublicKey:="0024000004800000940000000602000000240000525341310004000001000100CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D975352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203FFF6C936A1")> _
    Public Sub New()
    End Sub
End Class
