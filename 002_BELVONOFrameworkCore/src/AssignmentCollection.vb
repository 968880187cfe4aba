' Keeps a typed list of Assignment objects on top of CollectionBase, along with the Unit that owns
' them.
Imports System.Security.Permissions

Public Class AssignmentCollection
    Inherits CollectionBase

    Default Public ReadOnly Property Item(ByVal index As Integer) As Assignment
        Get
            Return CType(List(index), Assignment)
        End Get
    End Property

    Private mobjParentUnit As Unit
    Public Property ParentUnit() As Unit
        Get
            Return mobjParentUnit
        End Get
        Set(ByVal Value As Unit)
            mobjParentUnit = Value
        End Set
    End Property

    <StrongNameIdentityPermission(SecurityAction.LinkDemand, PublicKey:="0024000004800000940000000602000000240000525341310004000001000100CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D975352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203FFF6C936A1")> _
    Public Sub New(ByVal objParentUnit As Unit)
        ' The parent is only recorded here; Add does not set ParentUnit on the assignments it
        ' stores.
        mobjParentUnit = objParentUnit
    End Sub

    Public Sub Add(ByVal objAssignment As Assignment)
        List.Add(objAssignment)
    End Sub

    Public Sub Remove(ByVal index As Integer)
        ' An index below 0 or past the last item is ignored rather than raising an error.
        If index > Count - 1 Or index < 0 Then
        Else
            List.RemoveAt(index)
        End If
    End Sub

    Public Sub Remove(ByVal objAssignment As Assignment)
        ' The Contains check makes removing an absent assignment do nothing, instead of raising
        ' the ArgumentException that CollectionBase gives.
        If List.Contains(objAssignment) Then
            List.Remove(objAssignment)
        End If
    End Sub

    Public Sub Insert(ByVal index As Integer, ByVal objAssignment As Assignment)
        ' The index is not range-checked here, so CollectionBase raises for an index outside 0 to
        ' Count.
        List.Insert(index, objAssignment)
    End Sub
End Class
