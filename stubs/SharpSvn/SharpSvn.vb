' Stand-in for the SharpSvn library (a Subversion client API for .NET). Its NuGet build is a
' Windows mixed-mode assembly that Mono on Linux cannot load, so this holds only the types and
' members that 001_UtilityCommon's SourceControl/Subversion files call, and hands each call on to
' the svn command-line client (Debian's subversion package). svn runs with --non-interactive and
' LC_ALL=C; its --xml output is read where it has one. A failing call throws SvnException, or
' SvnEntryException for svn's entry errors (codes 150000-150999).

Namespace SharpSvn

  Public Enum SvnDepth
    Empty
    Infinity
  End Enum

  Public Enum SvnStatus
    Zero
    None
    NotVersioned
    Normal
    Added
    Missing
    Deleted
    Replaced
    Modified
    Merged
    Conflicted
    Ignored
    Obstructed
    External
    Incomplete
  End Enum

  Public Enum SvnNodeKind
    None
    File
    Directory
    Unknown
  End Enum

  Public Enum SvnChangeAction
    None
    Add
    Delete
    Modify
    Replace
  End Enum

  ''' <summary>svn list --xml always gives every field, so this only names the request.</summary>
  Public Enum SvnDirEntryItems
    AllFieldsV15
  End Enum

  ''' <summary>
  ''' Only svn's error text is kept as the message; SharpSvn's own SvnException also carries an
  ''' SvnErrorCode and inner errors, and this one offers neither.
  ''' </summary>
  Public Class SvnException
    Inherits Exception
    Public Sub New(message As String)
      MyBase.New(message)
    End Sub
  End Class

  Public Class SvnEntryException
    Inherits SvnException
    Public Sub New(message As String)
      MyBase.New(message)
    End Sub
  End Class

#Region "Arguments"

  ''' <summary>Arguments of a call that commits at once, with its log message.</summary>
  Public MustInherit Class SvnLogMessageArgs
    Public Property LogMessage As String = ""
  End Class

  Public Class SvnCommitArgs
    Inherits SvnLogMessageArgs
    Public Property Depth As SvnDepth = SvnDepth.Infinity
  End Class

  Public Class SvnDeleteArgs
    Inherits SvnLogMessageArgs
  End Class

  Public Class SvnMoveArgs
    Inherits SvnLogMessageArgs
  End Class

  Public Class SvnCopyArgs
    Inherits SvnLogMessageArgs
  End Class

  Public Class SvnStatusArgs
    Public Property Depth As SvnDepth = SvnDepth.Infinity
  End Class

  Public Class SvnLogArgs
  End Class

  Public Class SvnExportArgs
    Public Property Overwrite As Boolean
  End Class

  Public Class SvnListArgs
    Public Property RetrieveEntries As SvnDirEntryItems
  End Class

  Public Class SvnCreateDirectoryArgs
    Public Property CreateParents As Boolean
  End Class

  Public Class SvnAddArgs
  End Class

#End Region

#Region "Targets, results and events"

  Public MustInherit Class SvnTarget
    Friend ReadOnly TargetName As String
    Protected Sub New(name As String)
      TargetName = name
    End Sub
  End Class

  Public Class SvnPathTarget
    Inherits SvnTarget
    Public Sub New(path As String)
      MyBase.New(SvnClient.LocalPath(path))
    End Sub
  End Class

  Public Class SvnUriTarget
    Inherits SvnTarget
    Public Sub New(uri As Uri)
      MyBase.New(uri.AbsoluteUri)
    End Sub
  End Class

  Public Class SvnCommitResult
    Public Property Revision As Long
  End Class

  Public Class SvnUpdateResult
    Public Property Revision As Long
  End Class

  Public Class SvnInfoEventArgs
    Public Property Uri As Uri
    Public Property NodeKind As SvnNodeKind
  End Class

  ''' <summary>Uri is Nothing for an unversioned item, whose NodeKind is the one on disk.</summary>
  Public Class SvnStatusEventArgs
    Public Property Path As String
    Public Property Uri As Uri
    Public Property NodeKind As SvnNodeKind
    Public Property LocalContentStatus As SvnStatus
    Public Property LocalPropertyStatus As SvnStatus
  End Class

  ''' <summary>A folder's EntryUri ends in "/", as svn lists folders.</summary>
  Public Class SvnListEventArgs
    Public Property EntryUri As Uri
    Public Property Entry As SvnDirEntry
  End Class

  Public Class SvnDirEntry
    Public Property NodeKind As SvnNodeKind
  End Class

  Public Class SvnLogEventArgs
    Public Property Revision As Long
    Public Property Author As String
    Public Property LogMessage As String
    Public Property Time As Date
    Public Property ChangedPaths As New Collection(Of SvnChangeItem)
  End Class

  ''' <summary>RepositoryPath is the full URL; a folder's ends in "/".</summary>
  Public Class SvnChangeItem
    Public Property RepositoryPath As Uri
    Public Property Action As SvnChangeAction
    Public Property NodeKind As SvnNodeKind
  End Class

#End Region

  Public Class SvnClient
    Implements IDisposable

    Public Function Add(path As String, args As SvnAddArgs) As Boolean
      Run("add", LocalPath(path))
      Return True
    End Function

    Public Function CreateDirectory(path As String, args As SvnCreateDirectoryArgs) As Boolean
      Run("mkdir", If(args.CreateParents, "--parents", Nothing), LocalPath(path))
      Return True
    End Function

    Public Function Delete(path As String, args As SvnDeleteArgs) As Boolean
      Run("delete", LocalPath(path))
      Return True
    End Function

    Public Function Move(fromPath As String, toPath As String, args As SvnMoveArgs) As Boolean
      Run("move", LocalPath(fromPath), LocalPath(toPath))
      Return True
    End Function

    Public Function Copy(fromPath As String, toPath As String, args As SvnCopyArgs) As Boolean
      Run("copy", LocalPath(fromPath), LocalPath(toPath))
      Return True
    End Function

    ''' <summary>result is Nothing when there was nothing to commit.</summary>
    Public Function Commit(path As String, args As SvnCommitArgs, ByRef result As SvnCommitResult) As Boolean
      result = Committed(Run("commit", "-m", args.LogMessage, "--depth", DepthName(args.Depth), LocalPath(path)))
      Return True
    End Function

    Public Function RemoteDelete(uri As Uri, args As SvnDeleteArgs, ByRef result As SvnCommitResult) As Boolean
      result = Committed(Run("delete", "-m", args.LogMessage, uri.AbsoluteUri))
      Return True
    End Function

    Public Function RemoteMove(fromUri As Uri, toUri As Uri, args As SvnMoveArgs, ByRef result As SvnCommitResult) As Boolean
      result = Committed(Run("move", "-m", args.LogMessage, fromUri.AbsoluteUri, toUri.AbsoluteUri))
      Return True
    End Function

    Public Function RemoteCopy(fromUri As Uri, toUri As Uri, args As SvnCopyArgs, ByRef result As SvnCommitResult) As Boolean
      result = Committed(Run("copy", "-m", args.LogMessage, fromUri.AbsoluteUri, toUri.AbsoluteUri))
      Return True
    End Function

    Public Function Update(path As String, ByRef result As SvnUpdateResult) As Boolean
      Dim m As Match = Regex.Match(Run("update", LocalPath(path)), "revision (\d+)\.")
      result = New SvnUpdateResult With {.Revision = CLng(m.Groups(1).Value)}
      Return True
    End Function

    Public Function Export(fromUri As Uri, toPath As String, args As SvnExportArgs) As Boolean
      Run("export", If(args.Overwrite, "--force", Nothing), fromUri.AbsoluteUri, LocalPath(toPath))
      Return True
    End Function

    Public Function GetInfo(target As SvnTarget, ByRef info As SvnInfoEventArgs) As Boolean
      Dim e As XElement = RunXml("info", target.TargetName).Descendants("entry").First()
      info = New SvnInfoEventArgs With {.Uri = New Uri(e.Element("url").Value), .NodeKind = ToNodeKind(e.@kind)}
      Return True
    End Function

    ''' <summary>False, with no exception, when svn cannot read the repository at uri.</summary>
    Public Function TryGetRepositoryId(uri As Uri, ByRef id As Guid) As Boolean
      Try
        id = New Guid(RunXml("info", uri.AbsoluteUri).Descendants("uuid").First().Value)
        Return True
      Catch ex As SvnException
        Return False
      End Try
    End Function

    Public Function GetStatus(path As String, args As SvnStatusArgs, ByRef statuses As Collection(Of SvnStatusEventArgs)) As Boolean
      Dim target As String = LocalPath(path)
      Dim entries As IEnumerable(Of XElement) = RunXml("status", "--depth", DepthName(args.Depth), target).Descendants("entry")
      ' svn status gives no URLs: svn info on the same tree gives those of the versioned items.
      Dim urls As New Dictionary(Of String, String)
      Dim kinds As New Dictionary(Of String, String)
      If entries.Any(Function(e) e.Element("wc-status").@item <> "unversioned") Then
        For Each e As XElement In RunXml("info", "--depth", DepthName(args.Depth), target).Descendants("entry")
          urls(e.@path) = e.Element("url").Value & If(e.@kind = "dir", "/", "")
          kinds(e.@path) = e.@kind
        Next
      End If
      statuses = New Collection(Of SvnStatusEventArgs)
      For Each e As XElement In entries
        Dim wc As XElement = e.Element("wc-status")
        statuses.Add(New SvnStatusEventArgs With {.Path = e.@path,
          .Uri = If(urls.ContainsKey(e.@path), New Uri(urls(e.@path)), Nothing),
          .NodeKind = If(kinds.ContainsKey(e.@path), ToNodeKind(kinds(e.@path)), If(IO.Directory.Exists(e.@path), SvnNodeKind.Directory, SvnNodeKind.File)),
          .LocalContentStatus = ToStatus(wc.@item), .LocalPropertyStatus = ToStatus(wc.@props)})
      Next
      Return True
    End Function

    Public Function GetList(uri As Uri, args As SvnListArgs, ByRef list As Collection(Of SvnListEventArgs)) As Boolean
      list = New Collection(Of SvnListEventArgs)
      For Each l As XElement In RunXml("list", uri.AbsoluteUri).Descendants("list")
        For Each e As XElement In l.Elements("entry")
          list.Add(New SvnListEventArgs With {.EntryUri = New Uri(l.@path.TrimEnd("/"c) & "/" & e.Element("name").Value & If(e.@kind = "dir", "/", "")),
            .Entry = New SvnDirEntry With {.NodeKind = ToNodeKind(e.@kind)}})
        Next
      Next
      Return True
    End Function

    ''' <summary>Newest revision first, each with the paths it changed.</summary>
    Public Function GetLog(uri As Uri, args As SvnLogArgs, ByRef logItems As Collection(Of SvnLogEventArgs)) As Boolean
      Dim root As String = RunXml("info", uri.AbsoluteUri).Descendants("root").First().Value
      logItems = New Collection(Of SvnLogEventArgs)
      For Each e As XElement In RunXml("log", "-v", uri.AbsoluteUri).Descendants("logentry")
        Dim item As New SvnLogEventArgs With {.Revision = CLng(e.Attribute("revision")), .Author = CStr(e.Element("author")),
          .LogMessage = CStr(e.Element("msg")), .Time = CDate(e.Element("date"))}
        For Each p As XElement In e.Descendants("path")
          item.ChangedPaths.Add(New SvnChangeItem With {.RepositoryPath = New Uri(root & p.Value & If(p.@kind = "dir", "/", "")),
            .Action = CType(" ADMR".IndexOf(p.@action), SvnChangeAction), .NodeKind = ToNodeKind(p.@kind)}) ' svn's letters, in SvnChangeAction's order
        Next
        logItems.Add(item)
      Next
      Return True
    End Function

    ''' <summary>
    ''' The body is empty because nothing here outlives a call: each svn process ends inside Run.
    ''' SharpSvn's SvnClient, by contrast, releases native client resources on Dispose.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

    ''' <summary>The path as svn takes it: "/" for "\" (MONO_IOMAP's reading), no trailing "/".</summary>
    Friend Shared Function LocalPath(path As String) As String
      Return path.Replace("\"c, "/"c).TrimEnd("/"c)
    End Function

    Private Shared Function DepthName(depth As SvnDepth) As String
      Return depth.ToString().ToLowerInvariant()
    End Function

    Private Shared Function ToStatus(name As String) As SvnStatus
      If name = "unversioned" Then Return SvnStatus.NotVersioned
      Return [Enum].Parse(GetType(SvnStatus), name, True)
    End Function

    ''' <summary>svn's "file" and "dir"; None where svn gives no kind.</summary>
    Private Shared Function ToNodeKind(kind As String) As SvnNodeKind
      If kind = "file" Then Return SvnNodeKind.File
      If kind = "dir" Then Return SvnNodeKind.Directory
      Return SvnNodeKind.None
    End Function

    Private Shared Function Committed(output As String) As SvnCommitResult
      Dim m As Match = Regex.Match(output, "Committed revision (\d+)\.")
      If Not m.Success Then Return Nothing
      Return New SvnCommitResult With {.Revision = CLng(m.Groups(1).Value)}
    End Function

    Private Shared Function RunXml(ParamArray args() As String) As XDocument
      Return XDocument.Parse(Run(args.Concat({"--xml"}).ToArray()))
    End Function

    ''' <summary>Runs svn with args (Nothing ones left out) and returns what it wrote to stdout.</summary>
    Private Shared Function Run(ParamArray args() As String) As String
      Dim quoted = From a In args Where a IsNot Nothing Select """" & a.Replace("\", "\\").Replace("""", "\""") & """"
      Dim psi As New ProcessStartInfo("svn", "--non-interactive " & String.Join(" ", quoted))
      psi.UseShellExecute = False
      psi.RedirectStandardOutput = True
      psi.RedirectStandardError = True
      psi.StandardOutputEncoding = System.Text.Encoding.UTF8
      psi.EnvironmentVariables("LC_ALL") = "C"
      Using p As Process = Process.Start(psi)
        Dim stderr = p.StandardError.ReadToEndAsync()
        Dim stdout As String = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        If p.ExitCode = 0 Then Return stdout
        Dim message As String = stderr.Result.Trim()
        If Regex.IsMatch(message, "^svn: (warning: )?[EW]150\d{3}:") Then Throw New SvnEntryException(message)
        Throw New SvnException(message)
      End Using
    End Function

  End Class

End Namespace
