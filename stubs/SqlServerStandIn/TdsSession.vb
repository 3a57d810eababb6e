' A plain stand-in for SQL Server, for running this project's code without one: speaks enough TDS
' on loopback for System.Data.SqlClient under Mono, keeps no data, answers a command from the rows
' file it is given or else as done with no rows, and logs what it receives. This file: one client
' connection, message by message.

''' <summary>One connection: pre-login, login, then batches, RPC calls and transaction requests, each answered as done.</summary>
Friend Class TdsSession
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34} ' SQL_Latin1_General_CP1_CI_AS
    Private Shared ReadOnly ProcNames As String() = {"", "sp_cursor", "sp_cursoropen", "sp_cursorprepare", "sp_cursorexecute",
        "sp_cursorprepexec", "sp_cursorunprepare", "sp_cursorfetch", "sp_cursoroption", "sp_cursorclose", "sp_executesql",
        "sp_prepare", "sp_execute", "sp_prepexec", "sp_prepexecrpc", "sp_unprepare"}
    Private Shared ReadOnly UseDatabase As New Regex("^\s*use\s+(?:\[(?<db>[^\]]+)\]|(?<db>[^\s;]+))\s*(;|$)", RegexOptions.IgnoreCase)
    Private Shared _lastTransaction As Long

    Private ReadOnly _server As StandInServer
    Private ReadOnly _client As TcpClient
    Private ReadOnly _stream As NetworkStream
    Private ReadOnly _spid As Integer
    Private ReadOnly _out As New MemoryStream
    Private ReadOnly _w As BinaryWriter
    Private _packetSize As Integer = 4096
    Private _loginDb As String = "master"
    Private _db As String = "master"
    Private _transaction As Long
    Private _transactionName As String = ""

    Public Sub New(server As StandInServer, client As TcpClient, spid As Integer)
        _server = server
        _client = client
        _stream = client.GetStream()
        _spid = spid
        _w = New BinaryWriter(_out)
    End Sub

    Public Sub Run()
        Try
            Dim type, status As Byte
            Do
                Dim message = ReadMessage(type, status)
                If message Is Nothing Then Exit Do
                If (status And &H18) <> 0 Then ' reset connection (pooling): back to the login database
                    _db = _loginDb
                    If (status And &H8) <> 0 Then _transaction = 0
                End If
                Try
                    Select Case type
                        Case &H12 : PreLogin()
                        Case &H10 : Login(message)
                        Case &H1 : Batch(message)
                        Case &H3 : Rpc(message)
                        Case &HE : TransactionManager(message)
                        Case &H6 ' attention: acknowledge
                            _server.Log(_db, "ATTENTION", "cancel", Nothing)
                            Done(&HFD, &H20)
                        Case Else
                            _server.Log(_db, "UNSUPPORTED", "packet type 0x" & type.ToString("X2"), Nothing)
                            Done(&HFD, 0)
                    End Select
                Catch ex As Exception ' a request it could not read: logged, answered as done
                    _server.Log(_db, "UNREADABLE", "packet type 0x" & type.ToString("X2") & ": " & ex.Message, Nothing)
                    _out.SetLength(0)
                    Done(&HFD, 0)
                End Try
                Send()
            Loop
        Catch ex As Exception
            ' closed by the client or by Stop()
        Finally
            _server.Forget(_client)
        End Try
    End Sub

    ''' <summary>One message (packets up to the end-of-message status bit); Nothing once the client is gone.</summary>
    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim body As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadExactly(header, 8) Then Return Nothing
            If body.Length = 0 Then type = header(0) : status = header(1)
            Dim data((CInt(header(2)) << 8 Or header(3)) - 9) As Byte
            If Not ReadExactly(data, data.Length) Then Return Nothing
            body.Write(data, 0, data.Length)
            If (header(1) And 1) <> 0 Then Return body.ToArray()
        Loop
    End Function

    Private Function ReadExactly(buffer As Byte(), count As Integer) As Boolean
        Dim got = 0
        While got < count
            Dim n = _stream.Read(buffer, got, count - got)
            If n <= 0 Then Return False
            got += n
        End While
        Return True
    End Function

    ''' <summary>Sends the tokens written so far as one tabular-result message, in packets of the agreed size.</summary>
    Private Sub Send()
        Dim data = _out.ToArray()
        _out.SetLength(0)
        Dim pos = 0, id = 1
        Do
            Dim n = Math.Min(_packetSize - 8, data.Length - pos)
            Dim packet(n + 7) As Byte
            packet(0) = 4
            packet(1) = If(pos + n >= data.Length, 1, 0)
            packet(2) = CByte((n + 8) >> 8) : packet(3) = CByte((n + 8) And &HFF)
            packet(4) = CByte(_spid >> 8) : packet(5) = CByte(_spid And &HFF)
            packet(6) = CByte(id And &HFF)
            Buffer.BlockCopy(data, pos, packet, 8, n)
            _stream.Write(packet, 0, packet.Length)
            pos += n : id += 1
        Loop While pos < data.Length
    End Sub

    Private Sub PreLogin()
        ' Options VERSION (15.0.2000), ENCRYPTION = ENCRYPT_NOT_SUP, INSTOPT (ok), MARS (off); offset and length big-endian.
        Dim tokens = {0, 1, 2, 4}, lengths = {6, 1, 1, 1}, offset = 4 * 5 + 1
        For i = 0 To 3
            _w.Write(CByte(tokens(i))) : _w.Write(CByte(0)) : _w.Write(CByte(offset)) : _w.Write(CByte(0)) : _w.Write(CByte(lengths(i)))
            offset += lengths(i)
        Next
        _w.Write(CByte(&HFF))
        _w.Write(New Byte() {15, 0, &H7, &HD0, 0, 0, 2, 0, 0})
    End Sub

    Private Sub Login(m As Byte())
        Dim size = BitConverter.ToInt32(m, 8)
        If size >= 512 AndAlso size <= 32767 Then _packetSize = size
        Dim offset = BitConverter.ToUInt16(m, 68), chars = BitConverter.ToUInt16(m, 70) ' database
        _loginDb = If(chars = 0, "master", Encoding.Unicode.GetString(m, offset, 2 * chars))
        _db = _loginDb
        EnvString(1, _db, "master")
        EnvBytes(7, Collation, New Byte() {})
        EnvString(4, _packetSize.ToString(CultureInfo.InvariantCulture), "4096")
        Const Product = "Microsoft SQL Server"
        _w.Write(CByte(&HAD)) : _w.Write(CUShort(10 + 2 * Product.Length)) ' LOGINACK
        _w.Write(CByte(1))
        _w.Write(New Byte() {m(7), m(6), m(5), m(4)}) ' the client's TDS version, sent back big-endian
        BVarChar(Product)
        _w.Write(New Byte() {15, 0, &H7, &HD0})
        Done(&HFD, 0)
    End Sub

    Private Sub Batch(m As Byte())
        Dim start = HeadersLength(m)
        Dim text = Encoding.Unicode.GetString(m, start, m.Length - start)
        _server.Log(_db, "BATCH", text, Nothing)
        Dim use = UseDatabase.Match(text)
        If use.Success Then
            Dim old = _db
            _db = use.Groups("db").Value
            EnvString(1, _db, old)
        End If
        Results(_server.Answer(_db, text), &HFD)
        Done(&HFD, &H10)
    End Sub

    ''' <summary>RPC calls (several may come in one message): log, the rows file's result sets, RETURNSTATUS 0, output parameters
    ''' echoed back or as the rows file gives them, DONEPROC.</summary>
    Private Sub Rpc(m As Byte())
        Dim r As New TdsReader(m, HeadersLength(m))
        Do
            Dim nameLength = r.U16()
            Dim proc As String
            If nameLength = &HFFFF Then
                Dim id = r.U16()
                proc = If(id < ProcNames.Length, ProcNames(id), "procid " & id)
            Else
                proc = r.Str(nameLength)
            End If
            r.U16() ' option flags
            Dim isSql = String.Equals(proc, "sp_executesql", StringComparison.OrdinalIgnoreCase)
            Dim text = proc, params As New List(Of String), outputs As New List(Of Object())
            Try
                Dim ordinal = 0
                While Not r.AtEnd AndAlso r.Data(r.Pos) < &H80 ' &H80, &HFE, &HFF end one call of a batch of calls
                    Dim name = r.Str(r.U8()), flags = r.U8(), start = r.Pos
                    Dim value = r.Value()
                    If isSql AndAlso ordinal = 0 Then
                        text = If(value.StartsWith("'"), value.Substring(1, value.Length - 2).Replace("''", "'"), value)
                    ElseIf Not (isSql AndAlso ordinal = 1) Then ' the parameter declarations
                        params.Add(If(name = "", "#" & ordinal, name) & "=" & value & If((flags And 1) <> 0, " OUTPUT", ""))
                    End If
                    If (flags And 1) <> 0 Then outputs.Add(New Object() {ordinal, name, r.Since(start)})
                    ordinal += 1
                End While
            Catch ex As Exception ' a type it does not decode (sql_variant, UDT, table-valued): the rest is not read
                params.Add("(" & ex.Message & "; rest not read)")
                r.Pos = m.Length
            End Try
            _server.Log(_db, If(isSql, "SQL", "PROC"), text, String.Join(", ", params))
            Dim answer = _server.Answer(_db, text & " " & String.Join(", ", params)), given As String() = Nothing
            Results(answer, &HFF)
            _w.Write(CByte(&H79)) : _w.Write(0) ' RETURNSTATUS 0
            For Each o In outputs ' RETURNVALUE: the value sent, as a procedure that leaves an OUTPUT parameter alone returns it
                _w.Write(CByte(&HAC)) : _w.Write(CUShort(o(0))) : BVarChar(CStr(o(1)))
                _w.Write(CByte(1)) : _w.Write(0UI) : _w.Write(CUShort(0))
                If answer IsNot Nothing AndAlso answer.Outputs.TryGetValue(CStr(o(1)), given) Then
                    Dim scale = DecimalScale({given(1)})
                    TypeInfo(given(0), scale) : Value(given(0), scale, given(1))
                Else
                    _w.Write(CType(o(2), Byte()))
                End If
            Next
            If Not r.AtEnd Then r.U8()
            Done(&HFE, If(r.AtEnd, 0, 1))
        Loop Until r.AtEnd
    End Sub

    ''' <summary>Begin, commit, rollback, save (names are B_VARBYTE): a transaction descriptor is handed out and taken back by ENVCHANGE.</summary>
    Private Sub TransactionManager(m As Byte())
        Dim r As New TdsReader(m, HeadersLength(m))
        Dim request = r.U16(), name = ""
        Select Case request
            Case 5 ' TM_BEGIN_XACT: isolation level, name
                r.U8()
                name = r.Str(r.U8() \ 2)
                BeginTransaction(name)
            Case 7, 8 ' TM_COMMIT_XACT, TM_ROLLBACK_XACT: name, flags (1 = begin another: isolation level, name)
                name = r.Str(r.U8() \ 2)
                If request = 7 OrElse name = "" OrElse name = _transactionName Then ' not a rollback to a savepoint
                    EnvBytes(If(request = 7, 9, 10), New Byte() {}, If(_transaction = 0, New Byte() {}, BitConverter.GetBytes(_transaction)))
                    _transaction = 0
                End If
                If Not r.AtEnd AndAlso (r.U8() And 1) <> 0 Then
                    r.U8()
                    BeginTransaction(r.Str(r.U8() \ 2))
                End If
            Case 9 ' TM_SAVE_XACT: name
                name = r.Str(r.U8() \ 2)
        End Select
        Dim verb = If(request = 5, "BEGIN", If(request = 7, "COMMIT", If(request = 8, "ROLLBACK", If(request = 9, "SAVE", "REQUEST " & request))))
        _server.Log(_db, "TRAN", verb & If(name = "", "", " " & name), Nothing)
        Done(&HFD, 0)
    End Sub

    Private Sub BeginTransaction(name As String)
        _transaction = Interlocked.Increment(_lastTransaction)
        _transactionName = name
        EnvBytes(8, BitConverter.GetBytes(_transaction), New Byte() {})
    End Sub

    ''' <summary>Each result set: COLMETADATA, a ROW a row, then DONE (batch) or DONEINPROC (RPC) with more results to come and the row count.</summary>
    Private Sub Results(answer As Answer, doneToken As Byte)
        If answer Is Nothing Then Return
        For Each rs In answer.Sets
            Dim scales = Enumerable.Range(0, rs.Names.Count).Select(Function(c) DecimalScale(rs.Rows.Select(Function(row) If(c < row.Length, row(c), "")))).ToArray()
            _w.Write(CByte(&H81)) : _w.Write(CUShort(rs.Names.Count))
            For c = 0 To rs.Names.Count - 1
                _w.Write(0UI) : _w.Write(CUShort(1)) ' user type; flags: nullable
                TypeInfo(rs.Types(c), scales(c))
                BVarChar(rs.Names(c))
            Next
            For Each row In rs.Rows
                _w.Write(CByte(&HD1))
                For c = 0 To rs.Names.Count - 1
                    Value(rs.Types(c), scales(c), If(c < row.Length, row(c), ""))
                Next
            Next
            _w.Write(doneToken) : _w.Write(CUShort(&H11)) : _w.Write(CUShort(&HC1)) : _w.Write(CLng(rs.Rows.Count)) ' SELECT
        Next
    End Sub

    ''' <summary>A decimal column's scale: the most digits after the point among its values.</summary>
    Private Shared Function DecimalScale(values As IEnumerable(Of String)) As Byte
        Return CByte(Math.Min(38, values.Select(Function(v) If(v.Contains("."), v.Length - v.IndexOf(".") - 1, 0)).DefaultIfEmpty(0).Max()))
    End Function

    ''' <summary>TYPE_INFO of a rows-file type: INTN, BITN, FLTN, DATETIMN, DECIMALN(38, scale), else NVARCHAR(4000).</summary>
    Private Sub TypeInfo(type As String, scale As Byte)
        Select Case type
            Case "int", "bigint" : _w.Write(CByte(&H26)) : _w.Write(CByte(If(type = "int", 4, 8)))
            Case "bit" : _w.Write(CByte(&H68)) : _w.Write(CByte(1))
            Case "float" : _w.Write(CByte(&H6D)) : _w.Write(CByte(8))
            Case "date" : _w.Write(CByte(&H6F)) : _w.Write(CByte(8))
            Case "decimal" : _w.Write(New Byte() {&H6A, 17, 38, scale})
            Case Else : _w.Write(CByte(&HE7)) : _w.Write(CUShort(8000)) : _w.Write(Collation)
        End Select
    End Sub

    ''' <summary>A value as the rows file gives it, in its type's encoding; NULL (or an empty non-text cell) is a null.</summary>
    Private Sub Value(type As String, scale As Byte, text As String)
        Dim inv = CultureInfo.InvariantCulture
        If type = "text" Then
            Dim b = Encoding.Unicode.GetBytes(text)
            If text = "NULL" Then _w.Write(CUShort(&HFFFF)) Else _w.Write(CUShort(b.Length)) : _w.Write(b)
            Return
        End If
        If text.Trim() = "" OrElse text = "NULL" Then _w.Write(CByte(0)) : Return
        Select Case type
            Case "int" : _w.Write(CByte(4)) : _w.Write(Integer.Parse(text, inv))
            Case "bigint" : _w.Write(CByte(8)) : _w.Write(Long.Parse(text, inv))
            Case "bit" : _w.Write(CByte(1)) : _w.Write(CByte(If(text.Trim() = "1" OrElse text.Trim().ToLowerInvariant() = "true", 1, 0)))
            Case "float" : _w.Write(CByte(8)) : _w.Write(Double.Parse(text, inv))
            Case "date" ' DATETIME: days since 1900, then three-hundredths of a second
                Dim d = Date.Parse(text, inv)
                _w.Write(CByte(8)) : _w.Write((d.Date - New Date(1900, 1, 1)).Days) : _w.Write(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
            Case "decimal"
                Dim v = SqlDecimal.ConvertToPrecScale(New SqlDecimal(Decimal.Parse(text, NumberStyles.Float, inv)), 38, scale)
                _w.Write(CByte(17)) : _w.Write(CByte(If(v.IsPositive, 1, 0)))
                For Each part In v.Data
                    _w.Write(part)
                Next
        End Select
    End Sub

    ''' <summary>Length of the ALL_HEADERS block (transaction descriptor etc.) that starts batches, RPCs and TM requests.</summary>
    Private Shared Function HeadersLength(m As Byte()) As Integer
        If m.Length < 4 Then Return 0
        Dim n = BitConverter.ToInt32(m, 0)
        Return If(n >= 4 AndAlso n <= m.Length, n, 0)
    End Function

    Private Sub BVarChar(s As String)
        _w.Write(CByte(s.Length))
        _w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Private Sub EnvString(type As Byte, newValue As String, oldValue As String)
        _w.Write(CByte(&HE3)) : _w.Write(CUShort(3 + 2 * (newValue.Length + oldValue.Length)))
        _w.Write(type) : BVarChar(newValue) : BVarChar(oldValue)
    End Sub

    Private Sub EnvBytes(type As Byte, newValue As Byte(), oldValue As Byte())
        _w.Write(CByte(&HE3)) : _w.Write(CUShort(3 + newValue.Length + oldValue.Length))
        _w.Write(type)
        _w.Write(CByte(newValue.Length)) : _w.Write(newValue)
        _w.Write(CByte(oldValue.Length)) : _w.Write(oldValue)
    End Sub

    ''' <summary>DONE (&amp;HFD) or DONEPROC (&amp;HFE): status (&amp;H1 more, &amp;H10 count valid, &amp;H20 attention ack), command, row count 0.</summary>
    Private Sub Done(token As Byte, status As Integer)
        _w.Write(token) : _w.Write(CUShort(status)) : _w.Write(CUShort(0)) : _w.Write(0L)
    End Sub
End Class
