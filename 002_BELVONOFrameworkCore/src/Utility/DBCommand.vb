' Provides a base for SQL commands run as sa against a Catalog, plus concrete commands for
' xp_cmdshell and for attaching and detaching databases. A subclass supplies SQL and may add
' BrokenRules. Execute checks those rules, runs the SQL and keeps the first column of each
' non-blank row in moutput, which Output, DoesOutputContain and GetNewException read afterwards.
' Whether output means an error is decided by ExceptionOccured, and xp_cmdshell overrides Execute
' to throw on it.
Imports System.Data.SqlClient
Imports System.Collections

Namespace Utility
    Public MustInherit Class DBCommand
        Implements IBreakable

        Public Overridable ReadOnly Property SQL As String
            Get
                Return ""
            End Get
        End Property

        ''' <summary>
        ''' Holds the rows from the last Execute. It is Nothing until Execute has run, so Output and
        ''' DoesOutputContain need an Execute first.
        ''' </summary>
        Protected moutput As ArrayList

        ''' <summary>
        ''' moutput is reset before validation, so a failed validation leaves it empty. The Finally
        ''' block closes the catalog's reader whether or not reading fails.
        ''' </summary>
        Public Overridable Sub Execute(cat As Catalog)
            moutput = New ArrayList()
            Dim reader As SqlDataReader
            If Not Me.IsValid Then Throw New BrokenRuleException("Can't execute query", Me)
            Try
                reader = cat.ExecuteReader(Me.SQL, UserType.sa)
                While reader.Read()
                    If IsDBNull(reader) Or reader(0).ToString().Trim() = "" Then Continue While
                    moutput.Add(reader(0).ToString())
                End While
            Finally
                cat.CloseReader()
            End Try
        End Sub

        Public ReadOnly Property Output As String
            Get
                Dim strRet As String = "", str As String
                For Each str In moutput
                    strRet += str & vbCrLf
                Next
                Return strRet
            End Get
        End Property

        ''' <summary>
        ''' True when any of the strings occurs in any output row; an empty collection gives False.
        ''' </summary>
        Public Function DoesOutputContain(ByVal searchFor As ICollection) As Boolean
            Dim s As String
            For Each s In searchFor
                If DoesOutputContain(s) Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' A case-sensitive substring match on each row.
        ''' </summary>
        Public Function DoesOutputContain(ByVal searchFor As String) As Boolean
            Dim str As String
            For Each str In moutput
                If str.Contains(searchFor) Then Return True
            Next
            Return False
        End Function

        Protected Overridable ReadOnly Property ExceptionOccured As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' The message is the command's type name followed by every output row, one per line.
        ''' </summary>
        Protected Overridable Function GetNewException() As DbCommandException
            Dim str As String = "Error running command " & Me.GetType().ToString() & vbCrLf, s As String
            For Each s In moutput
                str += s & vbCrLf
            Next
            Return New DbCommandException(str)
        End Function

        Public Overridable ReadOnly Property BrokenRules() As System.Collections.ArrayList Implements IBreakable.BrokenRules
            Get
                Return New ArrayList()
            End Get
        End Property

        Public Overridable ReadOnly Property IsValid() As Boolean Implements IBreakable.IsValid
            Get
                Return BrokenRules.Count = 0
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Runs one operating-system command through SQL Server's xp_cmdshell, switching the feature on
    ''' for the call and off again afterwards.
    ''' </summary>
    Public Class xp_cmdshell
        Inherits DBCommand

        Public mcmd As String
        Public Sub New(cmd As String)
            mcmd = cmd
        End Sub

        ''' <summary>
        ''' Substrings that mark output as acceptable; used by ExceptionOccured.
        ''' </summary>
        Private allowableSubstrings As New ArrayList()
        Public Sub AllowSubstringInOutput(s As String)
            allowableSubstrings.Add(s)
        End Sub

        ''' <summary>
        ''' Any output counts as failure unless some row contains an allowed substring. With nothing
        ''' allowed, a single row of output throws; with "copied" allowed, output containing "1
        ''' file(s) copied." does not.
        ''' </summary>
        Protected Overrides ReadOnly Property ExceptionOccured As Boolean
            Get
                Return moutput.Count > 0 And Not Me.DoesOutputContain(allowableSubstrings)
            End Get
        End Property

        ''' <summary>
        ''' The Finally block switches xp_cmdshell off on every path, including failed validation
        ''' and the thrown DbCommandException.
        ''' </summary>
        Public Overrides Sub Execute(cat As Catalog)
            Try
                MyBase.Execute(cat)
                If Me.ExceptionOccured Then
                    Throw Me.GetNewException()
                End If
            Finally
                Dim sb As New Text.StringBuilder()
                With sb
                    .AppendLine("sp_configure 'xp_cmdshell', 0;")
                    .AppendLine("go")
                    .AppendLine("reconfigure;")
                End With
                cat.ExecuteNonQuery(sb.ToString(), UserType.sa, True)
            End Try
        End Sub

        ''' <summary>
        ''' Advanced options must be shown before sp_configure accepts the xp_cmdshell setting, and
        ''' each change takes effect at reconfigure. Quotes in the command are doubled to keep it
        ''' inside the string literal.
        ''' </summary>
        Public Overrides ReadOnly Property SQL As String
            Get
                Dim sb As New Text.StringBuilder()
                With sb
                    .AppendLine("sp_configure 'show advanced options', 1;")
                    .AppendLine("reconfigure;")
                    .AppendLine("exec sp_configure 'xp_cmdshell', 1")
                    .AppendLine("reconfigure;")
                    .AppendLine("exec xp_cmdshell '" + Replace(mcmd, "'", "''") + "'")
                End With
                Return sb.ToString()
            End Get
        End Property

        Public Shared Sub Exec(catalog As Catalog, cmd As String)
            Dim shell As New xp_cmdshell(cmd)
            shell.Execute(catalog)
        End Sub
    End Class

    Public Class sp_attach_single_file_db
        Inherits DBCommand
        Private mcatName As String, mmdf As File, mldf As File
        Public Sub New(catName As String, mdf As File)
            mcatName = catName
            mmdf = mdf
        End Sub
        ''' <summary>
        ''' Runs on cat.Master, because the database named by cat does not exist on the server until
        ''' this statement succeeds.
        ''' </summary>
        Public Shared Function Exec(cat As Catalog, sosdb As InstalledSOSDatabaseApplication) As sp_attach_single_file_db
            Dim ret As New sp_attach_single_file_db(cat.Name, sosdb.MDF)
            ret.Execute(cat.Master)
            Return ret
        End Function

        ''' <summary>
        ''' Attaches only the data file; when no log file is given, FOR ATTACH_REBUILD_LOG has the
        ''' server build a new log.
        ''' </summary>
        Public Overrides ReadOnly Property SQL As String
            Get
                Dim sb As New Text.StringBuilder()
                With sb
                    .AppendLine("create database [" & Replace(mcatName, "]", "]]") & "]")
                    .AppendLine("on primary")
                    .AppendLine("(filename = '" + Replace(mmdf.FullName, "'", "''") + "')")
                    If mldf Is Nothing Then .AppendLine("for attach_rebuild_log")
                End With
                Return sb.ToString()
            End Get
        End Property
    End Class
    Public Class sp_attach_db
        Inherits DBCommand
        Private mcatName As String, mmdf As File, mldf As File
        Public Sub New(catName As String, mdf As File, ldf As File)
            mcatName = catName
            mmdf = mdf
            mldf = ldf
        End Sub
        ''' <summary>
        ''' Needs both the MDF and the LDF from sosdb, and runs through master like the single-file
        ''' attach.
        ''' </summary>
        Public Shared Function Exec(cat As Catalog, sosdb As InstalledSOSDatabaseApplication) As sp_attach_db
            Dim ret As New sp_attach_db(cat.Name, sosdb.MDF, sosdb.LDF)
            ret.Execute(cat.Master)
            Return ret
        End Function

        ''' <summary>
        ''' Unlike xp_cmdshell, any row of output at all is reported as an error here, with no
        ''' allowed substrings.
        ''' </summary>
        Protected Overrides ReadOnly Property ExceptionOccured As Boolean
            Get
                Return moutput.Count > 0
            End Get
        End Property

        Public Overrides ReadOnly Property SQL As String
            Get
                Dim sb As New Text.StringBuilder()
                With sb
                    .AppendLine("EXEC sp_attach_db @dbname = '" + Replace(mcatName, "'", "''") + "', ")
                    .AppendLine("@filename1 = '" + Replace(mmdf.FullName, "'", "''") + "' , ")
                    .AppendLine("@filename2 = '" + Replace(mldf.FullName, "'", "''") + "'")
                End With
                Return sb.ToString()
            End Get
        End Property
    End Class
    Public Class sp_detach_db
        Inherits DBCommand
        Private mcatName As String
        Public Sub New(catName As String)
            mcatName = catName
        End Sub
        ''' <summary>
        ''' Runs through the master catalog rather than through the database being detached.
        ''' </summary>
        Public Shared Function Exec(cat As Catalog) As sp_detach_db
            Dim ret As New sp_detach_db(cat.Name)
            ret.Execute(cat.Master)
            Return ret
        End Function
        Protected Overrides ReadOnly Property ExceptionOccured As Boolean
            Get
                Return moutput.Count > 0
            End Get
        End Property
        Public Overrides ReadOnly Property SQL As String
            Get
                Return "exec sp_detach_db @dbname = '" + Replace(mcatName, "'", "''") + "'"
            End Get
        End Property
    End Class
    Public Class DbCommandException
        Inherits Exception
        Public Sub New(msg As String)
            MyBase.New(msg)
        End Sub
    End Class

End Namespace
