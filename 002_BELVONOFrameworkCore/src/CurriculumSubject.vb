' Abstract base for a subject that holds a namespace and a title, and loads its units on demand
' from a data-access method that each subclass supplies. Only the one-argument constructor sets
' the namespace. Reading Units while the collection is empty calls GetUnits, which passes that
' namespace to DA_GetUnits and keeps the result.
Imports System.Security.Permissions

Public MustInherit Class CurriculumSubject
    Private mstrNamespace As String
    Private mstrTitle As String
    ''' <summary>
    ''' Protected, so a subclass can fill or replace the units itself; while the collection is not
    ''' empty, Units does no loading.
    ''' </summary>
    Protected mcolUnits As New CurriculumUnitCollection

    ReadOnly Property SubjectNamespace() As String
        Get
            Return Me.mstrNamespace
        End Get
    End Property

    Property Title() As String
        Get
            Return Me.mstrTitle
        End Get
        Set(ByVal Value As String)
            Me.mstrTitle = Value
        End Set
    End Property

    ReadOnly Property Units() As CurriculumUnitCollection
        Get
            ' The load runs whenever the collection is empty, not only on first read. If
            ' DA_GetUnits returns no units, every later read queries again, and clearing the units
            ' makes the next read reload them.
            If mcolUnits.Count = 0 Then mcolUnits = GetUnits()
            Return mcolUnits
        End Get
    End Property

    ''' <summary>
    ''' LinkDemand means the immediate caller must be signed with the strong-name key in the
    ''' attribute; the same demand appears on the constructors of the other types here.
    ''' </summary>
    <StrongNameIdentityPermission(SecurityAction.LinkDemand, PublicKey:="0024000004800000940000000602000000240000525341310004000001000100CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D975352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203FFF6C936A1")> _
    Sub New()

    End Sub

    <StrongNameIdentityPermission(SecurityAction.LinkDemand, PublicKey:="0024000004800000940000000602000000240000525341310004000001000100CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D975352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203FFF6C936A1")> _
    Sub New(ByVal strNamespace As String)
        mstrNamespace = strNamespace
    End Sub

    Private Function GetUnits() As CurriculumUnitCollection
        Return DA_GetUnits(mstrNamespace)
    End Function

    Public MustOverride Function DA_GetUnits(ByVal strNamespace As String) As CurriculumUnitCollection

End Class
