' Keeps a named lease row for this process in the main catalog through the "KeepAlive" stored
' procedure. The constructor creates the row at once, with a new Guid, the process id, the local
' IP and the NetBIOS name. Ping refreshes the row only when WaitAtLeast seconds have passed since
' the last refresh, and Release deletes the row while the lease is alive. A SqlException from
' create or ping marks the lease dead and is rethrown as KeepAliveException.
Imports BELVONO.Framework.Core.Utility
Imports System.Data.SqlClient

Public Class KeepAlive
    ''' <summary>
    ''' Because this is True, each create, ping, declined ping and release writes a trace line in
    ''' debug builds.
    ''' </summary>
    Private Const DBG As Boolean = True
    Dim mwaitAtLeast As Integer, mid As Guid, mname As String, mseconds As Integer, mlastPing As DateTime
    Dim malive As Boolean = False
    Public Sub New(ByVal name As String, ByVal seconds As Integer)
        Me.New(name, seconds, 0)
    End Sub

    Public Sub New(ByVal name As String, ByVal seconds As Integer, ByVal waitAtLeast As Integer)
        mname = name
        mseconds = seconds
        mwaitAtLeast = waitAtLeast
        Create()
    End Sub

    Public ReadOnly Property Catalog As Catalog
        Get
            ' A Static local in an instance property is kept per instance, so each KeepAlive
            ' fetches the main catalog once and turns off retrying of failed connections on it.
            Static _cat As Catalog = Nothing
            If _cat Is Nothing Then
                _cat = Catalog.GetMainCatalog
                _cat.RetryFailedConnections = False
            End If
            Return _cat
        End Get
    End Property

    Private Sub Create()
        Dim lh As LocalHost
        Dim newId As Guid = Guid.NewGuid
        lh = LocalHost.GetInstance
        Dim ip = lh.MainIpAddress.ToString
        Dim comp = lh.NetBiosName
        Debug.WriteLineIf(DBG, "Creating KeepAlive: " & Name, Me.GetType.Name)
        Try
            ' Seconds is only sent to the server; nothing in this class compares it with elapsed
            ' time. Id and LastPing are set only after this call succeeds.
            Catalog.CallProc("KeepAlive", New With {.CRUD = "C", .Id = newId, .Name = Name, .Seconds = Seconds, .Pid = Process.GetCurrentProcess.Id, .Ip = ip, .NetBios = comp})
            malive = True
        Catch ex As SqlException
            malive = False
            Throw New KeepAliveException(ex)
        End Try
        mid = newId
        mlastPing = DateTime.Now
    End Sub

    Public Sub Ping()
        ' The elapsed time is rounded to whole seconds, so with WaitAtLeast 5, a ping 4.6 seconds
        ' after the last one rounds to 5 and is sent. The caller's name is read from the stack
        ' only for the trace line.
        Dim elapsed As Integer = CInt(DateTime.Now.Subtract(LastPing).TotalSeconds)
        Dim mi = CType(New System.Diagnostics.StackTrace().GetFrame(1).GetMethod, System.Reflection.MethodInfo)
        Dim loc = mi.ReflectedType.Namespace & "." & mi.ReflectedType.Name & "." & mi.Name
        If elapsed >= WaitAtLeast Then
            Try
                Debug.WriteLineIf(DBG, "Pinging from " & loc & "; Elapsed: " & elapsed, Me.GetType.Name)
                Catalog.CallProc("KeepAlive", New With {.CRUD = "U", .Id = Id})
                malive = True
            Catch ex As SqlException
                malive = False
                Throw New KeepAliveException(ex)
            End Try
            ' LastPing moves only on a sent ping; declined pings leave it unchanged, so the wait
            ' is measured from the last real update.
            mlastPing = DateTime.Now
        Else
            Debug.WriteLineIf(DBG, "Declined Ping from " & loc & "; Elapsed: " & elapsed, Me.GetType.Name)
        End If
    End Sub

    Public Sub Release()
        ' After a failed create or ping, or an earlier release, no delete is sent. An error from
        ' the delete itself propagates unwrapped and leaves Alive True.
        If Not Alive Then Return
        Debug.WriteLineIf(DBG, "Releasing KeepAlive: " & Name, Me.GetType.Name)
        Catalog.CallProc("KeepAlive", New With {.CRUD = "D", .Id = Id})
        malive = False
    End Sub

    Public Property WaitAtLeast() As Integer
        Get
            Return mwaitAtLeast
        End Get
        Set(ByVal Value As Integer)
            mwaitAtLeast = Value
        End Set
    End Property
    Public ReadOnly Property Id() As Guid
        Get
            Return mid
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            Return mname
        End Get
    End Property
    Public ReadOnly Property Seconds() As Integer
        Get
            Return mseconds
        End Get
    End Property
    Public ReadOnly Property Duration() As Integer
        Get
            ' Whole seconds since creation or the last sent ping, whichever is later.
            Return CInt((DateTime.Now - mlastPing).TotalSeconds)
        End Get
    End Property
    Public ReadOnly Property LastPing() As DateTime
        Get
            Return mlastPing
        End Get
    End Property
    Public ReadOnly Property Alive() As Boolean
        Get
            Return malive
        End Get
    End Property
End Class

Public Class KeepAliveException : Inherits Exception
    Sub New(ByVal ex As SqlException)
        MyBase.New(ex.Message, ex)
        ' Only errors with severity class 11 and state 1 or 2 are classified; state 1 means
        ' Trespass and state 2 means Expired. For any other error, ExceptionType stays Nothing and
        ' the holder fields keep their defaults.
        If ex.Class <> 11 Or Not (ex.State = 1 Or ex.State = 2) Then Return
        mexceptionType = If(ex.State <> 1, ProblemType.Expired, ProblemType.Trespass)
        If ex.State = 1 Then
            ' For "In use;computer:LAB1,pid:42", Computer is LAB1 and Pid is 42. Unknown keys
            ' are ignored, and missing ones keep "" or -1. A message with no ";" or a pair
            ' with no ":" throws here. The first error's own text is read, as Class and State
            ' are: under Mono Message repeats it on a second line.
            Dim props = ex.Errors(0).Message.Split(";"c)(1).Split(","c)
            For Each prop In props
                Dim parts = prop.Split(":"c)
                Select Case parts(0).ToLower.Trim
                    Case "computer"
                        mcomputer = parts(1)
                    Case "ip"
                        mip = parts(1)
                    Case "pid"
                        mpid = CInt(parts(1).Trim)
                End Select
            Next
        End If
    End Sub

    Public Enum ProblemType
        Trespass
        Expired
    End Enum
    Private mexceptionType As ProblemType?
    Private mcomputer As String = "", mip As String = "", mpid As Integer = -1
    Public ReadOnly Property ExceptionType() As ProblemType?
        Get
            Return mexceptionType
        End Get
    End Property
    Public ReadOnly Property Computer() As String
        Get
            Return mcomputer.Trim
        End Get
    End Property
    Public ReadOnly Property Ip() As String
        Get
            Return mip.Trim
        End Get
    End Property
    Public ReadOnly Property Pid() As Integer
        Get
            Return mpid
        End Get
    End Property
End Class
