' An abstract record of one assignment within a curriculum. It holds the id, file, title,
' sequence, type, assigned flag and time to work, and refers to its unit both by number and by
' object. Derived types add any behaviour.
Imports System.Security.Permissions

''' <summary>
''' MustInherit, so only derived types can be created.
''' </summary>
Public MustInherit Class CurriculumAssignment
    Private mguidId As Guid
    Private mstrFileName As String
    Private mstrTitle As String
    Private mintSequence As Integer
    Private mAssignmentType As eAssignmentType
    Private mblnAssigned As Boolean
    Private mintTimeToWork As Integer
    ''' <summary>
    ''' An Integer here, whereas Assignment keys its unit by Guid, so the two are not
    ''' interchangeable.
    ''' </summary>
    Private mintUnitId As Integer
    ''' <summary>
    ''' Set separately from UnitId; nothing here keeps the two consistent.
    ''' </summary>
    Private mobjParentUnit As CurriculumUnit

    Public Property Id() As Guid
        Get
            Return mguidId
        End Get
        Set(ByVal Value As Guid)
            mguidId = Value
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

    Public Property Title() As String
        Get
            Return mstrTitle
        End Get
        Set(ByVal Value As String)
            mstrTitle = Value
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

    Public Property Type() As eAssignmentType
        Get
            Return mAssignmentType
        End Get
        Set(ByVal Value As eAssignmentType)
            mAssignmentType = Value
        End Set
    End Property

    ''' <summary>
    ''' A plain flag: setting it does not add to or remove from any collection.
    ''' </summary>
    Public Property Assigned() As Boolean
        Get
            Return mblnAssigned
        End Get
        Set(ByVal Value As Boolean)
            mblnAssigned = Value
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

    Public Property UnitId() As Integer
        Get
            Return mintUnitId
        End Get
        Set(ByVal Value As Integer)
            mintUnitId = Value
        End Set
    End Property

    Public Property ParentUnit() As CurriculumUnit
        Get
            Return mobjParentUnit
        End Get
        Set(ByVal Value As CurriculumUnit)
            mobjParentUnit = Value
        End Set
    End Property

    ''' <summary>
    ''' Requires the immediate caller to be signed with this public key; all fields keep their
    ''' defaults.
    ''' </summary>
    <StrongNameIdentityPermission(SecurityAction.LinkDemand, PublicKey:="0024000004800000940000000602000000240000525341310004000001000100CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D975352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203FFF6C936A1")> _
    Public Sub New()
    End Sub

End Class
