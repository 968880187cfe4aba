' Part of the SQL Server stand-in (see Server.vb): the application database's procedures. CREATE
' PROCEDURE keeps a procedure's text in its database (__procedures); a call by RPC or EXEC, also as
' db..name from another database, runs it with DECLARE, SELECT @variable = ... and RAISERROR. Also
' the client's transactions, and the T-SQL functions SQLite lacks that these procedures and
' Revisions.Commit use (getdate, dateadd, patindex).
Imports System.Globalization
Imports System.Text.RegularExpressions

Partial Friend Class Engine
    Private mdatabase As String, mheld As Boolean

    Shared Sub New()
        SqliteFunction.RegisterFunction(GetType(GetDateFunction))
        SqliteFunction.RegisterFunction(GetType(DateAddFunction))
        SqliteFunction.RegisterFunction(GetType(PatIndexFunction))
    End Sub

    ''' <summary>
    ''' The database the statements run in: the session's, or the one a db..name procedure is in.
    ''' </summary>
    Private ReadOnly Property CurrentDb As String
        Get
            Return If(mdatabase, msession.Database)
        End Get
    End Property

    ''' <summary>
    ''' begin, commit or rollback: from begin on the engine keeps its connection (and the session the
    ''' engine) until commit or rollback.
    ''' </summary>
    Public Sub Transaction(verb As String)
        mheld = verb = "begin"
        Connected(Sub() NonQuery(verb))
    End Sub

    ''' <summary>
    ''' CREATE PROC[EDURE] [dbo.]name parameters AS body.
    ''' </summary>
    Private Sub CreateProcedure(t As List(Of Tok))
        Dim at As Integer = If(Word(t, 3) = ".", 4, 2)
        Exec("insert into main.__procedures values(@p0, @p1)", t(at).Text, String.Join(" ", t.Skip(at + 1).Select(AddressOf Source)))
    End Sub

    ''' <summary>
    ''' A token as T-SQL writes it, so that a procedure's text tokenizes again as it was.
    ''' </summary>
    Private Shared Function Source(x As Tok) As String
        Return If(x.Kind = "s"c, Literal(x.Text), If(x.Kind = "q"c, "[" & x.Text.Replace("]", "]]") & "]", x.Text))
    End Function

    ''' <summary>
    ''' A procedure of this database, or of another as db..name (db.dbo.name). The other database's
    ''' procedure runs on a connection of its own, outside this one's transaction: SQLite locks a
    ''' whole database file, and the caller's other connections (KeepAlive's pings) write to that
    ''' database meanwhile. Arguments go by name or position; one left out takes its default.
    ''' </summary>
    Private Sub UserProc(name As String, args As List(Of KeyValuePair(Of String, Object)))
        Dim parts() As String = name.Split("."c)
        Dim proc As String = parts.Last
        If parts.Length = 3 AndAlso Not parts(0).Equals(CurrentDb, StringComparison.OrdinalIgnoreCase) Then
            Results.AddRange(New Engine(msession, mstore) With {.mdatabase = parts(0)}.CallProcedure(proc, args))
            Return
        End If
        Dim text As String = First("select text from main.__procedures where name = @p0", proc)
        If text Is Nothing Then Throw New SqlError(2812, "Could not find stored procedure '" & name & "'.")
        Dim t As List(Of Tok) = Tokenize(text), i As Integer = 0
        Dim declared As New List(Of String), values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        While Not t(i).IsWord("as") ' @name type [= default], ...
            If t(i).Text.StartsWith("@") Then declared.Add(t(i).Text)
            If t(i).Text = "=" Then values(declared.Last) = If(t(i + 1).IsWord("null"), DBNull.Value, CObj(t(i + 1).Text))
            i += 1
        End While
        For n As Integer = 0 To args.Count - 1
            Dim key As String = args(n).Key
            Dim p As String = If(key = "", declared.ElementAtOrDefault(n), declared.Find(Function(d) d.Equals(key, StringComparison.OrdinalIgnoreCase)))
            If p Is Nothing Then Throw New SqlError(8145, key & " is not a parameter for procedure " & proc & ".")
            values(p) = args(n).Value
        Next
        Dim missing As String = declared.Find(Function(d) Not values.ContainsKey(d))
        If missing IsNot Nothing Then Throw New SqlError(201, "Procedure or function '" & proc & "' expects parameter '" & missing & "', which was not supplied.")
        Dim saved As Dictionary(Of String, Object) = mparams
        mparams = values
        Try
            i += 1
            Run(ParseList(t, i, False))
        Finally
            mparams = saved
        End Try
    End Sub

    ''' <summary>
    ''' SELECT @variable = expression, ... FROM ...: the variables take the last row's values, and
    ''' keep theirs when there is none.
    ''' </summary>
    Private Sub SelectInto(t As List(Of Tok))
        Dim vars As New List(Of String), q As New List(Of Tok)
        For i As Integer = 0 To t.Count - 1
            If t(i).Text.StartsWith("@") AndAlso Word(t, i + 1) = "=" AndAlso (i = 1 OrElse t(i - 1).Text = ",") Then
                vars.Add(t(i).Text)
                i += 1
            Else
                q.Add(t(i))
            End If
        Next
        Dim rows As List(Of Object()) = Query(ToSqlite(q)).Rows
        For n As Integer = 0 To If(rows.Count = 0, -1, vars.Count - 1)
            mparams(vars(n)) = rows.Last()(n)
        Next
    End Sub

    ''' <summary>
    ''' RAISERROR(message, severity, state[, argument, ...]): %s, %d and %i in the message take the
    ''' arguments in turn. Each part is a literal or a variable.
    ''' </summary>
    Private Sub RaisError(t As List(Of Tok))
        Dim a As List(Of Object) = t.Skip(2).Where(Function(x, k) k Mod 2 = 0).Select(Function(x) If(x.Text.StartsWith("@"), mparams(x.Text), CObj(x.Text))).ToList
        Dim n As Integer = 2
        Dim message As String = Regex.Replace(CStr(a(0)), "%[sdi]", Function(m)
                                                                      n += 1
                                                                      Return If(n < a.Count AndAlso Not IsDBNull(a(n)), CStr(a(n)), "(null)")
                                                                  End Function)
        Throw New SqlError(50000, message, CInt(a(1))) With {.State = CInt(a(2))}
    End Sub
End Class

''' <summary>
''' GETDATE(): the local time, as text that sorts in time order; that is how datetime values are kept.
''' </summary>
<SqliteFunction(Name:="getdate", Arguments:=0, FuncType:=FunctionType.Scalar)>
Friend Class GetDateFunction
    Inherits SqliteFunction
    Public Const FORMAT As String = "yyyy-MM-dd HH:mm:ss.fff"

    Public Overrides Function Invoke(args() As Object) As Object
        Return DateTime.Now.ToString(FORMAT, CultureInfo.InvariantCulture)
    End Function
End Class

''' <summary>
''' DATEADD(second, number, date), the date part as a string (Engine.ToSqlite quotes it).
''' </summary>
<SqliteFunction(Name:="dateadd", Arguments:=3, FuncType:=FunctionType.Scalar)>
Friend Class DateAddFunction
    Inherits SqliteFunction

    Public Overrides Function Invoke(args() As Object) As Object
        If Not "second".Equals(CStr(args(0)), StringComparison.OrdinalIgnoreCase) OrElse IsDBNull(args(1)) OrElse IsDBNull(args(2)) Then Return DBNull.Value
        Return DateTime.Parse(CStr(args(2)), CultureInfo.InvariantCulture).AddSeconds(CDbl(args(1))).ToString(GetDateFunction.FORMAT, CultureInfo.InvariantCulture)
    End Function
End Class

''' <summary>
''' PATINDEX(pattern, text): where the pattern first matches the text (from 1), else 0. The pattern
''' matches the whole text; % stands for any characters, _ for one; case is ignored.
''' </summary>
<SqliteFunction(Name:="patindex", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class PatIndexFunction
    Inherits SqliteFunction

    Public Overrides Function Invoke(args() As Object) As Object
        If IsDBNull(args(0)) OrElse IsDBNull(args(1)) Then Return DBNull.Value
        Dim p As String = CStr(args(0)), lead As Boolean = p.StartsWith("%")
        Dim body As String = String.Concat(p.Substring(If(lead, 1, 0)).Select(Function(c) If(c = "%"c, ".*", If(c = "_"c, ".", Regex.Escape(c.ToString)))))
        Dim m As Match = Regex.Match(CStr(args(1)), "^(" & If(lead, ".*?", "") & ")" & body & "$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
        Return If(m.Success, m.Groups(1).Length + 1, 0)
    End Function
End Class
