' Keeps an in-memory list of Revision objects and moves them between client folders, server
' folders and SQL Server catalogs. Each Revision is identified by namespace, folder, file name and
' extension, plus a version. Revisions are loaded from disk or from database readers, filtered
' through the Where overloads (each returns a new Revisions collection), and written out by
' Commit, UpdateClientFiles or UpdateServerFiles. EnsureMMRevisionsAreUpToDate ties these
' together: it compares database multimedia metadata with the shared, cached hard-drive collection
' and downloads content only when they differ. KeepAlive must be assigned before Commit, which
' pings it unconditionally, and StatusUpdate reports progress while loading, committing and
' writing client files.
Imports System.Text
Imports BELVONO.Framework.Core.Utility
Imports System.Runtime.CompilerServices

Public Class Revisions
    Inherits CollectionBase
#Region "members"
    ''' <summary>
    ''' Chooses which SQL GetCurriculumRevisionsSql builds. MetaDataOnly and AllContent include the
    ''' common curriculum_revision table. MMMetaDataOnly and AllMMContent read only the numbered
    ''' revision catalogs. The All values also select the contents column.
    ''' </summary>
    Public Enum LoadType
        MetaDataOnly
        AllContent
        MMMetaDataOnly
        AllMMContent
    End Enum

    Dim _XMLFileDir As Folder
    Public Event StatusUpdate(ByVal msg As String, ByVal percent As Integer)
    Dim mkeepAlive As KeepAlive
#End Region
#Region "constructors"

    Sub New()
    End Sub
    ''' <summary>
    ''' The MMRevisionData setter appends, so this fills a fresh collection with one Revision per
    ''' record, in array order.
    ''' </summary>
    Sub New(ByVal revData() As MMRevisionData)
        Me.MMRevisionData = revData
    End Sub
    Sub New(ByVal data() As RevisionData)
        Me.RevisionData = data
    End Sub

#End Region
#Region "Add"
    Public Function Add(ByVal dr As SqlClient.SqlDataReader) As Revision
        Return Me.Add(New Revision(dr))
    End Function
    Public Function Add(ByVal dr As System.Data.DataRow) As Revision
        Return Me.Add(New Revision(dr))
    End Function
    Public Function Add(ByVal ns As String, ByVal folder As String, ByVal filename As String, ByVal ext As String, ByVal revision As Integer) As Revision
        Return Me.Add(New Revision(ns, folder, filename, ext, revision))
    End Function
    Public Function Add(ByVal ns As String) As Revision
        Return Me.Add(New Revision(ns))
    End Function
    Public Function Add(rev As Revision) As Revision
        Me.List.Add(rev)
        Return rev
    End Function
    Public Function Add(file As File) As Revision
        Return Me.Add(New Revision(file))
    End Function
    Public Function Add(file As File, onlyAddIfRevisionIsHighestVersion As Boolean) As Revision
        Return Me.Add(New Revision(file), onlyAddIfRevisionIsHighestVersion)
    End Function
    ''' <summary>
    ''' Returns Nothing, and adds nothing, when an entry with the same identity already has a higher
    ''' version. Otherwise it removes every same-identity entry with a lower or equal version and
    ''' then adds. Example: holding versions 2 and 3, adding version 3 removes both and stores the
    ''' new 3; adding version 2 returns Nothing.
    ''' </summary>
    Public Function Add(rev As Revision, onlyAddIfRevisionIsHighestVersion As Boolean) As Revision
        If onlyAddIfRevisionIsHighestVersion Then
            Dim revisionscandidates = Me.Where(rev).Where(Function(r) r.Version > rev.Version)
            If revisionscandidates.Count = 0 Then
                Me.Remove(Me.Where(rev).Where(Function(r) r.Version <= rev.Version))
                Return Me.Add(rev)
            End If
        Else
            Return Me.Add(rev)
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' Only matches entries whose stored namespace equals the trimmed, lowercased argument. Stored
    ''' values must already be in that form to be found.
    ''' </summary>
    Function Where(ns As String) As Revisions
        Return Me.Where(Function(r) r.Namespace_ = ns.Trim.ToLower)
    End Function

    ''' <summary>
    ''' All four parts are trimmed and lowercased before comparison. A Nothing argument throws here
    ''' rather than matching anything.
    ''' </summary>
    Public Function Where(ns As String, folder As String, filename As String, ext As String) As Revisions
        Return Me.Where(Function(r) r.Namespace_ = ns.Trim.ToLower And r.Folder = folder.Trim.ToLower And r.FileName = filename.Trim.ToLower And r.Extension = ext.Trim.ToLower)
    End Function
    ''' <summary>
    ''' Applies the highest-version rule one revision at a time, so duplicates within revs also
    ''' compete against each other.
    ''' </summary>
    Public Sub Add(revs As Revisions, onlyAddIfRevisionsAreHighestVersion As Boolean)
        Dim rev As Revision
        For Each rev In revs
            Me.Add(rev, onlyAddIfRevisionsAreHighestVersion)
        Next
    End Sub
    Public Sub Add(revs As Revisions)

        Dim rev As Revision
        For Each rev In revs
            Me.Add(rev)
        Next
    End Sub
#End Region
#Region "constructors"
    ''' <summary>
    ''' Loads every file matching "file.*" found through the folder's GetFiles call, without any
    ''' version filtering.
    ''' </summary>
    Public Sub New(ByVal targetDirectory As Folder)
        Me.Load(targetDirectory.GetFiles("file.*", True))
    End Sub
    Public Sub New(ByVal targetDirectory As Folder, ByVal namespaces As ArrayList)
        Me.Load(targetDirectory, namespaces)
    End Sub
    Public Sub New(ByVal files() As File)
        Me.Load(files)
    End Sub
#End Region
#Region "Load"
    ''' <summary>
    ''' Skips namespaces with no subfolder. Progress is reported before each namespace, so with 4
    ''' namespaces the percentages are 0, 25, 50 and 75; 100 is never sent.
    ''' </summary>
    Public Sub Load(ByVal targetDirectory As Folder, ByVal namespaces As ArrayList)
        Dim i As Integer = -1
        For Each ns As String In namespaces
            i = i + 1
            RaiseEvent StatusUpdate(ns, Math.Ceiling(i / namespaces.Count * 100))
            Dim dir As Folder
            dir = targetDirectory.NewSubFolder(ns)
            If Not dir.Exists(False) Then Continue For
            Me.Load(dir.GetFiles("file.*", True))
        Next
    End Sub

#End Region
#Region "Load"
    ''' <summary>
    ''' Adds one Revision per file, with no duplicate or version check, unlike Add(file, True).
    ''' </summary>
    Public Sub Load(ByVal files() As File)
        Dim f As File
        For Each f In files
            Me.List.Add(New Revision(f))
        Next
    End Sub
    Public Sub Load(ByVal files As FileSystemObjects)
        Dim f As File

        For Each f In files

            Me.List.Add(New Revision(f))
        Next
    End Sub
#End Region
#Region "FreeContent"
    Public Sub FreeContent()
        Dim rev As Revision
        For Each rev In Me
            rev.FreeContent()
        Next
    End Sub
#End Region
#Region "GetChunks"
    ''' <summary>
    ''' Returns a list of StringBuilders. Each one holds whole namespace blocks: a tab-prefixed
    ''' namespace line, then one "folder\filename\version\extension" line per revision. Revisions
    ''' flagged ContainsNamespaceOnly are left out of the lines but the namespace line is still
    ''' written. An empty collection gives an empty list.
    ''' </summary>
    Public Function GetChunks(ByVal chunkSize As Integer) As ArrayList
        Dim result As New ArrayList
        Dim recordCount As Integer = 0
        Dim sb As StringBuilder = Nothing
        Dim s As New StringBuilder

        Dim ns As String, folder As String, fn As String, ext As String, ver As String

        Dim nss As ArrayList = Me.DistinctNamespaces
        If nss.Count > 0 Then
            result.Add(s)
            For Each ns In nss
                Dim r As Revision


                Dim filecount As Integer = 0
                sb = New StringBuilder()
                sb.AppendLine(vbTab & ns)
                ' The count starts at 1 so the namespace header line counts toward the chunk size.
                filecount = 1
                For Each r In Me.Where(Function(x) x.Namespace_ = ns AndAlso x.ContainsNamespaceOnly = False)

                    folder = r.Folder : fn = r.FileName : ext = r.Extension
                    ' A version of -1 is written as an empty field, giving lines like
                    ' "folder\name\\ext".
                    ver = If(r.Version = -1, "", CStr(r.Version))
                    sb.AppendLine(folder & "\" & fn & "\" & ver & "\" & ext)
                    filecount = filecount + 1

                Next
                ' A namespace is never split across chunks. Example with chunkSize 10: namespace A
                ' with 5 files counts 6 and fills the first chunk; namespace B with 6 files counts
                ' 7, and 6+7 > 10, so B starts a new chunk. A single namespace larger than
                ' chunkSize still goes whole into one chunk, because recordCount is 0 at that
                ' point.
                If recordCount > 0 And recordCount + filecount > chunkSize Then
                    'if we have another string builder and adding this one is going to put us over the top..
                    'start another builder.
                    s = New StringBuilder
                    result.Add(s)
                    recordCount = 0
                End If

                s.Append(sb)
                recordCount = recordCount + filecount

            Next
        End If


        Return result
    End Function
#End Region

#Region "Files"
    Property KeepAlive() As KeepAlive
        Get
            Return mkeepAlive
        End Get
        Set(ByVal value As KeepAlive)
            mkeepAlive = value
        End Set
    End Property
    ''' <summary>
    ''' Builds a new FileSystemObjects on each access, in collection order, so changes to it do not
    ''' affect this collection.
    ''' </summary>
    ReadOnly Property Files() As FileSystemObjects
        Get
            Dim result As New FileSystemObjects
            Dim rev As Revision
            For Each rev In Me
                result.Add(rev.File)
            Next
            Return result
        End Get
    End Property
    Function GetFiles() As FileSystemObjects
        Return Me.GetFiles(False, Nothing)
    End Function
    ''' <summary>
    ''' A staged copy wins over the revision's own file when a staging-folder file has the same
    ''' name, compared with CiEq. When staging is not requested, ass is never touched, so GetFiles()
    ''' may pass Nothing.
    ''' </summary>
    Function GetFiles(getStagedWhereAvailable As Boolean, ass As Assignment) As FileSystemObjects
        If Not (getStagedWhereAvailable AndAlso ass.StagingFolder.Exists(True)) Then Return Me.Files()

        Dim stagedFiles = ass.StagingFolder.Files
        Dim results = stagedFiles.Clone

        For Each rev As Revision In Me
            Dim found = False
            For Each file As File In stagedFiles
                If rev.FileNameWithExtension.CiEq(file.Name) Then found = True : Exit For
            Next
            If Not found Then results.Add(rev.File)
        Next

        Return results
    End Function

#End Region
#Region "Sort"
    ''' <summary>
    ''' Sorts in place with ArrayList's default comparer, so the order comes from how Revision
    ''' compares itself.
    ''' </summary>
    Public Shadows Sub Sort()
        Me.InnerList.Sort()
    End Sub
#End Region
#Region "Commit"
    ReadOnly Property MMRevisions() As Revisions
        Get
            ' Treats every revision whose extension is not exactly "xml" as multimedia.
            Return Me.Where(Function(r) r.Extension <> "xml")
        End Get
    End Property
    Shared Function GetCurriculumRevisionCandidatesSql(lt As LoadType) As String
        Return GetCurriculumRevisionCandidatesSql(Nothing, lt)
    End Function
    Shared Function GetCurriculumRevisionCandidatesSql(ns As String, lt As LoadType) As String
        Dim sb As New StringBuilder
        sb.Append("select cs.namespace, cr.folder, cr.filename, cr.extension, cr.revision")
        If lt = LoadType.AllContent Or lt = LoadType.AllMMContent Then sb.Append(", cr.contents")
        sb.AppendLine()
        sb.AppendLine("from curriculum_subject cs")
        sb.AppendLine("left join(" + vbCrLf)
        sb.Append(GetCurriculumRevisionsSql(Nothing, lt))
        sb.AppendLine(") as cr")
        sb.AppendLine("on cr.namespace = cs.namespace" + vbCrLf)
        If ns IsNot Nothing Then sb.AppendLine("where cs.namespace = @namespace")
        sb.AppendLine("order by 1,2,3,4")
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Serves two purposes:
    ''' 1)  Retrieve ALL of the revisions and their revision number for a selected namespace/subject within Common.
    ''' 2)  Retrieve all of the revisions and their revision number across all catalogs associated with the selected subject
    ''' </summary>
    ''' <param name="ns">The name of the namespace/subject</param>
    Shared Function GetCurriculumRevisionsSql(ns As String, lt As LoadType) As String


        ' The loop runs from -1 to the highest catalog ordinal. Index -1 stands for the common
        ' curriculum_revision table, and each index i from 0 upward reads the contents table of
        ' the catalog named by REVISION_CATALOG_PREFIX and i. Example: with highest ordinal 2 and
        ' MetaDataOnly, the result is the common select followed by selects from catalogs 0, 1 and
        ' 2, joined by "union".
        Dim sb As New StringBuilder
        Dim revCat As RevisionCatalog = RevisionCatalogs.GetHighestRevisionCatalog(False)
        For i As Integer = -1 To If(revCat Is Nothing, -1, revCat.Ordinal) 'the minus one represents common
            ' "union" is written only once something has been appended, so with the MM load types
            ' (where index -1 contributes nothing) the SQL never starts with a dangling union.
            If sb.ToString <> "" Then sb.AppendLine("union")
            If i = -1 Then
                If lt = LoadType.AllContent Or lt = LoadType.MetaDataOnly Then
                    ' The common table stores XML, so its extension is the literal 'xml' and its
                    ' xml column is aliased to contents, keeping the column list aligned with the
                    ' catalog selects.
                    sb.Append("select namespace, folder, filename, 'xml' as extension, revision")
                    If lt = LoadType.AllContent Then sb.Append(", xml as contents")
                    sb.AppendLine()
                    sb.AppendLine("from curriculum_revision")
                    If ns IsNot Nothing Then sb.AppendLine("where namespace = @namespace")
                End If
            Else
                sb.Append("select namespace, folder, filename, extension, revision")
                If lt = LoadType.AllContent Or lt = LoadType.AllMMContent Then sb.Append(", contents")
                sb.AppendLine()
                sb.AppendLine("from " & RevisionCatalogs.REVISION_CATALOG_PREFIX & i & ".." & RevisionCatalog.CONTENTS_TABLE_NAME)
                If ns IsNot Nothing Then sb.AppendLine("where namespace = @namespace")
            End If

        Next

        Return sb.ToString

    End Function


    ''' <summary>
    ''' Writes every revision to the database, one namespace at a time, each with its own connection
    ''' and transaction. A failure rolls back only the current namespace; namespaces already
    ''' processed stay committed. Multimedia rows go into the highest revision catalog's contents
    ''' table; other revisions go through SaveAssignmentRevision in the main catalog.
    ''' </summary>
    Public Sub Commit()
        If Me.Count() = 0 Then Exit Sub
        Dim sb As New StringBuilder

        Dim cmds(1) As SqlClient.SqlCommand
        Dim parms(1) As SqlClient.SqlParameterCollection

        Dim folderFilenamePairList As New ArrayList

        Me.KeepAlive.Ping()
        Dim revCat As RevisionCatalog = RevisionCatalogs.GetHighestRevisionCatalog(True)

        Dim main As Utility.Catalog = Utility.Catalog.GetMainCatalog

        Me.KeepAlive.Ping()

        Dim revTable As String = RevisionCatalog.CONTENTS_TABLE_NAME

        ' For multimedia rows, a delete followed by an insert acts as an upsert keyed on
        ' namespace, folder, filename and extension, so only one version per identity remains in
        ' the table.
        sb.AppendLine("delete " + revTable)
        sb.AppendLine("where namespace=@namespace and folder=@folder and filename=@filename and extension=@extension;")
        sb.AppendLine("insert into " + revTable + " ( namespace, folder,  filename,  extension,  revision,  contents) ")
        sb.AppendLine("                     values(@namespace, @folder, @filename, @extension, @revision, @contents)")
        Dim nss As ArrayList = Me.DistinctNamespaces
        For i As Integer = 0 To nss.Count - 1
            Dim ns As String = nss(i)
            Me.KeepAlive.Ping()

            RaiseEvent StatusUpdate(ns, Math.Ceiling(i / nss.Count * 100))

            Using cn As SqlClient.SqlConnection = revCat.NewConnection(UserType.SOS)
                cn.Open()
                Dim tx As SqlClient.SqlTransaction = cn.BeginTransaction
                Dim cmdIndex As Integer = 0
                ' Builds two commands on the same transaction. Command 0 gets the extension and
                ' contents parameters for the delete/insert batch. Command 1 gets the XML text and
                ' modified date for the stored procedure. The four identity and revision
                ' parameters are shared by both.
                Do
                    cmds(cmdIndex) = cn.CreateCommand
                    cmds(cmdIndex).Transaction = tx
                    parms(cmdIndex) = cmds(cmdIndex).Parameters
                    With parms(cmdIndex)


                        .Add("@namespace", SqlDbType.VarChar)
                        .Add("@folder", SqlDbType.VarChar)
                        .Add("@filename", SqlDbType.VarChar)
                        .Add("@revision", SqlDbType.VarChar)
                        If cmdIndex = 0 Then
                            .Add("@extension", SqlDbType.VarChar)
                            .Add("@contents", SqlDbType.VarBinary)

                        ElseIf cmdIndex = 1 Then
                            .Add("@XML", SqlDbType.NVarChar, -1)
                            .Add("@modifieddate", SqlDbType.DateTime)
                        End If
                    End With
                    cmdIndex = cmdIndex + 1
                Loop Until cmdIndex >= 2

                cmds(0).CommandText = sb.ToString
                cmds(1).CommandType = CommandType.StoredProcedure

                ' The procedure is named with the main catalog prefix but runs on the revision
                ' catalog connection, so it shares that transaction.
                cmds(1).CommandText = main.Name + ".." + "SaveAssignmentRevision"

                folderFilenamePairList.Clear()

                Try
                    For Each r As Revision In Me.Where(ns)

                        Dim cmd As SqlClient.SqlCommand
                        Dim p As SqlClient.SqlParameterCollection
                        If Not r.IsMultimedia Then
                            cmd = cmds(1)
                            p = cmd.Parameters


                            p("@xml").Value = r.Contents
                            p("@ModifiedDate").Value = Date.Now

                        Else
                            cmd = cmds(0)
                            p = cmd.Parameters

                            p("@extension").Value = r.Extension
                            p("@contents").Value = r.BinaryContents
                        End If

                        p("@namespace").Value = r.Namespace_
                        p("@folder").Value = r.Folder
                        p("@filename").Value = r.FileName
                        p("@revision").Value = r.Version
                        cmd.ExecuteNonQuery()

                        ' Records "folder\filename\extension" for each multimedia revision
                        ' written. GetDELETEPresentation_Output splits these on backslashes, so
                        ' the parts must not contain one themselves.
                        If r.IsMultimedia Then folderFilenamePairList.Add(r.Folder + "\" + r.FileName + "\" + r.Extension, True)
                        Me.KeepAlive.Ping()

                    Next

                    ' Stored presentation output that refers to the replaced multimedia is deleted
                    ' inside the same transaction, so it commits or rolls back together with the
                    ' new content.
                    If folderFilenamePairList.Count > 0 Then
                        Dim cmd As SqlClient.SqlCommand = cn.CreateCommand
                        cmd.Transaction = tx
                        cmd.CommandText = GetDELETEPresentation_Output(folderFilenamePairList, ns, main)
                        cmd.ExecuteNonQuery()
                    End If

                    tx.Commit()
                Catch ex As Exception

                    Try
                        tx.Rollback()
                        Throw ex
                    Catch ex2 As Exception
                        Throw ex2
                    End Try

                End Try

            End Using

        Next


    End Sub

    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a quoted SQL literal. Nothing is returned
    ''' as Nothing.
    ''' </summary>
    Private Shared Function SqlText(value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Builds a delete of presentation_output rows for this namespace whose assignment folder
    ''' matches a written file and whose html mentions it. The html must contain either "name.ext"
    ''' or the pattern "name/%/file.ext" at a position above 1. Example: "unit1\clip\swf" adds a
    ''' clause on sa.folder='unit1' matching "clip.swf" or "clip/…/file.swf". The first clause gets
    ''' spaces and later ones "or ", so the parenthesised list stays valid.
    ''' </summary>
    Private Shared Function GetDELETEPresentation_Output(folderFilenamePair As ArrayList, ns As String, cat As Catalog) As String


        Dim p As New StringBuilder
        Dim orNeeded As Boolean = False
        Dim strarry(2) As String

        Dim catName As String = cat.Name

        p.AppendLine("delete " + catName + "..presentation_output")
        p.AppendLine("where student_assignment_id in(")
        p.AppendLine("     select sa.id")
        p.AppendLine("     from " + catName + "..presentation_output po")
        p.AppendLine("        inner join " + catName + "..student_assignment sa")
        p.AppendLine("            on po.student_assignment_id = sa.id")
        p.AppendLine("     where namespace = '" & SqlText(ns) & "' and(")

        For Each ff As String In folderFilenamePair
            strarry = ff.Split("\"c)
            Dim fn As String = strarry(1) + "." + strarry(2)

            p.AppendLine("            " + If(orNeeded, "or ", "   ") + "(sa.folder='" + SqlText(strarry(0)) + "' and (po.html like '%" & SqlText(fn) & "%' or patindex('%" & SqlText(strarry(1)) & "/%/file." & SqlText(strarry(2)) & "%', po.html) > 1))")
            orNeeded = True
        Next

        p.AppendLine("            " + ")")
        p.AppendLine("      )")

        Return p.ToString
    End Function

#End Region
#Region "Add"
    ''' <summary>
    ''' Builds a new collection holding l's items followed by r; l itself is not changed.
    ''' </summary>
    Shared Operator +(ByVal l As Revisions, ByVal r As Revision) As Revisions
        Dim result As New Revisions
        result.Add(l)
        result.Add(r)
        Return result
    End Operator
#End Region
#Region "Remove"
    Public Sub Remove(ByVal revs As Revisions)
        For Each rev As Revision In revs
            Me.Remove(rev)
        Next
    End Sub
    Public Sub Remove(ByVal rev As Revision)
        Me.List.Remove(rev)
    End Sub
#End Region
#Region "Remove"
    ''' <summary>
    ''' Collects the matches into a new collection first, then removes each from this one, and
    ''' returns the removed items.
    ''' </summary>
    Public Function Remove(ByVal predicate As Func(Of Revision, Boolean)) As Revisions
        Dim result As New Revisions
        For Each rev As Revision In Me.Where(predicate)
            result.Add(rev)

        Next
        For Each rev As Revision In result
            Me.Remove(rev)

        Next

        Return result
    End Function
#End Region

#Region "Item"

    Default ReadOnly Property Item(ByVal index As Integer) As Revision
        Get
            Return CType(Me.List(index), Revision)
        End Get
    End Property
#End Region

#Region "Where"



    ''' <summary>
    ''' The reader or row is used late-bound. Its namespace, folder, filename and extension columns
    ''' narrow by identity, then the revision column must equal Version.
    ''' </summary>
    Private Function drWhere(dr As Object) As Revisions

        Return Me.Where(dr("namespace"), dr("folder"), dr("filename"), dr("extension")).Where(Function(rev) rev.Version = dr("revision"))

    End Function
    Private Function Where(dr As SqlClient.SqlDataReader) As Revisions
        Return Me.drWhere(dr)
    End Function
    Private Function Where(dr As DataRow) As Revisions
        Return Me.drWhere(dr)
    End Function
    Public Function Where(rev As Revision) As Revisions
        Return Me.Where(rev.Namespace_, rev.Folder, rev.FileName, rev.Extension)
    End Function
    Function Where(predicate As Func(Of Revision, Boolean)) As Revisions
        Dim result As New Revisions
        For Each rev As Revision In Me.IEnumerable().Where(predicate)
            result.Add(rev)

        Next
        Return result
    End Function
    Function Length(predicate As Func(Of Revision, Boolean)) As Integer
        Return Me.IEnumerable.Count(predicate)
    End Function
#End Region
#Region "GetIEnumerator"
    ''' <summary>
    ''' The Static local caches one lazy OfType sequence per instance. Because it is evaluated on
    ''' each enumeration, items added or removed later are still seen.
    ''' </summary>
    ReadOnly Property IEnumerable() As IEnumerable(Of Revision)
        Get
            Static sequence As IEnumerable(Of Revision)
            If sequence Is Nothing Then
                sequence = Me.OfType(Of Revision)()
            End If
            Return sequence
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Only the database's multimedia metadata is fetched, and it is filtered to one namespace. The
    ''' shared hard-drive collection is then re-read from disk for that namespace. Content is
    ''' downloaded only when the two sets differ. Nothing happens when no revision catalog exists.
    ''' </summary>
    Shared Sub EnsureMMRevisionsAreUpToDate(ns As String)
        ns = ns.ToLower.Trim

        'only get Revisions in the given namespace
        Dim pred As Func(Of Revision, Boolean) = Function(r) r.Namespace_ = ns

        Dim serverRevs = GetAllRevisionsInDatabase(LoadType.MMMetaDataOnly)

        If serverRevs Is Nothing Then Exit Sub

        serverRevs = serverRevs.Where(pred)

        Dim clientRevs = GetAllRevisionsOnHardDrive()
        clientRevs.Reload(ns)

        If serverRevs.MetadataMatches(clientRevs.Where(pred)) = False Then
            clientRevs.DownloadFromDatabase(serverRevs)
        End If
    End Sub
    ''' <summary>
    ''' True only when both sets have the same count and every entry here has an entry in revs with
    ''' the same identity and version.
    ''' </summary>
    Private Function MetadataMatches(revs As Revisions) As Boolean

        If Me.Count <> revs.Count Then Return False

        For Each rev As Revision In Me

            Dim matching = revs.Where(rev)
            matching = matching.Where(Function(r) r.Version = rev.Version)

            If matching.Count = 0 Then Return False

        Next

        Return True

    End Function

    ''' <summary>
    ''' Loads database contents for dbRevs. A revision missing locally is added as a clone. A local
    ''' entry with the same version takes over the content. A different version is added as a clone.
    ''' When more than one local entry shares the identity, nothing is done for that revision. Files
    ''' are then written, and all content is released afterwards.
    ''' </summary>
    Private Sub DownloadFromDatabase(dbRevs As Revisions)

        dbRevs.LoadContentFromDatabase(LoadType.AllMMContent)

        For Each dbrev As Revision In dbRevs

            Dim existing = Me.Where(dbrev)
            If existing.Count = 0 Then
                'if we don't have it at all then get it and go home
                Me.Add(dbrev.Clone)
            ElseIf existing.Count = 1 Then
                Dim localrevision = existing(0)
                If localrevision.Version = dbrev.Version Then
                    'if it's the same revision (metadata) then take over its contents.
                    localrevision.BinaryContents = dbrev.BinaryContents

                Else
                    'If this is a different version then just add it.
                    Me.Add(dbrev.Clone)
                End If
            End If
            'by freeing the memory of the current db record it allows garbage collection. Otherwise we will
            'have lots of binary chunks in memeory.
            dbrev.BinaryContents = Nothing
        Next
        Me.UpdateClientFiles()
        Me.FreeContents()
    End Sub

    Private Sub FreeContents()
        For Each r As Revision In Me
            r.BinaryContents = Nothing
        Next
    End Sub
    ''' <summary>
    ''' Queries once per distinct namespace. Every returned row must match exactly one entry here by
    ''' identity and version; otherwise it throws, so the collection must come from the same load
    ''' type's metadata.
    ''' </summary>
    Private Sub LoadContentFromDatabase(lt As LoadType)
        Dim p As New SqlClient.SqlParameter("@namespace", SqlDbType.VarChar)
        For Each ns As String In Me.IEnumerable.Select(Function(q) q.Namespace_).Distinct()
            Dim sql As String = GetCurriculumRevisionsSql(ns, lt)
            p.Value = ns
            Using dr As SqlClient.SqlDataReader = Catalog.GetMainCatalog.ExecuteReader(sql, UserType.SOS, p)

                Dim revs As Revisions
                While dr.Read

                    revs = Me.Where(dr)
                    If revs.Count <> 1 Then Throw New Exception("Found incorrect number of revisions matching metadata.")
                    revs(0).BinaryContents = dr("contents")

                End While
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing rather than an empty collection when there is no revision catalog, and
    ''' callers check for that.
    ''' </summary>
    Shared Function GetAllRevisionsInDatabase(lt As LoadType) As Revisions

        Dim revs As New Revisions

        Dim revCat As RevisionCatalog = RevisionCatalogs.GetHighestRevisionCatalog(False)
        If revCat Is Nothing Then Return Nothing

        Dim main As Utility.Catalog = Utility.Catalog.GetMainCatalog
        Dim sql As String = GetCurriculumRevisionsSql(Nothing, lt)
        Using dr As SqlClient.SqlDataReader = main.ExecuteReader(sql, UserType.SOS)

            While dr.Read
                revs.Add(dr)
            End While
        End Using
        Return revs
    End Function


    ''' <summary>
    ''' The Static local makes this one shared collection, built on first call and reused
    ''' afterwards. Reload calls on it change what every later caller sees.
    ''' </summary>
    Shared Function GetAllRevisionsOnHardDrive() As Revisions
        Static revs As Revisions
        If revs Is Nothing Then revs = GetRevisionsOnHardDrive(Nothing, Nothing)
        Return revs
    End Function
    ''' <summary>
    ''' Looks in each client multimedia folder, narrowed to the namespace and then the folder. The
    ''' folder is applied only when a namespace is also given. Adding with the highest-version rule
    ''' keeps one entry per identity across all folders; on equal versions, the later folder's file
    ''' replaces the earlier one.
    ''' </summary>
    Private Shared Function GetRevisionsOnHardDrive(ns As String, folder As String) As Revisions
        Dim revs As New Revisions
        For Each f As Folder In ClientMMFolders()

            If ns IsNot Nothing Then
                f = f.NewSubFolder(ns)
                If folder IsNot Nothing Then
                    f = f.NewSubFolder(folder)
                End If
            End If
            If f.Exists(True) Then
                For Each fs As File In f.GetFiles("file.*", True)
                    revs.Add(fs, True)
                Next
            End If

        Next
        Return revs
    End Function
    ''' <summary>
    ''' The namespace is lowercased but the folder name is used as it stands, so folder matching
    ''' depends on the stored case.
    ''' </summary>
    Sub Reload(ass As Assignment)
        Dim ns As String = ass.SubjectNamespace.ToLower
        Dim folder As String = ass.Folder.Name
        Reload(ns, folder)
    End Sub
    Sub Reload()
        Reload(Nothing, Nothing)
    End Sub
    Sub Reload(ns As String)
        Reload(ns, Nothing)
    End Sub

    ''' <summary>
    ''' Removes the entries in the requested scope (namespace and folder, namespace only, or
    ''' everything), then re-reads that scope from disk.
    ''' </summary>
    Sub Reload(ns As String, folder As String)

        If folder IsNot Nothing Then
            Me.Remove(Function(r) r.Namespace_ = ns And r.Folder = folder)
        ElseIf ns IsNot Nothing Then
            Me.Remove(Function(r) r.Namespace_ = ns)
        Else
            Me.Clear()
        End If
        Me.Add(GetRevisionsOnHardDrive(ns, folder))

    End Sub

    ''' <summary>
    ''' The folders from MMRevisionsLocationsFile come first and the default folder last. That order
    ''' decides which folder wins equal-version ties in GetRevisionsOnHardDrive.
    ''' </summary>
    Shared ReadOnly Property ClientMMFolders() As FileSystemObjects
        Get
            Return MMRevisionsLocationsFile.GetFolders() + LocalHost.GetInstance.DefaultMMRevisionsFolder
        End Get
    End Property
    ''' <summary>
    ''' The last folder listed in MMRevisionsLocationsFile is where new files are written; when none
    ''' is listed, the local default folder is used.
    ''' </summary>
    Shared ReadOnly Property CurrentClientMMFolder() As Folder
        Get
            Dim folders = MMRevisionsLocationsFile.GetFolders()
            Dim n As Integer = folders.Count

            If n = 0 Then Return LocalHost.GetInstance.DefaultMMRevisionsFolder

            Return folders(n - 1)
        End Get
    End Property
    Shared ReadOnly Property CurrentClientMMStagingFolder() As Folder
        Get
            Return CurrentClientMMFolder.NewSubFolder("STAGING")
        End Get
    End Property
    ''' <summary>
    ''' The getter returns records in collection order; an empty collection gives a zero-length
    ''' array, since the bound is Count - 1 = -1. The setter appends and does not clear existing
    ''' entries.
    ''' </summary>
    Property MMRevisionData() As MMRevisionData()
        Get
            Dim recs(Me.Count - 1) As MMRevisionData
            Dim i As Integer = 0
            For Each rev As Revision In Me
                recs(i) = rev.MMRevisionData
                i += 1
            Next
            Return recs
        End Get
        Set(ByVal value() As MMRevisionData)
            For Each d As MMRevisionData In value
                Dim r As New Revision(d)
                Me.Add(r)
            Next
        End Set
    End Property
    Overridable Property RevisionData() As RevisionData()
        Get
            Dim recs(Me.Count - 1) As RevisionData
            Dim i As Integer = 0
            For Each rev As Revision In Me
                recs(i) = rev.RevisionData
                i += 1
            Next
            Return recs
        End Get
        Set(ByVal value() As RevisionData)
            For Each d As RevisionData In value
                Dim r As New Revision(d)
                Me.Add(r)
            Next
        End Set
    End Property

    ''' <summary>
    ''' Writes each revision that is the highest version of its identity to the current client
    ''' folder, after deleting the files of any lower versions. Lower-version entries are only
    ''' collected into trash, not removed immediately. This keeps the indexes stable, and when the
    ''' loop reaches a lower version it still sees the higher one and skips it. Equal versions are
    ''' all written.
    ''' </summary>
    Public Sub UpdateClientFiles()
        Dim trash As New Revisions
        Try
            For i As Integer = 0 To Me.Count - 1
                Dim rev As Revision = Me(i)
                Dim currRevs = Me.Where(rev)

                If currRevs.Where(Function(r) r.Version > rev.Version).Count > 0 Then

                Else
                    currRevs = currRevs.Where(Function(r) r.Version < rev.Version)
                    For Each r As Revision In currRevs
                        r.File.Delete(True)
                        trash.Add(r)
                    Next
                    If Me.KeepAlive IsNot Nothing AndAlso Me.KeepAlive.Alive Then
                        Me.KeepAlive.Ping()
                    End If

                    RaiseEvent StatusUpdate(rev.Namespace_, Math.Ceiling(i / Me.Count * 100))

                    rev.WriteFile(CurrentClientMMFolder)

                End If
            Next
        Finally
            ' Runs in Finally so that entries whose files were already deleted are dropped even if
            ' a later write throws.
            Me.Remove(trash)
        End Try

    End Sub

    ''' <summary>
    ''' Deletes revisions found under targetDir that have no counterpart here according to
    ''' ContainsMatching, then writes every revision here to targetDir.
    ''' </summary>
    Overloads Sub UpdateServerFiles(ByVal targetDir As Folder)

        Dim trash As New Revisions(targetDir)
        For Each rev As Revision In trash
            If rev.ContainsMatching(Me) = False Then
                rev.Delete()
            End If
        Next

        For Each r As Revision In Me
            r.UpdateServerFile(targetDir)

        Next

    End Sub

    Overrides Function ToString() As String
        Dim result As String = ""
        Dim rev As Revision
        For Each rev In Me
            result = result & rev.ToString & vbCrLf
        Next
        Return result
    End Function

    ''' <summary>
    ''' Builds copy jobs into the assignment's staging folder. Changed swf and dla revisions are
    ''' queued first. Then come folder dla files that pair with a queued swf, or that link to some
    ''' other changed revision. Each queued dla then pulls in its linked files and a matching swf.
    ''' Finally, jobs whose source lies outside the assignment folder are dropped when VersionFile
    ''' reports no update is required, and the rest run.
    ''' </summary>
    Sub StageRevisions(ass As Assignment)
        Dim stagingpath As Folder = ass.StagingFolder
        Dim assFolder As Folder = ass.Folder
        Dim folderFiles As FileSystemObjects = assFolder.Files
        Dim dlas As New FileSystemObjects
        Dim copyMtg As New CopyJobs
        Dim job As CopyJob
        copyMtg.TestSize = True
        copyMtg.Overwrite = True
        ' Collects every dla file directly in the assignment folder; the later steps match these
        ' against the changed revisions.
        For Each f As File In folderFiles.Where(Function(x As File) x.Extension.ToLower = "dla")
            dlas.Add(New DlaFile(f))
        Next
        For Each changedRev As Revision In Me
            Dim destination As File = stagingpath.NewFile(changedRev.FileNameWithExtension)
            ' The comparison is case-sensitive, so only lowercase "swf" and "dla" extensions are
            ' queued here.
            If changedRev.Extension = "swf" Then
                job = copyMtg.Add(New SwfFile(changedRev.File), destination)
            ElseIf changedRev.Extension = "dla" Then
                job = copyMtg.Add(New DlaFile(changedRev.File), destination)
            End If
        Next

        If copyMtg.Where(Function(c) TypeOf c.Source Is SwfFile).Count > 0 Then
            For Each dla As DlaFile In dlas
                'lets say both an swf and a dla file are being updated but the dla contains
                'a link to an swf that does NOT exist in the staging path.  we need to detect
                'this and add a from-server copy job for it
                If copyMtg.OfType(Of CopyJob).Where(Function(c) (TypeOf c.Source Is DlaFile AndAlso
                    CType(c.Source, File).NameEquals("file.dla") AndAlso
                    CType(c.Source, File).Grandparent.Name = dla.NameWithoutExtension) OrElse
                    CType(c.Source, File).Name = dla.NameWithoutExtension).Count = 0 Then

                    Dim eCopiesMultimedia = copyMtg.Where(Function(c) TypeOf c.Source Is SwfFile And
                        CType(c.Source, File).Grandparent.Name.ToLower = dla.NameWithoutExtension.ToLower)
                    'dla and swf should always be updated in pairs.  if they arent we're in some kind of a dreamworld
                    If eCopiesMultimedia.Count > 0 Then

                        'add new job to get from server
                        copyMtg.Add(dla, stagingpath.NewFile(dla.Name))

                    End If
                End If
            Next
        End If
        'if other revisions than swf and dla files changed, queue the dla files
        'of the folder that link to one of them.
        If Me.Where(Function(r) Not r.File.Extension.IsIn("swf", "dla")).Count > 0 Then

            ' A folder dla counts as already queued when CiEq matches its name without extension
            ' against a queued dla's name or its grandparent folder name. Otherwise it is queued
            ' without a destination once any of its linked file names equals a changed revision's
            ' file name.
            For Each dla As DlaFile In dlas
                Dim alreadyQueued As Boolean = False
                For Each queuedDla As DlaFile In From c As CopyJob In copyMtg Where TypeOf c.Source Is DlaFile Select CType(c.Source, DlaFile)
                    If dla.NameWithoutExtension.CiEq(queuedDla.NameWithoutExtension, queuedDla.Grandparent.Name) Then alreadyQueued = True : Exit For
                Next
                If alreadyQueued Then Continue For

                Dim linkedFiles As ArrayList
                Try
                    ' A dla whose content cannot be parsed as XML is treated as linking to
                    ' nothing, instead of stopping staging.
                    linkedFiles = dla.Files
                Catch ex As Xml.XmlException
                    linkedFiles = New ArrayList
                End Try

                For Each linkedFileName As String In linkedFiles
                    For Each r As Revision In Me
                        If r.FileNameWithExtension = linkedFileName Then
                            copyMtg.Add(dla)
                            alreadyQueued = True
                            Exit For
                        End If
                    Next
                    If alreadyQueued Then Exit For
                Next
            Next
        End If


        ' For each queued dla, a linked file that is a changed revision is copied to staging as
        ' "grandparent.extension" in lowercase. Other linked files are taken from the assignment
        ' folder when their lowercase name matches.
        For Each job In copyMtg.Where(Function(c) TypeOf c.Source Is DlaFile)
            Dim dla As DlaFile = CType(job.Source, DlaFile)
            For Each linkedFileName As String In dla.Files

                Dim rev As File = Nothing
                For Each r As Revision In Me
                    If r.FileNameWithExtension = linkedFileName Then rev = r.File : Exit For
                Next
                If rev Is Nothing Then
                    copyMtg.Add(folderFiles.Where(Function(x As FileSystemObject) x.Name.ToLower = linkedFileName), True)
                Else
                    Dim d As File = stagingpath.NewFile((rev.Grandparent.Name + "." + rev.Extension).ToLower)

                    copyMtg.Add(rev, d, True)
                End If
            Next

            Dim newSwfFiles As New FileSystemObjects
            For Each swfFile As File In From c As CopyJob In copyMtg Where TypeOf c.Source Is SwfFile Select CType(c.Source, File)

                ' A revision file named file.swf is identified by its grandparent folder name, and
                ' any other swf by its own name. Either must match the dla's grandparent (when the
                ' dla is file.dla) or the dla's name without extension.
                If swfFile.Name = "file.swf" Then
                    If Not (dla.Name = "file.dla" AndAlso swfFile.Grandparent.NameEquals(dla.Grandparent)) Then
                        If swfFile.Grandparent.NameEquals(dla.NameWithoutExtension) = False Then
                            Continue For
                        End If
                    End If

                    newSwfFiles.Add(swfFile)

                Else
                    If Not (dla.Name = "file.dla" AndAlso swfFile.NameEquals(dla.Grandparent)) Then
                        If swfFile.NameEquals(dla.NameWithoutExtension) = False Then
                            Continue For
                        End If
                    End If
                    newSwfFiles.Add(swfFile)
                End If

            Next

            ' When no queued swf pairs with this dla, exactly one matching swf in the assignment
            ' folder is queued; zero or several matches queue nothing.
            If newSwfFiles.Count = 0 Then
                newSwfFiles = folderFiles.Where(Function(x As FileSystemObject) (dla.Name = "file.dla" AndAlso x.Name = dla.Grandparent.Name + ".swf") OrElse x.Name = dla.NameWithoutExtension + ".swf")
                If newSwfFiles.Count = 1 Then
                    'copy the swf to stagingpath
                    copyMtg.Add(New SwfFile(CType(newSwfFiles(0), File)))
                End If
            End If
        Next
        If copyMtg.Count > 0 Then
            stagingpath.Create()
            Dim stagingFiles As FileSystemObjects = stagingpath.Files

            ' Runs backwards because jobs may be removed inside the loop. Jobs without a
            ' destination are sent to staging under the source's own name.
            For i As Integer = copyMtg.Count - 1 To 0 Step -1
                job = copyMtg(i)
                If job.Destination Is Nothing Then
                    job.Destination = stagingpath.NewFile(CType(job.Source, File).Name)
                End If
                If (CType(job.Source, File).IsUnder(assFolder)) = False Then

                    Dim vf As New VersionFile(job, stagingFiles)
                    If vf.IsUpdateRequired() Then
                        vf.CleanOldVersionsAndCreate()
                        job.TestSize = False

                    Else

                        copyMtg.Remove(job)
                    End If
                End If
            Next


            copyMtg.Run()
        End If

    End Sub
    ''' <summary>
    ''' Returns true only when the name has at least one dot, a non-empty last segment, that
    ''' extension in exts (when exts is given), a length within Folder.MAX_PATH, no invalid path
    ''' characters or slashes, and no surrounding whitespace. Examples: "clip.swf" passes with exts
    ''' {"swf"}; "clip." fails on the empty extension; "clip" fails with a single part.
    ''' </summary>
    Shared Function LooksLikeAFilename(name As String, exts As ArrayList) As Boolean


        Dim checkExtensions As Boolean = exts IsNot Nothing

        ' Static, so the character list is built once and reused by every call.
        Static invalidChars As Char()
        If invalidChars Is Nothing Then
            invalidChars = File.InvalidPathChars
            invalidChars.Add("/"c, "\"c)
        End If
        Dim nameParts() As String = name.Split("."c)
        Dim ext As String = nameParts.Last.ToLower.Trim

        If nameParts.Count < 2 OrElse ext = "" OrElse (checkExtensions AndAlso exts.Contains(ext) = False) OrElse name.Length > Folder.MAX_PATH OrElse name.IndexOfAny(invalidChars) >= 0 OrElse name.Trim <> name Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Lists each extension once, in order of first appearance.
    ''' </summary>
    ReadOnly Property DistinctExtensions() As ArrayList
        Get
            Dim result As New ArrayList
            For Each ext As String In Me.IEnumerable.Select(Function(r) r.Extension).Distinct()
                result.Add(ext)
            Next
            Return result
        End Get
    End Property
    ''' <summary>
    ''' Lists each namespace once, in order of first appearance; GetChunks and Commit process
    ''' namespaces in this order.
    ''' </summary>
    ReadOnly Property DistinctNamespaces() As ArrayList
        Get
            Dim result As New ArrayList
            For Each ns As String In Me.IEnumerable.Select(Function(r) r.Namespace_).Distinct()
                result.Add(ns)
            Next
            Return result
        End Get
    End Property


End Class
