' Part of the SQL Server stand-in (see Server.vb): runs one request's T-SQL, only the statement
' shapes 002 sends. select, insert, update, delete and create / drop of tables and views run on
' SQLite after a few rewrites ([names], db..table, dbo., the system views, serverproperty,
' object_id, @@SERVICENAME). The server's own statements and system procedures are carried out
' here on DataStore's tables. Errors carry SQL Server's numbers and stop the request. Procedures,
' transactions and RAISERROR are in Procedures.vb.
Imports System.Text
Imports System.Text.RegularExpressions

Friend Class SqlError
    Inherits Exception
    Public ReadOnly Number As Integer, Severity As Integer
    Public State As Integer = 1
    Public Sub New(number As Integer, message As String, Optional severity As Integer = 16)
        MyBase.New(message)
        Me.Number = number
        Me.Severity = severity
    End Sub
End Class

''' <summary>
''' One statement's outcome: its rows (Columns Nothing when it has none) and the rows it changed
''' (-1 when it reports none).
''' </summary>
Friend Class Result
    Public Columns As List(Of String), Rows As New List(Of Object()), Count As Integer = -1
End Class

''' <summary>
''' A token: w word (also @param, @@var), q [quoted] or "quoted" name, s 'string', n number,
''' p punctuation.
''' </summary>
Friend Structure Tok
    Public Kind As Char, Text As String
    Public Function IsWord(ParamArray words() As String) As Boolean
        Dim t As String = Text
        Return Kind = "w"c AndAlso words.Any(Function(w) String.Equals(w, t, StringComparison.OrdinalIgnoreCase))
    End Function
End Structure

''' <summary>
''' A statement, an IF (Cond with Body and ElseBody) or a BEGIN ... END block (Body).
''' </summary>
Friend Class Stmt
    Public Toks, Cond As List(Of Tok), Body, ElseBody As List(Of Stmt)
End Class

Friend Class Engine
    ' The system procedures 002 calls, with their parameter names in order.
    Private Shared ReadOnly PROCS As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase) From {
        {"sp_attach_db", {"@dbname", "@filename1", "@filename2"}}, {"sp_detach_db", {"@dbname"}},
        {"sp_droplogin", {"@loginame"}}, {"sp_addsrvrolemember", {"@loginame", "@rolename"}},
        {"sp_adduser", {"@loginame", "@name_in_db", "@grpname"}}, {"sp_dropuser", {"@name_in_db"}},
        {"sp_addrolemember", {"@rolename", "@membername"}}, {"sp_change_users_login", {"@action", "@usernamepattern", "@loginname"}},
        {"sp_configure", {"@configname", "@configvalue"}}, {"xp_cmdshell", {"@command_string"}}}

    Public ReadOnly Results As New List(Of Result)
    Private msession As Session, mstore As DataStore, mconn As SqliteConnection
    Private ms As String ' master's schema name on this connection: main or master
    Private mparams As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Private mviews As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase), mattached As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(session As Session, store As DataStore)
        msession = session
        mstore = store
    End Sub

    Public Function Execute(sql As String, params As Dictionary(Of String, Object)) As List(Of Result)
        If params IsNot Nothing Then mparams = params
        Dim toks As List(Of Tok) = Tokenize(sql), i As Integer = 0
        Dim list As List(Of Stmt) = ParseList(toks, i, False)
        Connected(Sub() Run(list))
        Return Results
    End Function

    Public Function CallProcedure(name As String, args As List(Of KeyValuePair(Of String, Object))) As List(Of Result)
        Connected(Sub() Proc(name, args))
        Return Results
    End Function

    ''' <summary>
    ''' Opens the session's database, with master attached when it is another one.
    ''' </summary>
    Private Sub Connected(work As Action)
        Dim file As String = mstore.PathOf(CurrentDb)
        If file Is Nothing Then Throw New SqlError(911, "Database '" & CurrentDb & "' does not exist. Make sure that the name is entered correctly.")
        Dim opened As Boolean = mconn Is Nothing ' an open transaction keeps its connection
        If opened Then mconn = DataStore.Open(file)
        Try
            ms = "main"
            If Not CurrentDb.Equals("master", StringComparison.OrdinalIgnoreCase) Then
                ms = "master"
                If opened Then NonQuery("attach database " & Literal(mstore.MasterPath) & " as master")
            End If
            work()
        Catch ex As SqliteException
            Throw Translate(ex)
        Finally
            If Not mheld Then mconn.Close() : mconn = Nothing
        End Try
    End Sub

#Region "Tokens and statements"
    Private Shared Function Tokenize(sql As String) As List(Of Tok)
        Dim r As New List(Of Tok), i As Integer = 0
        While i < sql.Length
            Dim c As Char = sql(i), start As Integer = i
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf String.CompareOrdinal(sql, i, "--", 0, 2) = 0 Then
                i = sql.IndexOf(vbLf, i)
                If i < 0 Then i = sql.Length
            ElseIf c = "["c OrElse c = """"c Then
                r.Add(New Tok With {.Kind = "q"c, .Text = Delimited(sql, i, If(c = "["c, "]"c, """"c))})
            ElseIf c = "'"c OrElse (Char.ToUpper(c) = "N"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "'"c) Then
                If c <> "'"c Then i += 1
                r.Add(New Tok With {.Kind = "s"c, .Text = Delimited(sql, i, "'"c)})
            ElseIf Char.IsLetter(c) OrElse "_@#".Contains(c) Then
                Do : i += 1 : Loop While i < sql.Length AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse "_@#$".Contains(sql(i)))
                r.Add(New Tok With {.Kind = "w"c, .Text = sql.Substring(start, i - start)})
            ElseIf Char.IsDigit(c) Then
                Do : i += 1 : Loop While i < sql.Length AndAlso (Char.IsDigit(sql(i)) OrElse sql(i) = "."c)
                r.Add(New Tok With {.Kind = "n"c, .Text = sql.Substring(start, i - start)})
            Else
                ' Block comments are not recognised here, though T-SQL allows them: "/" and "*"
                ' each become a separate punctuation token.
                i += If(i + 1 < sql.Length AndAlso {"<=", ">=", "<>", "!="}.Contains(sql.Substring(i, 2)), 2, 1)
                r.Add(New Tok With {.Kind = "p"c, .Text = sql.Substring(start, i - start)})
            End If
        End While
        Return r
    End Function

    ''' <summary>
    ''' The text between a quote and its closing quote, where a doubled closing quote stands for one.
    ''' </summary>
    Private Shared Function Delimited(sql As String, ByRef i As Integer, close As Char) As String
        Dim sb As New StringBuilder
        i += 1
        While i < sql.Length
            If sql(i) = close Then
                If i + 1 < sql.Length AndAlso sql(i + 1) = close Then
                    i += 1
                Else
                    i += 1
                    Return sb.ToString
                End If
            End If
            sb.Append(sql(i))
            i += 1
        End While
        Throw New SqlError(105, "Unclosed quotation mark after the character string '" & sb.ToString & "'.", 15)
    End Function

    Private Shared Function ParseList(t As List(Of Tok), ByRef i As Integer, block As Boolean) As List(Of Stmt)
        Dim list As New List(Of Stmt)
        While i < t.Count
            If t(i).Text = ";" Then
                i += 1
            ElseIf block AndAlso t(i).IsWord("end") Then
                i += 1
                Return list
            Else
                list.Add(ParseOne(t, i))
            End If
        End While
        If block Then Throw New SqlError(102, "Incorrect syntax near 'begin'.", 15)
        Return list
    End Function

    Private Shared Function ParseOne(t As List(Of Tok), ByRef i As Integer) As Stmt
        Dim s As New Stmt
        If t(i).IsWord("begin") Then
            i += 1
            s.Body = ParseList(t, i, True)
        ElseIf t(i).IsWord("create") AndAlso i + 1 < t.Count AndAlso t(i + 1).IsWord("procedure", "proc") Then
            ' A procedure's body runs to the end of the batch.
            s.Toks = t.GetRange(i, t.Count - i)
            ' A CREATE PROCEDURE is accepted at any point in a batch, taking every token after it.
            ' SQL Server refuses one that is not the batch's first statement.
            i = t.Count
        ElseIf t(i).IsWord("if") Then
            i += 1
            s.Cond = Take(t, i)
            s.Body = New List(Of Stmt) From {ParseOne(t, i)}
            If i < t.Count AndAlso t(i).IsWord("else") Then
                i += 1
                s.ElseBody = New List(Of Stmt) From {ParseOne(t, i)}
            End If
        Else
            s.Toks = Take(t, i)
        End If
        Return s
    End Function

    ''' <summary>
    ''' The tokens up to ";" or the next statement's first word outside parentheses and CASE.
    ''' </summary>
    Private Shared Function Take(t As List(Of Tok), ByRef i As Integer) As List(Of Tok)
        Dim r As New List(Of Tok), depth As Integer = 0, cases As Integer = 0
        While i < t.Count
            Dim x As Tok = t(i)
            If depth = 0 AndAlso cases = 0 AndAlso r.Count > 0 AndAlso (x.Text = ";" OrElse StartsStatement(r, x)) Then Exit While
            If x.Text = "(" Then depth += 1
            If x.Text = ")" Then depth -= 1
            If x.IsWord("case") Then cases += 1
            If x.IsWord("end") AndAlso cases > 0 Then cases -= 1
            r.Add(x)
            i += 1
        End While
        If r.Count = 0 Then Throw New SqlError(102, "Incorrect syntax near '" & If(i < t.Count, t(i).Text, "end of batch") & "'.", 15)
        Return r
    End Function

    Private Shared Function StartsStatement(r As List(Of Tok), x As Tok) As Boolean
        If x.IsWord("select") Then
            Return Not (r.Last.IsWord("union", "all", "as", "grant") OrElse (r(0).IsWord("insert") AndAlso Not r.Any(Function(y) y.IsWord("values"))))
        End If
        Return x.IsWord("insert", "update", "delete", "create", "drop", "alter", "exec", "execute", "if", "begin", "end", "else",
                        "grant", "backup", "restore", "dbcc", "reconfigure", "declare", "raiserror")
    End Function
#End Region

#Region "Running statements"
    Private Sub Run(list As List(Of Stmt))
        For Each s As Stmt In list
            If s.Cond IsNot Nothing Then
                If CInt(Query("select case when " & ToSqlite(s.Cond) & " then 1 else 0 end").Rows(0)(0)) = 1 Then
                    Run(s.Body)
                ElseIf s.ElseBody IsNot Nothing Then
                    Run(s.ElseBody)
                End If
            ElseIf s.Body IsNot Nothing Then
                Run(s.Body)
            Else
                Exec(s.Toks)
            End If
        Next
    End Sub

    Private Sub Exec(t As List(Of Tok))
        Dim w0 As String = Word(t, 0), w1 As String = Word(t, 1)
        Select Case w0
            Case "select"
                If w1.StartsWith("@") AndAlso Word(t, 2) = "=" Then SelectInto(t) Else Results.Add(Query(ToSqlite(t)))
                Return
            Case "declare"
                ' Every @name in the statement is set to NULL, so a declared type and any "=
                ' value" initialiser are ignored. SQL Server assigns the initial value instead.
                For Each x As Tok In t.Where(Function(y) y.Text.StartsWith("@"))
                    mparams(x.Text) = DBNull.Value
                Next
                Return
            Case "raiserror" : RaisError(t)
            Case "insert", "update", "delete"
                Results.Add(New Result With {.Count = NonQuery(ToSqlite(t))})
                Return
            Case "exec", "execute"
                Proc(t(1).Text, Args(t, 2))
                Return
            Case "create", "drop", "alter"
                Select Case w0 & " " & w1
                    Case "create database" : CreateDatabase(t)
                    Case "drop database" : DropDatabase(t(2).Text)
                    Case "alter database" : AlterDatabase(t)
                    Case "create login" : CreateLogin(t(2).Text, Value(t, "password"), If(Value(t, "default_database"), "master"))
                    Case "drop login" : DropLogin(t(2).Text, 15151, "Cannot drop the login '" & t(2).Text & "', because it does not exist or you do not have permission.")
                    Case "alter login"
                        ' Only the login's existence is checked. Password, default database or
                        ' enable/disable changes are not applied, whereas SQL Server carries them
                        ' out.
                        If LoginSid(t(2).Text) Is Nothing Then Throw New SqlError(15151, "Cannot alter the login '" & t(2).Text & "', because it does not exist or you do not have permission.")
                    Case "create user" : CreateUser(t(2).Text, t(t.FindIndex(Function(x) x.IsWord("login")) + 1).Text, Value(t, "default_schema"))
                    Case "drop user" : DropUser(t(2).Text)
                    Case "drop schema"
                        ' Only the __schemas row is removed, even when tables or views still sit
                        ' in the schema. SQL Server refuses to drop a schema that still holds
                        ' objects.
                        If Exec("delete from main.__schemas where name = @p0", t(2).Text) = 0 Then Throw New SqlError(15151, "Cannot drop the schema '" & t(2).Text & "', because it does not exist or you do not have permission.")
                    Case "create table", "create view", "drop table", "drop view" : NonQuery(ToSqlite(t))
                    Case "create procedure", "create proc" : CreateProcedure(t)
                    Case Else : Throw Syntax(t(1))
                End Select
            Case "grant" : Grant(t)
            Case "backup" : Backup(t)
            Case "restore"
                If w1 = "filelistonly" Then
                    Using c As SqliteConnection = DataStore.Open(mstore.MapPath(Value(t, "disk")))
                        ' Only four columns are returned; SQL Server's FILELISTONLY gives many
                        ' more. Size is pages times 8192 bytes, so the log's default 128 pages
                        ' comes out as 1048576.
                        Results.Add(Query("select name as LogicalName, physical_name as PhysicalName, case type when 0 then 'D' else 'L' end as Type, size * 8192 as Size from __files order by type", c))
                    End Using
                    Return
                End If
                Restore(t)
            ' Any DBCC command lands here as CHECKDB on the fourth token; for "dbcc checkdb ( 'db'
            ' )" that token is 'db'. Other DBCC commands are not told apart.
            Case "dbcc" : CheckDb(t(3).Text)
            Case "reconfigure"
                SyncLock mstore.Config
                    For Each k As String In mstore.Config.Keys
                        mstore.RunValues(k) = mstore.Config(k)
                    Next
                End SyncLock
            Case Else
                ' A procedure may be called without EXEC as the first statement of a batch.
                If Not w0.StartsWith("sp_") AndAlso Not w0.StartsWith("xp_") Then Throw Syntax(t(0))
                ' The form without EXEC is taken at any position in the batch, but only for names
                ' starting sp_ or xp_. SQL Server allows it only as a batch's first statement,
                ' though for any procedure name.
                Proc(w0, Args(t, 1))
                Return
        End Select
        Results.Add(New Result)
    End Sub

    Private Shared Function Word(t As List(Of Tok), i As Integer) As String
        Return If(i < t.Count, t(i).Text.ToLower, "")
    End Function

    Private Shared Function Syntax(x As Tok) As SqlError
        Return New SqlError(102, "Incorrect syntax near '" & x.Text & "'.", 15)
    End Function

    ''' <summary>
    ''' The token after "key =", for options such as password = '...' or filename = '...'.
    ''' </summary>
    Private Shared Function Values(t As List(Of Tok), key As String) As List(Of String)
        Dim r As New List(Of String)
        For i As Integer = 0 To t.Count - 3
            If t(i).IsWord(key) AndAlso t(i + 1).Text = "=" Then r.Add(t(i + 2).Text)
        Next
        Return r
    End Function

    Private Shared Function Value(t As List(Of Tok), key As String) As String
        Return Values(t, key).FirstOrDefault
    End Function

    ''' <summary>
    ''' A procedure's arguments: values, or @name = value.
    ''' </summary>
    Private Function Args(t As List(Of Tok), i As Integer) As List(Of KeyValuePair(Of String, Object))
        Dim r As New List(Of KeyValuePair(Of String, Object))
        While i < t.Count
            Dim key As String = ""
            If t(i).Text.StartsWith("@") AndAlso i + 1 < t.Count AndAlso t(i + 1).Text = "=" Then
                key = t(i).Text
                i += 2
            End If
            r.Add(New KeyValuePair(Of String, Object)(key, If(t(i).Kind = "w"c AndAlso t(i).Text.StartsWith("@"), mparams(t(i).Text), t(i).Text)))
            i += 2
        End While
        Return r
    End Function
#End Region

#Region "SQLite"
    ''' <summary>
    ''' The statement as SQLite takes it.
    ''' </summary>
    Private Function ToSqlite(t As List(Of Tok)) As String
        Dim sb As New StringBuilder, table As Boolean = Word(t, 0) = "create" AndAlso Word(t, 1) = "table"
        Dim i As Integer = 0
        While i < t.Count
            Dim x As Tok = t(i), nx As String = If(i + 1 < t.Count, t(i + 1).Text, ""), name As Boolean = x.Kind = "w"c OrElse x.Kind = "q"c
            If name AndAlso nx = "." AndAlso (x.Text.ToLower = "dbo" OrElse x.Text.ToLower = "master") Then
                ' dbo.x, master.dbo.x and master..x name the object alone.
                i += If(i + 2 < t.Count AndAlso t(i + 2).Text = ".", 3, 2)
                Continue While
            ElseIf name AndAlso nx = "." AndAlso i + 2 < t.Count AndAlso t(i + 2).Text = "." Then
                sb.Append(Attach(x.Text) & ".")
                i += 3
                Continue While
            ElseIf x.IsWord("sys") AndAlso nx = "." Then
                sb.Append(View("sys_" & t(i + 2).Text))
                i += 2
            ElseIf i = 0 AndAlso x.IsWord("delete") AndAlso Not nx.Equals("from", StringComparison.OrdinalIgnoreCase) Then
                sb.Append("delete from") ' FROM is optional in T-SQL
            ElseIf x.IsWord("dateadd") AndAlso nx = "(" Then
                sb.Append("dateadd('" & t(i + 2).Text & "'") ' the date part is a keyword: dateadd(second, n, d)
                i += 2
            ElseIf x.Kind = "w"c AndAlso DataStore.Views.ContainsKey(x.Text) Then
                sb.Append(View(x.Text))
            ElseIf x.IsWord("serverproperty", "object_id") AndAlso nx = "(" Then
                Dim arg As String = t(i + 2).Text
                ' object_id gives back the bare object name as text, not an integer. That name is
                ' also never NULL, even for a missing object. Comparisons still match because
                ' sys_tables and sys_views expose the name as object_id too.
                If x.IsWord("object_id") Then
                    arg = arg.Replace("[", "").Replace("]", "")
                    sb.Append(Literal(arg.Substring(arg.LastIndexOf(".") + 1)))
                Else
                    ' Only Edition, which is always 'Express Edition', and ProductVersion have
                    ' values; every other property gives NULL, where SQL Server answers many more.
                    sb.Append(Literal(If(arg.ToLower = "edition", "Express Edition", If(arg.ToLower = "productversion", DataStore.PRODUCT_VERSION, Nothing))))
                End If
                i += 3
            ElseIf x.IsWord("@@servicename") Then
                sb.Append(Literal(mstore.Name))
            ElseIf table AndAlso x.IsWord("clustered", "nonclustered") Then
            ElseIf table AndAlso x.Text = "," AndAlso nx = ")" Then ' a column list may end in a comma
            ElseIf table AndAlso x.IsWord("with") AndAlso nx = "(" Then
                i = t.FindIndex(i, Function(y) y.Text = ")")
            ElseIf table AndAlso x.IsWord("on") AndAlso nx.ToLower = "primary" Then
                i += 1
            ElseIf x.Text = "(" AndAlso nx.ToLower = "max" Then ' varbinary(max)
                i += 2
            ElseIf x.Kind = "q"c Then
                ' A bracketed type keeps its size: [varchar](100).
                sb.Append(If(nx = "(", x.Text, Quote(x.Text)))
            ElseIf x.Kind = "s"c Then
                sb.Append(Literal(x.Text))
            Else
                sb.Append(x.Text)
            End If
            sb.Append(" ")
            i += 1
        End While
        Return sb.ToString
    End Function

    Private Shared Function Literal(s As String) As String
        Return If(s Is Nothing, "null", "'" & s.Replace("'", "''") & "'")
    End Function

    Private Shared Function Quote(s As String) As String
        Return """" & s.Replace("""", """""") & """"
    End Function

    Private Function View(name As String) As String
        If Not DataStore.Views.ContainsKey(name) Then Throw New SqlError(208, "Invalid object name '" & name.Replace("sys_", "sys.") & "'.")
        If mviews.Add(name) Then NonQuery("create temp view " & name & " as " & DataStore.Views(name).Replace("$m.", ms & "."))
        Return name
    End Function

    ''' <summary>
    ''' db..table: the database's file is attached under its name.
    ''' </summary>
    Private Function Attach(db As String) As String
        If db.Equals(CurrentDb, StringComparison.OrdinalIgnoreCase) Then Return "main"
        If mattached.Add(db) Then
            Dim file As String = DbFile(db)
            If file Is Nothing Then Throw New SqlError(911, "Database '" & db & "' does not exist. Make sure that the name is entered correctly.")
            NonQuery("attach database " & Literal(file) & " as " & Quote(db))
        End If
        Return Quote(db)
    End Function

    Private Function Prepare(sql As String, c As SqliteConnection, args() As Object) As SqliteCommand
        Dim cmd As SqliteCommand = DataStore.Command(If(c, mconn), sql.Replace("$m.", ms & "."), args)
        For Each p In mparams
            If sql.IndexOf(p.Key, StringComparison.OrdinalIgnoreCase) >= 0 Then cmd.Parameters.Add(New SqliteParameter(p.Key, p.Value))
        Next
        Return cmd
    End Function

    Private Function Query(sql As String, Optional c As SqliteConnection = Nothing, Optional args() As Object = Nothing) As Result
        Dim r As New Result With {.Columns = New List(Of String)}
        Using cmd As SqliteCommand = Prepare(sql, c, If(args, {})), rdr As SqliteDataReader = cmd.ExecuteReader
            For i As Integer = 0 To rdr.FieldCount - 1
                r.Columns.Add(rdr.GetName(i))
            Next
            While rdr.Read
                Dim row(rdr.FieldCount - 1) As Object
                rdr.GetValues(row)
                r.Rows.Add(row)
            End While
        End Using
        r.Count = r.Rows.Count
        Return r
    End Function

    Private Function NonQuery(sql As String) As Integer
        Using cmd As SqliteCommand = Prepare(sql, Nothing, {})
            Return cmd.ExecuteNonQuery
        End Using
    End Function

    ''' <summary>
    ''' Runs one of the stand-in's own statements, with @p0, @p1... and $m. for master's schema.
    ''' </summary>
    Private Function Exec(sql As String, ParamArray args() As Object) As Integer
        Using cmd As SqliteCommand = DataStore.Command(mconn, sql.Replace("$m.", ms & "."), args)
            Return cmd.ExecuteNonQuery
        End Using
    End Function

    Private Function Rows(sql As String, ParamArray args() As Object) As List(Of Object())
        Return Query(sql, Nothing, args).Rows
    End Function

    Private Function First(sql As String, ParamArray args() As Object) As String
        Return Rows(sql, args).Select(Function(r) CStr(r(0))).FirstOrDefault
    End Function

    Private Function DbFile(name As String) As String
        Return First("select mdf from $m.__databases where name = @p0", name)
    End Function

    Private Function LoginSid(name As String) As String
        Return First("select sid from $m.__logins where name = @p0", name)
    End Function

    Private Function PrincipalType(name As String) As String
        Return First("select type from main.__principals where name = @p0", name)
    End Function

    Private Shared Function Translate(ex As SqliteException) As SqlError
        Dim m As String = ex.Message, g As Match = Regex.Match(m, "no such (?:table|view): (?:\S+\.)?(\S+)")
        If g.Success Then Return New SqlError(208, "Invalid object name '" & g.Groups(1).Value & "'.")
        g = Regex.Match(m, "no such column: (\S+)")
        If g.Success Then Return New SqlError(207, "Invalid column name '" & g.Groups(1).Value & "'.")
        g = Regex.Match(m, "(?:table|view) ""?([^"" ]+)""? already exists")
        If g.Success Then Return New SqlError(2714, "There is already an object named '" & g.Groups(1).Value & "' in the database.")
        If m.Contains("UNIQUE constraint failed") Then Return New SqlError(2627, "Violation of PRIMARY KEY constraint. Cannot insert duplicate key. (" & m & ")", 14)
        g = Regex.Match(m, "near ""([^""]*)"": syntax error")
        If g.Success Then Return New SqlError(102, "Incorrect syntax near '" & g.Groups(1).Value & "'.", 15)
        ' SQLite errors with no mapping above come back as number 50000 carrying SQLite's own
        ' text, rather than a SQL Server message.
        Return New SqlError(50000, m)
    End Function
#End Region

#Region "Databases"
    Private Function AlreadyExists(name As String) As SqlError
        Return New SqlError(1801, "Database '" & name & "' already exists. Choose a different database name.")
    End Function

    Private Sub Register(name As String, mdf As String, ldf As String)
        Exec("insert into $m.__databases values(@p0, @p1, @p2, 3, 'MULTI_USER', 'ONLINE')", name, mdf, ldf)
    End Sub

    ''' <summary>
    ''' CREATE DATABASE name [ON [PRIMARY] (NAME =, FILENAME =, SIZE =) LOG ON (...)] [FOR ATTACH...].
    ''' Sizes without a unit are megabytes.
    ''' </summary>
    Private Sub CreateDatabase(t As List(Of Tok))
        Dim name As String = t(2).Text, files As List(Of String) = Values(t, "filename"), names As List(Of String) = Values(t, "name")
        If t.Any(Function(x) x.IsWord("for")) Then
            AttachDatabase(name, files(0), If(files.Count > 1, files(1), Nothing))
            Return
        End If
        If DbFile(name) IsNot Nothing Then Throw AlreadyExists(name)
        Dim pages As New List(Of Integer)
        For i As Integer = 0 To t.Count - 4
            If t(i).IsWord("size") AndAlso t(i + 1).Text = "=" Then
                Dim unit As String = Word(t, i + 3)
                pages.Add(CInt(CDbl(t(i + 2).Text) * If(unit = "kb", 1 / 8, If(unit = "gb", 131072, 128))))
            End If
        Next
        Dim mdf As String = mstore.MapPath(If(files.Count > 0, files(0), name & ".mdf")), ldf As String = mstore.MapPath(If(files.Count > 1, files(1), name & "_log.ldf"))
        For Each f As String In {mdf, ldf}
            If File.Exists(f) Then Throw New SqlError(5170, "Cannot create file '" & f & "' because it already exists. Change the file path or the file name, and retry the operation.")
        Next
        ' Without SIZE, the data file records 256 pages (2 MB) and the log 128 (1 MB), both fixed
        ' here. SQL Server takes these sizes from the model database. Example: SIZE = 10MB gives
        ' 10 × 128 = 1280 pages, and 512KB gives 64.
        DataStore.CreateFile(mdf, If(names.Count > 0, names(0), name), ldf, If(names.Count > 1, names(1), name & "_log"),
                             If(pages.Count > 0, pages(0), 256), If(pages.Count > 1, pages(1), 128))
        Register(name, mdf, ldf)
    End Sub

    ''' <summary>
    ''' Without a log file the log is rebuilt beside the data file.
    ''' </summary>
    Private Sub AttachDatabase(name As String, mdf As String, ldf As String)
        If DbFile(name) IsNot Nothing Then Throw AlreadyExists(name)
        mdf = mstore.MapPath(mdf)
        Dim needed As New List(Of String) From {mdf}
        If ldf Is Nothing Then ldf = Path.Combine(Path.GetDirectoryName(mdf), name & "_log.ldf") Else ldf = mstore.MapPath(ldf) : needed.Add(ldf)
        For Each f As String In needed
            If Not File.Exists(f) Then Throw New SqlError(5120, "Unable to open the physical file """ & f & """. Operating system error 2: ""2(The system cannot find the file specified.)"".")
        Next
        DataStore.SetFiles(mdf, ldf)
        Register(name, mdf, ldf)
    End Sub

    Private Sub DropDatabase(name As String)
        Dim files As List(Of Object()) = Rows("select mdf, ldf from $m.__databases where name = @p0", name)
        If files.Count = 0 Then Throw New SqlError(3701, "Cannot drop the database '" & name & "', because it does not exist or you do not have permission.")
        ' Only the issuing session's current database is checked. SQL Server also refuses while
        ' any other connection is using the database.
        If name.Equals(msession.Database, StringComparison.OrdinalIgnoreCase) Then Throw New SqlError(3702, "Cannot drop database """ & name & """ because it is currently in use.")
        Exec("delete from $m.__databases where name = @p0", name)
        File.Delete(files(0)(0))
        File.Delete(files(0)(1))
    End Sub

    ''' <summary>
    ''' SET RECOVERY model, a user access (SINGLE_USER, MULTI_USER) or a state (EMERGENCY, ONLINE).
    ''' </summary>
    Private Sub AlterDatabase(t As List(Of Tok))
        Dim name As String = t(2).Text, opt As String = Word(t, 4), column As String
        If DbFile(name) Is Nothing Then Throw New SqlError(5011, "User does not have permission to alter database '" & name & "', the database does not exist, or the database is not in a state that allows access checks.", 14)
        Dim v As Object = opt.ToUpper
        Select Case opt
            Case "recovery"
                column = "recovery_model"
                v = Array.IndexOf({"full", "bulk_logged", "simple"}, Word(t, 5)) + 1
                If v = 0 Then Throw Syntax(t(5))
            Case "single_user", "multi_user" : column = "user_access_desc"
            Case "emergency", "online" : column = "state_desc"
            Case Else : Throw Syntax(t(4))
        End Select
        Exec("update $m.__databases set " & column & " = @p1 where name = @p0", name, v)
    End Sub

    Private Sub DetachDatabase(name As String)
        If Exec("delete from $m.__databases where name = @p0", name) = 0 Then Throw New SqlError(15010, "The database '" & name & "' does not exist. Supply a valid database name. To see available databases, use sys.databases.")
    End Sub

    ''' <summary>
    ''' BACKUP DATABASE name TO DISK = 'file': the file is a copy of the database's SQLite file.
    ''' </summary>
    Private Sub Backup(t As List(Of Tok))
        Dim src As String = DbFile(t(2).Text), target As String = mstore.MapPath(Value(t, "disk"))
        If src Is Nothing Then Throw New SqlError(911, "Database '" & t(2).Text & "' does not exist. Make sure that the name is entered correctly.")
        ' An existing backup file is always replaced. SQL Server's default (NOINIT) appends a new
        ' backup set to the file instead.
        File.Delete(target)
        DataStore.Exec(src, "vacuum into " & Literal(target))
    End Sub

    ''' <summary>
    ''' RESTORE DATABASE name FROM DISK = 'file' [WITH ..., MOVE 'logical' TO 'file']: the files go
    ''' where the backup's database had them, or where MOVE says.
    ''' </summary>
    Private Sub Restore(t As List(Of Tok))
        Dim name As String = t(2).Text, backupFile As String = mstore.MapPath(Value(t, "disk"))
        If Not File.Exists(backupFile) Then Throw New SqlError(3201, "Cannot open backup device '" & backupFile & "'. Operating system error 2(The system cannot find the file specified.).")
        Dim mdf As String = Nothing, ldf As String = Nothing
        Using c As SqliteConnection = DataStore.Open(backupFile)
            For Each f In Query("select name, physical_name, type from __files", c).Rows
                Dim target As String = f(1)
                For i As Integer = 0 To t.Count - 4
                    If t(i).IsWord("move") AndAlso String.Equals(t(i + 1).Text, CStr(f(0)), StringComparison.OrdinalIgnoreCase) Then target = mstore.MapPath(t(i + 3).Text)
                Next
                If CInt(f(2)) = 0 Then mdf = target Else ldf = target
            Next
        End Using
        ' No WITH REPLACE check is made. An existing database's entry is repointed, and the target
        ' data file is overwritten, in cases where SQL Server can refuse the restore.
        File.Copy(backupFile, mdf, True)
        DataStore.SetFiles(mdf, ldf)
        If DbFile(name) Is Nothing Then Register(name, mdf, ldf) Else Exec("update $m.__databases set mdf = @p1, ldf = @p2 where name = @p0", name, mdf, ldf)
    End Sub

    ''' <summary>
    ''' DBCC CHECKDB('name') WITH TABLERESULTS: SQLite's integrity check, one row a finding and a
    ''' summary row.
    ''' </summary>
    Private Sub CheckDb(name As String)
        Dim file As String = DbFile(name)
        If file Is Nothing Then Throw New SqlError(2520, "Could not find database '" & name & "'. The database either does not exist, or was dropped before a statement tried to use it.")
        Dim r As New Result With {.Columns = New List(Of String) From {"Error", "Level", "State", "MessageText"}}
        Using c As SqliteConnection = DataStore.Open(file)
            For Each row In Query("pragma integrity_check", c).Rows.Where(Function(x) CStr(x(0)) <> "ok")
                ' Each integrity finding reports the same number, level and state. Only four of
                ' CHECKDB's TABLERESULTS columns are produced, and the summary always states 0
                ' allocation errors.
                r.Rows.Add({8939, 16, 98, row(0)})
            Next
        End Using
        r.Rows.Add({8989, 10, 1, "CHECKDB found 0 allocation errors and " & r.Rows.Count & " consistency errors in database '" & name & "'."})
        r.Count = r.Rows.Count
        Results.Add(r)
    End Sub
#End Region

#Region "Logins, users, schemas"
    Private Sub CreateLogin(name As String, password As String, database As String)
        If LoginSid(name) IsNot Nothing Then Throw New SqlError(15025, "The server principal '" & name & "' already exists.")
        Exec("insert into $m.__logins values(@p0, @p1, @p2, @p3)", name, password, Guid.NewGuid.ToString("N"), database)
    End Sub

    Private Function NoLogin(name As String) As SqlError
        Return New SqlError(15007, "'" & name & "' is not a valid login or you do not have permission.")
    End Function

    Private Sub DropLogin(name As String, number As Integer, message As String)
        If Exec("delete from $m.__logins where name = @p0", name) = 0 Then Throw New SqlError(number, message)
    End Sub

    Private Sub CreateUser(name As String, login As String, schema As String)
        If PrincipalType(name) IsNot Nothing Then Throw New SqlError(15023, "User, group, or role '" & name & "' already exists in the current database.")
        Dim sid As String = LoginSid(login)
        If sid Is Nothing Then Throw NoLogin(login)
        Exec("insert into main.__principals values(@p0, 'S', @p1, @p2)", name, sid, If(schema, "dbo"))
    End Sub

    Private Sub DropUser(name As String)
        If PrincipalType(name) <> "S" Then Throw New SqlError(15151, "Cannot drop the user '" & name & "', because it does not exist or you do not have permission.")
        If Rows("select name from main.__schemas where owner = @p0", name).Count > 0 Then Throw New SqlError(15138, "The database principal owns a schema in the database, and cannot be dropped.")
        Exec("delete from main.__principals where name = @p0; delete from main.__rolemembers where member = @p0", name)
    End Sub

    Private Sub AddRoleMember(role As String, member As String)
        If PrincipalType(role) <> "R" Then Throw New SqlError(15014, "The role '" & role & "' does not exist in the current database.")
        If PrincipalType(member) Is Nothing Then Throw New SqlError(15410, "User or role '" & member & "' does not exist in this database.")
        Exec("insert or ignore into main.__rolemembers values(@p0, @p1)", role, member)
    End Sub

    ''' <summary>
    ''' GRANT permission ON [dbo].[object] TO user: checks the object and the user.
    ''' </summary>
    Private Sub Grant(t As List(Of Tok))
        ' The object and the user are only looked up; no permission is recorded, unlike SQL
        ' Server's GRANT.
        Dim toAt As Integer = t.FindIndex(Function(x) x.IsWord("to")), obj As String = t(toAt - 1).Text, user As String = Word(t, toAt + 1)
        If Rows("select name from main.sqlite_master where name = @p0 collate nocase", obj).Count = 0 Then Throw New SqlError(15151, "Cannot find the object '" & obj & "', because it does not exist or you do not have permission.")
        If PrincipalType(user) Is Nothing Then Throw New SqlError(15151, "Cannot find the user '" & user & "', because it does not exist or you do not have permission.")
    End Sub

    ''' <summary>
    ''' The system procedures, called by EXEC or as an RPC, with their arguments by position or name.
    ''' </summary>
    Private Sub Proc(name As String, args As List(Of KeyValuePair(Of String, Object)))
        Dim names() As String = Nothing
        If name.StartsWith("sys.", StringComparison.OrdinalIgnoreCase) OrElse name.StartsWith("dbo.", StringComparison.OrdinalIgnoreCase) Then name = name.Substring(4)
        If Not PROCS.TryGetValue(name, names) Then
            UserProc(name, args)
            Return
        End If
        Dim v(names.Length - 1) As String
        For i As Integer = 0 To args.Count - 1
            Dim key As String = args(i).Key
            Dim at As Integer = If(key = "", i, Array.FindIndex(names, Function(n) n.Equals(key, StringComparison.OrdinalIgnoreCase)))
            If at < 0 OrElse at >= v.Length Then Throw New SqlError(8145, args(i).Key & " is not a parameter for procedure " & name & ".")
            v(at) = If(IsDBNull(args(i).Value), Nothing, CStr(args(i).Value))
        Next
        Select Case name.ToLower
            Case "sp_attach_db" : AttachDatabase(v(0), v(1), v(2))
            Case "sp_detach_db" : DetachDatabase(v(0))
            Case "sp_droplogin" : DropLogin(v(0), 15007, "'" & v(0) & "' is not a valid login or you do not have permission.")
            Case "sp_addsrvrolemember"
                ' Only the login is checked. The role is neither validated nor recorded, whereas
                ' SQL Server rejects a name that is not a fixed server role and adds the member.
                If LoginSid(v(0)) Is Nothing Then Throw NoLogin(v(0))
            Case "sp_adduser"
                ' The user gets a schema of its own name as its default, and joins the group.
                Dim user As String = If(v(1), v(0))
                CreateUser(user, v(0), user)
                Exec("insert or ignore into main.__schemas values(@p0, @p0)", user)
                If v(2) IsNot Nothing AndAlso v(2).ToLower <> "public" Then AddRoleMember(v(2), user)
            Case "sp_dropuser"
                If PrincipalType(v(0)) <> "S" Then Throw New SqlError(15008, "User '" & v(0) & "' does not exist in the current database.")
                Exec("delete from main.__schemas where name = @p0 and owner = @p0", v(0))
                DropUser(v(0))
            Case "sp_addrolemember" : AddRoleMember(v(0), v(1))
            ' @action is never read, so 'Report' and 'Auto_Fix' also behave as update_one. SQL
            ' Server instead lists orphaned users, or matches them by name, for those actions.
            Case "sp_change_users_login"
                ' update_one points the user at the login's SID.
                If PrincipalType(v(1)) <> "S" Then Throw New SqlError(15291, "Terminating this procedure. The User name '" & v(1) & "' is absent or invalid.")
                Dim sid As String = LoginSid(v(2))
                If sid Is Nothing Then Throw New SqlError(15291, "Terminating this procedure. The Login name '" & v(2) & "' is absent or invalid.")
                Exec("update main.__principals set sid = @p1 where name = @p0", v(1), sid)
            Case "sp_configure" : Configure(v(0), v(1))
            Case "xp_cmdshell" : CmdShell(v(0))
        End Select
        Results.Add(New Result)
    End Sub

    ''' <summary>
    ''' Without a value it lists the option; xp_cmdshell is an advanced option.
    ''' </summary>
    Private Sub Configure(name As String, value As String)
        SyncLock mstore.Config
            If Not mstore.Config.ContainsKey(name) OrElse (name.ToLower = "xp_cmdshell" AndAlso mstore.RunValues("show advanced options") = 0) Then
                Throw New SqlError(15123, "The configuration option '" & name & "' does not exist, or it may be an advanced option.")
            End If
            If value IsNot Nothing Then
                ' The value is stored without a range check, so 5 is accepted for xp_cmdshell; SQL
                ' Server rejects values outside an option's range.
                mstore.Config(name) = CInt(value)
            Else
                Results.Add(New Result With {.Columns = New List(Of String) From {"name", "minimum", "maximum", "config_value", "run_value"},
                                             .Rows = New List(Of Object()) From {New Object() {name.ToLower, 0, 1, mstore.Config(name), mstore.RunValues(name)}}, .Count = 1})
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs the command with this machine's shell; its output lines come back as rows, then a null.
    ''' </summary>
    Private Sub CmdShell(command As String)
        If mstore.RunValues("xp_cmdshell") <> 1 Then Throw New SqlError(15281, "SQL Server blocked access to procedure 'sys.xp_cmdshell' of component 'xp_cmdshell' because this component is turned off as part of the security configuration for this server.")
        ' Commands run through /bin/sh under this process's account, where SQL Server uses
        ' cmd.exe. Blank output lines are dropped here, so the only NULL row is the final one.
        Dim psi As New ProcessStartInfo("/bin/sh") With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Dim r As New Result With {.Columns = New List(Of String) From {"output"}}
        Using p As Process = Process.Start(psi)
            p.StandardInput.WriteLine("exec 2>&1")
            p.StandardInput.WriteLine(command)
            p.StandardInput.Close()
            For Each line As String In p.StandardOutput.ReadToEnd.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
                r.Rows.Add({line})
            Next
            p.WaitForExit()
        End Using
        r.Rows.Add({DBNull.Value})
        r.Count = r.Rows.Count
        Results.Add(r)
    End Sub
#End Region
End Class
