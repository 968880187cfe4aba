Option Strict On
Option Explicit On
Namespace Utility

    ''' <summary> Represents the source and destination a file copy/move operation needs.
    ''' This class implements ICopyable which allows CopyJobs to be put into CopyJobs in order
    ''' to allow CopyJobs to be run recursively. </summary>
    Public Class CopyJob
        Implements ICopyable
        Implements IBreakable

        '''<summary> Used for making a new instance. Sets Overwrite, TestSize, and Destination
        ''' </summary>
        Public Sub New()
        End Sub

        '''<summary> Creates a new instance with params set from the parameters passed. 
        ''' Destination is used to set Destination and Sources sets Source. </summary>
        Public Sub New(ByVal src As ICopyable, ByVal dst As FileSystemObject)
            ' The chained constructor has to be the first statement, so Source is set before
            ' Destination.
            MyClass.New(src)
            MyClass.Destination = dst
        End Sub

        '''<summary> Creates a new CopyJob with just the source set. </summary>
        Public Sub New(ByVal src As ICopyable)
            MyClass.Source = src
        End Sub

#Region "ICopyable.AfterCopy and ICopyable.Exists"

#Region "RaiseAfterCopy"

        '''<summary> See ICopyable.AfterCopy </summary>
        Public Event AfterCopy(ByVal src As ICopyable, ByVal dst As FileSystemObject) Implements ICopyable.AfterCopy

#End Region

#Region "Exists"
        '''<summary> Returns if the file/directory represented by the Source exists. Implements ICopyable.Exists. </summary>
        '''<param optional="8" name="refresh"> If true, it double checks the physical existence of the path, otherwise it uses the cached version and speeds things up. </param>
        Public Function Exists(Optional ByVal refresh As Boolean = False) As Boolean Implements ICopyable.Exists
            ' Source must be set; with no Source this call fails instead of returning False.
            Return Source.Exists(refresh)
        End Function
#End Region

#End Region

#Region "CopyJobs"

        ''' <summary>
        ''' The owning collection. TestSize, Overwrite and Destination fall back to it when they are
        ''' not set on this job.
        ''' </summary>
        Private cpjobs As CopyJobs
        '''<summary>Gets/sets the cpjobs that this CopyJob resides within. It is used to retrieve default info for TestSize, Overwrite, and Destination. </summary>
        Public Property CopyJobs() As CopyJobs
            Get
                Return cpjobs
            End Get
            Set(ByVal value As CopyJobs)
                cpjobs = value
            End Set
        End Property

#End Region

#Region "TestSize"

        ''' <summary>
        ''' Three states: -1 means not set (ask CopyJobs), 1 means true, 0 means false.
        ''' </summary>
        Private mtestSize As Integer = -1
        '''<summary> Gets/Sets if the sizes of Source and Destination will be tested before the copy begins. If not explitly set, it retrieves the value from CopyJobs. </summary>
        Public Property TestSize() As Boolean
            Get
                ' While unset, a job on its own (no CopyJobs) does not test sizes.
                If mtestSize = -1 Then Return CopyJobs IsNot Nothing AndAlso CopyJobs.TestSize
                Return mtestSize = 1
            End Get
            Set(ByVal value As Boolean)
                ' In VB CInt(True) is -1, so Math.Abs maps True to 1 and False to 0. The value
                ' never returns to -1, so once set it stops following CopyJobs.
                mtestSize = Math.Abs(CInt(value))
            End Set
        End Property

#End Region

#Region "Overwrite"

        '1 = true, 0 = false, -1 = not set, check the CopyJobs
        Private moverwrite As Integer = -1
        ''' <summary> Gets/Sets whether destination files are able to be overwriten. If not explicitly set, it retrieves the value from the CopyJobs above it. </summary>
        Public Property Overwrite() As Boolean
            Get
                ' While unset, a job on its own (no CopyJobs) does not overwrite.
                Return If(moverwrite = -1, CopyJobs IsNot Nothing AndAlso CopyJobs.Overwrite, moverwrite = 1)
            End Get
            Set(ByVal value As Boolean)
                moverwrite = Math.Abs(CInt(value))
            End Set
        End Property

#End Region

#Region "Source"
        ''' <summary>
        ''' WithEvents moves the AfterCopy handler to each newly assigned source and drops it from
        ''' the old one.
        ''' </summary>
        Private WithEvents msource As ICopyable
        Public Property Source() As ICopyable
            Get
                Return msource
            End Get
            Set(ByVal value As ICopyable)
                msource = value
            End Set
        End Property

        ''' <summary>
        ''' Forwards the source's AfterCopy, so a listener on this job also hears copies made by
        ''' nested jobs.
        ''' </summary>
        Private Sub msource_AfterCopy(ByVal src As ICopyable, ByVal dst As FileSystemObject) Handles msource.AfterCopy
            RaiseEvent AfterCopy(src, dst)
        End Sub
#End Region

#Region "Destination"
        Private mdestination As FileSystemObject = Nothing
        Public Property Destination() As FileSystemObject
            Get
                ' An explicit destination wins. Otherwise the parent's is used, and the result is
                ' Nothing when neither is set.
                If mdestination Is Nothing And Not (Me.CopyJobs Is Nothing) Then Return Me.CopyJobs.Destination
                Return mdestination
            End Get
            Set(ByVal value As FileSystemObject)
                mdestination = value
            End Set
        End Property

        Public ReadOnly Property SameSize() As Boolean
            Get
                ' A file copied into a folder is compared with the file of its name there. A
                ' missing destination file counts as length 0.
                Dim dst As ISizable = Destination
                If Destination.IsFolder AndAlso TypeOf Source Is File Then dst = Destination.ToFolder.NewFile(CType(Source, File).Name)
                Return Source.Length = dst.Length
            End Get
        End Property

#End Region

#Region "CopyTo"

        Public Sub Run()
            ' AndAlso reads SameSize only when TestSize is on. Equal lengths skip the copy even if
            ' the contents differ.
            If TestSize AndAlso SameSize Then
                'can't copy, same size as existing at the destination
            Else
                ' Uses the resolved Destination and Overwrite, which may come from the parent
                ' CopyJobs.
                CopyTo(Destination, Overwrite)
            End If
        End Sub

        Public Sub CopyTo(ByVal fso As FileSystemObject) Implements ICopyable.CopyTo
            ' This overload always passes False and ignores the Overwrite property.
            CopyTo(fso, False)
        End Sub
        Public Sub CopyTo(ByVal fso As FileSystemObject, ByVal overwrite As Boolean) Implements ICopyable.CopyTo
            ' The AfterCopy raised by the source reaches this job's listeners through
            ' msource_AfterCopy.
            Me.Source.CopyTo(fso, overwrite)
        End Sub

#End Region

#Region "Length"
        '''<summary> Returns the number of bytes of the folder or file this object represents. </summary>
        '''<param optional="8" name="refresh"> If true, then it double checks the physical length of the path, otherwise it uses the cached version and speeds things up. </param>
        Public Function Length(Optional ByVal refresh As Boolean = False) As Long Implements ISizable.Length
            ' Size is the source's size; the destination is not counted.
            Return Source.Length(refresh)
        End Function

        Public Function Kilobytes(Optional ByVal refresh As Boolean = False) As Double Implements ISizable.Kilobytes
            Return ByteConverter.GetInstance(Me.Length(refresh)).Kilobytes
        End Function

        Public Function Megabytes(Optional ByVal refresh As Boolean = False) As Double Implements ISizable.Megabytes
            Return ByteConverter.GetInstance(Me.Length(refresh)).Megabytes
        End Function

        Public Function Gigabytes(Optional ByVal refresh As Boolean = False) As Double Implements ISizable.Gigabytes
            Return ByteConverter.GetInstance(Me.Length(refresh)).Gigabytes
        End Function

        Public Function Terabytes(Optional ByVal refresh As Boolean = False) As Double Implements ISizable.Terabytes
            Return ByteConverter.GetInstance(Me.Length(refresh)).Terabytes
        End Function

#End Region

#Region "(Equals) ToString"

        Private mtoStringOverride As String = Nothing

        Public Property ToStringOverride() As String
            Get
                Return mtoStringOverride
            End Get
            Set(ByVal nstr As String)
                mtoStringOverride = nstr
            End Set
        End Property

        Public Overrides Function ToString() As String
            Dim src As String = Nothing
            Dim dst As String = Nothing

            ' A non-Nothing override replaces the generated text completely.
            If Not ToStringOverride Is Nothing Then Return ToStringOverride

            If Not Source Is Nothing Then src = Source.ToString()
            If Not Destination Is Nothing Then dst = Destination.ToString()

            ' A missing side is shown empty, e.g. "`C:\a.txt' -> `'" when there is no destination.
            If Not src Is Nothing Or Not dst Is Nothing Then
                Return "`" & src & "' -> `" & dst & "'"
            Else
                Return MyBase.ToString()
            End If

        End Function

#End Region

#Region "BrokenRules, IsValid"

        ''' <summary>
        ''' Rebuilt on every read, and it checks the disk through Exists(True), so each access costs
        ''' file system calls.
        ''' </summary>
        Public ReadOnly Property BrokenRules() As System.Collections.ArrayList Implements IBreakable.BrokenRules
            Get
                Dim ba As New ArrayList()

                If Source Is Nothing Then
                    ba.Add("Source is null for CopyJob")
                ElseIf Not Source.Exists(True) Then
                    ba.Add("Source doesn't exist so it can't be copied: " & Source.ToString())
                End If
                If Destination Is Nothing Then
                    ba.Add("Destination is null for CopyJob")
                ElseIf Destination.IsFile Then
                    If Not Overwrite And Destination.Exists(True) Then ba.Add("Destination file already exist and cannot be overwritten: " & Destination.FullName)
                End If

                Return ba
            End Get
        End Property

        Public ReadOnly Property IsValid() As Boolean Implements IBreakable.IsValid
            Get
                ' Recomputes BrokenRules each time, so the disk is checked again on every call.
                Return BrokenRules.Count = 0
            End Get
        End Property

#End Region

    End Class
End Namespace
