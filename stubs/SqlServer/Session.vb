' Stand-in for SQL Server for this project: one client connection. Reads TDS 7.4 requests (PRELOGIN, LOGIN7, SQLBatch,
' RPC sp_executesql, TransactionManager, Attention), runs the statements on a PostgreSQL connection of its own and answers
' with TDS tokens (COLMETADATA, ROW, DONE, ERROR, ENVCHANGE, LOGINACK, RETURNSTATUS, DONEPROC).
Class Session
    ' Collation Chinese_Taiwan_Stroke_CI_AS (LCID 0x0404, code page 950) for character data
    Private Shared ReadOnly bytColl As Byte() = {4, 4, &HD0, 0, 0}
    Private Shared ReadOnly objAnsi As Encoding = Encoding.GetEncoding(950)
    Private ReadOnly objClient As TcpClient, objNet As NetworkStream
    Private objOut As New MemoryStream, w As BinaryWriter
    Private objPg As NpgsqlConnection, objTx As NpgsqlTransaction, lngTxId As Long, intPacket As Integer = 4096

    Sub New(objTcp As TcpClient)
        objClient = objTcp : objClient.NoDelay = True : objNet = objTcp.GetStream() : w = New BinaryWriter(objOut)
    End Sub

    Sub Run()
        Try
            Do
                Dim intType, intStatus As Integer
                Dim m = ReadMessage(intType, intStatus)
                If m Is Nothing Then Exit Do
                ' Only an open transaction is rolled back when the reset-connection bit (status 8)
                ' is set. SQL Server's reset also restores other session state, such as SET
                ' options and temporary tables.
                If (intStatus And 8) <> 0 AndAlso objTx IsNot Nothing Then objTx.Rollback() : objTx.Dispose() : objTx = Nothing
                Select Case intType
                    Case 18 : w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 12, 0, 7, &HD0, 0, 0, 2})
                    Case 16 : If Not Login(m) Then Send() : Exit Do
                    Case 1 : Dim h = BitConverter.ToInt32(m, 0) : RunSql(Encoding.Unicode.GetString(m, h, m.Length - h), New List(Of NpgsqlParameter), False)
                    Case 3 : Rpc(m)
                    Case 14 : TranRequest(m)
                    ' An attention gets only its acknowledging DONE. Messages are read one at a
                    ' time after the previous request has finished, so no running statement is
                    ' stopped, as SQL Server would stop it.
                    Case 6 : Done(&HFD, &H20, 0, 0)
                    Case Else : ErrorToken("unsupported TDS packet type " & intType) : Done(&HFD, 2, 0, 0)
                End Select
                Send()
            Loop
        Catch ex As Exception
            Console.Error.WriteLine("connection ended: " & ex.Message)
        Finally
            If objTx IsNot Nothing Then objTx.Dispose()
            If objPg IsNot Nothing Then objPg.Dispose()
            objClient.Close()
        End Try
    End Sub

    Private Function ReadFull(n As Integer) As Byte()
        Dim b(n - 1) As Byte, k = 0
        While k < n
            Dim r = objNet.Read(b, k, n - k)
            If r <= 0 Then Return Nothing
            k += r
        End While
        Return b
    End Function

    ' Joins the packets of one message; type and status come from its first packet.
    Private Function ReadMessage(ByRef intType As Integer, ByRef intStatus As Integer) As Byte()
        Dim ms As New MemoryStream, blnFirst = True
        Do
            Dim h = ReadFull(8)
            If h Is Nothing Then Return Nothing
            If blnFirst Then intType = h(0) : intStatus = h(1) : blnFirst = False
            Dim d = ReadFull(h(2) * 256 + h(3) - 8)
            If d Is Nothing Then Return Nothing
            ms.Write(d, 0, d.Length)
            If (h(1) And 1) <> 0 Then Return ms.ToArray()
        Loop
    End Function

    ' Sends the tokens written so far as type 4 packets of the negotiated size.
    Private Sub Send()
        Dim d = objOut.ToArray(), intPos = 0, intId = 1
        objOut.SetLength(0)
        While intPos < d.Length
            Dim n = Math.Min(intPacket - 8, d.Length - intPos)
            Dim p(n + 7) As Byte
            p(0) = 4 : p(1) = If(intPos + n >= d.Length, 1, 0) : p(2) = (n + 8) >> 8 : p(3) = (n + 8) And 255 : p(6) = intId And 255
            Buffer.BlockCopy(d, intPos, p, 8, n)
            objNet.Write(p, 0, p.Length)
            intPos += n : intId += 1
        End While
    End Sub

    Private Shared Function BVar(s As String) As Byte()
        Dim b = Encoding.Unicode.GetBytes(s), r(b.Length) As Byte
        r(0) = s.Length : b.CopyTo(r, 1)
        Return r
    End Function

    Private Shared Function BBin(b As Byte()) As Byte()
        Dim r(b.Length) As Byte
        r(0) = b.Length : b.CopyTo(r, 1)
        Return r
    End Function

    Private Sub EnvChange(intType As Integer, bytNew As Byte(), bytOld As Byte())
        w.Write(CByte(&HE3)) : w.Write(CUShort(1 + bytNew.Length + bytOld.Length)) : w.Write(CByte(intType)) : w.Write(bytNew) : w.Write(bytOld)
    End Sub

    Private Sub Done(intToken As Integer, intStatus As Integer, intCmd As Integer, lngCount As Long)
        w.Write(CByte(intToken)) : w.Write(CUShort(intStatus)) : w.Write(CUShort(intCmd)) : w.Write(lngCount)
    End Sub

    Private Sub ErrorToken(strMsg As String)
        Dim b = Encoding.Unicode.GetBytes(strMsg)
        w.Write(CByte(&HAA)) : w.Write(CUShort(14 + b.Length)) : w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
        w.Write(CUShort(strMsg.Length)) : w.Write(b) : w.Write(CByte(0)) : w.Write(CByte(0)) : w.Write(1)
    End Sub

    Private Shared Function ErrText(ex As Exception) As String
        Dim objPgEx = TryCast(ex, PostgresException)
        Return If(objPgEx IsNot Nothing, objPgEx.MessageText, ex.Message)
    End Function

    ''' <summary>
    ''' Only the packet size and the database name are read from LOGIN7. The user name and password
    ''' are never checked, whereas SQL Server rejects a login with bad credentials.
    ''' </summary>
    Private Function Login(m As Byte()) As Boolean
        intPacket = BitConverter.ToInt32(m, 8)
        If intPacket < 512 OrElse intPacket > 32767 Then intPacket = 4096
        Dim strDb = Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, 68), BitConverter.ToUInt16(m, 70) * 2)
        If strDb = "" Then strDb = strDefDb
        Try
            PrepareDb(strDb, Nothing)
            objPg = New NpgsqlConnection(ConnStr(strDb))
            objPg.Open()
        Catch ex As Exception
            ErrorToken(ErrText(ex)) : Done(&HFD, 2, 0, 0)
            Return False
        End Try
        EnvChange(1, BVar(strDb), BVar("master"))
        ' The same fixed collation is reported for every database. SQL Server reports the
        ' collation of the database that was joined.
        EnvChange(7, BBin(bytColl), {0})
        Dim bytName = Encoding.Unicode.GetBytes("Microsoft SQL Server")
        w.Write(CByte(&HAD)) : w.Write(CUShort(10 + bytName.Length)) : w.Write(New Byte() {1, &H74, 0, 0, 4, 20})
        w.Write(bytName) : w.Write(New Byte() {12, 0, 7, &HD0})
        EnvChange(4, BVar(intPacket.ToString()), BVar("4096"))
        Done(&HFD, 0, 0, 0)
        Return True
    End Function

    ' TransactionManager request: 5 begin, 7 commit, 8 rollback (others just answered).
    Private Sub TranRequest(m As Byte())
        Dim intReq = BitConverter.ToUInt16(m, BitConverter.ToInt32(m, 0)), strErr As String = Nothing
        Try
            Select Case intReq
                Case 5
                    ' The isolation level carried in the begin request is not read, so the
                    ' transaction opens at the PostgreSQL connection's default. SQL Server applies
                    ' the level that was sent.
                    objTx = objPg.BeginTransaction() : lngTxId += 1
                    EnvChange(8, BBin(BitConverter.GetBytes(lngTxId)), {0})
                Case 7, 8
                    If objTx IsNot Nothing Then
                        Try
                            If intReq = 7 Then objTx.Commit() Else objTx.Rollback()
                        Catch ex As Exception
                            strErr = ErrText(ex) : intReq = 8
                        End Try
                        EnvChange(intReq + 2, {0}, BBin(BitConverter.GetBytes(lngTxId)))
                        objTx.Dispose() : objTx = Nothing
                    End If
            End Select
        Catch ex As Exception
            strErr = ErrText(ex)
        End Try
        If strErr IsNot Nothing Then ErrorToken(strErr)
        Done(&HFD, If(strErr Is Nothing, 0, 2), 0, 0)
    End Sub

    ' RPC: only sp_executesql (ProcID 10 or by name); parameter 0 is the statement, 1 the declarations, the rest values.
    Private Sub Rpc(m As Byte())
        Dim r As New BinaryReader(New MemoryStream(m))
        r.BaseStream.Position = BitConverter.ToInt32(m, 0)
        Dim n As Integer = r.ReadUInt16(), strProc As String
        strProc = If(n = &HFFFF, r.ReadUInt16().ToString(), Encoding.Unicode.GetString(r.ReadBytes(n * 2)))
        r.ReadUInt16()
        Dim objParams As New List(Of NpgsqlParameter)
        Try
            While r.BaseStream.Position < m.Length
                Dim strName = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
                r.ReadByte()
                Dim intDbType As NpgsqlDbType
                Dim objVal = ReadValue(r, intDbType)
                objParams.Add(New NpgsqlParameter(strName, intDbType) With {.Value = objVal})
            End While
            ' Only sp_executesql is run, where SQL Server would run any procedure. The declaration
            ' string in parameter 1 is dropped, and values are bound by the names sent. The status
            ' byte read above is discarded, so output parameters never come back.
            If (strProc <> "10" AndAlso Not strProc.ToLowerInvariant().EndsWith("sp_executesql")) OrElse objParams.Count = 0 Then Throw New NotSupportedException("only sp_executesql is supported, not " & strProc)
        Catch ex As Exception
            ErrorToken(ex.Message) : Done(&HFE, 2, 0, 0)
            Return
        End Try
        RunSql(CStr(objParams(0).Value), objParams.Skip(2).ToList(), True)
    End Sub

    ' Reads TYPE_INFO and the value of one RPC parameter; strings are bound as Unknown so PostgreSQL infers their type.
    Private Shared Function ReadValue(r As BinaryReader, ByRef intDbType As NpgsqlDbType) As Object
        Dim t = r.ReadByte(), intMax, n, intScale As Integer
        Select Case t
            Case &H1F : intDbType = NpgsqlDbType.Unknown : Return DBNull.Value
            Case &H30, &H32 : n = 1
            Case &H34 : n = 2
            Case &H38, &H3B, &H7A, &H3A : n = 4
            Case &H7F, &H3E, &H3C, &H3D : n = 8
            Case &H26, &H68, &H6D, &H6E, &H6F : intMax = r.ReadByte() : n = r.ReadByte()
            Case &H6A, &H6C : r.ReadBytes(2) : intScale = r.ReadByte() : n = r.ReadByte()
            Case &H28 : n = r.ReadByte()
            Case &H2A : intScale = r.ReadByte() : n = r.ReadByte()
            Case &HA7, &HAF, &HE7, &HEF, &H23, &H63
                intDbType = NpgsqlDbType.Unknown
                Dim blnText = t = &H23 OrElse t = &H63, b As Byte()
                intMax = If(blnText, r.ReadInt32(), r.ReadUInt16())
                r.ReadBytes(5)
                If intMax = &HFFFF AndAlso Not blnText Then
                    If r.ReadUInt64() = ULong.MaxValue Then Return DBNull.Value
                    Dim ms As New MemoryStream
                    Do
                        Dim c = r.ReadInt32()
                        If c = 0 Then Exit Do
                        ms.Write(r.ReadBytes(c), 0, c)
                    Loop
                    b = ms.ToArray()
                Else
                    Dim l = If(blnText, r.ReadInt32(), r.ReadUInt16())
                    If l = -1 OrElse (l = &HFFFF AndAlso Not blnText) Then Return DBNull.Value
                    b = r.ReadBytes(l)
                End If
                Return If(t = &HA7 OrElse t = &HAF OrElse t = &H23, objAnsi, Encoding.Unicode).GetString(b)
            Case Else : Throw New NotSupportedException("unsupported parameter type 0x" & Hex(t))
        End Select
        If intMax = 0 Then intMax = n
        Select Case t
            Case &H30, &H34, &H38, &H7F, &H26 : intDbType = If(intMax <= 2, NpgsqlDbType.Smallint, If(intMax = 4, NpgsqlDbType.Integer, NpgsqlDbType.Bigint))
            Case &H32, &H68 : intDbType = NpgsqlDbType.Boolean
            Case &H3B, &H3E, &H6D : intDbType = NpgsqlDbType.Double
            Case &H3C, &H7A, &H6E, &H6A, &H6C : intDbType = NpgsqlDbType.Numeric
            Case Else : intDbType = NpgsqlDbType.Timestamp
        End Select
        If n = 0 Then Return DBNull.Value
        Dim v = r.ReadBytes(n)
        Select Case t
            Case &H30, &H34, &H38, &H7F, &H26
                Return If(n = 1, CShort(v(0)), If(n = 2, BitConverter.ToInt16(v, 0), If(n = 4, CObj(BitConverter.ToInt32(v, 0)), BitConverter.ToInt64(v, 0))))
            Case &H32, &H68 : Return v(0) <> 0
            Case &H3B, &H3E, &H6D : Return If(n = 4, CDbl(BitConverter.ToSingle(v, 0)), BitConverter.ToDouble(v, 0))
            Case &H3C, &H7A, &H6E : Return If(n = 4, BitConverter.ToInt32(v, 0), (CLng(BitConverter.ToInt32(v, 0)) << 32) Or BitConverter.ToUInt32(v, 4)) / 10000D
            Case &H3D, &H3A, &H6F
                If n = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(v, 0)).AddMinutes(BitConverter.ToUInt16(v, 2))
                Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(v, 0)).AddTicks(BitConverter.ToUInt32(v, 4) * 100000L \ 3)
            Case &H6A, &H6C
                Dim x(11) As Byte
                Array.Copy(v, 1, x, 0, Math.Min(12, n - 1))
                Return New Decimal(BitConverter.ToInt32(x, 0), BitConverter.ToInt32(x, 4), BitConverter.ToInt32(x, 8), v(0) = 0, intScale)
            Case Else ' DATE, DATETIME2: time in 10^-scale seconds, then days since 0001-01-01
                Dim lngTime As Long = 0
                For k = n - 4 To 0 Step -1 : lngTime = lngTime * 256 + v(k) : Next
                Return New DateTime(0).AddDays(v(n - 3) Or (CInt(v(n - 2)) << 8) Or (CInt(v(n - 1)) << 16)).AddTicks(lngTime * CLng(10 ^ (7 - intScale)))
        End Select
    End Function

    ' Splits a batch at top-level semicolons (outside quotes and comments).
    Private Shared Function SplitSql(strSql As String) As List(Of String)
        Dim objList As New List(Of String), intStart = 0, i = 0
        While i < strSql.Length
            Dim c = strSql(i)
            If c = "'"c OrElse c = """"c Then
                i = strSql.IndexOf(c, i + 1) : If i < 0 Then i = strSql.Length
            ElseIf c = "-"c AndAlso i + 1 < strSql.Length AndAlso strSql(i + 1) = "-"c Then
                i = strSql.IndexOf(vbLf, i) : If i < 0 Then i = strSql.Length
            ElseIf c = "/"c AndAlso i + 1 < strSql.Length AndAlso strSql(i + 1) = "*"c Then
                i = strSql.IndexOf("*/", i + 2) : If i < 0 Then i = strSql.Length Else i += 1
            ElseIf c = ";"c Then
                objList.Add(strSql.Substring(intStart, i - intStart)) : intStart = i + 1
            End If
            i += 1
        End While
        objList.Add(strSql.Substring(Math.Min(intStart, strSql.Length)))
        objList.RemoveAll(Function(s) s.Trim() = "")
        Return objList
    End Function

    ' Runs a batch statement by statement; DONEINPROC/RETURNSTATUS/DONEPROC for RPC, DONE otherwise.
    Private Sub RunSql(strSql As String, objParams As List(Of NpgsqlParameter), blnRpc As Boolean)
        ' Statements are handed to PostgreSQL as written, one command each, so each must be valid
        ' there. SQL Server would parse and run the whole batch as T-SQL.
        Dim objStmts = SplitSql(strSql), intToken = If(blnRpc, &HFF, &HFD), blnOk = True
        For i = 0 To objStmts.Count - 1
            blnOk = RunStatement(objStmts(i), objParams, intToken, blnRpc OrElse i < objStmts.Count - 1)
            If Not blnOk Then Exit For
        Next
        If objStmts.Count = 0 AndAlso Not blnRpc Then Done(&HFD, 0, 0, 0)
        If blnRpc Then w.Write(CByte(&H79)) : w.Write(0) : Done(&HFE, If(blnOk, 0, 2), 0, 0)
    End Sub

    ' One statement, inside a savepoint when a transaction is open so an error leaves the transaction usable.
    Private Function RunStatement(strSql As String, objParams As List(Of NpgsqlParameter), intToken As Integer, blnMore As Boolean) As Boolean
        Dim intMore = If(blnMore, 1, 0)
        Try
            If objTx IsNot Nothing Then objTx.Save("s")
            Using objCmd As New NpgsqlCommand(strSql, objPg, objTx) With {.CommandTimeout = 0}
                For Each p In objParams : objCmd.Parameters.Add(p.Clone()) : Next
                Using r = objCmd.ExecuteReader()
                    If r.FieldCount = 0 Then
                        r.Close()
                        Done(intToken, intMore Or If(r.RecordsAffected >= 0, &H10, 0), 0, Math.Max(r.RecordsAffected, 0))
                    Else
                        Dim intRows = WriteResult(r)
                        Done(intToken, intMore Or &H10, &HC1, intRows)
                    End If
                End Using
            End Using
            If objTx IsNot Nothing Then objTx.Release("s")
            Return True
        Catch ex As Exception
            If objTx IsNot Nothing Then
                Try : objTx.Rollback("s") : Catch : End Try
            End If
            ErrorToken(ErrText(ex)) : Done(intToken, intMore Or 2, 0, 0)
            Return False
        End Try
    End Function

    ' Reads all rows first (so an error leaves nothing half written), then writes COLMETADATA and ROW tokens.
    Private Function WriteResult(r As NpgsqlDataReader) As Integer
        Dim nf = r.FieldCount, objRows As New List(Of Object())
        Dim tc(nf - 1) As TypeCode, intScale(nf - 1) As Integer, blnLong(nf - 1) As Boolean
        For i = 0 To nf - 1 : tc(i) = If(r.GetFieldType(i) Is GetType(DateOnly), TypeCode.DateTime, Type.GetTypeCode(r.GetFieldType(i))) : Next
        While r.Read()
            Dim v(nf - 1) As Object
            r.GetValues(v)
            For i = 0 To nf - 1
                If v(i) Is DBNull.Value Then Continue For
                If TypeOf v(i) Is DateOnly Then v(i) = CType(v(i), DateOnly).ToDateTime(TimeOnly.MinValue)
                Select Case tc(i)
                    Case TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, TypeCode.Double, TypeCode.Single, TypeCode.Boolean, TypeCode.DateTime
                    Case TypeCode.Decimal : intScale(i) = Math.Max(intScale(i), CDec(v(i)).Scale)
                    Case Else
                        v(i) = Convert.ToString(v(i), CultureInfo.InvariantCulture)
                        If CStr(v(i)).Length > 4000 Then blnLong(i) = True
                End Select
            Next
            objRows.Add(v)
        End While
        w.Write(CByte(&H81)) : w.Write(CUShort(nf))
        For i = 0 To nf - 1
            w.Write(0) : w.Write(CUShort(9))
            Select Case tc(i)
                Case TypeCode.Int16 : w.Write(New Byte() {&H26, 2})
                Case TypeCode.Int32 : w.Write(New Byte() {&H26, 4})
                Case TypeCode.Int64 : w.Write(New Byte() {&H26, 8})
                ' Decimal columns always report precision 38 and the largest scale found among the
                ' returned rows. SQL Server reports the column's declared precision and scale.
                Case TypeCode.Decimal : w.Write(New Byte() {&H6A, 17, 38, intScale(i)})
                Case TypeCode.Double : w.Write(New Byte() {&H6D, 8})
                Case TypeCode.Single : w.Write(New Byte() {&H6D, 4})
                Case TypeCode.Boolean : w.Write(New Byte() {&H68, 1})
                ' Date-only and timestamp columns are all described as 8-byte datetime, with time
                ' rounded to 1/300 second. SQL Server would send a date column as the date type.
                Case TypeCode.DateTime : w.Write(New Byte() {&H6F, 8})
                ' Any column that is not numeric, boolean or a date is described as
                ' nvarchar(4000), or nvarchar(max) once a value exceeds 4000 characters, in the
                ' fixed collation. Its values are sent as invariant-culture text rather than in
                ' the column's real SQL Server type.
                Case Else : w.Write(CByte(&HE7)) : w.Write(CUShort(If(blnLong(i), &HFFFF, 8000))) : w.Write(bytColl)
            End Select
            w.Write(BVar(r.GetName(i)))
        Next
        For Each v In objRows
            w.Write(CByte(&HD1))
            For i = 0 To nf - 1
                Dim x = v(i)
                If x Is DBNull.Value Then
                    If tc(i) = TypeCode.Int16 OrElse tc(i) = TypeCode.Int32 OrElse tc(i) = TypeCode.Int64 OrElse tc(i) = TypeCode.Decimal OrElse tc(i) = TypeCode.Double OrElse tc(i) = TypeCode.Single OrElse tc(i) = TypeCode.Boolean OrElse tc(i) = TypeCode.DateTime Then
                        w.Write(CByte(0))
                    ElseIf blnLong(i) Then
                        w.Write(ULong.MaxValue)
                    Else
                        w.Write(CUShort(&HFFFF))
                    End If
                    Continue For
                End If
                Select Case tc(i)
                    Case TypeCode.Int16 : w.Write(CByte(2)) : w.Write(CShort(x))
                    Case TypeCode.Int32 : w.Write(CByte(4)) : w.Write(CInt(x))
                    Case TypeCode.Int64 : w.Write(CByte(8)) : w.Write(CLng(x))
                    Case TypeCode.Double : w.Write(CByte(8)) : w.Write(CDbl(x))
                    Case TypeCode.Single : w.Write(CByte(4)) : w.Write(CSng(x))
                    Case TypeCode.Boolean : w.Write(CByte(1)) : w.Write(CByte(If(CBool(x), 1, 0)))
                    Case TypeCode.Decimal
                        Dim d = CDec(x), b(15) As Byte
                        Dim big = BigInteger.Parse(Math.Abs(d).ToString(CultureInfo.InvariantCulture).Replace(".", "")) * BigInteger.Pow(10, intScale(i) - d.Scale)
                        Dim bb = big.ToByteArray()
                        Array.Copy(bb, b, Math.Min(16, bb.Length))
                        w.Write(CByte(17)) : w.Write(CByte(If(d < 0, 0, 1))) : w.Write(b)
                    Case TypeCode.DateTime
                        Dim t = CDate(x), intDays = (t.Date - New DateTime(1900, 1, 1)).Days
                        Dim lngTicks = CLng(Math.Round(t.TimeOfDay.Ticks * 3 / 100000.0))
                        If lngTicks >= 25920000 Then intDays += 1 : lngTicks = 0
                        w.Write(CByte(8)) : w.Write(intDays) : w.Write(CUInt(lngTicks))
                    Case Else
                        Dim b = Encoding.Unicode.GetBytes(CStr(x))
                        If blnLong(i) Then
                            w.Write(CULng(b.Length))
                            If b.Length > 0 Then w.Write(b.Length) : w.Write(b)
                            w.Write(0)
                        Else
                            w.Write(CUShort(b.Length)) : w.Write(b)
                        End If
                End Select
            Next
        Next
        Return objRows.Count
    End Function
End Class
