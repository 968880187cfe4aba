' Collects log messages in memory and can also mirror them to a log file under the common
' application data folder. Callers normally share the instance from GetInstance and call AddErr,
' AddWarn and the like, which tag each entry with the calling type. Every kept Add stores a
' LogEntry, writes it to the debug output and to the file when one is open, then raises
' EntryAdded. ToString returns the whole in-memory log.
Namespace Utility
Public Class LogEntries
    Public Event EntryAdded(ByVal strMsg As String, _
                            ByVal verbosity As LogEntry.Verbosity)

    'MAGIC VALUES ARE SINGLETONS
    Private Shared mlogEntries As LogEntries = Nothing
    ''' <summary>
    ''' Every added entry in order, read back by ToString.
    ''' </summary>
    Private mobjEntries As ArrayList
    Private mLogfile As System.IO.FileInfo = Nothing
    ''' <summary>
    ''' Open only while logging to file; when it is Nothing, WriteToFile does nothing.
    ''' </summary>
    Private mLogStream As System.IO.StreamWriter

    Sub New()
        mobjEntries = New ArrayList
    End Sub

    Private Sub EstablishLogFile()
        If mLogfile Is Nothing Then
            Dim mypath As String = Environment.GetFolderPath( _
                        Environment.SpecialFolder.CommonApplicationData)
            Dim strLogFilename As String = System.IO.Path.Combine(mypath, "du.log")
            ' mLogfile is set before the open is tried and cleared again after a failure, so
            ' LogToFile then reports False and setting it again retries.
            mLogfile = New System.IO.FileInfo(strLogFilename)

            Try
                ' A log left by an earlier run is deleted, so each newly opened log starts empty.
                mLogfile.Delete()
                mLogStream = New System.IO.StreamWriter(strLogFilename)
            Catch ex As Exception
                mLogStream = Nothing
                mLogfile = Nothing
                Dim msg As String = "Could not access Log file. The program " & _
                    "will function normally though no logging will be performed. " & _
                    "If you need logging please unlock this file and restart. " & _
                    strLogFilename
                Throw New InformationalException(msg, ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' True only after a log file was opened; setting True again while it is open does nothing,
    ''' since EstablishLogFile checks mLogfile first.
    ''' </summary>
    Public Property LogToFile() As Boolean
        Get
            Return Not mLogfile Is Nothing
        End Get
        Set(ByVal value As Boolean)
            ' Setting False closes the log file, so entries are kept in memory only.
            If value Then
                EstablishLogFile()
            Else
                If mLogStream IsNot Nothing Then mLogStream.Close()
                mLogStream = Nothing
                mLogfile = Nothing
            End If
        End Set
    End Property

    ''' <summary>
    ''' Creates the shared instance on first use; New stays public, so separate instances with their
    ''' own entries are still possible.
    ''' </summary>
    Public Shared Function GetInstance() As LogEntries
        If mlogEntries Is Nothing Then
            mlogEntries = New LogEntries
        End If
        Return mlogEntries
    End Function

    ''' <summary>
    ''' Frame 0 is this method and frame 1 is the AddErr-style wrapper that called it, so frame 2 is
    ''' the code that called the wrapper; called any other way, it names a different type.
    ''' </summary>
    Public Function GetCallingType() As Type
        Dim trace As New StackTrace
        Return trace.GetFrame(2).GetMethod.DeclaringType
    End Function

    Public Overloads Sub Add(ByVal strMsg As String, _
                             ByRef SrcObj As Object)
        Add(strMsg, LogEntry.Verbosity.Info, SrcObj)
    End Sub
    Public Overloads Sub Add(ByVal strMsg As String, _
                             ByVal intVerbose As Integer, _
                             ByRef SrcObj As Object)
        ' DevNull messages are dropped entirely: they are not stored, written or announced.
        If intVerbose <> LogEntry.Verbosity.DevNull Then
            Dim ent As New LogEntry(strMsg, intVerbose, SrcObj)
            mobjEntries.Add(ent)
            Debug.WriteLine(ent)
            WriteToFile(ent)
            RaiseEvent EntryAdded(strMsg, intVerbose)
        End If
    End Sub

    Private Sub WriteToFile(ByVal ent As LogEntry)
        If Not mLogStream Is Nothing Then
            mLogStream.WriteLine(ent.ToString)
            ' Flushed after each entry so the file is current even if the process ends abruptly.
            mLogStream.Flush()
        End If
    End Sub

    Public Sub AddErr(ByVal strMsg As String)
        Add(strMsg, LogEntry.Verbosity.Err, GetCallingType)
    End Sub
    Public Sub AddWarn(ByVal strMsg As String)
        Add(strMsg, LogEntry.Verbosity.Warn, GetCallingType)
    End Sub
    Public Sub AddChatty(ByVal strMsg As String)
        Add(strMsg, LogEntry.Verbosity.Chatty, GetCallingType)
    End Sub
    Public Sub AddVerbose(ByVal strMsg As String)
        Add(strMsg, LogEntry.Verbosity.Verbose, GetCallingType)
    End Sub
    Public Sub AddDebug(ByVal strMsg As String)
        Add(strMsg, LogEntry.Verbosity.Debug, GetCallingType)
    End Sub

    Public Overrides Function ToString() As String
        Dim str As New Text.StringBuilder()
        Dim ent As LogEntry
        For Each ent In mobjEntries
            str.AppendLine(ent.ToString)
        Next
        Return str.ToString
    End Function

End Class
End Namespace
