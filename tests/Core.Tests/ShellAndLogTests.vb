''' <summary>
''' The shell and logging jobs: commands run on this machine, entries kept, raised and written.
''' </summary>
Public Class ShellAndLogTests

    <Fact>
    Public Sub ShellCapturesOutputAndThrowsOnAFailedExit()
        Dim sh As New Shell()
        ' STDOUT and STDERR are captured separately, and each line ends in vbNewLine.
        sh.Execute("sh -c ""echo out; echo err >&2""")
        Assert.Equal("out" & vbNewLine, sh.STDOUT)
        Assert.Equal("err" & vbNewLine, sh.STDERR)

        Dim ex As ShellException = Assert.Throws(Of ShellException)(Sub() Shell.Exec("sh -c ""echo bad >&2; exit 3"""))
        Assert.Equal(3, ex.ExitCode)
        ' The message ends with the exit code followed by the captured error output.
        Assert.EndsWith("Exit code: 3" & vbNewLine & "From output:" & vbNewLine & "bad" & vbNewLine, ex.Message)

        Dim dir As New Folder(TestEnv.NewTempFolder("shell"))
        Dim marker As File = dir.NewFile("ran.txt")
        Dim script As ExecutableFile = dir.NewExecutable("run.sh")
        System.IO.File.WriteAllText(script.FullName, "#!/bin/sh" & vbLf & "echo ran > " & marker.FullName & vbLf)
        Shell.Exec("chmod +x " & script.FullName)
        script.Run()
        ' The test waits up to 50 × 100 ms for the marker to exist and be non-empty before reading
        ' it.
        For i As Integer = 1 To 50
            If marker.Exists(True) AndAlso marker.Length > 0 Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Equal("ran" & vbLf, marker.Contents)
    End Sub

    <Fact>
    Public Sub ShellReturnsTheExitCodeWithAllOutputAndRunsAResource()
        ' With ThrowShellEx off, Execute returns the exit code instead of throwing, as the exit 5
        ' call shows.
        Dim sh As New Shell() With {.ThrowShellEx = False}
        ' Twenty runs on one Shell check that STDOUT holds only the latest command's output each
        ' time.
        For i As Integer = 1 To 20
            Assert.Equal(0, sh.Execute("echo " & i))
            Assert.Equal(i & vbNewLine, sh.STDOUT)
        Next
        Assert.Equal(5, sh.Execute("sh -c ""exit 5"""))

        ' resource-echo.sh, embedded in this test assembly, is written over the file of its name
        ' in the temporary folder, which is made first with the execute bit Linux needs.
        Dim script As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "resource-echo.sh")
        System.IO.File.WriteAllText(script, "")
        Shell.Exec("chmod +x " & script)
        sh.ExecuteResource("resource-echo.sh", "back")
        Assert.Equal("resource ran back" & vbNewLine, sh.STDOUT)
    End Sub

    <Fact>
    Public Sub LogEntriesRaiseKeepAndWriteEntries()
        Dim log As New LogEntries()
        Dim raised As New List(Of String)
        AddHandler log.EntryAdded, Sub(m, v) raised.Add(v.ToString & " " & m)
        log.AddErr("disk full")
        log.AddWarn("slow")
        log.AddVerbose("step")
        log.AddDebug("detail")
        ' An entry at DevNull verbosity raises no event and is not kept, so four events and four
        ' lines result.
        log.Add("dropped", LogEntry.Verbosity.DevNull, Me)
        Assert.Equal({"Err disk full", "Warn slow", "Verbose step", "Debug detail"}, raised)
        Dim lines As ArrayList = log.ToString.ToLines
        Assert.Equal(4, lines.Count)
        ' The line ends with the source class in brackets, the level and a counter in parentheses,
        ' then the message.
        Assert.EndsWith("[Core.Tests.ShellAndLogTests] (Err:0)         disk full", lines(0))

        log.LogToFile = True
        log.AddWarn("to file")
        ' With LogToFile set, entries also go to du.log under the common application-data folder.
        ' ReadWrite sharing lets the read succeed while another handle has the file open for
        ' writing.
        Dim path As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "du.log")
        Using reader As New System.IO.StreamReader(New System.IO.FileStream(path, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite))
            Assert.EndsWith("(Warn:1)        to file", reader.ReadToEnd.TrimEnd)
        End Using
    End Sub
End Class
