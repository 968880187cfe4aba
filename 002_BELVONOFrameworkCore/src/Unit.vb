Imports System.Security.Permissions

''' <summary>
''' Subclasses supply data access through the two MustOverride DA_ functions. The base class keeps
''' the unit's fields and loads its assignments on demand through DA_GetAssignments.
''' </summary>
Public MustInherit Class Unit

    Private mintId As Integer
    Private mintSequence As Integer
    Private mstrTitle As String
    ''' <summary>
    ''' Created empty with this unit as owner, so the first read of Assignments always goes to the
    ''' data layer.
    ''' </summary>
    Private mcolAssignments As AssignmentCollection = New AssignmentCollection(Me)
    Private mobjParentSubject As Subject
    Private mstrFolder As String
    Private mstrNamespace As String

    Public Property Id() As Integer
        Get
            Return mintId
        End Get
        Set(ByVal Value As Integer)
            mintId = Value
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

    Public Property Title() As String
        Get
            Return mstrTitle
        End Get
        Set(ByVal Value As String)
            mstrTitle = Value
        End Set
    End Property

    Public ReadOnly Property Assignments() As AssignmentCollection
        Get
            ' The load uses whatever Id holds at that moment, so set Id before the first read. An
            ' empty result is not remembered, so every read for a unit with no assignments calls
            ' DA_GetAssignments again. Once the collection is non-empty, later changes to Id do
            ' not reload it.
            If mcolAssignments.Count = 0 Then
                mcolAssignments = GetAssignments()
            End If
            Return mcolAssignments
        End Get
    End Property

    Public Property ParentSubject() As Subject
        Get
            Return mobjParentSubject
        End Get
        Set(ByVal Value As Subject)
            mobjParentSubject = Value
        End Set
    End Property

    Public Property Folder() As String
        Get
            Return mstrFolder
        End Get
        Set(ByVal Value As String)
            mstrFolder = Value
        End Set
    End Property

    Public Property SubjectNamespace() As String
        Get
            Return mstrNamespace
        End Get
        Set(ByVal Value As String)
            mstrNamespace = Value
        End Set
    End Property

    ''' <summary>
    ''' LinkDemand makes the immediate caller's assembly carry the strong name with this public key,
    ''' or the call fails. Here Id stays 0 until it is set.
    ''' </summary>
    <StrongNameIdentityPermission(SecurityAction.LinkDemand, PublicKey:="0024000004800000940000000602000000240000525341310004000001000100CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D975352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203FFF6C936A1")> Public Sub New()

    End Sub

    ''' <summary>
    ''' Sets only the Id. Title, Folder, ParentSubject and the other fields stay unset until
    ''' assigned.
    ''' </summary>
    <StrongNameIdentityPermission(SecurityAction.LinkDemand, PublicKey:="0024000004800000940000000602000000240000525341310004000001000100CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D975352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203FFF6C936A1")> Public Sub New(ByVal intUnitId As Integer)

        mintId = intUnitId

    End Sub

    ''' <summary>
    ''' Implementations fetch the assignments for the given unit id. The base class calls this only
    ''' from GetAssignments, passing mintId.
    ''' </summary>
    MustOverride Function DA_GetAssignments(ByVal intUnitId As Integer) As AssignmentCollection
    MustOverride Function DA_GetSkippedProblems(ByVal intUnitId As Integer) As DataTable
    Private Function GetAssignments() As AssignmentCollection
        Return DA_GetAssignments(mintId)
    End Function


End Class


''' <summary>
''' Typed wrapper over CollectionBase.List that holds Unit objects for one Subject.
''' </summary>
Public Class UnitCollection
    Inherits CollectionBase

    ''' <summary>
    ''' Add does not copy this value onto the units it stores, so each unit's own ParentSubject must
    ''' be set separately.
    ''' </summary>
    Private mobjParentSubject As Subject

    <StrongNameIdentityPermission(SecurityAction.LinkDemand, PublicKey:="0024000004800000940000000602000000240000525341310004000001000100CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D975352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203FFF6C936A1")> Public Sub New(ByVal objParentSubject As Subject)

        mobjParentSubject = objParentSubject

    End Sub

    ''' <summary>
    ''' The index is zero-based. An out-of-range index makes List throw, unlike Remove(index), which
    ''' ignores it.
    ''' </summary>
    Public ReadOnly Property Item(ByVal index As Integer) As Unit
        Get
            Return CType(List(index), Unit)
        End Get
    End Property

    Public Property ParentSubject() As Subject
        Get
            Return mobjParentSubject
        End Get
        Set(ByVal Value As Subject)
            mobjParentSubject = Value
        End Set
    End Property

    Public Sub Add(ByVal objUnit As Unit)

        List.Add(objUnit)

    End Sub

    Public Sub Remove(ByVal index As Integer)

        ' Out-of-range indexes are ignored rather than thrown. For example, with Count 3, index 3
        ' or -1 does nothing.
        If index > Count - 1 Or index < 0 Then
            Exit Sub
        Else
            List.RemoveAt(index)
        End If
    End Sub

    Public Sub Remove(ByVal objUnit As Unit)

        ' Contains and Remove match by Equals. Only the first matching entry is removed, and an
        ' absent unit is ignored.
        If List.Contains(objUnit) Then
            List.Remove(objUnit)
        End If

    End Sub

End Class
