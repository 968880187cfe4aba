' Abstract base for a unit within a subject. It is a settable record of folder, title, sequence,
' namespace, CD number and parent subject, plus an assignment collection that a subclass's
' data-access method fills. Only the integer constructor sets Id and loads assignments, through
' GetAssignments, which passes Id to DA_GetAssignments. The parameterless constructor leaves Id at
' 0 and the collection empty. Assignments has no setter, so callers can change the collection's
' contents but cannot replace it.
Imports System.Security.Permissions

Public MustInherit Class CurriculumUnit
    Private mintId, mintSequence As Integer
    Private mstrFolder, mstrTitle, mstrNamespace As String
    Private mcolAssignments As New CurriculumAssignmentCollection
    Private mobjParentSubject As CurriculumSubject
    ''' <summary>
    ''' Starts at 1 rather than 0, so a unit whose CD number is never set reports 1.
    ''' </summary>
    Private mintCdNumber As Integer = 1

    ReadOnly Property Id() As Integer
        Get
            Return mintId
        End Get
    End Property

    Property Folder() As String
        Get
            Return mstrFolder
        End Get
        Set(ByVal Value As String)
            mstrFolder = Value
        End Set
    End Property

    Property Title() As String
        Get
            Return mstrTitle
        End Get
        Set(ByVal Value As String)
            mstrTitle = Value
        End Set
    End Property

    Property Sequence() As Integer
        Get
            Return mintSequence
        End Get
        Set(ByVal Value As Integer)
            mintSequence = Value
        End Set
    End Property

    Property SubjectNamespace() As String
        Get
            Return Me.mstrNamespace
        End Get
        Set(ByVal Value As String)
            Me.mstrNamespace = Value
        End Set
    End Property

    Property CdNumber() As Integer
        Get
            Return mintCdNumber
        End Get
        Set(ByVal Value As Integer)
            mintCdNumber = Value
        End Set
    End Property

    ReadOnly Property Assignments() As CurriculumAssignmentCollection
        Get
            Return mcolAssignments
        End Get
    End Property

    Property ParentSubject() As CurriculumSubject
        Get
            Return mobjParentSubject
        End Get
        Set(ByVal Value As CurriculumSubject)
            mobjParentSubject = Value
        End Set
    End Property

    <StrongNameIdentityPermission(SecurityAction.LinkDemand, PublicKey:="0024000004800000940000000602000000240000525341310004000001000100CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D975352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203FFF6C936A1")> _
    Sub New()
    End Sub

    <StrongNameIdentityPermission(SecurityAction.LinkDemand, PublicKey:="0024000004800000940000000602000000240000525341310004000001000100CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D975352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203FFF6C936A1")> _
    Sub New(ByVal intUnitId As Integer)
        mintId = intUnitId
        ' This calls an overridable method from the base constructor. The subclass's
        ' DA_GetAssignments therefore runs before the subclass's own field initialisers and
        ' constructor body, and must not rely on state they set. Its result replaces the empty
        ' collection made by the field initialiser.
        mcolAssignments = GetAssignments()
    End Sub

    Private Function GetAssignments() As CurriculumAssignmentCollection
        Return DA_GetAssignments(mintId)
    End Function

    Public MustOverride Function DA_GetAssignments(ByVal intUnitId As Integer) As CurriculumAssignmentCollection

End Class
