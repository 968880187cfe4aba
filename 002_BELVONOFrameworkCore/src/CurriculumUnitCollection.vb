' Strongly typed list of CurriculumUnit objects built on CollectionBase. It adds typed indexing,
' removal by index or by instance that tolerates missing items, and a move operation for
' reordering.
Imports System.Security.Permissions

Public Class CurriculumUnitCollection : Inherits CollectionBase

    Default Public ReadOnly Property Item(ByVal index As Integer) As CurriculumUnit
        Get
            Return CType(Me.List(index), CurriculumUnit)
        End Get
    End Property

    <StrongNameIdentityPermission(SecurityAction.LinkDemand, PublicKey:="0024000004800000940000000602000000240000525341310004000001000100CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D975352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203FFF6C936A1")> _
    Sub New()
    End Sub

    Public Sub Add(ByVal unit As CurriculumUnit)
        Me.List.Add(unit)
    End Sub

    Public Sub Remove(ByVal index As Integer)
        ' An index outside 0 to Count-1 is ignored rather than raising an error; for example,
        ' Remove(3) on a three-item list does nothing.
        If index > Count - 1 Or index < 0 Then
            ' Do nothing,  can't remove what isn't there
        Else
            List.RemoveAt(index)
        End If
    End Sub

    Public Sub Remove(ByRef unit As CurriculumUnit)
        ' Removing an instance that is not in the list does nothing, as with an out-of-range
        ' index.
        If List.Contains(unit) Then List.Remove(unit)
    End Sub

    ''' <summary>
    ''' The new index is applied after the removal, so moving index 0 to 2 in [A,B,C] gives [B,C,A].
    ''' Unlike Remove, a bad index here throws.
    ''' </summary>
    Public Sub ChangeSequence(ByVal intOldIndex As Integer, ByVal intNewIndex As Integer)
        Dim objTemp As Object
        objTemp = List.Item(intOldIndex)
        List.RemoveAt(intOldIndex)
        List.Insert(intNewIndex, objTemp)
    End Sub

End Class
