' Runs an external command line, or an executable embedded in the calling assembly, as a child
' process and collects its exit code and output. Execute splits the stored line into Command and
' Arguments, with .msi files rewritten to msiexec and .reg files to regedit. It uses Redirect to
' decide whether to capture stdout and stderr, starts the process and, when asked to wait, polls
' until ExitHandler has recorded the exit. STDOUTHandler and STDERRHandler append each line to
' strings that Clear empties at the start of every run. A positive exit code becomes a
' ShellException, which is thrown unless ThrowShellEx is off; each shared Exec method uses a fresh
' instance.
Namespace Utility
Public Class Shell

    Private WithEvents mProc As System.Diagnostics.Process
    Private mExitCode As Integer
    Private mEx As Exception
    Private mExited As Boolean
    Private mThrowShellEx As Boolean

    Public Sub New()
        mThrowShellEx = True
    End Sub

    Public Sub New(ByVal cmd As String)
        mThrowShellEx = True
        Me.CommandLine = cmd
    End Sub

#Region "Execute a Resource"
    Public Sub ExecuteResource()
        Me.ExecuteResource("", True)
    End Sub

    Public Sub ExecuteResource(ByVal wait As Boolean)
        Me.ExecuteResource("", wait)
    End Sub

    Public Sub ExecuteResource(ByVal resx As String)
        Me.ExecuteResource(resx, "", True)
    End Sub

    Public Sub ExecuteResource(ByVal resx As String, ByVal options As String)
        Me.ExecuteResource(resx, options, True)
    End Sub

    ''' <summary>
    ''' The resource name is stored first so that ResourceFile can find it; changing the name drops
    ''' the cached temp file.
    ''' </summary>
    Public Sub ExecuteResource(ByVal resx As String, ByVal options As String, ByVal wait As Boolean)
        Me.ResourceCommand = resx
        Me.ExecuteResource(options, wait)
    End Sub

    ''' <summary>
    ''' The temp file path is quoted so a path with spaces stays one command, and options follow it.
    ''' An empty ResourceCommand leaves ResourceFile as Nothing, so this throws
    ''' InvalidOperationException.
    ''' </summary>
    Public Sub ExecuteResource(ByVal options As String, ByVal wait As Boolean)
        If Me.ResourceFile Is Nothing Then Throw New InvalidOperationException(".ResourceFile has not been set")

        If Not Me.ResourceFile.Exists Then Throw New Exception("Resource file doesn't exist: " & Me.ResourceFile.FullName)

        Me.Execute("""" & Me.ResourceFile.FullName & """ " & options, wait)
    End Sub

#End Region

    ''' <summary>
    ''' Each shared overload builds a new Shell, so ThrowShellEx is on, and wraps FileInfo paths in
    ''' quotes.
    ''' </summary>
    Public Shared Function Exec(ByVal file As System.IO.FileInfo, ByVal wait As Boolean) As Integer
        Dim sh As New Shell
        Return sh.Execute("""" & file.FullName & """", wait)
    End Function

    Public Shared Function Exec(ByVal cmdline As String, ByVal wait As Boolean) As Integer
        Dim sh As New Shell
        Return sh.Execute(cmdline, wait)
    End Function

    Public Shared Function Exec(ByVal cmdline As String) As Integer
        Dim sh As New Shell
        Return sh.Execute(cmdline)
    End Function

    Public Shared Function Exec(ByVal file As System.IO.FileInfo, Optional ByVal args As String = "") As Integer
        Dim sh As New Shell
        Return sh.Execute("""" & file.FullName & """ " & args)
    End Function

    Public Function Execute(ByVal file As System.IO.FileInfo) As Integer
        Return Me.Execute("""" & file.FullName & """")
    End Function

    Public Function Execute(ByVal cmdline As String) As Integer
        Return Me.Execute(cmdline, True)
    End Function

    ''' <summary>
    ''' Without waiting, this returns mExitCode as it stands after Start: -1 from Clear, unless
    ''' ExitHandler has already run.
    ''' </summary>
    Public Function Execute(ByVal cmdline As String, ByVal wait As Boolean) As Integer
        Try
            mExited = False

            Me.Clear()

            ' Set after Clear, which empties mCommandLine; Command, Arguments and Redirect below
            ' all read it.
            mCommandLine = cmdline

            ' A new Process is made for each run. EnableRaisingEvents is needed for the Exited
            ' event that ExitHandler handles, and that event is what ends the wait loop.
            If mProc IsNot Nothing Then mProc.Dispose()
            mProc = New System.Diagnostics.Process
            mProc.EnableRaisingEvents = True

            'When the process outputs
            AddHandler mProc.OutputDataReceived, AddressOf Me.STDOUTHandler

            'When the process outputs error
            AddHandler mProc.ErrorDataReceived, AddressOf Me.STDERRHandler

            With mProc.StartInfo

                ' Capturing the two streams requires UseShellExecute to be False. When Redirect is
                ' False, these settings are left as they are.
                If Me.Redirect Then
                    .UseShellExecute = False
                    .RedirectStandardOutput = True
                    .RedirectStandardError = True
                End If

                ' FileName takes the path without quotes: the quoted path "C:\a b\x.exe" becomes
                ' c:\a b\x.exe, which Command has already lowercased.
                .FileName = Command.Trim("""".ToCharArray)
                .Arguments = Arguments

                .CreateNoWindow = True

                LogEntries.GetInstance.AddDebug("Invoking: " & .FileName & " " & .Arguments)

            End With

            mProc.Start()


            If Me.Redirect Then
                mProc.BeginErrorReadLine()
                mProc.BeginOutputReadLine()
            End If

            If wait Then
                Do While Not mExited
                    Threading.Thread.Sleep(100)
                Loop
                ' Exited can come before all output is in. Now that the asynchronous reads have
                ' begun, WaitForExit with no timeout waits for the redirected streams to end.
                mProc.WaitForExit()
                ' ExitHandler made the exception with the output it had then; it is made again
                ' with all of it.
                If mEx IsNot Nothing Then mEx = New ShellException(Me, mProc)
            End If

            If Me.ThrowShellEx AndAlso Me.mEx IsNot Nothing Then
                Throw mEx
            End If
            Return mExitCode
        Catch sex As ShellException
            Throw sex
        Catch ex As Exception
            Throw New Exception("Error running command: " & Me.Command & " Args: " & Me.Arguments, ex)
        End Try
    End Function

    Public Property ThrowShellEx() As Boolean
        Get
            Return mThrowShellEx
        End Get
        Set(ByVal value As Boolean)
            mThrowShellEx = value
        End Set
    End Property

#Region "STDOUT/STDERR"

    Public ReadOnly Property Redirect() As Boolean
        Get
            Dim cmd As String = Me.Command

            If Me.IsCommandAFullyQualifiedFile Then
                Select Case Me.CommandLineFileExtention
                    Case ".bat", ".exe", ""

                        If (Not (cmd.StartsWith("http://") Or cmd.StartsWith("https://"))) Then

                            Return True
                        End If
                End Select

                Return False
            Else
                Return True
            End If

        End Get
    End Property

    ''' <summary>
    ''' Resets the state for each run; mExitCode stays -1 until an exit is seen.
    ''' </summary>
    Public Sub Clear()
        mSTDERR = ""
        mSTDOUT = ""
        mCommandLine = ""
        mExitCode = -1
        mEx = Nothing
    End Sub

    Public ReadOnly Property STDOUT() As String
        Get
            Return mSTDOUT
        End Get
    End Property

    Public ReadOnly Property STDERR() As String
        Get
            Return mSTDERR
        End Get
    End Property

    Private mSTDOUT As String
    Private mSTDERR As String

#Region "From stdout"
    Private Sub STDERRHandler(ByVal proc As System.Diagnostics.Process, ByVal e As System.Diagnostics.DataReceivedEventArgs)
        ' Skips empty lines and the Nothing that marks the end of the stream, so blank lines in
        ' the output are lost.
        If e.Data Is Nothing Or e.Data = "" Then
            Exit Sub
        End If

        ' Runs on a background thread as each line arrives; lines are joined with vbNewLine.
        mSTDERR &= e.Data & vbNewLine

        LogEntries.GetInstance.Add("stderr: " & e.Data, LogEntry.Verbosity.Debug, LogEntries.GetInstance.GetCallingType)
    End Sub

    Private Sub STDOUTHandler(ByVal proc As System.Diagnostics.Process, ByVal e As System.Diagnostics.DataReceivedEventArgs)
        If e.Data Is Nothing Or e.Data = "" Then
            Exit Sub
        End If

        mSTDOUT &= e.Data & vbNewLine

        LogEntries.GetInstance.Add("stdout: " & e.Data, LogEntry.Verbosity.Debug, LogEntries.GetInstance.GetCallingType)
    End Sub

    Private Sub ExitHandler(ByVal proc As System.Diagnostics.Process, ByVal e As System.EventArgs) Handles mProc.Exited
        ' This does not always wait for the redirected output: Exited can come before Execute
        ' has begun the asynchronous reads. Execute waits for it again after its wait loop.
        mProc.WaitForExit()

        mExitCode = mProc.ExitCode
        ' Only a positive exit code counts as a failure; zero and negative codes leave mEx as
        ' Nothing.
        If mProc.ExitCode > 0 Then
            mEx = New ShellException(Me, mProc)
        End If

        ' Set last, after mExitCode and mEx, because the wait loop in Execute stops as soon as it
        ' sees this.
        mExited = True
    End Sub

#End Region

#End Region

#Region "Process"
    Private mCommandLine As String

    ''' <summary>
    ''' The getter rebuilds the line from Command and Arguments, so it reads back lowercased, with
    ''' variables expanded and with .msi or .reg rewritten, not as it was set.
    ''' </summary>
    Public Property CommandLine() As String
        Get
            Return Me.Command & " " & Arguments
        End Get
        Set(ByVal value As String)
            mCommandLine = value
        End Set
    End Property

    Public ReadOnly Property Command() As String
        Get
            Dim ndx As Integer = CommandArgumentDelimiterIndex
            Dim cmd As String

            If ndx = -1 Then
                cmd = mCommandLine.Trim
            Else
                cmd = Left(mCommandLine.Trim, ndx)
            End If

            cmd = cmd.Trim().Trim("""".ToCharArray()).ToLower

            ' For a fully qualified .msi or .reg path, the program becomes msiexec or regedit and
            ' the whole line goes into Arguments.
            If IsCommandAFile(".msi") Then
                Return "msiexec"
            ElseIf IsCommandAFile(".reg") Then
                Return "regedit"
            Else
                Return Environment.ExpandEnvironmentVariables(cmd)
            End If
        End Get
    End Property

    Public ReadOnly Property CommandLineFileExtention() As String
        Get
            If Me.IsCommandAFullyQualifiedFile Then
                Return New System.IO.FileInfo(Me.CommandLineSansQuotes).Extension
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Accepts a UNC path, or a drive path such as C:\x.exe, and tests the whole line without its
    ''' outer quotes. A line shorter than three characters, or a path that FileInfo rejects, throws
    ''' inside and gives False.
    ''' </summary>
    Public Function IsCommandAFullyQualifiedFile() As Boolean
        Try
            Dim f As String = Me.CommandLineSansQuotes

            If f.StartsWith("\\") Or f.Substring(1, 2) = ":\" Then
                Dim fi As New System.IO.FileInfo(f)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public ReadOnly Property CommandLineSansQuotes() As String
        Get
            Return mCommandLine.Trim().Trim("""".ToCharArray)
        End Get
    End Property

    Public Function IsCommandAFile(ByVal ext As String) As Boolean
        ' The extension test is case-sensitive, so X.MSI does not match .msi.
        Return Me.CommandLineSansQuotes.EndsWith(ext) AndAlso Me.IsCommandAFullyQualifiedFile
    End Function

    Public ReadOnly Property Arguments() As String
        Get
            If IsCommandAFile(".msi") Then
                Return " /i " & mCommandLine
            ElseIf IsCommandAFile(".reg") Then
                Return mCommandLine
            End If

            Dim ndx As Integer = CommandArgumentDelimiterIndex

            If ndx = -1 Then
                Return ""
            Else
                Return mCommandLine.Trim.Substring(ndx).Trim
            End If


        End Get
    End Property

    ''' <summary>
    ''' Returns the index of the first space or tab outside double quotes, or -1 if there is none.
    ''' For "C:\a b\x.exe" -v, the space inside the quotes is passed over and 14 is returned, so
    ''' Command is the quoted path and Arguments is -v.
    ''' </summary>
    Private ReadOnly Property CommandArgumentDelimiterIndex() As Integer
        Get
            Dim isQuoted As Boolean = False
            Dim spacer As Boolean = False
            Dim ndx As Integer = 0

            Dim cmd As String = mCommandLine.Trim

            For i As Integer = 0 To cmd.Length - 1
                Dim c As Char = cmd(i)

                Select Case c
                    Case """"
                        isQuoted = Not isQuoted
                    Case " ", vbTab
                        spacer = True
                    Case Else
                        spacer = False
                End Select

                If Not isQuoted Then
                    If spacer Then
                        Return ndx
                    End If
                End If

                ndx += 1
            Next

            Return -1
        End Get
    End Property
#End Region


#Region "Special Resource Invocation"

    Private mResxCmd As String

    Public Property ResourceCommand() As String
        Get
            Return mResxCmd
        End Get
        Set(ByVal value As String)
            value = value.Trim

            ' Only a changed name drops the cached file, so setting the same name again reuses the
            ' temp file; Nothing cannot be passed, because Trim is called on it.
            If mResxCmd <> value Then
                mResxFile = Nothing
                mResxCmd = value
            End If
        End Set
    End Property


    Private mResxFile As System.IO.FileInfo
    Private ReadOnly Property ResourceFile() As System.IO.FileInfo
        Get
            If mResxFile Is Nothing Then
                LogEntries.GetInstance.AddVerbose("Resx reference is nothing")
                If Me.ResourceCommand.Length > 0 Then
                    LogEntries.GetInstance.AddVerbose("Resx cmd exists")
                    ' The resource comes from the caller's assembly, the first on the stack outside
                    ' this one, and is kept as a file in the temporary folder.
                    Dim asm As System.Reflection.Assembly = New StackTrace().GetFrames().Select(Function(f) f.GetMethod.DeclaringType.Assembly).First(Function(a) a IsNot GetType(Shell).Assembly)
                    ' Takes the first manifest name that ends in a dot followed by the command,
                    ' compared in lowercase, so setup.exe matches MyApp.setup.exe; if nothing
                    ' matches, First throws InvalidOperationException.
                    Dim loc As String = asm.GetManifestResourceNames().First(Function(n) n.ToLower.EndsWith("." & Me.ResourceCommand.ToLower))
                    mResxFile = New Resource(Me.ResourceCommand, asm, loc).GetResourceAsTempFile(New Folder(System.IO.Path.GetTempPath)).ToFileInfo
                End If
            End If

            ' Refresh makes Exists match what is on disk now, since ExecuteResource checks it.
            If mResxFile IsNot Nothing Then mResxFile.Refresh()

            Return mResxFile
        End Get
    End Property
#End Region
End Class
End Namespace
