' Plain mutable record of one problem as given to a student. It carries the owning assignment,
' unit and subject ids and titles, the problem document and rendered output, attempt and point
' counts, and grading and help flags. No member checks or links any other: for example,
' AttemptsUsed and AttemptsRemaining, or Completed and NeedsTeacherGrading, are kept consistent
' only by whoever sets them.
Imports System.Security.Permissions

Public Class Problem
    ''' <summary>
    ''' The Guid ids stay Guid.Empty until set.
    ''' </summary>
    Private mguidStudentAssignmentId As Guid
    Private mguidStudentUnitId As Guid
    Private mguidStudentSubjectId As Guid
    Private mstrUnitTitle As String
    Private mstrSubjectTitle As String
    Private mstrAssignmentTitle As String
    Private mstrOutput As String
    ''' <summary>
    ''' Holds the reference it is given, so changes to the document through either reference are
    ''' seen by both.
    ''' </summary>
    Private mobjProblemDoc As Xml.XmlDocument
    Private mstrType As String
    Private mstrIdent As String
    Private mintAttemptsRemaining As Integer
    Private mintPointsPossible As Integer
    Private mblnAutoGraded As Boolean
    Private mintAttemptsUsed As Integer
    Private mblnCompleted As Boolean
    Private mblnAssigned As Boolean
    Private mblnHelpSkipped As Boolean
    Private mblnHelpGiveUp As Boolean
    Private mblnMsgSkipped As Boolean
    Private mblnNeedsGrading As Boolean
    Private mblnHelpShowAnswer As Boolean
    Private mblnNotepadExists As Boolean
    ''' <summary>
    ''' A Double, unlike the Integer PointsPossible, so fractional scores can be stored.
    ''' </summary>
    Private mdblPointsReceived As Double
    Private mintSeqNum As Integer
    Private mstrStudentAnswer As String
    ''' <summary>
    ''' The only string that starts as an empty string; the other strings are Nothing until set.
    ''' </summary>
    Private mstrReasonSkipped As String = String.Empty
    Private mguidGradedBy As Guid
    ''' <summary>
    ''' DateTime.MinValue until set, as GradedBy is Guid.Empty until set.
    ''' </summary>
    Private mdtGradedDate As DateTime

    Property StudentAssignmentId() As Guid
        Get
            Return mguidStudentAssignmentId
        End Get
        Set(ByVal Value As Guid)
            mguidStudentAssignmentId = Value
        End Set
    End Property

    Property StudentUnitId() As Guid
        Get
            Return mguidStudentUnitId
        End Get
        Set(ByVal Value As Guid)
            mguidStudentUnitId = Value
        End Set
    End Property

    Property StudentSubjectId() As Guid
        Get
            Return mguidStudentSubjectId
        End Get
        Set(ByVal Value As Guid)
            mguidStudentSubjectId = Value
        End Set
    End Property

    Property UnitTitle() As String
        Get
            Return Me.mstrUnitTitle
        End Get
        Set(ByVal Value As String)
            Me.mstrUnitTitle = Value
        End Set
    End Property

    Property SubjectTitle() As String
        Get
            Return Me.mstrSubjectTitle
        End Get
        Set(ByVal Value As String)
            Me.mstrSubjectTitle = Value
        End Set
    End Property

    Property AssignmentTitle() As String
        Get
            Return Me.mstrAssignmentTitle
        End Get
        Set(ByVal Value As String)
            Me.mstrAssignmentTitle = Value
        End Set
    End Property

    Property HelpSkipped() As Boolean
        Get
            Return mblnHelpSkipped
        End Get
        Set(ByVal Value As Boolean)
            mblnHelpSkipped = Value
        End Set
    End Property

    Property HelpGiveUp() As Boolean
        Get
            Return mblnHelpGiveUp
        End Get
        Set(ByVal Value As Boolean)
            mblnHelpGiveUp = Value
        End Set
    End Property

    Property HelpShowAnswer() As Boolean
        Get
            Return mblnHelpShowAnswer
        End Get
        Set(ByVal Value As Boolean)
            mblnHelpShowAnswer = Value
        End Set
    End Property

    Property MessageSkipped() As Boolean
        Get
            Return Me.mblnMsgSkipped
        End Get
        Set(ByVal Value As Boolean)
            Me.mblnMsgSkipped = Value
        End Set
    End Property

    Property StudentAnswer() As String
        Get
            Return Me.mstrStudentAnswer
        End Get
        Set(ByVal Value As String)
            Me.mstrStudentAnswer = Value
        End Set
    End Property

    Property Assigned() As Boolean
        Get
            Return Me.mblnAssigned
        End Get
        Set(ByVal Value As Boolean)
            Me.mblnAssigned = Value
        End Set
    End Property

    Property GradedBy() As Guid
        Get
            Return Me.mguidGradedBy
        End Get
        Set(ByVal Value As Guid)
            Me.mguidGradedBy = Value
        End Set
    End Property

    Property GradedDate() As DateTime
        Get
            Return Me.mdtGradedDate
        End Get
        Set(ByVal Value As DateTime)
            Me.mdtGradedDate = Value
        End Set
    End Property

    Property Output() As String
        Get
            Return mstrOutput
        End Get
        Set(ByVal Value As String)
            mstrOutput = Value
        End Set
    End Property

    Property ProblemDoc() As Xml.XmlDocument
        Get
            Return mobjProblemDoc
        End Get
        Set(ByVal Value As Xml.XmlDocument)
            mobjProblemDoc = Value
        End Set
    End Property

    Property Type() As String
        Get
            Return mstrType
        End Get
        Set(ByVal Value As String)
            mstrType = Value
        End Set
    End Property

    Property Ident() As String
        Get
            Return mstrIdent
        End Get
        Set(ByVal Value As String)
            mstrIdent = Value
        End Set
    End Property

    Property AttemptsRemaining() As Integer
        Get
            Return mintAttemptsRemaining
        End Get
        Set(ByVal Value As Integer)
            mintAttemptsRemaining = Value
        End Set
    End Property

    Property PointsPossible() As Integer
        Get
            Return mintPointsPossible
        End Get
        Set(ByVal Value As Integer)
            mintPointsPossible = Value
        End Set
    End Property

    Property PointsReceived() As Double
        Get
            Return Me.mdblPointsReceived
        End Get
        Set(ByVal Value As Double)
            Me.mdblPointsReceived = Value
        End Set
    End Property

    Property Completed() As Boolean
        Get
            Return mblnCompleted
        End Get
        Set(ByVal Value As Boolean)
            mblnCompleted = Value
        End Set
    End Property

    Property AutoGraded() As Boolean
        Get
            Return mblnAutoGraded
        End Get
        Set(ByVal Value As Boolean)
            mblnAutoGraded = Value
        End Set
    End Property

    Property SequenceNumber() As Integer
        Get
            Return mintSeqNum
        End Get
        Set(ByVal Value As Integer)
            mintSeqNum = Value
        End Set
    End Property

    Property NeedsTeacherGrading() As Boolean
        Get
            Return Me.mblnNeedsGrading
        End Get
        Set(ByVal Value As Boolean)
            Me.mblnNeedsGrading = Value
        End Set
    End Property

    Property ReasonSkipped() As String
        Get
            Return mstrReasonSkipped
        End Get
        Set(ByVal Value As String)
            mstrReasonSkipped = Value
        End Set
    End Property

    ''' <summary>
    ''' In this class the getter returns Nothing and the setter discards the value; a subclass must
    ''' override it to store notes.
    ''' </summary>
    Overridable Property Notepad() As String
        Get
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    ''' <summary>
    ''' A separate flag, not derived from Notepad, so a subclass must keep the two in agreement.
    ''' </summary>
    Property NotepadExists() As Boolean
        Get
            Return Me.mblnNotepadExists
        End Get
        Set(ByVal Value As Boolean)
            Me.mblnNotepadExists = Value
        End Set
    End Property

    Property AttemptsUsed() As Integer
        Get
            Return mintAttemptsUsed
        End Get
        Set(ByVal Value As Integer)
            mintAttemptsUsed = Value
        End Set
    End Property

    <StrongNameIdentityPermission(SecurityAction.LinkDemand, PublicKey:="0024000004800000940000000602000000240000525341310004000001000100CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D975352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203FFF6C936A1")> _
    Sub New()
    End Sub
End Class
