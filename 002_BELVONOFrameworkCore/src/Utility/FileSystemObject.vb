Option Strict On
Option Explicit On
Imports System.IO
Imports Microsoft.Practices.EnterpriseLibrary.ExceptionHandling
Imports Microsoft.Practices.EnterpriseLibrary.Common

Namespace Utility

    ''' <summary> Helper class holding a file object. </summary>
    Public MustInherit Class FileSystemObject
        Implements ISizable
        Implements ICopyable

        Protected Sub New()
        End Sub

        Public Sub New(ByVal fsi As System.IO.FileSystemInfo)
            MyBase.New()
            ' The FileSystemInfo caches its state; call Exists(True) to refresh it.
            Me.mfsi = fsi
        End Sub

        '''<summary> This method is used to set the contents of a FileSystemObject inside of another FileSystemObject.
        '''This is helpful for sub classing, such as having a File subclass FileSystemObject and wanting to do a ToFile conversion.
        '''This prevents needing to do a full "new" of the file again and retains any information set in fso</summary>
        Protected Sub SetFso(ByVal fso As FileSystemObject)
            ' The FileSystemInfo reference is shared, not copied, so a Refresh through either
            ' object is seen by both.
            Me.mfsi = fso.FileSystemInfo
        End Sub

#Region "Uri"

        '''<summary> Returns a version of this file path in a URI format </summary>
        Public Property Uri() As Uri
            Get
                Return New Uri(Me.FullName)
            End Get
            Set(ByVal value As Uri)
                Throw New NotImplementedException("Setting a FileSystemObject through a URI is not yet implemented.")
            End Set
        End Property

        Public Sub MakeLowercase()
            ' Rebuilds the info from the lowered path, so any cached state from the old info is
            ' dropped.
            Me.FullName = Me.FullName.ToLower()
        End Sub

        ''' <summary>Quick check to see if the path location is local to the machine.</summary>
        Public Shared Function IsLocalUri(ByVal path As String) As Boolean
            ' Only a case-insensitive prefix check; the rest of the string is not validated.
            Return path.ToLower().StartsWith("file://")
        End Function

#End Region

        '''<summary> Returns the root folder of the drive that this path lives on. </summary>
        Public ReadOnly Property Root() As Folder
            Get
                ' ToFileSystemObjects puts the topmost ancestor at index 0.
                Return CType(ToFileSystemObjects()(0), Folder)
            End Get
        End Property

        ''' <summary> Checks that fully qualified path is identical to the input path.</summary>
        ''' <remarks> Does NOT support network (UNC) paths.</remarks>
        Public Shared Function IsFullyQualified(ByVal path As String) As Boolean
            ' A relative path resolves against the current directory, so "a.txt" compares unequal
            ' and gives False.
            Return path.ToLower() = System.IO.Path.GetFullPath(path).ToLower()
        End Function

#Region "ToFileSystemObjects"

        '''<summary> Returns this FileSystemObject and all of it ancestors as a FileSystemObjects.
        ''' Handy when needing to divide up the BrokenRules into different units since many rules
        ''' use caching.</summary>
        Public Function ToFileSystemObjects() As FileSystemObjects
            Dim fsos As New FileSystemObjects()
            fsos.Add(Me)
            ' Me is added first, then ancestors upward. The Reverse gives top-down order:
            ' C:\a\b.txt yields C:\, C:\a\, C:\a\b.txt.
            Dim ancestor As Folder = Me.Parent
            Do While Not ancestor Is Nothing
                fsos.Add(ancestor)
                ancestor = ancestor.Parent
            Loop
            fsos.Reverse()
            Return fsos
        End Function

#End Region

#Region "DriveLetter"

        Public ReadOnly Property DriveLetter() As String
            Get
                ' "C:\x\y" gives "C". A path with no colon comes back whole.
                Return FullName.Split(":"c)(0)
            End Get
        End Property

#End Region

#Region "Delete"

        '''<summary> Delets the file/folder represented by this FileSystemObject. </summary>
        '''<remarks>Exception handling hasn't been completed yet.</remarks>
        Public Overloads Sub Delete()
            mfsi.Delete()
        End Sub

        ''' <summary> Deletes the FileSystemObject, see the overload taking dontDelete. </summary>
        Public Overloads Sub Delete(ByVal deleteEmptyParents As Boolean)
            Delete(deleteEmptyParents, Nothing)
        End Sub

        ''' <summary> Deletes the FileSystemObject as defined in parent method. If
        ''' deleteEmptyParent is set to true and the parent directory is empty after delete,
        ''' it removes the parent directory as well. If deleteEmptyParents method is applied
        ''' to the grand parent and other parents until all are deleted or a non-empty
        ''' parent is found. If a parent directory will be empty after the delete but any of
        ''' its children should not be deleted, the dontDeleteChild parameter can be set to
        ''' the child to ensure that it is not deleted.</summary>
        Public Overloads Sub Delete(ByVal deleteEmptyParents As Boolean, ByVal dontDelete As Folder)
            ' The parent is captured before Me is deleted.
            Dim p As Folder = Me.Parent
            Me.Delete()
            If Not deleteEmptyParents Then Exit Sub
            ' Climbs until it reaches dontDelete, a non-empty folder, or the root.
            Do Until p Is Nothing
                If Not dontDelete Is Nothing AndAlso p.Equals(dontDelete) Then Exit Sub
                If Not p.IsEmpty Then Exit Sub
                p.Delete()
                p = p.Parent
            Loop
        End Sub

#End Region

#Region "FileSystemInfo, IsFolder, IsFile"

        Private mfsi As System.IO.FileSystemInfo

        Public ReadOnly Property FileSystemInfo() As System.IO.FileSystemInfo
            Get
                Return mfsi
            End Get
        End Property

        '<summary>Returns if this FileSystemObject represents a Folder.</summary>
        Public ReadOnly Property IsFolder() As Boolean
            Get
                Return TypeOf Me Is Folder
            End Get
        End Property

        '<summary>Returns if this FileSystemObject represents a file.</summary>
        Public ReadOnly Property IsFile() As Boolean
            Get
                Return TypeOf Me Is File
            End Get
        End Property

#End Region

#Region "Equals, Create"

        '<summary>Returns if two FileSystemObjects represent the same file/path. Does not check physical existence of it.</summary>
        Public Function Equals(ByVal fso As FileSystemObject) As Boolean
            ' FullName gives folders a trailing "\", so folders C:\a and C:\a\ are equal.
            Return Me.FullName.ToLower() = fso.FullName.ToLower()
        End Function

        '<summary>Creates the physical file or directory that this FileSystemObject represents.</summary>
        Public Sub Create()
            If Me.IsFolder Then
                Me.ToDirectoryInfo.Create()
            Else
                ' Create returns an open FileStream. Closing it at once releases the handle on the
                ' new empty file.
                Me.ToFileInfo.Create().Close()
            End If
        End Sub

#End Region

#Region "IsUnder()"

        ''' <summary>Returns if the current object is contained under the passed directory.</summary>
        Public Function IsUnder(ByVal dir As Folder) As Boolean
            ' Folder names end in "\", so C:\ab\x is not under C:\a\. A folder counts as under
            ' itself.
            Return Me.FullName.ToLower().StartsWith(dir.FullName.ToLower())
        End Function

#End Region

#Region "ToDirectoryInfo, ToXXXXInfo"

        '<summary>Quick conversion for base object to specific object.</summary>
        Public ReadOnly Property ToFileInfo() As FileInfo
            Get
                Return DirectCast(Me.mfsi, FileInfo)
            End Get
        End Property

        '<summary>Quick conversion for base object to specific object.</summary>
        Public ReadOnly Property ToDirectoryInfo() As DirectoryInfo
            Get
                Return DirectCast(Me.mfsi, DirectoryInfo)
            End Get
        End Property

        Public ReadOnly Property ToFile() As File
            Get
                Return DirectCast(Me, File)
            End Get
        End Property

        Public ReadOnly Property ToFolder() As Folder
            Get
                Return DirectCast(Me, Folder)
            End Get
        End Property

#End Region

        ''' <summary> Returns this path relative to the passed FileSystemObject if it lies beneath it, otherwise the full path. </summary>
        Public Function Remove(ByVal fso As FileSystemObject) As String
            If Me.FullName.ToLower().StartsWith(fso.FullName.ToLower()) Then
                ' The prefix is cut by length and leading or trailing "\" is trimmed: C:\a\b\c.txt
                ' relative to C:\a\ gives b\c.txt.
                Return Me.FullName.Substring(fso.FullName.Length).Trim("\".ToCharArray())
            Else
                Return Me.FullName
            End If
        End Function

#Region "ICopyable.AfterCopy and ICopyable.Exists"

#Region "RaiseAfterCopy"
        Public Event AfterCopy(ByVal src As ICopyable, ByVal dst As FileSystemObject) Implements ICopyable.AfterCopy

        Protected Sub RaiseAfterCopy(ByVal src As FileSystemObject, ByVal dst As FileSystemObject)
            RaiseEvent AfterCopy(src, dst)
        End Sub
#End Region

        Public MustOverride Sub CopyTo(ByVal fso As FileSystemObject) Implements ICopyable.CopyTo

        Public MustOverride Sub CopyTo(ByVal fso As FileSystemObject, ByVal overwrite As Boolean) Implements ICopyable.CopyTo

#Region "Exists"
        '''<summary> Returns if the file/directory represented by this FileSystemObject exists. Overrides ICopyable.Exists. </summary>
        '''<param optional="8" name="refresh"> If true, it double checks the physical existence of the path, otherwise it uses the cached version and speeds things up. </param>
        Public Function Exists(Optional ByVal refresh As Boolean = False) As Boolean Implements ICopyable.Exists
            ' FileSystemInfo caches its state after first access; Refresh re-reads it from disk.
            If refresh = True Then mfsi.Refresh()
            Return mfsi.Exists()
        End Function

        Public MustOverride ReadOnly Property IsEmpty() As Boolean?

#End Region

#End Region

#Region "Parent"

        ''' <summary> Returns the parent of the given path </summary>
        Public ReadOnly Property Parent() As Folder
            Get
                ' A root folder has no parent and returns Nothing. A file always gets its
                ' containing folder.
                If TypeOf Me Is Folder Then
                    If Me.ToDirectoryInfo.Parent IsNot Nothing Then
                        ' Each call builds a new Folder, so cached sizes are not shared between
                        ' calls.
                        Return New Folder(Me.ToDirectoryInfo.Parent)
                    Else
                        Return Nothing
                    End If
                Else
                    Return New Folder(Me.ToFileInfo.Directory)
                End If
            End Get
        End Property

#End Region

#Region "Grandparent"

        ''' <summary> Gets the grandparent of the Folder/File location represented by this object.
        ''' To find out more information on how parenting truly works, see the Grandparent and
        ''' Parent methods above.</summary>
        Public ReadOnly Property Grandparent() As Folder
            Get
                Dim p As Folder = Me.Parent
                ' Nothing when there is no parent. The parent's own Parent is Nothing at the root.
                If p Is Nothing Then Return Nothing
                Return p.Parent
            End Get
        End Property

#End Region

        ''' <summary> Returns true if the path begins with '\\' indicating the path
        ''' originates from a network share. </summary>
        Public ReadOnly Property IsUNC() As Boolean
            Get
                Return Me.FullName.StartsWith("\\")
            End Get
        End Property

        '''<summary> Returns the drive that this FileSystemObject resides on. Returns nothing if the path is a UNC (network) location. </summary>
        Public ReadOnly Property Drive() As Drive
            Get
                If IsUNC = True Then
                    Return Nothing
                Else
                    Return New Drive(Me.Root)
                End If
            End Get
        End Property

#Region "To(Some)String shenangians"

        '''<summary> Returns the storage casing mechanism that is applied to this FileSystemObject.  Ex: Capital, lowercase, etc. </summary>
        Public Property ToStringCase() As StringCase
            Get
                Return Me.mtoStringCase
            End Get
            Set(ByVal value As StringCase)
                Me.mtoStringCase = value
            End Set
        End Property

        '''<summary> Returns the path type that will be used in string conversions.  Ex. Fullname, name, uri </summary>
        Public Property ToStringPathStyle() As PathStyle
            Get
                Return Me.mpathStyle
            End Get
            Set(ByVal value As PathStyle)
                Me.mpathStyle = value
            End Set
        End Property

        Private mtoStringCase As StringCase = StringCase.DontChange
        Private mpathStyle As PathStyle = PathStyle.Fullname

        ''' <summary> Runs ToString method with defined storage CASE and return type as defined in
        ''' the internal properties of the class.</summary>
        Public Overrides Function ToString() As String
            Dim result As String = ""
            ' Any PathStyle other than Fullname or Name leaves the result empty.
            Select Case ToStringPathStyle

                Case PathStyle.Fullname
                    result = Me.FullName

                Case PathStyle.Name
                    result = Me.Name

            End Select

            Select Case ToStringCase

                Case StringCase.Lower
                    result = result.ToLower()

                Case StringCase.Upper
                    result = result.ToUpper()

                Case StringCase.Capitalize
                    result = StrConv(result, VbStrConv.ProperCase)

            End Select
            Return result

        End Function

        '''<summary> Returns if the name of the object is equal to the passed value (ignoring case) </summary>
        Public Function NameEquals(ByVal name As String) As Boolean
            ' Comparison ignores case.
            Return name.ToLower() = Me.Name.ToLower()

        End Function
        ''' <summary> Returns if the name of the object is equal to the passed value (ignoring case) </summary>
        Public Function NameEquals(ByVal fso As FileSystemObject) As Boolean
            Return NameEquals(fso.Name)
        End Function

#End Region

#Region "Length, Byte Conversions"

        ''' <summary>
        ''' -1 means the folder total has not been computed. Files never use this cache.
        ''' </summary>
        Private mbytes As Long = -1

        Public ReadOnly Property LastWriteTime As DateTime
            Get
                ' Read from the cached FileSystemInfo; call Exists(True) first to get the current
                ' value.
                Return mfsi.LastWriteTime
            End Get
        End Property


        '''<summary> Returns the number of bytes of the folder or file this object represents. </summary>
        '''<param optional="8" name="refresh"> If true, then it double checks the physical length of the path, otherwise it uses the cached version and speeds things up. </param>
        Public Function Length(Optional ByVal refresh As Boolean = False) As Long Implements ISizable.Length
            If Me.IsFile Then
                ' Files are read from the FileInfo on every call and report 0 when missing. With
                ' refresh the existence and length are read from the disk again.
                If Exists(refresh) Then
                    Return Me.ToFileInfo.Length()
                End If
                Return 0
            End If

            If refresh = True Or mbytes = -1 Then
                Dim bytes As Long = 0
                ' Children are summed with the default refresh of False, so their own cached
                ' totals are reused even when refresh is True here.
                For Each fso As ISizable In DirectCast(Me, Folder).FileSystemObjects
                    bytes += fso.Length
                Next
                mbytes = bytes
            End If

            Return mbytes

        End Function

        Public Function Megabytes(Optional ByVal refresh As Boolean = False) As Double Implements ISizable.Megabytes
            Return ByteConverter.GetInstance(Me.Length(refresh)).Megabytes
        End Function

        Public Function Kilobytes(Optional ByVal refresh As Boolean = False) As Double Implements ISizable.Kilobytes
            Return ByteConverter.GetInstance(Me.Length(refresh)).Kilobytes
        End Function

        Public Function Gigabytes(Optional ByVal refresh As Boolean = False) As Double Implements ISizable.Gigabytes
            Return ByteConverter.GetInstance(Me.Length(refresh)).Gigabytes
        End Function

        Public Function Terabytes(Optional ByVal refresh As Boolean = False) As Double Implements ISizable.Terabytes
            Return ByteConverter.GetInstance(Me.Length(refresh)).Terabytes
        End Function

#End Region

#Region "FullName, Name, Path"

        Public Property FullName() As String
            Get
                Dim name As String = mfsi.FullName
                ' The trailing separator ("\" on Windows) on folders is what makes Equals, IsUnder
                ' and Remove treat C:\a and C:\a\ alike.
                If Me.IsFolder AndAlso Not name.EndsWith(System.IO.Path.DirectorySeparatorChar) Then name &= System.IO.Path.DirectorySeparatorChar
                Return name
            End Get
            Set(ByVal value As String)
                ' If the object is neither File nor Folder, the assignment changes nothing.
                If Me.IsFile Then
                    Me.mfsi = New FileInfo(value)
                ElseIf Me.IsFolder Then
                    Me.mfsi = New DirectoryInfo(value)
                End If
            End Set
        End Property

        Public ReadOnly Property Name() As String
            Get
                ' Drops the trailing "\", so a drive root such as C:\ is named "C:".
                Return mfsi.Name.TrimEnd("\".ToCharArray())
            End Get
        End Property

#End Region

    End Class
End Namespace
