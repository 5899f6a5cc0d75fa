' Stand-in for SQL Server, used only because SQL Server can't be had here:
' one TDS client connection (written from MS-TDS), backed by one PostgreSQL connection.
Class Session
    Public Tcp As TcpClient, Pg As NpgsqlConnection
    Dim S As Stream, Tx As NpgsqlTransaction, TxId As Long, Ver As UInteger, Pkt As Integer = 4096, NewPkt As Integer = 4096
    Shared ReadOnly U As Encoding = Encoding.Unicode
    Shared ReadOnly Coll As Byte() = {4, 4, &HD0, 0, 0} ' LCID 0x0404, case-insensitive: Chinese_Taiwan_Stroke_CI_AS

    Sub Serve()
        Try
            S = Tcp.GetStream()
            Do
                Dim t, st As Integer, m = ReadMsg(t, st)
                Dim o As New MemoryStream, w As New BinaryWriter(o, U)
                Try
                    ' A reset-connection status only rolls back an open transaction; SQL Server
                    ' also resets the rest of the session state.
                    If (st And &H18) <> 0 AndAlso Tx IsNot Nothing Then Tx.Rollback() : Tx = Nothing ' reset connection
                    Select Case t
                        Case &H12 ' PRELOGIN: VERSION, ENCRYPTION = not supported, INSTOPT, MARS off
                            w.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2, 0, 0})
                        Case &H10 : Login(m, w)
                        Case 1 : RunBatch(U.GetString(m, Hdr(m), m.Length - Hdr(m)), Nothing, w, False)
                        Case 3 : Rpc(m, w)
                        Case 14 : Tm(m, w)
                        ' An attention is read only after the previous reply is sent, so nothing
                        ' is cancelled; SQL Server stops the running request.
                        Case 6 : Done(w, &HFD, &H20, 0, 0)
                    End Select
                Catch ex As Exception When Not TypeOf ex Is IOException
                    o.SetLength(0) : Err(w, ex.Message) : Done(w, &HFD, 2, 0, 0)
                End Try
                Send(o.ToArray())
                Pkt = NewPkt
            Loop
        Catch ex As Exception
            If Not TypeOf ex Is IOException Then Console.Error.WriteLine(ex)
        Finally
            Pg?.Dispose() : Tcp.Close()
        End Try
    End Sub

    Function ReadMsg(ByRef t As Integer, ByRef st As Integer) As Byte()
        Dim ms As New MemoryStream, h(7) As Byte, first = True
        Do
            S.ReadExactly(h, 0, 8)
            If first Then t = h(0) : st = h(1) : first = False
            Dim b(h(2) * 256 + h(3) - 9) As Byte
            S.ReadExactly(b, 0, b.Length) : ms.Write(b, 0, b.Length)
            If (h(1) And 1) = 1 Then Return ms.ToArray()
        Loop
    End Function

    Sub Send(d As Byte())
        Dim i = 0, id = 1, last = False
        Do
            Dim n = Math.Min(Pkt - 8, d.Length - i)
            last = i + n >= d.Length
            S.Write(New Byte() {4, If(last, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, id And 255, 0}, 0, 8)
            S.Write(d, i, n) : i += n : id += 1
        Loop Until last
    End Sub

    ' Offset past ALL_HEADERS (TDS 7.2 and later).
    Function Hdr(m As Byte()) As Integer
        Return If(Ver >= &H72000000UI, BitConverter.ToInt32(m, 0), 0)
    End Function

    Sub Login(m As Byte(), w As BinaryWriter)
        ' No user name or password is checked: any login opens PostgreSQL with the configured
        ' credentials, whereas SQL Server authenticates the login.
        Ver = BitConverter.ToUInt32(m, 4)
        Dim ps = BitConverter.ToInt32(m, 8), db = U.GetString(m, BitConverter.ToUInt16(m, 68), BitConverter.ToUInt16(m, 70) * 2)
        Dim b As New NpgsqlConnectionStringBuilder(ConnStr)
        If db <> "" Then b.Database = db
        Pg = New NpgsqlConnection(b.ToString())
        Pg.Open()
        Dim prog = "Microsoft SQL Server"
        w.Write(CByte(&HAD)) : w.Write(CShort(10 + prog.Length * 2)) : w.Write(CByte(1))
        w.Write(BitConverter.GetBytes(Ver).Reverse().ToArray()) : BV(w, prog) : w.Write(New Byte() {16, 0, 0, 0})
        NewPkt = If(ps >= 512 AndAlso ps <= 32767, ps, 4096)
        Env(w, 1, b.Database, "master")
        Env(w, 4, NewPkt.ToString(), Pkt.ToString())
        Env(w, 7, Coll, New Byte() {})
        Done(w, &HFD, 0, 0, 0)
    End Sub

    ' Transaction manager request: begin / commit / rollback on the PostgreSQL connection.
    Sub Tm(m As Byte(), w As BinaryWriter)
        Dim rq = BitConverter.ToUInt16(m, Hdr(m)), x = Tx
        Tx = Nothing
        ' Begin rolls back an open transaction instead of nesting it as SQL Server does. Commit or
        ' rollback without one reports success where SQL Server raises an error, and other
        ' requests such as save points are refused.
        If rq = 5 Then
            Dim iso = m(Hdr(m) + 2)
            x?.Rollback()
            Tx = Pg.BeginTransaction(If(iso = 4, IsolationLevel.Serializable, If(iso = 3 OrElse iso = 5, IsolationLevel.RepeatableRead, IsolationLevel.ReadCommitted)))
            TxId += 1 : Env(w, 8, BitConverter.GetBytes(TxId), New Byte() {})
        ElseIf rq = 7 OrElse rq = 8 Then
            If rq = 7 Then x?.Commit() Else x?.Rollback()
            Env(w, If(rq = 7, 9, 10), New Byte() {}, BitConverter.GetBytes(TxId))
        Else
            Tx = x : Throw New NotSupportedException("transaction request " & rq & " is not supported")
        End If
        Done(w, &HFD, 0, 0, 0)
    End Sub

    ' RPC: sp_executesql (by ProcID 10 or by name) with its parameters.
    Sub Rpc(m As Byte(), w As BinaryWriter)
        Dim r As New BinaryReader(New MemoryStream(m)), ps As New List(Of NpgsqlParameter)
        r.BaseStream.Position = Hdr(m)
        Dim n = r.ReadUInt16(), name = If(n = &HFFFF, If(r.ReadUInt16() = 10, "sp_executesql", "?"), U.GetString(r.ReadBytes(n * 2)))
        r.ReadUInt16()
        While r.BaseStream.Position < m.Length
            Dim pn = U.GetString(r.ReadBytes(r.ReadByte() * 2))
            ' The parameter status byte is skipped, so output parameters are never sent back and
            ' the return status is always 0; SQL Server returns both.
            r.ReadByte()
            ps.Add(Param(r, pn))
        End While
        If Not name.ToLowerInvariant().EndsWith("sp_executesql") OrElse ps.Count = 0 Then Throw New NotSupportedException("Could not find stored procedure '" & name & "'.")
        Dim decl = Regex.Matches(If(ps.Count > 1, ps(1).Value.ToString(), ""), "@\w+")
        ' Parameters take the @ names of the declaration in order but keep the types the client
        ' sent; SQL Server converts them to the declared types.
        For i = 2 To Math.Min(ps.Count, decl.Count + 2) - 1
            ps(i).ParameterName = decl(i - 2).Value
        Next
        Dim ok = RunBatch(ps(0).Value.ToString(), ps.Skip(2).ToList(), w, True)
        w.Write(CByte(&H79)) : w.Write(0)
        Done(w, &HFE, If(ok, 0, 2), 0, 0)
    End Sub

    Function Param(r As BinaryReader, name As String) As NpgsqlParameter
        Dim t = r.ReadByte(), v As Object = DBNull.Value, ty = NpgsqlDbType.Text
        If t = &HA7 OrElse t = &HAF OrElse t = &HE7 OrElse t = &HEF Then ' (n)varchar, (n)char
            Dim ml = r.ReadUInt16(), b As Byte() = Nothing
            r.ReadBytes(5)
            If ml = &HFFFF Then ' PLP
                If r.ReadUInt64() <> UInt64.MaxValue Then
                    Dim ms As New MemoryStream, c = r.ReadInt32()
                    While c > 0
                        ms.Write(r.ReadBytes(c)) : c = r.ReadInt32()
                    End While
                    b = ms.ToArray()
                End If
            Else
                Dim l = r.ReadUInt16()
                If l <> &HFFFF Then b = r.ReadBytes(l)
            End If
            If b IsNot Nothing Then v = If(t >= &HE7, U, Ansi).GetString(b)
            Return New NpgsqlParameter(name, ty) With {.Value = v}
        End If
        Dim ml1 = r.ReadByte(), sc = 0
        If t = &H6A OrElse t = &H6C Then r.ReadByte() : sc = r.ReadByte()
        Dim n = r.ReadByte()
        Select Case t
            Case &H26 ' INTN
                ty = If(ml1 = 8, NpgsqlDbType.Bigint, If(ml1 = 4, NpgsqlDbType.Integer, NpgsqlDbType.Smallint))
                Select Case n
                    Case 1 : v = CShort(r.ReadByte())
                    Case 2 : v = r.ReadInt16()
                    Case 4 : v = r.ReadInt32()
                    Case 8 : v = r.ReadInt64()
                End Select
            Case &H68 ' BITN
                ty = NpgsqlDbType.Boolean
                If n > 0 Then v = r.ReadByte() <> 0
            Case &H6D ' FLTN
                ty = If(ml1 = 4, NpgsqlDbType.Real, NpgsqlDbType.Double)
                If n = 4 Then v = r.ReadSingle() Else If n = 8 Then v = r.ReadDouble()
            Case &H6E ' MONEYN
                ty = NpgsqlDbType.Numeric
                If n = 4 Then v = r.ReadInt32() / 10000D Else If n = 8 Then v = ((CLng(r.ReadInt32()) << 32) Or r.ReadUInt32()) / 10000D
            Case &H6F ' DATETIMN
                ty = NpgsqlDbType.Timestamp
                If n = 8 Then v = New DateTime(1900, 1, 1).AddDays(r.ReadInt32()).AddTicks(r.ReadUInt32() * 100000L \ 3)
                If n = 4 Then v = New DateTime(1900, 1, 1).AddDays(r.ReadUInt16()).AddMinutes(r.ReadUInt16())
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                ty = NpgsqlDbType.Numeric
                If n > 0 Then
                    Dim pos = r.ReadByte() = 1, b(15) As Byte
                    r.Read(b, 0, n - 1)
                    v = New Decimal(BitConverter.ToInt32(b, 0), BitConverter.ToInt32(b, 4), BitConverter.ToInt32(b, 8), Not pos, sc)
                End If
            Case Else
                Throw New NotSupportedException("parameter type 0x" & Hex(t) & " is not supported")
        End Select
        Return New NpgsqlParameter(name, ty) With {.Value = v}
    End Function

    ' Runs each statement of a batch on PostgreSQL and writes its results as TDS tokens.
    Function RunBatch(sql As String, ps As List(Of NpgsqlParameter), w As BinaryWriter, proc As Boolean) As Boolean
        Dim tok As Byte = If(proc, &HFF, &HFD), stmts = SplitBatch(sql)
        Dim spell As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(sql, "\w+")
            spell.TryAdd(m.Value.ToLowerInvariant(), m.Value)
        Next
        If stmts.Count = 0 Then Done(w, tok, 0, 0, 0)
        For i = 0 To stmts.Count - 1
            Dim more = If(i < stmts.Count - 1, 1, 0), pos = w.BaseStream.Position
            Try
                ' SET statements are acknowledged but not run, so options such as NOCOUNT or
                ' XACT_ABORT have no effect, unlike on SQL Server.
                If Regex.IsMatch(stmts(i), "^\s*SET\s", RegexOptions.IgnoreCase) Then Done(w, tok, more, 0, 0) : Continue For
                Using c As New NpgsqlCommand(Rewrite(stmts(i)), Pg)
                    If ps IsNot Nothing Then c.Parameters.AddRange(ps.Select(Function(p) p.Clone()).ToArray())
                    Using r = c.ExecuteReader()
                        Dim nf = r.FieldCount, cnt As Long = -1
                        If nf > 0 Then
                            Dim rows As New List(Of Object()), codes(nf - 1) As TypeCode, sc(nf - 1) As Integer
                            While r.Read()
                                Dim a(nf - 1) As Object
                                r.GetValues(a) : rows.Add(a)
                            End While
                            w.Write(CByte(&H81)) : w.Write(CShort(nf))
                            For j = 0 To nf - 1
                                Dim jj = j, x As String = Nothing, nm = r.GetName(j)
                                codes(j) = Type.GetTypeCode(r.GetFieldType(j))
                                ' Every column is announced as nullable. Text and unmapped types
                                ' go out as nvarchar(max), and decimals as decimal(38, s) with s
                                ' the largest scale in the rows; SQL Server reports the declared
                                ' type and nullability.
                                w.Write(0) : w.Write(CShort(1)) ' user type, flags: nullable
                                Select Case codes(j)
                                    Case TypeCode.Int16 : w.Write(New Byte() {&H26, 2})
                                    Case TypeCode.Int32 : w.Write(New Byte() {&H26, 4})
                                    Case TypeCode.Int64 : w.Write(New Byte() {&H26, 8})
                                    Case TypeCode.Boolean : w.Write(New Byte() {&H68, 1})
                                    Case TypeCode.Single : w.Write(New Byte() {&H6D, 4})
                                    Case TypeCode.Double : w.Write(New Byte() {&H6D, 8})
                                    Case TypeCode.DateTime : w.Write(New Byte() {&H6F, 8})
                                    Case TypeCode.Decimal
                                        sc(j) = rows.Select(Function(a) If(TypeOf a(jj) Is Decimal, (Decimal.GetBits(CDec(a(jj)))(3) >> 16) And 255, 0)).DefaultIfEmpty().Max()
                                        w.Write(New Byte() {&H6A, 17, 38, sc(j)})
                                    Case Else
                                        codes(j) = TypeCode.String : w.Write(New Byte() {&HE7, &HFF, &HFF}) : w.Write(Coll)
                                End Select
                                If spell.TryGetValue(nm.ToLowerInvariant(), x) OrElse Schema.TryGetValue(nm.ToLowerInvariant(), x) Then nm = x
                                BV(w, nm)
                            Next
                            For Each a In rows
                                w.Write(CByte(&HD1))
                                For j = 0 To nf - 1
                                    WriteValue(w, codes(j), sc(j), a(j))
                                Next
                            Next
                            cnt = rows.Count
                        End If
                        r.Close()
                        If nf = 0 Then cnt = r.RecordsAffected
                        Done(w, tok, more Or If(cnt >= 0, &H10, 0), If(nf > 0, &HC1, &HC3), Math.Max(cnt, 0))
                    End Using
                End Using
            Catch ex As Exception When Not TypeOf ex Is IOException
                If w.BaseStream Is Stream.Null Then Throw
                w.BaseStream.SetLength(pos)
                Err(w, If(TryCast(ex, PostgresException)?.MessageText, ex.Message)) : Done(w, tok, 2, 0, 0)
                Return False
            End Try
        Next
        Return True
    End Function

    Sub WriteValue(w As BinaryWriter, code As TypeCode, sc As Integer, v As Object)
        If IsDBNull(v) Then
            If code = TypeCode.String Then w.Write(-1L) Else w.Write(CByte(0))
            Return
        End If
        Select Case code
            Case TypeCode.Int16 : w.Write(CByte(2)) : w.Write(CShort(v))
            Case TypeCode.Int32 : w.Write(CByte(4)) : w.Write(CInt(v))
            Case TypeCode.Int64 : w.Write(CByte(8)) : w.Write(CLng(v))
            Case TypeCode.Boolean : w.Write(CByte(1)) : w.Write(CBool(v))
            Case TypeCode.Single : w.Write(CByte(4)) : w.Write(CSng(v))
            Case TypeCode.Double : w.Write(CByte(8)) : w.Write(CDbl(v))
            Case TypeCode.Decimal
                Dim d = CDec(v), b = BigInteger.Parse(Math.Abs(d).ToString("F" & sc, CultureInfo.InvariantCulture).Replace(".", "")).ToByteArray()
                w.Write(CByte(17)) : w.Write(CByte(If(d < 0, 0, 1))) : w.Write(b) : w.Write(New Byte(15 - b.Length) {})
            Case TypeCode.DateTime
                Dim d = CDate(v)
                w.Write(CByte(8)) : w.Write((d.Date - New DateTime(1900, 1, 1)).Days)
                w.Write(CInt(Math.Min(25919999, Math.Round(d.TimeOfDay.Ticks * 3 / 100000.0))))
            Case Else ' nvarchar(max) as PLP: total length, one chunk, terminator
                Dim b = U.GetBytes(Convert.ToString(v, CultureInfo.InvariantCulture))
                w.Write(CLng(b.Length))
                If b.Length > 0 Then w.Write(b.Length) : w.Write(b)
                w.Write(0)
        End Select
    End Sub

    Shared Sub BV(w As BinaryWriter, s As String)
        w.Write(CByte(s.Length)) : w.Write(U.GetBytes(s))
    End Sub

    Shared Sub Done(w As BinaryWriter, tok As Byte, st As Integer, cmd As Integer, n As Long)
        w.Write(tok) : w.Write(CShort(st)) : w.Write(CShort(cmd)) : w.Write(n)
    End Sub

    Shared Sub Err(w As BinaryWriter, msg As String)
        If msg.Length > 4000 Then msg = msg.Substring(0, 4000)
        ' Every error goes out as number 50000, state 1, severity 16 rather than SQL Server's own
        ' number.
        w.Write(CByte(&HAA)) : w.Write(CShort(14 + msg.Length * 2)) : w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
        w.Write(CShort(msg.Length)) : w.Write(U.GetBytes(msg)) : w.Write(CShort(0)) : w.Write(1)
    End Sub

    ' ENVCHANGE with new and old values: strings as B_VARCHAR, byte arrays as B_VARBYTE.
    Shared Sub Env(w As BinaryWriter, ty As Byte, nv As Object, ov As Object)
        Dim ms As New MemoryStream
        ms.WriteByte(ty)
        For Each x In {nv, ov}
            Dim b As Byte() = If(TypeOf x Is String, U.GetBytes(CStr(x)), x)
            ms.WriteByte(x.Length) : ms.Write(b, 0, b.Length)
        Next
        w.Write(CByte(&HE3)) : w.Write(CShort(ms.Length)) : w.Write(ms.ToArray())
    End Sub
End Class
