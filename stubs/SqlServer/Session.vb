' Part of the SQL Server stand-in (see Server.vb): one client connection speaking TDS 7.4 without
' encryption. Packet headers and the PRELOGIN option table are big-endian, the rest little-endian.
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Reads each client message whole from its packets and answers it by message type. PRELOGIN gets a
''' fixed reply, and LOGIN7 is checked against the DataStore. SQL batches and RPC requests run on an
''' Engine, whose results are encoded as a token stream. Transaction manager requests begin or end a
''' transaction, and the Engine that began one stays in mtx and runs every later request until
''' commit or rollback.
''' </summary>
Friend Class Session
    Private Const PACKET_SIZE As Integer = 4096
    ' Latin1_General CI_AS (LCID 1033, sort 52); its code page 1252 encodes varchar values.
    Private Shared ReadOnly COLLATION() As Byte = {&H9, &H4, &HD0, &H0, &H34}

    Private mclient As TcpClient, mstream As NetworkStream, mstore As DataStore
    Private mtx As Engine ' the engine of the open transaction
    Public Login As String, Database As String

    Public Sub New(client As TcpClient, store As DataStore)
        mclient = client
        mstream = client.GetStream
        mstore = store
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte, msg() As Byte = ReadMessage(type)
                If msg Is Nothing Then Exit Do
                ' Message types not listed here, such as an attention (06), get no answer at all,
                ' whereas SQL Server replies to an attention with a DONE carrying its attention
                ' bit.
                Select Case type
                    Case &H12 : Send(PreLoginAnswer())
                    Case &H10 : If Not DoLogin(msg) Then Exit Do
                    Case &H1 : Answer(msg, Function(e) e.Execute(Encoding.Unicode.GetString(msg, Headers(msg), msg.Length - Headers(msg)), Nothing), False)
                    Case &H3 : Answer(msg, Function(e) New RpcCall(msg, Headers(msg)).Execute(e), True)
                    Case &HE : Transact(msg)
                End Select
            Loop
        Catch ex As IOException ' the client went away
        Finally
            mclient.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Batch and RPC requests start with an ALL_HEADERS block whose first 4 bytes give its length.
    ''' </summary>
    Private Shared Function Headers(msg() As Byte) As Integer
        Return BitConverter.ToInt32(msg, 0)
    End Function

    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim msg As New MemoryStream, header(7) As Byte
        Do
            If Not ReadFully(header) Then Return Nothing
            ' Only the end-of-message bit of the header status is read. The reset-connection bit
            ' that SQL Server acts on is ignored, so a reused connection keeps its state,
            ' including an engine left in mtx.
            type = header(0)
            Dim body((header(2) * 256 + header(3)) - 9) As Byte
            If Not ReadFully(body) Then Return Nothing
            msg.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return msg.ToArray
    End Function

    Private Function ReadFully(buf() As Byte) As Boolean
        Dim n As Integer = 0
        While n < buf.Length
            Dim r As Integer = mstream.Read(buf, n, buf.Length - n)
            If r = 0 Then Return False
            n += r
        End While
        Return True
    End Function

    Private Sub Send(payload() As Byte)
        Dim pos As Integer = 0, id As Byte = 1
        Do
            Dim n As Integer = Math.Min(PACKET_SIZE - 8, payload.Length - pos)
            Dim last As Boolean = pos + n = payload.Length
            Dim packet(n + 7) As Byte
            packet(0) = 4 : packet(1) = If(last, 1, 0)
            packet(2) = CByte((n + 8) >> 8) : packet(3) = CByte((n + 8) And &HFF)
            packet(6) = id : id = CByte((id + 1) Mod 256)
            Array.Copy(payload, pos, packet, 8, n)
            mstream.Write(packet, 0, packet.Length)
            pos += n
            If last Then Exit Do
        Loop
    End Sub

    ''' <summary>
    ''' VERSION, ENCRYPTION = 02 (not supported, so LOGIN7 comes in clear), INSTOPT and MARS.
    ''' </summary>
    Private Shared Function PreLoginAnswer() As Byte()
        Return {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                10, 50, 6, &H40, 0, 0, 2, 0, 0}
    End Function

    Private Function DoLogin(msg() As Byte) As Boolean
        Dim text = Function(at As Integer) Encoding.Unicode.GetString(msg, BitConverter.ToUInt16(msg, at), BitConverter.ToUInt16(msg, at + 2) * 2)
        ' The password's bytes have their nibbles swapped and are XORed with A5.
        Dim pwd() As Byte = New Byte(BitConverter.ToUInt16(msg, 46) * 2 - 1) {}
        For i As Integer = 0 To pwd.Length - 1
            Dim b As Integer = msg(BitConverter.ToUInt16(msg, 44) + i) Xor &HA5
            pwd(i) = CByte(((b And &HF) << 4) Or (b >> 4))
        Next
        Dim t As New Tokens
        Try
            Login = text(40)
            Database = mstore.CheckLogin(Login, Encoding.Unicode.GetString(pwd), text(68))
        Catch ex As SqlError
            t.Err(ex) : t.Done(&HFD, 2, 0, 0)
            Send(t.ToArray)
            Return False
        End Try
        t.EnvChange(1, Database)
        t.U8(&HE3) : t.U16(8) : t.U8(7) : t.U8(5) : t.Bytes(COLLATION) : t.U8(0)
        Dim prog As String = "Microsoft SQL Server"
        t.U8(&HAD) : t.U16(10 + prog.Length * 2) : t.U8(1) : t.Bytes({&H74, 0, 0, 4}) : t.BVarChar(prog) : t.Bytes({10, 50, 6, &H40})
        ' The packet size is always 4096, whatever the client asked for in LOGIN7, while SQL
        ' Server takes the size the client requests.
        t.EnvChange(4, PACKET_SIZE.ToString)
        t.Done(&HFD, 0, 0, 0)
        Send(t.ToArray)
        Return True
    End Function

    ''' <summary>
    ''' Runs a request (in the open transaction's engine, if any) and sends its results: each statement's rows and DONE (DONEINPROC in an RPC),
    ''' then an error if one stopped it, and a final DONE (DONEPROC after a return status).
    ''' </summary>
    Private Sub Answer(msg() As Byte, work As Func(Of Engine, List(Of Result)), rpc As Boolean)
        Dim e As Engine = If(mtx, New Engine(Me, mstore)), t As New Tokens, fail As SqlError = Nothing
        e.Results.Clear()
        Try
            work(e)
        Catch ex As SqlError
            fail = ex
        End Try
        For Each r In e.Results
            If r.Columns IsNot Nothing Then t.Rows(r)
            t.Done(If(rpc, &HFF, &HFD), &H1 Or If(r.Count >= 0, &H10, 0), If(r.Columns IsNot Nothing, &HC1, 0), Math.Max(r.Count, 0))
        Next
        If fail IsNot Nothing Then t.Err(fail)
        If rpc Then
            t.U8(&H79) : t.U32(If(fail Is Nothing, 0, 1))
            t.Done(&HFE, If(fail Is Nothing, 0, 2), 0, 0)
        Else
            t.Done(&HFD, If(fail Is Nothing, 0, 2), 0, 0)
        End If
        Send(t.ToArray)
    End Sub

    ''' <summary>
    ''' A transaction manager request: 5 begins a transaction, 7 commits it, 8 rolls it back. The
    ''' reply's ENVCHANGE gives the begun transaction's 8-byte id, or the ended one's.
    ''' </summary>
    Private Sub Transact(msg() As Byte)
        Dim kind As Integer = BitConverter.ToUInt16(msg, Headers(msg)), t As New Tokens
        ' The transaction id comes from the engine's hash code, so, unlike SQL Server's
        ' transaction descriptors, it is not guaranteed to be unique.
        Dim e As Engine = If(mtx, New Engine(Me, mstore)), id() As Byte = BitConverter.GetBytes(CLng(e.GetHashCode))
        Try
            ' Every request kind other than 5 and 7 rolls back, including kinds such as save
            ' transaction that SQL Server handles in their own way.
            e.Transaction(If(kind = 5, "begin", If(kind = 7, "commit", "rollback")))
            mtx = If(kind = 5, e, Nothing)
            t.U8(&HE3) : t.U16(11) : t.U8(If(kind = 5, 8, kind + 2))
            If kind = 5 Then t.U8(8) : t.Bytes(id) : t.U8(0) Else t.U8(0) : t.U8(8) : t.Bytes(id)
            t.Done(&HFD, 0, 0, 0)
        Catch ex As SqlError
            t.Err(ex) : t.Done(&HFD, 2, 0, 0)
        End Try
        Send(t.ToArray)
    End Sub

    ''' <summary>
    ''' An RPC request: sp_executesql (procedure id 10) or a procedure called by name, with its
    ''' parameters.
    ''' </summary>
    Private Class RpcCall
        Private mname As String, mparams As New List(Of KeyValuePair(Of String, Object))

        Public Sub New(msg() As Byte, pos As Integer)
            Dim len As Integer = BitConverter.ToUInt16(msg, pos) : pos += 2
            If len = &HFFFF Then
                mname = If(BitConverter.ToUInt16(msg, pos) = 10, "sp_executesql", "#" & BitConverter.ToUInt16(msg, pos)) : pos += 2
            Else
                mname = Encoding.Unicode.GetString(msg, pos, len * 2) : pos += len * 2
            End If
            pos += 2 ' option flags
            While pos < msg.Length
                Dim name As String = Encoding.Unicode.GetString(msg, pos + 1, msg(pos) * 2)
                pos += 1 + msg(pos) * 2 + 1
                mparams.Add(New KeyValuePair(Of String, Object)(name, ReadValue(msg, pos)))
            End While
        End Sub

        Public Function Execute(e As Engine) As List(Of Result)
            If mname = "sp_executesql" Then
                Dim named As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                For Each p In mparams.Skip(2)
                    named(p.Key) = p.Value
                Next
                Return e.Execute(CStr(mparams(0).Value), named)
            End If
            Return e.CallProcedure(mname, mparams)
        End Function

        ''' <summary>
        ''' TYPE_INFO and value of the parameter types SqlClient sends for 002's values.
        ''' </summary>
        Private Shared Function ReadValue(msg() As Byte, ByRef pos As Integer) As Object
            Dim type As Byte = msg(pos) : pos += 1
            Select Case type
                Case &H26, &H68, &H6D, &H6F, &H24 ' INTN, BITN, FLTN, DATETIMN, GUID
                    Dim len As Integer = msg(pos + 1) : pos += 2
                    If len = 0 Then Return DBNull.Value
                    Dim v As Object
                    Select Case True
                        Case type = &H6D : v = If(len = 8, BitConverter.ToDouble(msg, pos), CDbl(BitConverter.ToSingle(msg, pos)))
                        Case type = &H6F : v = New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(msg, pos)).AddMilliseconds(BitConverter.ToUInt32(msg, pos + 4) / 0.3)
                        Case type = &H24 : v = New Guid(msg.Skip(pos).Take(16).ToArray).ToString
                        Case len = 1 : v = CInt(msg(pos))
                        Case len = 2 : v = CInt(BitConverter.ToInt16(msg, pos))
                        Case len = 4 : v = BitConverter.ToInt32(msg, pos)
                        Case Else : v = BitConverter.ToInt64(msg, pos)
                    End Select
                    pos += len
                    Return v
                Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD ' n/var/char, var/binary
                    Dim max As Integer = BitConverter.ToUInt16(msg, pos) : pos += 2
                    If type <> &HA5 AndAlso type <> &HAD Then pos += 5 ' collation
                    Dim data As Byte()
                    If max = &HFFFF Then ' PLP: total length, then chunks ending in a zero length
                        If BitConverter.ToInt64(msg, pos) = -1 Then pos += 8 : Return DBNull.Value
                        pos += 8
                        Dim ms As New MemoryStream
                        Do
                            Dim n As Integer = BitConverter.ToInt32(msg, pos) : pos += 4
                            If n = 0 Then Exit Do
                            ms.Write(msg, pos, n) : pos += n
                        Loop
                        data = ms.ToArray
                    Else
                        Dim n As Integer = BitConverter.ToUInt16(msg, pos) : pos += 2
                        If n = &HFFFF Then Return DBNull.Value
                        data = New Byte(n - 1) {}
                        Array.Copy(msg, pos, data, 0, n) : pos += n
                    End If
                    If type = &HE7 OrElse type = &HEF Then Return Encoding.Unicode.GetString(data)
                    If type = &HA7 OrElse type = &HAF Then Return Encoding.GetEncoding(1252).GetString(data)
                    Return data
            End Select
            Throw New SqlError(8016, "The incoming RPC request has a parameter of type 0x" & Hex(type) & " that the stand-in does not read.")
        End Function
    End Class

    ''' <summary>
    ''' Builds a response's token stream.
    ''' </summary>
    Private Class Tokens
        Inherits MemoryStream

        Public Sub U8(v As Integer)
            WriteByte(CByte(v))
        End Sub
        Public Sub U16(v As Integer)
            Bytes(BitConverter.GetBytes(CUShort(v)))
        End Sub
        Public Sub U32(v As Integer)
            Bytes(BitConverter.GetBytes(v))
        End Sub
        Public Sub Bytes(b() As Byte)
            Write(b, 0, b.Length)
        End Sub
        Public Sub BVarChar(s As String)
            U8(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
        End Sub

        Public Sub EnvChange(type As Integer, value As String)
            U8(&HE3) : U16(3 + value.Length * 2) : U8(type) : BVarChar(value) : U8(0)
        End Sub

        Public Sub Done(token As Integer, status As Integer, curCmd As Integer, count As Long)
            U8(token) : U16(status) : U16(curCmd) : Bytes(BitConverter.GetBytes(count))
        End Sub

        Public Sub Err(e As SqlError)
            Dim server As String = Environment.MachineName
            U8(&HAA) : U16(4 + 1 + 1 + 2 + e.Message.Length * 2 + 1 + server.Length * 2 + 1 + 4)
            U32(e.Number) : U8(e.State) : U8(e.Severity)
            U16(e.Message.Length) : Bytes(Encoding.Unicode.GetBytes(e.Message))
            BVarChar(server) : U8(0) : U32(1)
        End Sub

        ''' <summary>
        ''' COLMETADATA and ROWs. Each column's type comes from its values: int, bigint, float,
        ''' varbinary(max) or nvarchar(max).
        ''' </summary>
        Public Sub Rows(r As Result)
            Dim types(r.Columns.Count - 1) As Char
            For c As Integer = 0 To types.Length - 1
                types(c) = "s"c
                For Each row In r.Rows
                    Dim v As Object = row(c)
                    If v Is Nothing OrElse IsDBNull(v) Then Continue For
                    If TypeOf v Is Byte() Then
                        types(c) = "b"c
                    ElseIf TypeOf v Is Double OrElse TypeOf v Is Single OrElse TypeOf v Is Decimal Then
                        types(c) = "f"c
                    ElseIf TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte OrElse TypeOf v Is Boolean Then
                        types(c) = If(types(c) = "l"c OrElse CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue, "l"c, "i"c)
                        Continue For
                    End If
                    Exit For
                Next
            Next
            U8(&H81) : U16(types.Length)
            For c As Integer = 0 To types.Length - 1
                U32(0) : U16(1)
                Select Case types(c)
                    Case "i"c : U8(&H26) : U8(4)
                    Case "l"c : U8(&H26) : U8(8)
                    Case "f"c : U8(&H6D) : U8(8)
                    Case "b"c : U8(&HA5) : U16(&HFFFF)
                    Case Else : U8(&HE7) : U16(&HFFFF) : Bytes(COLLATION)
                End Select
                BVarChar(r.Columns(c))
            Next
            For Each row In r.Rows
                U8(&HD1)
                For c As Integer = 0 To types.Length - 1
                    Dim v As Object = row(c), isNull As Boolean = v Is Nothing OrElse IsDBNull(v)
                    Select Case types(c)
                        Case "i"c : If isNull Then U8(0) Else U8(4) : U32(If(TypeOf v Is Boolean, If(v, 1, 0), CInt(v)))
                        Case "l"c : If isNull Then U8(0) Else U8(8) : Bytes(BitConverter.GetBytes(CLng(v)))
                        Case "f"c : If isNull Then U8(0) Else U8(8) : Bytes(BitConverter.GetBytes(CDbl(v)))
                        Case Else
                            If isNull Then
                                Bytes(BitConverter.GetBytes(-1L))
                            Else
                                Dim data() As Byte = If(types(c) = "b"c AndAlso TypeOf v Is Byte(), CType(v, Byte()), Encoding.Unicode.GetBytes(CStr(v)))
                                Bytes(BitConverter.GetBytes(CLng(data.Length)))
                                If data.Length > 0 Then U32(data.Length) : Bytes(data)
                                U32(0)
                            End If
                    End Select
                Next
            Next
        End Sub
    End Class
End Class
