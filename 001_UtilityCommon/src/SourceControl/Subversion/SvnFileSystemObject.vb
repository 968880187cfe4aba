' Wraps the SharpSvn client so that one file or folder can be handled through a local working
' copy, a repository URI, or both. The abstract base holds the working copy and URI and caches the
' URI, svn info, status and log per instance after the first fetch; SvnFolder and SvnFile fill the
' working copy or the URI through their constructors. The shared Create factories choose SvnFile
' or SvnFolder from the node kind found in a change item, status entry, list entry or svn info
' reply. Each operation opens its own SvnClient and passes false returns to DemandSuccess, which
' throws. Small wrappers expose selected fields of SharpSvn results, and Status renders them as
' svn-style status letters.
Imports BELVONO.Framework.Core
Imports System.Collections.ObjectModel
Imports SharpSvn

Namespace SourceControl.Subversion

  ''' <summary>
  ''' Base of SvnFile and SvnFolder; only subclasses can construct it. An instance may know only its
  ''' working copy, only its URI, or both, and members that need the missing side either resolve it
  ''' through svn info or fail.
  ''' </summary>
  Public MustInherit Class SvnFileSystemObject
    Implements BELVONO.Framework.Core.Utility.ICopyable

    ''' <summary>
    ''' Local working copy, or Nothing for an object built from a URI only. Subclass SetWorkingCopy
    ''' overloads assign it directly.
    ''' </summary>
    Protected mWC As BELVONO.Framework.Core.Utility.FileSystemObject
    ''' <summary>
    ''' Log cache filled by GetRevisions on first call and never cleared, so later commits are not
    ''' seen by this instance.
    ''' </summary>
    Private mrevisions As Subversion.Revisions = Nothing

    ''' <summary>
    ''' Status cache, filled lazily by GetStatus or seeded by SetStatus during GetAllStatuses.
    ''' </summary>
    Private mst As SharpSvn.SvnStatusEventArgs = Nothing
    ''' <summary>
    ''' Set by SetUri, or on first read of URI from the svn info reply.
    ''' </summary>
    Private mURI As Uri = Nothing

    ''' <summary>
    ''' svn info reply, fetched once by Info and then reused.
    ''' </summary>
    Private minfoEventArg As SharpSvn.SvnInfoEventArgs = Nothing

    Protected Sub New()

    End Sub

    ''' <summary>
    ''' A change item that is a folder (its node kind is Directory) gives an SvnFolder, which keeps
    ''' no ChangeAction.
    ''' </summary>
    Public Shared Function Create(chg As SharpSvn.SvnChangeItem) As Subversion.SvnFileSystemObject
      ' Every node kind except Directory, including None and Unknown, falls to SvnFile, which
      ' keeps the change item so ChangeAction can report it.
      If chg.NodeKind <> SharpSvn.SvnNodeKind.Directory Then
        Return New Subversion.SvnFile(chg)
      End If
      Return New Subversion.SvnFolder(chg.RepositoryPath)
    End Function

    Public Shared Function Create(st As SharpSvn.SvnStatusEventArgs) As Subversion.SvnFileSystemObject
      ' A status entry that carries a repository URI is built from that URI, with the entry's node
      ' kind. Otherwise the kind is read from disk.
      If Not st.Uri Is Nothing Then
        Return Create(st.Uri, st.NodeKind)
      End If
      ' No URI, so the kind has to be judged from the local path on disk.
      Dim path As New BELVONO.Framework.Core.Utility.PathString(st.Path)
      If path.Exists Then
        If path.IsFile Then
          Return New Subversion.SvnFile(st.Path)
        Else
          Return New Subversion.SvnFolder(st.Path)
        End If
      End If


      ' A path that does not exist on disk is treated as a file; a status entry for a folder that
      ' was removed locally therefore comes back as an SvnFile.
      Return New Subversion.SvnFile(st.Path)
    End Function

    Public Shared Function Create(uri As Uri, Optional kind As SharpSvn.SvnNodeKind = SharpSvn.SvnNodeKind.None) As Subversion.SvnFileSystemObject
      ' The node kind decides: the one given, else the one svn info gives for the URI.
      If kind = SharpSvn.SvnNodeKind.None Then
        ' An svn info call is made only when the caller passes no kind, so callers that already
        ' know the kind avoid a repository round trip.
        Dim info As SvnInfoEventArgs = Nothing
        Using svnClient As New SvnClient()
          svnClient.GetInfo(New SvnUriTarget(uri), info)
        End Using
        kind = info.NodeKind
      End If
      ' As with change items, any kind other than Directory yields an SvnFile.
      If kind <> SharpSvn.SvnNodeKind.Directory Then
        Return New Subversion.SvnFile(uri)
      Else
        Return New Subversion.SvnFolder(uri)
      End If
    End Function

    Public Shared Function Create(listEventArgs As SharpSvn.SvnListEventArgs) As Subversion.SvnFileSystemObject
      ' List entries carry both the entry URI and its node kind, so no info call is needed here.
      Return Create(listEventArgs.EntryUri, listEventArgs.Entry.NodeKind)
    End Function


    ''' <summary>
    ''' Commits everything under the working copy path at infinite depth with msg as log message; it
    ''' reads WorkingCopy.FullName, so it needs a working copy. Returns Nothing when SharpSvn hands
    ''' back no commit result.
    ''' </summary>
    Public Overloads Function Commit(msg As String) As CommitResult
      Dim svnclient As New SharpSvn.SvnClient()
      ' The Finally disposes the client even when Commit throws.
      Try
        Dim args As New SharpSvn.SvnCommitArgs()
        Dim result As SharpSvn.SvnCommitResult = Nothing
        args.Depth = SharpSvn.SvnDepth.Infinity
        args.LogMessage = msg
        svnclient.Commit(WorkingCopy.FullName, args, result)
        If result Is Nothing Then
          Return Nothing
        Else
          Return New CommitResult(result)
        End If
      Finally
        If Not svnclient Is Nothing Then
          svnclient.Dispose()
        End If
      End Try
    End Function

    Public Overloads Function Update() As Subversion.UpdateResult
      ' Checked first so a URI-only object gets SvnFsoWorkingCopyMissingException instead of
      ' failing inside the svn call.
      DemandWorkingCopy()

      Using svnclient As New SharpSvn.SvnClient()
        Dim result As SvnUpdateResult
        ' A false return from Update becomes an SvnException naming this method.
        DemandSuccess(svnclient.Update(WorkingCopy.FullName, result))
        Return New Subversion.UpdateResult(result)
      End Using
    End Function

    ''' <summary>
    ''' Guard used by Update and Length; the exception message shows the object through ToString,
    ''' that is its URI.
    ''' </summary>
    Public Sub DemandWorkingCopy()
      If WorkingCopy Is Nothing Then Throw New Subversion.SvnFsoWorkingCopyMissingException(Me)
    End Sub

    ''' <summary>
    ''' Uses the working copy's parent when there is one; otherwise derives the parent from the URI
    ''' text.
    ''' </summary>
    Public ReadOnly Property Parent As Subversion.SvnFolder
      Get
        If Not WorkingCopy Is Nothing Then
          Return New Subversion.SvnFolder(WorkingCopy.Parent)
        End If

        Dim path As String
        ' Trailing slashes are trimmed first, so a folder URI ending in /trunk/a/ and one ending
        ' in /trunk/a both give a parent ending in /trunk.
        Dim strpath As String = URI.AbsoluteUri.TrimEnd("/"c)
        Dim strpos = InStrRev(strpath, "/")
        ' InStrRev is one-based, so taking strpos - 1 characters keeps everything before the last
        ' slash; the resulting string is then classified by the SvnFolder(String) constructor as a
        ' URI.
        path = strpath.Substring(0, strpos - 1)

        Return New Subversion.SvnFolder(path)
      End Get
    End Property


    ''' <summary>
    ''' Fetches the whole log of the URI with default log arguments and wraps each entry as a
    ''' Revision; the cache makes later calls return the same collection.
    ''' </summary>
    Public Function GetRevisions() As Revisions
      If mrevisions Is Nothing Then
        Dim svnClient As New SvnClient()
        Try
          Dim args As New SharpSvn.SvnLogArgs()
          Dim logEvents As Collection(Of SharpSvn.SvnLogEventArgs) = Nothing
          ' Reading URI here may itself trigger an svn info call when only a working copy is
          ' known.
          svnClient.GetLog(URI, args, logEvents)

          mrevisions = New Subversion.Revisions()
          For Each logEvent As SharpSvn.SvnLogEventArgs In logEvents
            mrevisions.Add(logEvent)
          Next

        Finally
          If Not svnClient Is Nothing Then
            svnClient.Dispose()
          End If
        End Try
      End If
      Return mrevisions
    End Function

    Public ReadOnly Property Name As String
      Get
        ' Slashes are trimmed from both ends of the URI's local path, so a folder URI ending in
        ' "/" still yields its own last segment rather than an empty name.
        Return BELVONO.Framework.Core.Utility.File.GetFileName(URI.LocalPath.Trim("/".ToCharArray))
      End Get
    End Property


    ''' <summary>
    ''' Asks for the status of this item alone and caches the first entry; when svn returns no
    ''' entries mst stays Nothing and the next read queries again.
    ''' </summary>
    Private ReadOnly Property GetStatus As SvnStatusEventArgs
      Get
        If mst Is Nothing Then
          Dim svnClient As New SharpSvn.SvnClient()
          Try
            Dim args As New SvnStatusArgs
            ' Empty depth restricts the reply to the target itself, not its children.
            args.Depth = SvnDepth.Empty
            Dim statuses As Collection(Of SvnStatusEventArgs)
            svnClient.GetStatus(WorkingCopy.FullName, args, statuses)

            If statuses.Count > 0 Then
              mst = statuses(0)
            End If
          Finally
            If Not svnClient Is Nothing Then svnClient.Dispose()
          End Try
        End If
        Return mst
      End Get
    End Property

    ''' <summary>
    ''' Lets GetAllStatuses hand over the entry it already has, so each child does not issue its own
    ''' status call.
    ''' </summary>
    Friend Sub SetStatus(st As SharpSvn.SvnStatusEventArgs)
      mst = st
    End Sub

    ''' <summary>
    ''' A missing status entry counts as Normal, which GetStatusCode renders as a blank column.
    ''' </summary>
    Public ReadOnly Property ContentStatus As Status
      Get

        Dim st = GetStatus
        If st Is Nothing Then
          Return New Subversion.Status(SharpSvn.SvnStatus.Normal)
        End If


        Return New Subversion.Status(st.LocalContentStatus)

      End Get
    End Property

    ''' <summary>
    ''' Same fallback as ContentStatus, but reporting the property column.
    ''' </summary>
    Public ReadOnly Property PropertyStatus As Subversion.Status
      Get
        Dim st = GetStatus
        If st Is Nothing Then
          Return New Subversion.Status(SharpSvn.SvnStatus.Normal)
        End If

        Return New Subversion.Status(st.LocalPropertyStatus)

      End Get
    End Property

    Private ReadOnly Property StatusString As String
      Get
        ' Seven characters: content letter, property letter, then five blanks.
        Return Subversion.Status.GetString(Me)
      End Get
    End Property

    ''' <summary>
    ''' The status columns, one space, then whatever WorkingCopy.Remove returns for the given
    ''' object; requires a working copy.
    ''' </summary>
    Public Function StatusLine(remove As BELVONO.Framework.Core.Utility.FileSystemObject) As String
      Return StatusString & " " & WorkingCopy.Remove(remove)

    End Function


    ''' <summary>
    ''' Deletes directly in the repository by URI and commits at once with msg; the commit result is
    ''' discarded.
    ''' </summary>
    Public Sub RemoteDelete(Optional ByVal msg As String = "")
      Using svnClient As New SvnClient()
        Dim args As New SvnDeleteArgs()

        Dim result As SvnCommitResult = Nothing
        args.LogMessage = msg


        DemandSuccess(svnClient.RemoteDelete(URI, args, result))
      End Using
    End Sub

    ''' <summary>
    ''' Schedules deletion in the working copy; the repository changes only at the next commit.
    ''' </summary>
    Public Sub LocalDelete()
      Using svnClient As New SvnClient()
        Dim args As New SvnDeleteArgs()

        DemandSuccess(svnClient.Delete(WorkingCopy.FullName, args))
      End Using
    End Sub


    ''' <summary>
    ''' Server-side move from this URI to the target's URI, committed immediately with msg; the
    ''' target only has to supply a URI.
    ''' </summary>
    Public Sub RemoteMove(ByVal moveto As Subversion.SvnFileSystemObject, Optional ByVal msg As String = "")
      Using svnClient As New SvnClient()
        Dim args As New SvnMoveArgs()
        Dim result As SvnCommitResult = Nothing
        args.LogMessage = msg

        DemandSuccess(svnClient.RemoteMove(URI, moveto.URI, args, result))
      End Using
    End Sub

    ''' <summary>
    ''' Moves within the working copy to the given local path, taking effect in the repository at
    ''' the next commit.
    ''' </summary>
    Public Sub LocalMove(ByVal moveto As BELVONO.Framework.Core.Utility.FileSystemObject)
      Using svnClient As New SvnClient()
        Dim args As New SvnMoveArgs()

        DemandSuccess(svnClient.Move(WorkingCopy.FullName, moveto.FullName, args))
      End Using
    End Sub

    ''' <summary>
    ''' Server-side copy between the two URIs, committed immediately.
    ''' </summary>
    Public Sub RemoteCopy(ByVal copyto As Subversion.SvnFileSystemObject, Optional ByVal msg As String = "")
      Using svnClient As New SvnClient()
        Dim args As New SvnCopyArgs()
        Dim result As SvnCommitResult = Nothing
        args.LogMessage = msg

        DemandSuccess(svnClient.RemoteCopy(URI, copyto.URI, args, result))
      End Using
    End Sub


    ''' <summary>
    ''' Working-copy copy; both this object and copyto must have working copies.
    ''' </summary>
    Public Sub LocalCopy(ByVal copyto As Subversion.SvnFileSystemObject)
      Using svnClient As New SvnClient()
        Dim args As New SvnCopyArgs()

        DemandSuccess(svnClient.Copy(WorkingCopy.FullName, copyto.WorkingCopy.FullName, args))
      End Using
    End Sub

    ''' <summary>
    ''' Turns a false return from a SharpSvn call into an SvnException. Frame 1 of the stack is the
    ''' caller, so a failed delete from LocalDelete reads "The svn library failed on: LocalDelete".
    ''' </summary>
    Protected Sub DemandSuccess(ByVal success As Boolean)
      If success Then Exit Sub
      Dim onWhat As String = (New System.Diagnostics.StackTrace).GetFrame(1).GetMethod.Name
      Throw New SharpSvn.SvnException("The svn library failed on: " + onWhat)
    End Sub

    Public ReadOnly Property FullName As String
      Get
        ' URI-only objects report an empty string rather than Nothing.
        If WorkingCopy Is Nothing Then Return ""
        Return WorkingCopy.FullName
      End Get
    End Property

    ''' <summary>
    ''' repository location
    ''' </summary>
    Public ReadOnly Property URI As Uri
      Get

        ' Resolved once from svn info, which then queries by working-copy path, and cached in
        ' mURI.
        If mURI Is Nothing Then
          mURI = Me.Info.Uri
        End If
        Return mURI

      End Get
    End Property

    ''' <summary>
    ''' Used by constructors of URI-based objects; once set, URI needs no info call.
    ''' </summary>
    Protected Sub SetUri(uri As Uri)
      mURI = uri
    End Sub


    ''' <summary>
    ''' Designates the local working copy of version control file system object, if any.
    ''' </summary>
    Public Overridable ReadOnly Property WorkingCopy As BELVONO.Framework.Core.Utility.FileSystemObject
      Get
        ' Overridable so subclasses can narrow how the working copy is exposed.
        Return mWC
      End Get
    End Property
    ''' <summary>
    ''' Accepts any Core file system object; GetAllStatuses uses it after it knows whether the entry
    ''' is a file or a folder.
    ''' </summary>
    Friend Sub SetWorkingCopy(fso As BELVONO.Framework.Core.Utility.FileSystemObject)
      mWC = fso
    End Sub


    Public Overrides Function ToString() As String
      ' Goes through URI, so it can trigger an svn info call; exception messages rely on it.
      Return URI.ToString
    End Function

    Public Function ToSvnFolder() As Subversion.SvnFolder
      ' Carries over both URI and working copy, whatever the current kind of this object.
      Return New Subversion.SvnFolder(Me)
    End Function


    ''' <summary>
    ''' Prefers the working-copy path as the info target and falls back to the stored URI; the reply
    ''' is cached in minfoEventArg.
    ''' </summary>
    Private ReadOnly Property Info As SvnInfoEventArgs
      Get
        If minfoEventArg Is Nothing Then
          Dim svnClient As New SvnClient()
          Try
            Dim target As SvnTarget

            If Not WorkingCopy Is Nothing Then
              target = New SvnPathTarget(WorkingCopy.FullName)
            Else
              target = New SvnUriTarget(mURI)
            End If

            DemandSuccess(svnClient.GetInfo(target, minfoEventArg))

          Finally
            If Not svnClient Is Nothing Then svnClient.Dispose()
          End Try

        End If
        Return minfoEventArg
      End Get


    End Property

    ''' <summary>
    ''' With a working copy the disk decides; without one the runtime type, SvnFile or SvnFolder,
    ''' decides. IsFolder is just the negation.
    ''' </summary>
    Public ReadOnly Property IsFile As Boolean
      Get
        If WorkingCopy Is Nothing Then
          Return TypeOf Me Is SvnFile
        End If
        Return WorkingCopy.IsFile
      End Get
    End Property

    Public ReadOnly Property IsFolder As Boolean
      Get
        Return Not IsFile
      End Get
    End Property

    ''' <summary>
    ''' Raised by CopyTo once the export has returned.
    ''' </summary>
    Public Event AfterCopy As BELVONO.Framework.Core.Utility.ICopyable.AfterCopyEventHandler Implements BELVONO.Framework.Core.Utility.ICopyable.AfterCopy

    Public Sub Export(fso As BELVONO.Framework.Core.Utility.FileSystemObject)
      ' Same as CopyTo without overwriting.
      CopyTo(fso)
    End Sub

    Public Sub CopyTo(fso As BELVONO.Framework.Core.Utility.FileSystemObject) Implements BELVONO.Framework.Core.Utility.ICopyable.CopyTo
      CopyTo(fso, False)
    End Sub

    ''' <summary>
    ''' Exports from the repository URI, not from the working copy, to the given local path, giving
    ''' an unversioned copy; overwrite is passed to the export arguments.
    ''' </summary>
    Public Sub CopyTo(fso As BELVONO.Framework.Core.Utility.FileSystemObject, overwrite As Boolean) Implements BELVONO.Framework.Core.Utility.ICopyable.CopyTo
      Dim args As New SvnExportArgs

      args.Overwrite = overwrite

      Using svnclient As New SvnClient()
        svnclient.Export(URI, fso.FullName, args)
      End Using
      ' Reached only when Export did not throw.
      RaiseEvent AfterCopy(Me, fso)
    End Sub

    ''' <summary>
    ''' The size of the working copy, counted as Core's FileSystemObject counts it.
    ''' </summary>
    Public Function Length(Optional ByVal refresh As Boolean = False) As Long Implements BELVONO.Framework.Core.Utility.ISizable.Length
      ' Throws for URI-only objects; the size is that of the local copy, not the repository item.
      DemandWorkingCopy()
      Return WorkingCopy.Length(refresh)
    End Function

    Public Function Kilobytes(Optional ByVal refresh As Boolean = False) As Double Implements BELVONO.Framework.Core.Utility.ISizable.Kilobytes
      ' Each unit conversion goes through Length, so it inherits the working-copy requirement and
      ' passes refresh on.
      Return BELVONO.Framework.Core.Utility.ByteConverter.GetInstance(Length(refresh)).Kilobytes
    End Function

    Public Function Megabytes(Optional ByVal refresh As Boolean = False) As Double Implements BELVONO.Framework.Core.Utility.ISizable.Megabytes
      Return BELVONO.Framework.Core.Utility.ByteConverter.GetInstance(Length(refresh)).Megabytes
    End Function

    Public Function Gigabytes(Optional ByVal refresh As Boolean = False) As Double Implements BELVONO.Framework.Core.Utility.ISizable.Gigabytes
      Return BELVONO.Framework.Core.Utility.ByteConverter.GetInstance(Length(refresh)).Gigabytes
    End Function

    Public Function Terabytes(Optional ByVal refresh As Boolean = False) As Double Implements BELVONO.Framework.Core.Utility.ISizable.Terabytes
      Return BELVONO.Framework.Core.Utility.ByteConverter.GetInstance(Length(refresh)).Terabytes
    End Function

    ''' <summary>
    ''' Exists is true when the repository id can be read at the URI; refresh is not used.
    ''' </summary>
    Public Function Exists(Optional ByVal refresh As Boolean = False) As Boolean Implements BELVONO.Framework.Core.Utility.ICopyable.Exists
      Using svnclient As New SvnClient()
        Dim resultUUID As Guid

        Return svnclient.TryGetRepositoryId(URI, resultUUID)

      End Using


    End Function

  End Class

  ''' <summary>
  ''' Folder variant: adds listing of children from disk or repository, recursive status collection
  ''' and directory creation.
  ''' </summary>
  Public Class SvnFolder
    Inherits Subversion.SvnFileSystemObject

    ''' <summary>
    ''' Cached child list used by GetFileSystemObjects when reload is False.
    ''' </summary>
    Private msfsos As SvnFileSystemObjects = Nothing

    Sub New(ByVal uri As Uri)
      SetUri(uri)
    End Sub

    ''' <summary>
    ''' Working-copy-only folder; URI comes later from svn info when first read.
    ''' </summary>
    Sub New(ByVal f As BELVONO.Framework.Core.Utility.Folder)
      SetWorkingCopy(f)
    End Sub

    Sub New(sfso As Subversion.SvnFileSystemObject)
      ' Reading sfso.URI may trigger svn info on the source object before the working copy is
      ' copied over.
      Me.New(sfso.URI)
      MyBase.SetWorkingCopy(sfso.WorkingCopy)

    End Sub

    Sub New(path As String)
      ' Core's PathString classifies the text: a URI form becomes the repository location, a local
      ' path becomes the working copy, and anything else throws.
      Dim p As New BELVONO.Framework.Core.Utility.PathString(path)
      If p.IsURI Then
        SetUri(New Uri(path))
      ElseIf p.IsNT Then
        SetWorkingCopy(path)
      Else
        Throw New Exception("Can't determine path type for " + path)
      End If

    End Sub

    ''' <summary>
    ''' Walks the working copy recursively with svn status and returns one object per reported
    ''' entry, each with its status already cached.
    ''' </summary>
    Public Function GetAllStatuses() As Subversion.SvnFileSystemObjects
      Dim fsos As New SvnFileSystemObjects

      Dim svnClient As New SharpSvn.SvnClient()
      Try


        Dim args As New SvnStatusArgs
        ' Infinity depth reports the folder itself and every descendant, not only direct children.
        args.Depth = SvnDepth.Infinity
        Dim statuses As Collection(Of SvnStatusEventArgs)
        svnClient.GetStatus(WorkingCopy.FullName, args, statuses)

        Dim fso As SvnFileSystemObject

        For Each st As SvnStatusEventArgs In statuses

          ' The collection's Add returns the object it stored, so the same instance is then
          ' configured.
          fso = fsos.Add(SvnFileSystemObject.Create(st))
          fso.SetStatus(st)
          ' The working copy type follows the kind Create chose, keeping IsFile consistent with
          ' the object type.
          If TypeOf fso Is SvnFile Then
            fso.SetWorkingCopy(New BELVONO.Framework.Core.Utility.File(st.Path))
          Else
            fso.SetWorkingCopy(New BELVONO.Framework.Core.Utility.Folder(st.Path))
          End If

        Next

      Finally
        If Not svnClient Is Nothing Then svnClient.Dispose()
      End Try


      Return fsos

    End Function

    Public ReadOnly Property WorkingCopyFolder As BELVONO.Framework.Core.Utility.Folder
      Get
        Return WorkingCopy.ToFolder
      End Get
    End Property


    ''' <summary>
    ''' Wraps the path as a Core Folder; the String overload lets the SvnFolder(String) constructor
    ''' store a local path.
    ''' </summary>
    Overloads Function SetWorkingCopy(f As String) As BELVONO.Framework.Core.Utility.FileSystemObject
      Return SetWorkingCopy(New BELVONO.Framework.Core.Utility.Folder(f))
    End Function

    Overloads Function SetWorkingCopy(f As BELVONO.Framework.Core.Utility.Folder) As BELVONO.Framework.Core.Utility.FileSystemObject
      mWC = f
      Return mWC
    End Function

    ''' <summary>
    ''' Returns a collection of SvnFileSystemObjects in the folder.
    ''' </summary>
    ''' <param name="reload">If true, refreshes the list from the working copy folder
    ''' or repository; otherwise, returns the cached list.</param>
    ''' <param name="recursive">If true, recurses into child folders and returns 
    ''' a flat list of file system objects</param>
    ''' <returns>collection of SvnFileSystemObject in the folder.</returns>
    Overloads Function GetFileSystemObjects(ByVal reload As Boolean, Optional ByVal recursive As Boolean = False) As SvnFileSystemObjects

      ' Rebuilds when asked or when nothing is cached yet; otherwise returns the previous list,
      ' even if it was built without recursion.
      If reload Or (msfsos Is Nothing) Then
        msfsos = New SvnFileSystemObjects
        ' A working copy lists the disk; without one the repository is listed by URI.
        If Not WorkingCopy Is Nothing Then

          Dim c As SvnFileSystemObject
          For Each fso As BELVONO.Framework.Core.Utility.FileSystemObject In WorkingCopyFolder.FileSystemObjects

            ' Skips the .svn administrative folder so it never appears as a versioned child.
            If fso.Name.EndsWith(".svn") Then
              Continue For
            End If

            ' Children built from disk carry only a working copy; their URI is fetched later on
            ' demand.
            c = ToSvnFileSystemObject(fso)
            msfsos.Add(c)
            If recursive Then
              If TypeOf c Is SvnFolder Then

                ' The child is new, so its cache is empty and it lists anyway despite reload
                ' False; its flat result is appended to this list.
                msfsos.Add(DirectCast(c, SvnFolder).GetFileSystemObjects(False, True))

              End If
            End If
          Next

        Else
          Dim svnClient As New SharpSvn.SvnClient()
          Try
            Dim args As New SharpSvn.SvnListArgs()
            ' Asks the repository for all entry fields rather than the default subset.
            args.RetrieveEntries = SharpSvn.SvnDirEntryItems.AllFieldsV15

            Dim list As Collection(Of SharpSvn.SvnListEventArgs)
            DemandSuccess(svnClient.GetList(URI, args, list))

            Dim c As SvnFileSystemObject
            For Each listEvent In list

              ' Adding a list entry returns the created object, which is then checked for
              ' recursion.
              c = msfsos.Add(listEvent)
              If recursive Then
                If TypeOf c Is SvnFolder Then

                  msfsos.Add(DirectCast(c, SvnFolder).GetFileSystemObjects(False, True))

                End If
              End If
            Next

          Finally
            If Not svnClient Is Nothing Then svnClient.Dispose()
          End Try

        End If
      End If


      Return msfsos
    End Function

    Overloads Function GetFileSystemObjects() As SvnFileSystemObjects
      ' Parameterless form always reloads.
      Return GetFileSystemObjects(True)
    End Function

    ''' <summary>
    ''' Returns a collection of SvnFolders in the folder
    ''' </summary>
    ''' <param name="reload">If reload, retrieves the collection from the repository.  Otherwise, returns the cached collection</param>
    Overloads Function GetFolders(ByVal reload As Boolean) As SvnFileSystemObjects
      Dim folders As New SvnFileSystemObjects

      For Each sfso As Subversion.SvnFileSystemObject In GetFileSystemObjects(reload)
        ' For URI-only children the decision rests on their type, SvnFile or SvnFolder.
        If sfso.IsFolder Then
          folders.Add(sfso)
        End If
      Next
      Return folders

    End Function

    ''' <summary>
    ''' Returns a collection of SvnFolders in the folder
    ''' </summary>
    Overloads Function GetFolders() As SvnFileSystemObjects
      ' Always reloads, matching GetFileSystemObjects().
      Return GetFolders(True)
    End Function

    ''' <param name="subPath">path to file in repository</param>
    Function NewSvnFile(ByVal subPath As String) As Object

      ' Backslashes are trimmed from both ends before joining, so "\sub\a.txt\" joins as
      ' "sub\a.txt"; nothing is created on disk or in the repository.
      subPath = subPath.Trim("\".ToCharArray)

      Return New Subversion.SvnFile(BELVONO.Framework.Core.Utility.File.Combine(WorkingCopy.FullName, subPath))

    End Function

    ''' <summary>
    ''' svn mkdir on the working-copy path, creating missing parent folders as well; the new folders
    ''' are scheduled for addition.
    ''' </summary>
    Public Sub LocalMake()
      Using client As New SvnClient()
        Dim args As New SvnCreateDirectoryArgs
        args.CreateParents = True
        DemandSuccess(client.CreateDirectory(WorkingCopy.FullName, args))
      End Using

    End Sub

  End Class

  ''' <summary>
  ''' File variant: adds scheduling for addition and keeps the change item it was built from.
  ''' </summary>
  Public Class SvnFile
    Inherits Subversion.SvnFileSystemObject

    ''' <summary>
    ''' Set only by the change-item constructor; Nothing for files built from a URI or path.
    ''' </summary>
    Private mchgItem As SharpSvn.SvnChangeItem
    Private mrevisions As Subversion.SvnFileSystemObjects

    Public Sub New(ByVal chg As SharpSvn.SvnChangeItem)
      Me.New(chg.RepositoryPath)
      Me.mchgItem = chg
    End Sub

    ''' <summary>
    ''' Meaningful only for files built from a change item in a revision's changed paths.
    ''' </summary>
    Public ReadOnly Property ChangeAction As SharpSvn.SvnChangeAction
      Get
        If Not mchgItem Is Nothing Then
          Return mchgItem.Action
        End If
      End Get

    End Property

    Sub New(ByVal uri As Uri)
      SetUri(uri)
    End Sub

    Sub New(ByVal path As String)
      ' A path string is always taken as a working-copy path here, unlike SvnFolder(String).
      SetWorkingCopy(path)
    End Sub

    ''' <summary>
    ''' Schedules the working-copy file for addition. A file already under version control is
    ''' treated as success, so Add can be called repeatedly.
    ''' </summary>
    Public Sub Add()

      Try
        Using client As New SvnClient()
          Dim svnaddArgs As New SvnAddArgs
          DemandSuccess(client.Add(WorkingCopy.FullName, svnaddArgs))
        End Using
      Catch ex As SvnEntryException
        ' Only that one failure is swallowed; any other SvnEntryException is rethrown unchanged.
        If ex.Message.Contains("is already under version control") Then
          Exit Sub
        End If
        Throw
      End Try


    End Sub

    Public ReadOnly Property WorkingCopyFile As Object
      Get
        Return WorkingCopy.ToFile
      End Get
    End Property


    ''' <summary>
    ''' Wraps the path as a Core File and stores it as the working copy.
    ''' </summary>
    Overloads Function SetWorkingCopy(path As String) As BELVONO.Framework.Core.Utility.FileSystemObject
      Return SetWorkingCopy(New BELVONO.Framework.Core.Utility.File(path))
    End Function

    Overloads Function SetWorkingCopy(f As BELVONO.Framework.Core.Utility.File) As BELVONO.Framework.Core.Utility.FileSystemObject
      mWC = f
      Return mWC
    End Function


  End Class

  ''' <summary>
  ''' Common base of CommitResult and UpdateResult; it adds no members.
  ''' </summary>
  Public Class Result
  End Class

  ''' <summary>
  ''' Exposes the revision a commit created.
  ''' </summary>
  Public Class CommitResult
    Inherits Result

    Private msvnCommitResult As SharpSvn.SvnCommitResult

    Public Sub New(ByVal svnCommitResult As SharpSvn.SvnCommitResult)
      MyBase.New()
      msvnCommitResult = svnCommitResult
    End Sub

    Public ReadOnly Property Revision As Long
      Get
        Return msvnCommitResult.Revision
      End Get
    End Property

  End Class

  ''' <summary>
  ''' Wraps one SharpSvn status value; each flag below compares against a single value, so at most
  ''' one is true.
  ''' </summary>
  Public Class Status

    Private mst As SharpSvn.SvnStatus

    Friend Sub New(st As SharpSvn.SvnStatus)
      mst = st

    End Sub

    Public ReadOnly Property Added As Boolean
      Get
        Return (mst = SharpSvn.SvnStatus.Added)
      End Get
    End Property
    Public ReadOnly Property Conflicted As Boolean
      Get
        Return (mst = SharpSvn.SvnStatus.Conflicted)
      End Get
    End Property
    Public ReadOnly Property Deleted As Boolean
      Get
        Return (mst = SharpSvn.SvnStatus.Deleted)
      End Get
    End Property

    Public ReadOnly Property External As Boolean
      Get
        Return (mst = SharpSvn.SvnStatus.External)
      End Get
    End Property
    Public ReadOnly Property Ignored As Boolean
      Get
        Return (mst = SharpSvn.SvnStatus.Ignored)
      End Get
    End Property
    Public ReadOnly Property Incomplete As Boolean
      Get
        Return (mst = SharpSvn.SvnStatus.Incomplete)
      End Get
    End Property
    Public ReadOnly Property Merged As Boolean
      Get
        Return (mst = SharpSvn.SvnStatus.Merged)
      End Get
    End Property
    Public ReadOnly Property Missing As Boolean
      Get
        Return (mst = SharpSvn.SvnStatus.Missing)
      End Get
    End Property
    Public ReadOnly Property Modified As Boolean
      Get
        Return (mst = SharpSvn.SvnStatus.Modified)
      End Get
    End Property

    Public ReadOnly Property None As Boolean
      Get
        Return (mst = SharpSvn.SvnStatus.None)
      End Get
    End Property
    Public ReadOnly Property Normal As Boolean
      Get
        Return (mst = SharpSvn.SvnStatus.Normal)
      End Get
    End Property
    Public ReadOnly Property NotVersioned As Boolean
      Get
        Return (mst = SharpSvn.SvnStatus.NotVersioned)
      End Get
    End Property
    Public ReadOnly Property Obstructed As Boolean
      Get
        Return (mst = SharpSvn.SvnStatus.Obstructed)
      End Get
    End Property
    Public ReadOnly Property Replaced As Boolean
      Get
        Return (mst = SharpSvn.SvnStatus.Replaced)
      End Get
    End Property
    Public ReadOnly Property Zero As Boolean
      Get
        Return (mst = SharpSvn.SvnStatus.Zero)
      End Get
    End Property


    ''' <summary>
    ''' Treats both a missing Status and the Zero value as empty.
    ''' </summary>
    Public Shared Function IsNull(ByVal st As Subversion.Status) As Boolean
      If Not st Is Nothing AndAlso Not st.Zero Then Return False
      Return True
    End Function

    Public Shared Function GetString(sfso As Subversion.SvnFileSystemObject) As String

      ' Seven characters in the manner of svn status columns; e.g. modified content with normal
      ' properties gives "M" then six blanks. The array becomes the String result on return.
      Dim a(6) As Char
      a(0) = GetStatusCode(sfso.ContentStatus)
      a(1) = GetStatusCode(sfso.PropertyStatus)
      a(2) = " "
      a(3) = " "
      a(4) = " "
      a(5) = " "
      a(6) = " "

      Return a

    End Function

    ''' <summary>
    ''' Maps a status to its svn status letter. Normal, Incomplete, Zero and unmatched values fall
    ''' through to a blank; Merged uses lowercase "m".
    ''' </summary>
    Public Shared Function GetStatusCode(ByVal st As Subversion.Status) As String

      If st.Added Then
        Return "A"
      End If
      If st.Conflicted Then
        Return "C"
      End If
      If st.Deleted Then
        Return "D"
      End If
      If st.External Then
        Return "X"
      End If
      If st.Ignored Then
        Return "I"
      End If
      If st.Merged Then
        Return "m"
      End If
      If st.Missing Then
        Return "!"
      End If
      If st.Modified Then
        Return "M"
      End If
      If st.None Then
        Return " "
      End If
      If st.NotVersioned Then
        Return "?"
      End If
      If st.Obstructed Then
        Return "~"
      End If
      If st.Replaced Then
        Return "R"
      End If

      Return " "


    End Function

  End Class

  ''' <summary>
  ''' Exposes the revision the working copy was updated to.
  ''' </summary>
  Public Class UpdateResult
    Inherits Result

    Private msvnUpdateResult As SharpSvn.SvnUpdateResult

    Public Sub New(ByVal svnUpdateResult As SharpSvn.SvnUpdateResult)
      MyBase.New()
      msvnUpdateResult = svnUpdateResult
    End Sub

    Public ReadOnly Property Revision As Long
      Get
        Return msvnUpdateResult.Revision
      End Get
    End Property

  End Class

  ''' <summary>
  ''' Base for exceptions about a specific SvnFileSystemObject, which is kept for the message.
  ''' </summary>
  Public Class SvnFsoException
    Inherits Exception

    Protected msvnFso As SvnFileSystemObject


    Sub New(svnFso As SvnFileSystemObject)
      MyBase.New()
      msvnFso = svnFso
    End Sub


  End Class

  Public Class SvnFsoWorkingCopyMissingException
    Inherits SvnFsoException

    Sub New(svnfso As SvnFileSystemObject)
      MyBase.New(svnfso)

    End Sub

    Public Overrides ReadOnly Property Message As String
      Get
        ' ToString yields the URI, so building this message may call svn info.
        Return "Working copy is required for SvnFileSystemObject: " & msvnFso.ToString
      End Get
    End Property

  End Class


  ''' <summary>
  ''' Holds one Revision per log entry, in the order the log delivered them.
  ''' </summary>
  Public Class Revisions
    Inherits CollectionBase

    ''' <summary>
    ''' Wraps the log entry and returns the new Revision.
    ''' </summary>
    Public Function Add(logEvent As SharpSvn.SvnLogEventArgs) As Object
      Dim r As New Subversion.Revision(logEvent)
      List.Add(r)

      Return r
    End Function

  End Class

  ''' <summary>
  ''' Read-only view of one log entry; Changed is built lazily from its changed paths.
  ''' </summary>
  Public Class Revision

    Private mlogEvent As SharpSvn.SvnLogEventArgs

    Private msvnFileSystemObjects As Subversion.SvnFileSystemObjects

    Sub New(logEvent As SharpSvn.SvnLogEventArgs)
      mlogEvent = logEvent
    End Sub

    Public ReadOnly Property Author As String
      Get
        Return mlogEvent.Author

      End Get
    End Property

    Public ReadOnly Property Message As String
      Get
        Return mlogEvent.LogMessage
      End Get
    End Property

    Public ReadOnly Property Revision As Long
      Get
        Return mlogEvent.Revision
      End Get
    End Property


    Public ReadOnly Property Time As Date
      Get
        Return mlogEvent.Time
      End Get
    End Property

    Public ReadOnly Property Changed As Subversion.SvnFileSystemObjects
      Get
        ' Built once from the entry's changed paths through Create, then reused.
        If msvnFileSystemObjects Is Nothing Then
          msvnFileSystemObjects = New Subversion.SvnFileSystemObjects

          Dim fso As SvnFileSystemObject
          For Each c As SharpSvn.SvnChangeItem In mlogEvent.ChangedPaths
            fso = SvnFileSystemObject.Create(c)

            msvnFileSystemObjects.Add(fso)
          Next

        End If
        Return msvnFileSystemObjects
      End Get
    End Property

  End Class

  Public Module FileSystemObjectExtensions

    ''' <summary>
    ''' Disk kind decides the type, and the new object holds only the local path as its working
    ''' copy.
    ''' </summary>
    Public Function ToSvnFileSystemObject( _
        ByVal fso As BELVONO.Framework.Core.Utility.FileSystemObject) As Subversion.SvnFileSystemObject
      If fso.IsFile Then
        Return New Subversion.SvnFile(fso.FullName)
      Else
        Return New Subversion.SvnFolder(fso.FullName)
      End If

    End Function

  End Module

End Namespace
