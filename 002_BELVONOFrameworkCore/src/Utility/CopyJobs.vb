' Holds an ordered list of CopyJob entries, builds them through a family of Add overloads and runs
' them one after another. Run hooks each job's AfterCopy to a private handler, which adds the
' copied source's length to a running counter and re-raises the event to this collection's
' listeners. While Run is working, callers can read progress from BytesCopied and
' CurrentlyRunningCopyJob. Length sums only jobs whose existence check passes. BrokenRules merges
' each job's own rules with a check that no destination file belongs to two jobs.
Imports System.Text
Imports System.Collections.Generic

Namespace Utility
    Public Class CopyJobs : Inherits CollectionBase : Implements ISizable, IBreakable

        Public Event AfterCopy(ByVal src As ICopyable, ByVal dst As FileSystemObject)

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The parameter is ICopyable but Destination is a FileSystemObject, so the assignment
        ''' converts implicitly and throws at runtime when dest is not a FileSystemObject.
        ''' </summary>
        Public Sub New(ByVal dest As ICopyable)
            Destination = dest
        End Sub

        Private mdest As FileSystemObject = Nothing
        Public Property Destination As FileSystemObject
            Get
                Return mdest
            End Get
            Set(value As FileSystemObject)
                mdest = value
            End Set
        End Property

        Public Overrides Function ToString() As String
            Dim sb As New StringBuilder
            For Each cj As CopyJob In Me
                sb.AppendLine(cj.ToString)
            Next
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Builds a new FileSystemObjects on every read and skips jobs without a source, so each
        ''' uniqueness check in Add costs a full pass over the list.
        ''' </summary>
        Public ReadOnly Property Sources As FileSystemObjects
            Get
                Dim retval As New FileSystemObjects
                For Each cj As CopyJob In Me
                    If cj.Source IsNot Nothing Then
                        retval.Add(CType(cj.Source, FileSystemObject))
                    End If
                Next
                Return retval
            End Get
        End Property

#Region "Add"

        ''' <summary>
        ''' Every other Add overload ends here. A job that already has a CopyJobs owner keeps it;
        ''' only an unowned job is attached to this collection. No duplicate check is made, so the
        ''' same job object can be listed twice.
        ''' </summary>
        Public Function Add(ByVal cj As CopyJob) As CopyJob 'Copy Job overload
            If cj.CopyJobs Is Nothing Then cj.CopyJobs = Me
            List.Add(cj)
            Return cj
        End Function

        Public Function Add(ByVal src As ICopyable) As CopyJob
            Return Add(New CopyJob(src))
        End Function

        ''' <summary>
        ''' Returns Nothing instead of a job when uniqueness is requested and the source is already
        ''' listed, so callers must test the result before using it.
        ''' </summary>
        Public Function Add(ByVal src As ICopyable, ByVal addOnlyIfUnique As Boolean) As CopyJob
            If addOnlyIfUnique AndAlso Sources.Contains(src) Then Return Nothing
            Return Add(New CopyJob(src))
        End Function

        Public Function Add(ByVal src As ICopyable, ByVal dest As FileSystemObject, ByVal addOnlyIfUniqueSource As Boolean) As CopyJob
            If addOnlyIfUniqueSource AndAlso Sources.Contains(src) Then Return Nothing
            Return Add(src, dest)
        End Function


        ''' <summary>
        ''' Because Sources is recomputed on every inner Add, duplicates inside the input are also
        ''' skipped: with uniqueness on, sources {a, a} adds one job. The returned CopyJobs holds
        ''' only the jobs actually added. Those jobs stay owned by this collection, since the inner
        ''' Add already set their CopyJobs.
        ''' </summary>
        Public Function Add(ByVal sources As FileSystemObjects, ByVal addOnlyIfUniqueSource As Boolean) As CopyJobs
            Dim retval As New CopyJobs
            For Each src As ICopyable In sources
                Dim cj As CopyJob = Add(src, addOnlyIfUniqueSource)
                If Not cj Is Nothing Then retval.Add(cj)
            Next
            Return retval
        End Function

        ''' <summary>
        ''' Every source gets the same folder as its destination; the Folder goes to the
        ''' FileSystemObject overload.
        ''' </summary>
        Public Function Add(ByVal sources As FileSystemObjects, ByVal dest As Folder, ByVal addOnlyIfUniqueSource As Boolean) As CopyJobs
            Dim retval As New CopyJobs
            For Each src As ICopyable In sources
                Dim cj As CopyJob = Add(src, dest, addOnlyIfUniqueSource)
                If Not cj Is Nothing Then retval.Add(cj)
            Next
            Return retval
        End Function

        Public Function Add(ByVal src As ICopyable, ByVal dst As FileSystemObject) As CopyJob
            Return Add(New CopyJob(src, dst))
        End Function

#End Region

#Region "Remove"
        Public Sub Remove(ByVal job As CopyJob)
            List.Remove(job)
        End Sub

        Default Public ReadOnly Property Item(ByVal ix As Integer) As CopyJob
            Get
                Return List(ix)
            End Get
        End Property

        ''' <summary>
        ''' Walks backwards so that removing an entry does not shift indexes not yet visited. All
        ''' jobs whose source equals fso are removed. A job whose source is not a FileSystemObject
        ''' is never matched.
        ''' </summary>
        Public Sub Remove(ByVal fso As FileSystemObject)
            For ix As Integer = Count - 1 To 0 Step -1
                Dim cj As CopyJob = Me(ix)
                If TypeOf cj.Source Is FileSystemObject Then
                    If CType(cj.Source, FileSystemObject).Equals(fso) Then
                        Remove(cj)
                    End If
                End If
            Next
        End Sub
#End Region

#Region "Querying"
        ''' <summary>
        ''' Compares by reference, not Equals, so another CopyJob object with the same source and
        ''' destination is reported as absent.
        ''' </summary>
        Public Function Contains(ByVal job As CopyJob) As Boolean
            For Each cj As CopyJob In Me
                If job Is cj Then Return True
            Next
            Return False
        End Function
#End Region

#Region "Overwrite"
        Private moverwrite As Boolean
        Public Property Overwrite() As Boolean
            Get
                Return moverwrite
            End Get
            Set(ByVal Value As Boolean)
                moverwrite = Value
            End Set
        End Property

#End Region

#Region "testSize"
        Private mtestSize As Boolean = False
        Public Property TestSize() As Boolean
            Get
                Return mtestSize
            End Get
            Set(ByVal Value As Boolean)
                mtestSize = Value
            End Set
        End Property
#End Region

#Region "Run"


        ''' <summary>
        ''' Resets the counter, then runs the jobs in list order on the calling thread. Removing the
        ''' handler before adding it keeps a job that is run a second time from being subscribed
        ''' twice, which would count its bytes twice. An exception from one job stops the loop, and
        ''' the remaining jobs do not run. CurrentlyRunningCopyJob still points to the last job
        ''' after the loop ends.
        ''' </summary>
        Public Sub Run()
            ClearBytesCopied()
            For Each job As CopyJob In Me
                RemoveHandler job.AfterCopy, AddressOf CopyJob_AfterCopy
                AddHandler job.AfterCopy, AddressOf CopyJob_AfterCopy
                mcurrentlyRunningCopyJob = job
                job.Run()
            Next
        End Sub

        Private mcurrentlyRunningCopyJob As CopyJob
        Public ReadOnly Property CurrentlyRunningCopyJob As CopyJob
            Get
                Return mcurrentlyRunningCopyJob
            End Get
        End Property

        Private Sub ClearBytesCopied()
            mbytesCopied = 0
        End Sub

        Private mbytesCopied As Long
        ''' <summary>
        ''' Counts the source's length as reported with refresh False, so BytesCopied is a total of
        ''' source sizes rather than of bytes actually written.
        ''' </summary>
        Private Sub CopyJob_AfterCopy(ByVal src As ICopyable, ByVal dst As FileSystemObject)
            ' The counter is updated before AfterCopy is raised, so handlers see the new
            ' BytesCopied.
            mbytesCopied += src.Length(False)
            RaiseEvent AfterCopy(src, dst)
        End Sub

        Public ReadOnly Property BytesCopied As Long
            Get
                Return mbytesCopied
            End Get
        End Property

        Public ReadOnly Property KilobytesCopied As Double
            Get
                Return ByteConverter.GetInstance(BytesCopied).Kilobytes
            End Get
        End Property

        Public ReadOnly Property MegabytesCopied As Double
            Get
                Return ByteConverter.GetInstance(BytesCopied).Megabytes
            End Get
        End Property
#End Region

#Region "implements"

        ''' <summary>
        ''' Only jobs whose Exists(False) is true contribute, so a missing job adds zero instead of
        ''' failing. The refresh flag reaches only the Length call; the existence check never
        ''' refreshes.
        ''' </summary>
        Public Function Length(Optional refresh As Boolean = False) As Long Implements ISizable.Length
            Dim lngRetval As Long = 0
            For Each cj As CopyJob In Me
                If cj.Exists(False) Then lngRetval += cj.Length(refresh)
            Next
            Return lngRetval
        End Function

        Public Function Kilobytes(Optional refresh As Boolean = False) As Double Implements ISizable.Kilobytes
            Return ByteConverter.GetInstance(Length(refresh)).Kilobytes
        End Function

        Public Function Megabytes(Optional refresh As Boolean = False) As Double Implements ISizable.Megabytes
            Return ByteConverter.GetInstance(Length(refresh)).Megabytes
        End Function

        Public Function Gigabytes(Optional refresh As Boolean = False) As Double Implements ISizable.Gigabytes
            Return ByteConverter.GetInstance(Length(refresh)).Gigabytes
        End Function

        Public Function Terabytes(Optional refresh As Boolean = False) As Double Implements ISizable.Terabytes
            Return ByteConverter.GetInstance(Length(refresh)).Terabytes
        End Function

        ''' <summary>
        ''' Rebuilt on every read. Only file destinations are compared, so many jobs may share a
        ''' folder. The first job using a file is accepted and each later one adds a message; three
        ''' jobs writing the same file give two messages.
        ''' </summary>
        Public ReadOnly Property BrokenRules As ArrayList Implements IBreakable.BrokenRules
            Get
                Dim retval As New ArrayList
                For Each cj As CopyJob In Me
                    retval.AddRange(cj.BrokenRules)
                Next
                Dim destinations As New FileSystemObjects
                For Each cj As CopyJob In Me
                    If cj.Destination Is Nothing Then Continue For
                    If Not cj.Destination.IsFile Then Continue For
                    If destinations.Contains(cj.Destination) Then
                        retval.Add("The same destination file belongs to multiple CopyJobs: " & cj.Destination.FullName)
                    Else
                        destinations.Add(cj.Destination)
                    End If
                Next
                Return retval
            End Get
        End Property

        ''' <summary>
        ''' Recomputes the whole BrokenRules list, including every job's own rules, on each read.
        ''' </summary>
        Public ReadOnly Property IsValid() As Boolean Implements IBreakable.IsValid
            Get
                Return BrokenRules.Count = 0
            End Get
        End Property

#End Region

#Region "Linq"

        ''' <summary>
        ''' Shadows the LINQ Where so that filtering returns a CopyJobs. OfType drops any entry that
        ''' is not a CopyJob. The copied jobs keep their current owner, because Add sets CopyJobs
        ''' only when it is empty.
        ''' </summary>
        Public Overloads Function [Where](predicate As Func(Of CopyJob, Boolean)) As CopyJobs
            Dim retval As New CopyJobs
            For Each cj As CopyJob In Me.OfType(Of CopyJob).Where(predicate)
                retval.Add(cj)
            Next
            Return retval
        End Function


#End Region

    End Class
End Namespace
