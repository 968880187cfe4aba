''' <summary>
''' Drives SvnFile and SvnFolder against a TestRepository whose trunk, as the assertions show, holds
''' a.txt and sub/b.txt from two commits, init and setup. Objects are built either from a
''' working-copy path or from a repository Uri. The path form supports status, scheduling, commit
''' and update. The Uri form lists, reads history and changes the repository directly.
''' </summary>
Public Class SvnFileSystemObjectTests

    ''' <summary>
    ''' Names are sorted so comparisons don't depend on the order a listing returns.
    ''' </summary>
    Private Shared Function Names(ByVal sfsos As IEnumerable) As String()
        Return sfsos.Cast(Of SvnFileSystemObject)().Select(Function(s) s.Name).OrderBy(Function(n) n).ToArray()
    End Function

    <Fact>
    Public Sub KnowsTheIdentityOfWorkingCopyItemsAndRepositoryUris()
        Using r As New TestRepository()
            Dim file As New SvnFile(r.Path("a.txt"))
            ' A working-copy file maps to its repository URI under /trunk, and its parent maps to
            ' the trunk folder.
            Assert.Equal(New Uri(r.Url & "/trunk/a.txt"), file.URI)
            Assert.Equal("a.txt", file.Name)
            Assert.Equal(r.Path("a.txt"), file.FullName)
            Assert.True(file.IsFile)
            Assert.Equal(New Uri(r.Url & "/trunk"), file.Parent.URI)

            Dim folder As New SvnFolder(r.Path("sub"))
            Assert.Equal(New Uri(r.Url & "/trunk/sub"), folder.URI)
            Assert.Equal("sub", folder.Name)
            Assert.True(folder.IsFolder)
            ' Given only a folder URI, Create returns an SvnFolder.
            Assert.IsType(Of SvnFolder)(SvnFileSystemObject.Create(folder.URI))

            Dim remote As New SvnFile(New Uri(r.Url & "/trunk/sub/b.txt"))
            ' Built from a URI alone, an object has no local path, so FullName is empty while Name
            ' and Parent still come from the URI.
            Assert.Equal("", remote.FullName)
            Assert.Equal("b.txt", remote.Name)
            Assert.True(remote.IsFile)
            Assert.Equal(New Uri(r.Url & "/trunk/sub"), remote.Parent.URI)
            Assert.True(remote.Parent.IsFolder)
            Assert.True(New SvnFolder(New Uri(r.Url & "/trunk")).IsFolder)
        End Using
    End Sub

    <Fact>
    Public Sub ReportsContentAndPropertyStatus()
        Using r As New TestRepository()
            r.Write("a.txt", "changed")
            r.Write("new.txt", "new")
            r.Svn("add", r.Path("new.txt"))
            r.Write("loose.txt", "loose")
            r.Svn("propset", "colour", "red", r.Path("sub/b.txt"))

            ' Content and property status are separate: b.txt's content is unchanged, while its
            ' new property marks it modified.
            Assert.True(New SvnFile(r.Path("a.txt")).ContentStatus.Modified)
            Assert.True(New SvnFile(r.Path("new.txt")).ContentStatus.Added)
            Assert.True(New SvnFile(r.Path("loose.txt")).ContentStatus.NotVersioned)
            Dim b As New SvnFile(r.Path("sub/b.txt"))
            Assert.True(b.ContentStatus.Normal)
            Assert.True(b.PropertyStatus.Modified)

            Dim wc As New Folder(r.Wc)
            ' GetAllStatuses yields just the four changed or unversioned files, not the unchanged
            ' sub folder, keyed here by file name.
            Dim lines = New SvnFolder(r.Wc).GetAllStatuses().Cast(Of SvnFileSystemObject)() _
                .ToDictionary(Function(s) System.IO.Path.GetFileName(s.FullName), Function(s) s.StatusLine(wc))
            Assert.Equal({"a.txt", "b.txt", "loose.txt", "new.txt"}, lines.Keys.OrderBy(Function(k) k))
            ' The first column gives content status and the second property status, followed by
            ' the path relative to wc, as new.txt shows.
            Assert.StartsWith("M       ", lines("a.txt"))
            Assert.StartsWith(" M      ", lines("b.txt"))
            Assert.StartsWith("?       ", lines("loose.txt"))
            Assert.Equal("A       new.txt", lines("new.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub SchedulesLocalChanges()
        Using r As New TestRepository()
            r.Write("c.txt", "c")
            Dim c As New SvnFile(r.Path("c.txt"))
            c.Add()
            ' Adding twice is harmless: the file stays scheduled as added.
            c.Add()
            Assert.Equal("A", r.StatusOf("c.txt"))

            Dim made As New SvnFolder(r.Path("made/deep"))
            ' LocalMake schedules the missing parent too, so both made and made/deep are added.
            made.LocalMake()
            Assert.Equal("A", r.StatusOf("made"))
            Assert.Equal("A", r.StatusOf("made/deep"))

            ' The leading backslash is dropped, so the file lands directly in the working copy.
            Dim n As SvnFile = New SvnFolder(r.Wc).NewSvnFile("\n.txt")
            Assert.Equal(r.Path("n.txt"), n.FullName)
            r.Write("n.txt", "n")
            n.Add()
            Assert.Equal("A", r.StatusOf("n.txt"))

            Call New SvnFile(r.Path("a.txt")).LocalDelete()
            Assert.Equal("D", r.StatusOf("a.txt"))
            ' A move shows as a delete of the source and an add of the target.
            Call New SvnFile(r.Path("sub/b.txt")).LocalMove(New File(r.Path("moved.txt")))
            Assert.Equal("D", r.StatusOf("sub/b.txt"))
            Assert.Equal("A", r.StatusOf("moved.txt"))
            Call New SvnFolder(r.Path("sub")).LocalCopy(New SvnFolder(r.Path("sub2")))
            Assert.Equal("A", r.StatusOf("sub2"))
        End Using
    End Sub

    <Fact>
    Public Sub CommitsAndUpdates()
        Using r As New TestRepository()
            Dim wc As New SvnFolder(r.Wc)
            r.Write("a.txt", "changed")
            ' The first commit after init and setup is revision 3. With nothing changed, Commit
            ' returns Nothing, and Update reports the current revision.
            Assert.Equal(3L, wc.Commit("change a").Revision)
            Assert.Null(wc.Commit("nothing to commit"))
            Assert.Equal(3L, wc.Update().Revision)
            Assert.Equal(" ", r.StatusOf("a.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub ReadsTheHistory()
        Using r As New TestRepository()
            Dim revisions = New SvnFolder(New Uri(r.Url & "/trunk")).GetRevisions().Cast(Of Revision)().ToArray()
            ' History comes newest first.
            Assert.Equal({2L, 1L}, revisions.Select(Function(v) v.Revision))
            Assert.Equal({"setup", "init"}, revisions.Select(Function(v) v.Message))
            Assert.Equal(Environment.UserName, revisions(0).Author)
            ' Times are compared against UtcNow, so they are in UTC.
            Assert.InRange(revisions(0).Time, Date.UtcNow.AddMinutes(-5), Date.UtcNow)
            Assert.InRange(revisions(1).Time, Date.MinValue, revisions(0).Time)

            Dim changed = revisions(0).Changed
            ' The setup revision added a.txt, sub and sub/b.txt. Each comes back as an object,
            ' with sub as a folder.
            Assert.Equal({"a.txt", "b.txt", "sub"}, Names(changed))
            Assert.True(changed.Cast(Of SvnFileSystemObject)().Single(Function(c) c.Name = "sub").IsFolder)
            Assert.All(changed.OfType(Of SvnFile)(), Sub(f) Assert.Equal(SharpSvn.SvnChangeAction.Add, f.ChangeAction))
        End Using
    End Sub

    <Fact>
    Public Sub ListsFromTheRepositoryAndFromTheWorkingCopy()
        Using r As New TestRepository()
            Dim remote As New SvnFolder(New Uri(r.Url & "/trunk"))
            ' The plain listing is one level deep, while (True, True) also reaches b.txt inside
            ' sub. Repository and working copy give the same names.
            Assert.Equal({"a.txt", "sub"}, Names(remote.GetFileSystemObjects()))
            Assert.Equal({"sub"}, Names(remote.GetFolders()))
            Assert.Equal({"a.txt", "b.txt", "sub"}, Names(remote.GetFileSystemObjects(True, True)))

            Dim local As New SvnFolder(r.Wc)
            Assert.Equal({"a.txt", "sub"}, Names(local.GetFileSystemObjects()))
            Assert.Equal({"sub"}, Names(local.GetFolders()))
            Assert.Equal({"a.txt", "b.txt", "sub"}, Names(local.GetFileSystemObjects(True, True)))
        End Using
    End Sub

    <Fact>
    Public Sub ChangesTheRepositoryDirectly()
        Using r As New TestRepository()
            Dim a As New SvnFile(New Uri(r.Url & "/trunk/a.txt"))
            Dim copy As New SvnFile(New Uri(r.Url & "/trunk/copy.txt"))
            Dim moved As New SvnFile(New Uri(r.Url & "/trunk/moved.txt"))
            ' Each remote operation commits at once with its message, so three revisions appear
            ' above setup, newest first.
            a.RemoteCopy(copy, "copy")
            copy.RemoteMove(moved, "move")
            a.RemoteDelete("delete")
            Assert.Equal({"delete", "move", "copy", "setup", "init"},
                         New SvnFolder(New Uri(r.Url)).GetRevisions().Cast(Of Revision)().Select(Function(v) v.Message))
            Assert.False(a.Exists())
            Assert.False(copy.Exists())
            Assert.True(moved.Exists())

            Dim target As New Folder(r.Root & "/export")
            Dim copied As Object = Nothing
            Dim trunk As New SvnFolder(New Uri(r.Url & "/trunk"))
            ' AfterCopy passes the export target as its second argument, the same Folder instance
            ' given to Export.
            AddHandler trunk.AfterCopy, Sub(src, dst) copied = dst
            trunk.Export(target)
            Assert.Same(target, copied)
            ' moved.txt holds a.txt's content, since it was copied from a.txt and then moved.
            Assert.Equal("a", System.IO.File.ReadAllText(r.Root & "/export/moved.txt"))
            Assert.Equal("b", System.IO.File.ReadAllText(r.Root & "/export/sub/b.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub FailsWithoutAWorkingCopyOrWhenSvnFails()
        Using r As New TestRepository()
            Dim remote As New SvnFolder(New Uri(r.Url & "/trunk"))
            ' Update needs a working copy, so a URI-built folder throws
            ' SvnFsoWorkingCopyMissingException naming its URI.
            Dim missing = Assert.Throws(Of SvnFsoWorkingCopyMissingException)(Sub() remote.Update())
            Assert.Contains(r.Url & "/trunk", missing.Message)

            ' Failures from svn surface as SharpSvn's SvnException, with the path in the message.
            Dim failed = Assert.Throws(Of SharpSvn.SvnException)(Sub() Call New SvnFolder(New Uri(r.Url & "/none")).GetFileSystemObjects())
            Assert.Contains("/none", failed.Message)
            r.Write("a.txt", "changed")
            ' Deleting a locally modified file fails with SvnException instead of discarding the
            ' change.
            Assert.Throws(Of SharpSvn.SvnException)(Sub() Call New SvnFile(r.Path("a.txt")).LocalDelete())
        End Using
    End Sub
End Class
