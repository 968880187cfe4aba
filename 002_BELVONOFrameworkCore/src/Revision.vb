' Models one stored file revision, identified by namespace, folder, file name, extension and
' version number. It maps that identity onto the disk layout
' base\namespace\folder\filename\version\file.ext. Content is mostly held as a gzipped string:
' Contents and BinaryContents unpack it, and the RevisionData structs carry it across. Raw bytes
' set through BinaryContents take priority when writing. When the version or the content is
' unknown, it is loaded lazily through GetFile and File, and both of these depend on Directory, so
' a base folder must be set first. The comparison operators order revisions by version, while
' CompareTo orders them by a file's last write time.
Imports System.Data.SqlClient
Imports BELVONO.Framework.Core.Utility

Public Class Revision
    Implements IComparable ' My custom compare which sorts by lastwrite time and not filename
    '-----------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    'Serialization and file conversions.
    '-----------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------

    Public Sub New()

    End Sub

    Public Sub New(ByVal revData As MMRevisionData)
        Me.MMRevisionData = revData
    End Sub

    ''' <summary>
    ''' The parameter is late-bound so a SqlDataReader and a DataRow can both be read through the
    ''' same Item calls; the two typed overloads below forward here. A DBNull column leaves an empty
    ''' string, or -1 for the revision, which means the version is unknown. The namespace column is
    ''' read without a DBNull check.
    ''' </summary>
    Public Sub New(ByVal dr)
        mNS = dr.Item("namespace").ToString
        mfolder = If(IsDBNull(dr.Item("folder")), "", dr.Item("folder").ToString)
        mfilename = If(IsDBNull(dr.Item("filename")), "", dr.Item("filename").ToString)
        mversion = If(IsDBNull(dr.Item("revision")), -1, CInt(dr.Item("revision")))
        mextension = If(IsDBNull(dr.Item("extension")), "", dr.Item("extension").ToString)
    End Sub

    Public Sub New(ByVal dr As SqlDataReader)
        Me.New(CType(dr, Object))
    End Sub

    Public Sub New(ByVal dr As DataRow)
        Me.New(CType(dr, Object))
    End Sub

    ''' <summary>
    ''' The values are stored as given. The property getters lowercase and trim them, but Directory
    ''' builds its path from these raw values.
    ''' </summary>
    Public Sub New(ByVal baseDir As BELVONO.Framework.Core.Utility.Folder, ByVal ns As String, ByVal folderName As String, ByVal fileBaseName As String, ByVal ext As String)
        mBaseFolder = baseDir
        mNS = ns
        mfolder = folderName
        mfilename = fileBaseName
        mextension = ext
    End Sub

    Public Sub New(ByVal baseDir As BELVONO.Framework.Core.Utility.Folder, ByVal ns As String, ByVal folderName As String, ByVal fileBaseName As String, ByVal ext As String, ByVal revisionNumber As Integer)
        Me.New(baseDir, ns, folderName, fileBaseName, ext)
        mversion = revisionNumber
    End Sub

    Public Sub New(ByVal ns As String)
        mNS = ns
    End Sub

    Public Sub New(ByVal ns As String, ByVal folderName As String, ByVal fileBaseName As String, ByVal ext As String, ByVal revisionNumber As Integer)
        Me.New(Nothing, ns, folderName, fileBaseName, ext, revisionNumber)
    End Sub

    ''' <summary>
    ''' Reads the identity back out of the on-disk layout. The file's parent is the version folder,
    ''' whose name must parse as an integer; above it come the file-name, folder and namespace
    ''' folders, and the fifth ancestor is the base folder. Keeping mFile makes GetFile return this
    ''' file directly instead of searching.
    ''' </summary>
    Public Sub New(ByVal revisionFile As File)
        Me.New(revisionFile.Parent.Parent.Parent.Parent.Parent, revisionFile.Parent.Parent.Parent.Parent.Name, revisionFile.Parent.Parent.Parent.Name, revisionFile.Parent.Parent.Name, revisionFile.Extension, CInt(revisionFile.Parent.Name))
        mFile = revisionFile
    End Sub

    Public Sub New(ByVal revData As RevisionData)
        Me.RevisionData = revData
    End Sub

	''' <summary>
	''' Returns a new copy of this revision that is unlinked from this parent.
	''' </summary>
    Public Function Clone() As Revision
        ' The copy gets no base folder, cached directory or file, so its Directory is Nothing
        ' until BaseFolder is set.
        Dim rev As Revision = New Revision(Namespace_, Folder, FileName, Extension, Version)
        ' When no raw bytes are held, reading BinaryContents gunzips the compressed text, so the
        ' clone receives the content as raw bytes in either case.
        rev.BinaryContents = BinaryContents
        Return rev
    End Function

    ''' <summary>
    ''' Returns true if <paramref >revs</paramref > contains a revision that equals this revision on every field except possibly content
    ''' </summary>
    Public Overridable Function ContainsMatching(ByVal revs As Revisions) As Boolean
        ' The match uses the normalized (lowercased, trimmed) properties. Reading Version may
        ' touch the disk while it is still -1.
        For Each rev As Revision In revs
            If rev.Namespace_ = Namespace_ AndAlso rev.Folder = Folder AndAlso rev.FileName = FileName AndAlso rev.Version = Version AndAlso rev.Extension = Extension Then
                Return True
            End If
        Next
        Return False
    End Function

    Public ReadOnly Property Year() As Integer
        Get
            ' Takes the last four characters of the namespace as a number, so "abc0042" gives 42.
            ' A namespace shorter than four characters, or one not ending in digits, throws.
            Return CInt(Namespace_.Substring(Namespace_.Length - 4))
        End Get
    End Property

    Protected mversion As Integer = -1
    Public Property Version() As Integer
        Get
            ' A value of -1 means unknown. If a content file can be found, the version becomes the
            ' name of its folder and is cached, so a later base-folder change does not refresh it.
            If mversion = -1 AndAlso ContentFileExist Then
                mversion = Convert.ToInt32(Me.GetFile().Parent.Name)
            End If
            Return mversion
        End Get
        Set(ByVal Value As Integer)
            mversion = Value
        End Set
    End Property

    Public ReadOnly Property FileNameWithExtension() As String
        Get
            Return FileName + "." + Extension
        End Get
    End Property

    '-----------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    'Namespace and file mapping.
    '-----------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------

    Protected mFile As File
    Protected mDir As Folder
    Protected mBaseFolder As Folder
    Protected mNS As String = ""
    Protected mfolder As String = ""
    Protected mfilename As String = ""

    ''' <summary>
    ''' The name part of the file.ext This file with be in "namespace"\"folder"\"filename"\x\file.ext where x is revision
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property FileName() As String
        Get
            ' The getter returns a lowercased, trimmed view while the setter keeps the raw value,
            ' so comparisons treat "Foo " and "foo" as equal.
            Return mfilename.ToLower.Trim
        End Get
        Set(ByVal Value As String)
            mfilename = Value
        End Set
    End Property

    ''' <summary>
    ''' The name of the folder this file is refers to.
    ''' </summary>
    Public Property Namespace_() As String
        Get
            Return mNS.ToLower.Trim
        End Get
        Set(ByVal Value As String)
            mNS = Value
        End Set
    End Property

    ''' <summary>
    ''' The name of the folder this revision refers to.
    ''' Folders are nested within the namespace and may nest.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Folder() As String
        Get
            Return mfolder.ToLower.Trim
        End Get
        Set(ByVal Value As String)
            mfolder = Value
        End Set
    End Property

    Public ReadOnly Property ContainsNamespaceOnly() As Boolean
        Get
            ' True when only the namespace is set, for example namespace "abc" with both folder
            ' and file name empty.
            Return Namespace_ <> "" AndAlso Folder & FileName = ""
        End Get
    End Property

    Private mextension As String = ""

    ''' <summary>
    ''' Extension must be alphanumeric up to 10 characters
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Extension() As String
        Get
            Return mextension.ToLower.Trim
        End Get
        Set(ByVal Value As String)
            mextension = Value
        End Set
    End Property

    Public Sub UpdateServerFile(ByVal baseDir As BELVONO.Framework.Core.Utility.Folder)
        ' Set through BaseFolder, so a Directory cached from an earlier base is dropped.
        BaseFolder = baseDir
        WriteFile()
    End Sub

    Public Sub WriteFile()
        ' Writes to the computed path Directory\Version\file.ext. While Version is still -1 and no
        ' file exists, the folder is named "0", where GetFile looks when there is no higher one.
        WriteFile(File)
    End Sub

    Public Sub WriteFile(ByVal baseDir As Folder)
        BaseFolder = baseDir
        WriteFile()
    End Sub

    ''' <summary>
    ''' The parent folder is created even when there is nothing to write. Bytes from BinaryContents,
    ''' whether raw or gunzipped from the compressed text, are written in preference to text. Save
    ''' runs only when one of the two was assigned.
    ''' </summary>
    Public Sub WriteFile(ByVal targetFile As File)
        Dim txt As String = Nothing
        Dim bytes As Byte() = Nothing
        'Create the directory if it does not exist
        targetFile.Parent.Create()

        If BinaryContents Is Nothing Then
            txt = Contents
            If txt IsNot Nothing Then
                targetFile.Contents = txt
            End If
        Else
            bytes = BinaryContents
            If bytes IsNot Nothing Then
                targetFile.BinaryContents = bytes
            End If
        End If
        If txt IsNot Nothing Or bytes IsNot Nothing Then targetFile.Save()
    End Sub

    Public Sub Delete()
        ' Deletes the file that GetFile finds, which is either the highest version or the file
        ' given to the constructor. It throws when no such file is found.
        GetFile().Delete(True, BaseFolder)
    End Sub

    Private mcurriculumDepartmentFile As File
    ''' <summary>
    ''' Only CompareTo reads this, so both revisions being sorted need this file set.
    ''' </summary>
    Public Property CurriculumDepartmentFile() As File
        Get
            Return mcurriculumDepartmentFile
        End Get
        Set(ByVal Value As File)
            mcurriculumDepartmentFile = Value
        End Set
    End Property

    Public ReadOnly Property File() As File
        Get
            ' This is a computed path that may not exist yet. GetFile looks for the highest
            ' existing version instead. An unknown version (-1) maps to folder "0".
            Return Directory.NewSubFolder(CStr(Math.Max(Version, 0))).NewFile("file." & Extension)
        End Get
    End Property

    ''' <summary>
    ''' Unless a file was given to the constructor, scans Directory's subfolders for the highest
    ''' numeric version: folders 1, 3 and 2 give 3. With no subfolders above zero it uses folder
    ''' "0". When throwEx is False, a missing folder or file, or any exception such as a non-numeric
    ''' folder name, yields Nothing. When it is True, errors are wrapped with the directory path or
    ''' with the relative path.
    ''' </summary>
    Public Function GetFile(Optional ByVal throwEx As Boolean = True) As File
        Dim folderVersion As Integer = 0
        Dim maxVersion As Integer = 0
        If mFile Is Nothing Then
            Try
                If Not throwEx AndAlso (Directory Is Nothing OrElse Not Directory.Exists(False)) Then
                    Return Nothing 'the folder did not contain the version folder
                End If
                For Each version_folder As Folder In Directory.GetFolders()
                    folderVersion = Convert.ToInt32(version_folder.Name)
                    If folderVersion > maxVersion Then
                        maxVersion = folderVersion
                    End If
                Next
                Dim version_dir As Folder = Directory.GetFolder(maxVersion.ToString())

                If Not throwEx AndAlso Not version_dir.Exists(False) Then
                    Return Nothing 'the folder did not contain the version folder
                End If
                Dim retValFile As File = version_dir.GetFile("file." & Extension)

                If Not throwEx AndAlso Not retValFile.Exists(False) Then
                    Return Nothing 'the file did not exist
                End If
                Return retValFile
            Catch ex As Exception
                If throwEx Then
                    Dim msg As String
                    If Directory IsNot Nothing AndAlso Directory.Exists(False) Then
                        msg = "IO Trouble at " & Directory.FullName
                    Else
                        msg = "IO Trouble for " & Me.ToString
                    End If
                    Throw New Exception(msg, ex)
                End If
            End Try
        End If
        Return mFile
    End Function

    Public Property RevisionData() As RevisionData
        Get
            Debug.WriteIf(IsMultimedia, "WARN: Mulitmedia revisions are better represented by a MMRevisionData struct; not a RevisionData struct. This may be an error. Revision: " & Me.ToString())
            Dim data As RevisionData
            ' Reading CompressedContents may load the file from disk and gzip it when no content
            ' is cached yet. The identity fields are copied raw, not normalized.
            data.Content = CompressedContents
            data.NameSpace_ = mNS
            data.Folder = mfolder
            data.Filename = mfilename
            data.Version = Version
            Return data
        End Get
        Set(ByVal value As RevisionData)
            Debug.WriteIf(IsMultimedia, "WARN: Mulitmedia revisions are better represented by a MMRevisionData struct; not a RevisionData struct. This may be an error. Revision: " & Me.ToString())
            CompressedContents = value.Content
            mNS = value.NameSpace_
            mfolder = value.Folder
            mfilename = value.Filename
            mversion = value.Version
        End Set
    End Property

    Public Property MMRevisionData() As MMRevisionData
        Get
            ' Goes through RevisionData, so that property's debug warning is also written here for
            ' non-xml extensions; the extension is added afterwards.
            Dim data As RevisionData = RevisionData
            Dim mmdata As MMRevisionData
            mmdata.Content = data.Content
            mmdata.NameSpace_ = data.NameSpace_
            mmdata.Folder = data.Folder
            mmdata.Filename = data.Filename
            mmdata.Version = data.Version
            mmdata.Extension = Extension
            Return mmdata
        End Get
        Set(ByVal value As MMRevisionData)
            CompressedContents = value.Content
            mNS = value.NameSpace_
            mfolder = value.Folder
            mfilename = value.Filename
            mversion = value.Version
            Extension = value.Extension
        End Set
    End Property

    Public Shared Sub ConvertLocal2Ws(ByRef ws() As CurriculumRevisionsWS.MMRevisionData, ByRef local() As MMRevisionData)
        Dim i As Integer = 0
        Dim mmr As MMRevisionData
        Dim mmdata As CurriculumRevisionsWS.MMRevisionData

        ' Because the array is passed ByRef, the caller's array is replaced by a new one of the
        ' same length as the input. An empty input gives an empty output.
        ReDim ws(local.Length - 1)
        For Each mmr In local

            mmdata = New CurriculumRevisionsWS.MMRevisionData

            With mmdata
                .Content = mmr.Content
                .NameSpace_ = mmr.NameSpace_
                .Filename = mmr.Filename
                .Folder = mmr.Folder
                .Version = mmr.Version
                .Extension = mmr.Extension
            End With

            ws(i) = mmdata
            i += 1
        Next
    End Sub

    Public Shared Sub ConvertWs2Local(ByRef local() As MMRevisionData, ByRef ws() As CurriculumRevisionsWS.MMRevisionData)
        Dim i As Integer = 0
        Dim mmr As MMRevisionData

        ' Mirrors ConvertLocal2Ws: each web-service struct is copied field by field into a new
        ' local array of the same length.
        ReDim local(ws.Length - 1)
        For Each wsData As CurriculumRevisionsWS.MMRevisionData In ws

            mmr = New MMRevisionData

            With mmr
                .Content = wsData.Content
                .NameSpace_ = wsData.NameSpace_
                .Filename = wsData.Filename
                .Folder = wsData.Folder
                .Version = wsData.Version
                .Extension = wsData.Extension
            End With

            local(i) = mmr
            i += 1
        Next
    End Sub

    Public ReadOnly Property Directory() As Folder
        Get
            ' The path is built once and cached, and the BaseFolder setter clears the cache when
            ' the base changes. Trailing backslashes are trimmed so the join never doubles a
            ' separator: base "C:\data\" with namespace "ns", folder "f" and file name "n" gives
            ' "C:\data\ns\f\n". It returns Nothing when there is no base folder.
            If mDir Is Nothing Then
                If mBaseFolder Is Nothing Then Return Nothing
                Dim dirName As String = mBaseFolder.FullName
                dirName = dirName.TrimEnd("\".ToCharArray())
                dirName = dirName & "\" & mNS & "\" & mfolder & "\" & mfilename
                mDir = New Folder(dirName)
            End If
            Return mDir
        End Get
    End Property

    ''' <summary>
    ''' Used to simply store which dir to write the content file to when WriteRevision is called.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property BaseFolder() As Folder
        Get
            Return mBaseFolder
        End Get
        Set(ByVal Value As Folder)
            ' When there was no previous base there is nothing to clear, because Directory caches
            ' a path only once a base exists.
            If mBaseFolder IsNot Nothing AndAlso Not mBaseFolder.Equals(Value) Then
                mDir = Nothing
            End If
            mBaseFolder = Value
        End Set
    End Property

    Public Sub CacheFileContents()
        ' Reading the property forces the content to be loaded from disk and cached in
        ' mCompressedContent.
        Dim str As String = CompressedContents
    End Sub

    Private Function IsCompresses(ByVal str As String) As Boolean
        ' True when the string parses as Base64.
        Try
            Convert.FromBase64String(str)
            Return True
        Catch
            Return False
        End Try
    End Function

    Private mCompressedContent As String = Nothing
    Public Property CompressedContents() As String
        Get
            If mCompressedContent Is Nothing Then
                ' Loads from File, whose path uses Version. While Version is -1 it resolves to the
                ' highest existing version, and the bytes read are gzipped into the cached string.
                ' A base folder is required.
                mCompressedContent = File.BinaryContents.GzipToString
            End If
            Return mCompressedContent
        End Get
        Set(ByVal Value As String)
            mCompressedContent = Value
        End Set
    End Property

    Public Property Contents() As String
        Get
            ' The setter gzips the value into the compressed field, which the getter gunzips.
            If mCompressedContent Is Nothing Then
                Return Nothing
            End If
            Return mCompressedContent.GunzipToString()
        End Get
        Set(ByVal value As String)
            mCompressedContent = If(value Is Nothing, Nothing, value.GZipToString())
        End Set
    End Property

    'SQL doesn't allow compressing files but allows storing in byte array
    'windows does the reverse. Compressing but doesn't know how to store in byte array.
    Private mbinaryContents As Byte()
    ''' <summary>
    ''' Raw bytes take priority. Otherwise the compressed string is gunzipped on every read, and
    ''' that result is not cached.
    ''' </summary>
    Public Property BinaryContents() As Byte()
        Get
            If mbinaryContents IsNot Nothing Then
                Return mbinaryContents
            ElseIf mCompressedContent IsNot Nothing Then
                Return mCompressedContent.Gunzip()
            End If
            Return Nothing
        End Get
        Set(ByVal Value As Byte())
            mbinaryContents = Value
        End Set
    End Property

    Friend Sub FreeContent()
        ' Dropping the cached compressed content makes the next CompressedContents read reload
        ' from disk. Raw bytes set through BinaryContents are kept.
        mCompressedContent = Nothing
    End Sub

    Public ReadOnly Property ContentFileExist() As Boolean
        Get
            Return Me.GetFile(False) IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property RelativePath() As String
        Get
            Dim seperator As String = System.IO.Path.DirectorySeparatorChar.ToString
            ' Uses the normalized properties and the resolved Version, giving for example
            ' "ns\f\n\3\file.xml", and ToString returns the same text. The separator here is the
            ' platform's, while Directory always joins with a backslash.
            Return Namespace_ & seperator & Folder & seperator & FileName & seperator & Version & seperator & "file." & Extension
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return RelativePath
    End Function

    '-----------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    'Comparators
    '-----------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------


    Public Shared Operator >(ByVal lhs As Revision, ByVal rhs As Revision) As Boolean
        ' These operators compare only Version, whereas CompareTo orders by the last write time of
        ' CurriculumDepartmentFile.
        Return lhs.Version > rhs.Version
    End Operator

    Public Shared Operator <(ByVal lhs As Revision, ByVal rhs As Revision) As Boolean
        Return lhs.Version < rhs.Version
    End Operator

    Public Shared Operator <=(ByVal lhs As Revision, ByVal rhs As Revision) As Boolean
        ' Relies on the = operator, so two revisions with equal versions count as equal whatever
        ' their namespace or file name.
        Return lhs < rhs OrElse lhs = rhs
    End Operator

    Public Shared Operator >=(ByVal lhs As Revision, ByVal rhs As Revision) As Boolean
        Return lhs > rhs OrElse lhs = rhs
    End Operator

    Public Shared Operator =(ByVal lhs As Revision, ByVal rhs As Revision) As Boolean

        ' Two Nothing operands are equal; a single Nothing operand is not equal to a revision.
        If lhs Is Nothing Or rhs Is Nothing Then
            Return lhs Is Nothing And rhs Is Nothing
        End If

        Return lhs.Version = rhs.Version
    End Operator

    Public Shared Operator <>(ByVal lhs As Revision, ByVal rhs As Revision) As Boolean
        Return Not lhs = rhs
    End Operator

    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim withMe As Revision = DirectCast(obj, Revision)
        Return Date.Compare(CurriculumDepartmentFile.LastWriteTime, withMe.CurriculumDepartmentFile.LastWriteTime)
    End Function

    Public ReadOnly Property VersionFolder() As Folder
        Get
            ' These properties walk up from the computed File path, so they point at the current
            ' version's folder and its ancestors whether or not those folders exist.
            Return File.Parent
        End Get
    End Property

    Public ReadOnly Property FileNameFolder() As Folder
        Get
            Return VersionFolder.Parent
        End Get
    End Property

    Public ReadOnly Property FolderFolder() As Folder
        Get
            Return FileNameFolder.Parent
        End Get
    End Property

    Public ReadOnly Property NamespaceFolder() As Folder
        Get
            Return FolderFolder.Parent
        End Get
    End Property

    Public ReadOnly Property MaxVersionFolder() As Folder
        Get
            Dim maxFolder As Folder = Nothing
            ' Keeps the highest numeric folder that contains file.ext. For folders 1 and 3 holding
            ' the file and folder 2 without it, the result is 3. The first folder holding the file
            ' is accepted before any comparison is made.
            For Each fld As Folder In FileNameFolder.GetFolders()
                If maxFolder Is Nothing OrElse (fld.Name.IsNumeric AndAlso CInt(fld.Name) > CInt(maxFolder.Name)) Then
                    If fld.Contains("file." & Extension) Then
                        maxFolder = fld
                    End If
                End If
            Next
            Return maxFolder
        End Get
    End Property

    Public Sub RemovePreviousVersions()
        ' MaxVersionFolder is recomputed for each folder. Version folders without file.ext are
        ' kept, so only the newest copy of the content remains.
        For Each fld As Folder In FileNameFolder.GetFolders()
            If Not fld.Equals(MaxVersionFolder) Then
                If fld.Contains("file." & Extension) Then
                    fld.Delete(True)
                End If
            End If
        Next
    End Sub

    Public ReadOnly Property IsMultimedia() As Boolean
        Get
            ' The check uses the lowercased extension, so "XML" also counts as not multimedia.
            Return Extension <> "xml"
        End Get
    End Property

End Class
