Option Strict On
Option Explicit On
Imports System.IO

Namespace Utility

    ''' <summary> Helper class holding a collection of FileSystemObjects. Each FileSystemObject object can represent either a folder or a file. </summary>
    Public Class FileSystemObjects : Inherits System.Collections.CollectionBase : Implements ISizable : Implements ICopyable

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Every element of col must be a FileSystemObject, or the loop throws
        ''' InvalidCastException.
        ''' </summary>
        Public Sub New(ByVal col As ICollection)
            For Each fso As FileSystemObject In col
                Me.Add(fso)
            Next
        End Sub

        ''' <summary>
        ''' Lowercased, with no duplicates, in first-seen order. Files with no extension are
        ''' skipped. For example "a.TXT", "b.txt" and "c" give one entry.
        ''' </summary>
        Public ReadOnly Property DistictExtensions() As ArrayList
            Get
                Dim al As New ArrayList
                Dim xt As String
                For Each f As File In Where(Function(fso As FileSystemObject) TypeOf fso Is File)
                    xt = f.Extension.ToLower
                    If xt = "" OrElse al.Contains(xt) Then Continue For
                    al.Add(f.Extension.ToLower)
                Next
                Return al
            End Get
        End Property

        ''' <summary>
        ''' One line per item, in list order, with a trailing line break.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim sb As New Text.StringBuilder()
            For Each fso As FileSystemObject In Me
                sb.AppendLine(fso.ToString())
            Next
            Return sb.ToString()
        End Function

#Region "Filter functionality"

        ''' <summary> Filters the FileSystemObjects based upon the passed in predicate. </summary>
        Public Function Where(ByVal predicate As Func(Of FileSystemObject, Boolean)) As FileSystemObjects
            ' The result is a new collection holding the same object references, not copies.
            Dim nfsos As New FileSystemObjects()
            For Each fso In IEnumerable.Where(predicate)
                nfsos.Add(fso)
            Next
            Return nfsos
        End Function

        ''' <summary> Filters the FileSystemObjects based upon the passed in predicate. </summary>
        Public Function Where(ByVal predicate As Func(Of File, Boolean)) As FileSystemObjects
            Dim nfsos As New FileSystemObjects()
            ' Items that are not File are dropped before the predicate runs, so a Folder never
            ' reaches it.
            For Each fso As File In Me.OfType(Of File)().Where(predicate)
                nfsos.Add(fso)
            Next
            Return nfsos
        End Function

#End Region

#Region "IEnumerable, OfType(Of File)() and OfType(Of Folder)()"

        '''<summary> Returns an IEnumerable version of Me. Good for use with OfType() calls to get a certain type of contained FileSystemObjects </summary>
        ReadOnly Property IEnumerable() As System.Collections.Generic.IEnumerable(Of FileSystemObject)
            Get
                ' A Static local in an instance property is kept per instance. OfType is deferred,
                ' so the cached sequence still sees later adds and removes.
                Static result As IEnumerable(Of FileSystemObject) = Nothing
                If result Is Nothing Then result = Me.OfType(Of FileSystemObject)()
                Return result
            End Get
        End Property

#End Region

#Region "Add"

        Public Sub Add(ByVal col As ICollection)
            Me.Add(col, False)
        End Sub

        ''' <summary>
        ''' Uniqueness is checked against the current contents, including items just added from col,
        ''' so duplicates inside col also collapse.
        ''' </summary>
        Public Sub Add(ByVal col As ICollection, ByVal addOnlyIfUnique As Boolean)
            Dim fso As FileSystemObject
            For Each fso In col
                Me.Add(fso, addOnlyIfUnique)
            Next
        End Sub

        '<summary>Adds the elements of the two FileSystemObjects together and returns the result as a new FileSystemObjects.</summary>
        Public Shared Operator +(ByVal fsos As FileSystemObjects, ByVal col As ICollection) As FileSystemObjects

            ' Plain concatenation; duplicate paths are kept.
            Dim nfsos As New FileSystemObjects()

            nfsos.Add(fsos)
            nfsos.Add(col)

            Return nfsos

        End Operator

        '<summary>Adds the elements of the two FileSystemObjects together and returns the result as a new FileSystemObjects.</summary>
        Public Shared Operator Or(ByVal fsos As FileSystemObjects, ByVal col As ICollection) As FileSystemObjects

            ' Union by path, ignoring case; the first occurrence wins. {C:\a.txt} Or {C:\A.TXT,
            ' C:\b.txt} gives C:\a.txt and C:\b.txt.
            Dim nfsos As New FileSystemObjects()

            nfsos.Add(fsos, True)
            nfsos.Add(col, True)

            Return nfsos

        End Operator

        Public Function Add(ByVal fsi As System.IO.FileSystemInfo) As FileSystemObject
            ' Anything that is not a FileInfo goes down the DirectoryInfo path.
            If TypeOf fsi Is System.IO.FileInfo Then
                Return Me.Add(DirectCast(fsi, System.IO.FileInfo))
            Else
                Return Me.Add(DirectCast(fsi, System.IO.DirectoryInfo))
            End If
        End Function

        Public Function Add(ByVal file As System.IO.FileInfo) As FileSystemObject
            Return Me.Add(New File(file))
        End Function

        Public Function Add(ByVal dir As System.IO.DirectoryInfo) As FileSystemObject
            Return Me.Add(New Folder(dir))
        End Function

        Public Function Add(ByVal dir As Folder) As FileSystemObject
            Return Me.Add(CType(dir, FileSystemObject))
        End Function

        Public Function Add(ByVal fso As FileSystemObject) As FileSystemObject
            Return Add(fso, False)
        End Function

        '''<summary> Adds the given FileSystemObject to the list and returns that object. If addOnlyIfUnique and the object is already in the list, nothing is added and Nothing is returned. </summary>
        Public Function Add(ByVal fso As FileSystemObject, ByVal addOnlyIfUnique As Boolean) As FileSystemObject
            ' Contains is a linear scan, so each unique add costs time proportional to the list
            ' length.
            If addOnlyIfUnique AndAlso Me.Contains(fso) Then Return Nothing
            MyBase.List.Add(fso)
            Return fso
        End Function

        '<summary>Adds and returns the result as a new FileSystemObjects.</summary>
        Public Shared Operator +(ByVal l As FileSystemObjects, ByVal r As FileSystemObject) As FileSystemObjects

            Dim nfsos As New FileSystemObjects()

            nfsos.Add(l)
            nfsos.Add(r)

            Return nfsos

        End Operator

#End Region

#Region "List-related functions"

#Region "Reverse"

        '''<summary> Reverses the array list </summary>
        Public Sub Reverse()
            ' The snapshot must be taken before Clear empties the list.
            Dim al As ArrayList = Me.ToArrayList()

            Clear()

            al.Reverse()
            For Each fso As FileSystemObject In al
                Me.Add(fso)
            Next
        End Sub

        '''<summary> Converts the list to an arraylist and returns it. </summary>
        Public Function ToArrayList() As ArrayList
            Dim al As New ArrayList
            For Each fso As FileSystemObject In Me
                al.Add(fso)
            Next
            Return al
        End Function

#End Region

        '<summary>Returns the FileSystemObjectin the given index of the array.  Does not check bounds.</summary>
        Default Public Overloads ReadOnly Property Item(ByVal ix As Integer) As FileSystemObject
            Get
                ' An index outside 0 to Count-1 makes the underlying list throw
                ' ArgumentOutOfRangeException.
                Return CType(MyBase.List.Item(ix), FileSystemObject)
            End Get
        End Property

        '<summary>Removed all instances of the given FileSystemObject, even if it's a folder of subfolders and files.</summary>
        Public Sub Remove(ByVal fso As FileSystemObject)
            Dim cfso As FileSystemObject
            ' Walks backwards so removing an item does not shift indices that are still to be
            ' visited. Matching is by path, ignoring case.
            For ix As Integer = Me.Count - 1 To 0 Step -1
                cfso = Me.Item(ix)
                If cfso.Equals(fso) = True Then Me.List.Remove(cfso)
            Next
        End Sub

        '<summary>Deletes every contained file/folder and removes it from the list.</summary>
        Public Sub Delete()
            Dim cfso As FileSystemObject
            ' Deletes on disk before removing from the list. If Delete throws, that item stays
            ' listed and higher-indexed items are already gone.
            For ix As Integer = Me.Count - 1 To 0 Step -1
                ' Remove drops every item of the same path, so ix can pass the end.
                If ix >= Me.Count Then Continue For
                cfso = Me.Item(ix)
                cfso.Delete()
                Remove(cfso)
            Next
        End Sub

#End Region

#Region "Len"

        ''' <summary>
        ''' -1 means no total has been cached yet.
        ''' </summary>
        Private mbytes As Long = -1

        '<summary>Returns the number of bytes of the folder or file this object represents. Passes the call up to the folder or file.</summary>
        Public Function Length(Optional ByVal refresh As Boolean = False) As Long Implements ISizable.Length
            ' The total is kept until refresh is passed; adding or removing items does not reset
            ' it.
            If refresh = True OrElse mbytes = -1 Then
                mbytes = 0
                For Each fso As FileSystemObject In Me
                    ' The refresh flag is passed to every item, so a refresh also recounts nested
                    ' folders.
                    mbytes += fso.Length(refresh)
                Next
            End If
            Return mbytes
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

#Region "CopyTo"

#Region "RaiseAfterCopy"
        Public Event AfterCopy(ByVal src As ICopyable, ByVal dst As FileSystemObject) Implements ICopyable.AfterCopy
#End Region

        Public Sub CopyTo(ByVal fso As FileSystemObject) Implements ICopyable.CopyTo
            Me.CopyTo(fso, False)
        End Sub

        Public Sub CopyTo(ByVal fso As FileSystemObject, ByVal overwrite As Boolean) Implements ICopyable.CopyTo
            Dim cfso As FileSystemObject
            ' Every item is copied into the same destination. An exception stops the items after
            ' it.
            For Each cfso In Me
                cfso.CopyTo(fso, overwrite)
            Next
        End Sub

#End Region

#Region "Exists"

        '<summary>Returns if the file/directory represented by this FileSystemObject exists.
        'If it's a directory, it returns if all the contained files and directories exist or not.</summary>
        '<remarks>WARNING: Right now, this WON'T verify sub-folders that exist beneath the current directory's registered sub-folders.  They may exist, but they won't verify unless they were explicitly added as sub-folders in the folder's FileSystemObjects.</remarks>
        Public Function Exists(Optional ByVal refresh As Boolean = False) As Boolean Implements ICopyable.Exists
            ' An empty collection reports True.
            For Each fso As FileSystemObject In Me
                If fso.Exists(refresh) = False Then Return False
            Next
            Return True
        End Function

#End Region

#Region "Contains"

        Public Function Contains(ByVal fso As FileSystemObject) As Boolean
            ' Compares paths ignoring case, not object identity.
            For Each mfso As FileSystemObject In Me
                If mfso.Equals(fso) = True Then Return True
            Next
            Return False
        End Function

#End Region

#Region "Clone"

        Public Function Clone() As FileSystemObjects
            ' Shallow copy: the new collection shares the same item objects.
            Dim fsos As New FileSystemObjects()
            For Each fso As FileSystemObject In Me
                fsos.Add(fso)
            Next
            Return fsos
        End Function

#End Region

    End Class

End Namespace
