' Stand-in for SQL Server, for running this project here: one client connection speaking TDS 7.4
' (MS-TDS) as Mono's System.Data.SqlClient uses it: PRELOGIN without encryption, LOGIN7, SQL
' batches, sp_executesql RPCs, attention; answers with result sets, row counts and errors.
Public Class TdsSession

    ReadOnly client As TcpClient
    Dim stream As NetworkStream
    Dim packetSize As Integer = 4096
    Dim packetId As Byte
    Dim conn As SQLiteConnection
    Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}   ' SQL_Latin1_General_CP1_CI_AS

    Public Sub New(c As TcpClient)
        client = c
    End Sub

    Public Sub Run()
        Try
            stream = client.GetStream()
            Do
                Dim type As Byte
                Dim msg = ReadMessage(type)
                If msg Is Nothing Then Exit Do
                Dim reply As Byte()
                Try
                    Select Case type
                        Case &H12 : reply = Prelogin()
                        Case &H10 : reply = Login(msg)
                        Case &H1 : reply = Batch(msg)
                        Case &H3 : reply = Rpc(msg)
                        ' Attention gets a DONE with the attention bit set, but nothing is
                        ' cancelled. Each request is answered in full before the next one is read,
                        ' so no batch is ever still running. SQL Server can stop a batch that is
                        ' still running.
                        Case &H6 : reply = Done(&HFD, &H20, 0, 0)       ' attention: acknowledged
                        ' Transaction-manager requests get only a bare DONE. No transaction is
                        ' begun and no transaction ENVCHANGE is sent, unlike SQL Server.
                        Case Else : reply = Done(&HFD, 0, 0, 0)         ' transaction manager and the rest
                    End Select
                Catch ex As Exception When Not TypeOf ex Is IOException
                    Console.Error.WriteLine("request failed: " & ex.ToString())
                    Dim w = NewWriter()
                    ErrorToken(w, ex.Message)
                    w.Write(Done(&HFD, &H2, 0, 0))
                    reply = Bytes(w)
                End Try
                Send(reply)
            Loop
        Catch ex As IOException
        Catch ex As Exception
            Console.Error.WriteLine("connection ended: " & ex.ToString())
        Finally
            If conn IsNot Nothing Then conn.Dispose()
            client.Close()
        End Try
    End Sub

    ' One message, from its packets; Nothing when the client has gone.
    Function ReadMessage(ByRef type As Byte) As Byte()
        Dim ms As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadExact(header, 8) Then Return Nothing
            type = header(0)
            Dim len = header(2) * 256 + header(3) - 8
            Dim body(len - 1) As Byte
            If Not ReadExact(body, len) Then Return Nothing
            ms.Write(body, 0, len)
        Loop Until (header(1) And 1) = 1
        Return ms.ToArray()
    End Function

    Function ReadExact(buf As Byte(), n As Integer) As Boolean
        Dim got = 0
        While got < n
            Dim k = stream.Read(buf, got, n - got)
            If k <= 0 Then Return False
            got += k
        End While
        Return True
    End Function

    ' The reply as tabular-result packets of the agreed size.
    Sub Send(data As Byte())
        Dim pos = 0
        Do
            Dim n = Math.Min(packetSize - 8, data.Length - pos)
            Dim last = pos + n >= data.Length
            Dim pkt(n + 7) As Byte
            pkt(0) = &H4
            pkt(1) = If(last, CByte(1), CByte(0))
            pkt(2) = CByte((n + 8) >> 8) : pkt(3) = CByte((n + 8) And &HFF)
            ' Every packet carries SPID 51 on every connection, unlike SQL Server, which gives
            ' each session its own SPID.
            pkt(4) = 0 : pkt(5) = 51
            pkt(6) = packetId : packetId = CByte((packetId + 1) And &HFF)
            Buffer.BlockCopy(data, pos, pkt, 8, n)
            stream.Write(pkt, 0, pkt.Length)
            pos += n
            If last Then Exit Do
        Loop
    End Sub

    Function Prelogin() As Byte()
        ' options VERSION, ENCRYPTION (not supported), INSTOPT, THREADID (empty), MARS (off)
        Dim data As Byte() = {&HF, &H0, &H7, &HD0, &H0, &H0, &H2, &H0, &H0}
        Dim lens = {6, 1, 1, 0, 1}
        Dim w As New BinaryWriter(New MemoryStream)
        Dim off = lens.Length * 5 + 1
        For i = 0 To lens.Length - 1
            w.Write(CByte(i))
            w.Write(CByte(off >> 8)) : w.Write(CByte(off And &HFF))
            w.Write(CByte(0)) : w.Write(CByte(lens(i)))
            off += lens(i)
        Next
        w.Write(CByte(&HFF))
        w.Write(data)
        Return CType(w.BaseStream, MemoryStream).ToArray()
    End Function

    ''' <summary>
    ''' The LOGIN7 user name and password are never read, so any login succeeds. The requested
    ''' database is echoed back without checking that it exists. SQL Server refuses bad credentials
    ''' and unknown databases with an error.
    ''' </summary>
    Function Login(msg As Byte()) As Byte()
        Dim requested = BitConverter.ToInt32(msg, 8)
        Dim dbOff = BitConverter.ToUInt16(msg, 68), dbLen = BitConverter.ToUInt16(msg, 70)
        Dim database = If(dbLen > 0, Encoding.Unicode.GetString(msg, dbOff, dbLen * 2), "master")
        Dim w = NewWriter()
        EnvChange(w, 1, BVarChar(database), BVarChar("master"))
        EnvChange(w, 7, {CByte(5)}.Concat(Collation).ToArray(), {CByte(0)})
        If requested >= 512 AndAlso requested <= 32767 Then
            EnvChange(w, 4, BVarChar(requested.ToString()), BVarChar(packetSize.ToString()))
        End If
        Dim prog = BVarChar("SQL Server stand-in")
        w.Write(CByte(&HAD))
        w.Write(CUShort(1 + 4 + prog.Length + 4))
        w.Write(CByte(1))
        w.Write(New Byte() {&H74, &H0, &H0, &H4})
        w.Write(prog)
        w.Write(New Byte() {15, 0, 7, 208})
        If (msg(27) And &H10) <> 0 Then w.Write(New Byte() {&HAE, &HFF})   ' FEATUREEXTACK, none taken
        w.Write(Done(&HFD, 0, 0, 0))
        If requested >= 512 AndAlso requested <= 32767 Then packetSize = requested
        Return Bytes(w)
    End Function

    Sub EnvChange(w As BinaryWriter, type As Byte, newValue As Byte(), oldValue As Byte())
        w.Write(CByte(&HE3))
        w.Write(CUShort(1 + newValue.Length + oldValue.Length))
        w.Write(type)
        w.Write(newValue)
        w.Write(oldValue)
    End Sub

    Function Batch(msg As Byte()) As Byte()
        Dim skip = BitConverter.ToInt32(msg, 0)                 ' ALL_HEADERS
        Dim sql = Encoding.Unicode.GetString(msg, skip, msg.Length - skip)
        Dim w = NewWriter()
        Dim err = RunSql(w, sql, New Dictionary(Of String, Object), &HFD)
        If err IsNot Nothing Then
            ErrorToken(w, err)
            w.Write(Done(&HFD, &H2, 0, 0))
        Else
            w.Write(Done(&HFD, 0, 0, 0))
        End If
        Return Bytes(w)
    End Function

    Function Rpc(msg As Byte()) As Byte()
        Dim pos = BitConverter.ToInt32(msg, 0)
        Dim nameLen = BitConverter.ToUInt16(msg, pos) : pos += 2
        Dim proc As String
        If nameLen = &HFFFF Then
            proc = If(BitConverter.ToUInt16(msg, pos) = 10, "sp_executesql", "proc " & BitConverter.ToUInt16(msg, pos))
            pos += 2
        Else
            proc = Encoding.Unicode.GetString(msg, pos, nameLen * 2)
            pos += nameLen * 2
        End If
        pos += 2                                                  ' option flags
        Dim values As New List(Of Object)
        Dim names As New List(Of String)
        Dim unsupplied As String = Nothing
        While pos < msg.Length AndAlso msg(pos) <> &H80 AndAlso msg(pos) <> &HFF
            Dim n = msg(pos)
            names.Add(Encoding.Unicode.GetString(msg, pos + 1, n * 2).ToLowerInvariant())
            ' Status flag fDefaultValue: SqlClient sends a parameter whose Value is Nothing as "use the default".
            If (msg(pos + 1 + n * 2) And 2) <> 0 AndAlso unsupplied Is Nothing Then unsupplied = Encoding.Unicode.GetString(msg, pos + 1, n * 2)
            pos += 1 + n * 2 + 1                                  ' name, status flags
            values.Add(ReadValue(msg, pos))
        End While
        Dim w = NewWriter()
        Dim err As String = Nothing
        Select Case proc.ToLowerInvariant()
            Case "sp_executesql"
                Dim params As New Dictionary(Of String, Object)
                For i = 2 To values.Count - 1
                    params(names(i)) = values(i)
                Next
                If unsupplied IsNot Nothing Then
                    ' sp_executesql's parameters have no defaults: SQL Server refuses the call (error 8178).
                    err = "The parameterized query '(" & CStr(values(1)) & ")" & CStr(values(0)) & "' expects the parameter '" & unsupplied & "', which was not supplied."
                Else
                    err = RunSql(w, CStr(values(0)), params, &HFF)
                End If
            ' sp_reset_connection succeeds without resetting anything, unlike SQL Server, which
            ' clears the session's state.
            Case "sp_reset_connection"
            Case Else
                ' Every procedure other than sp_executesql and sp_reset_connection is reported as
                ' not found, even one SQL Server would have and run.
                err = "Could not find stored procedure '" & proc & "'."
        End Select
        If err IsNot Nothing Then
            ErrorToken(w, err)
            w.Write(Done(&HFE, &H2, 0, 0))
        Else
            w.Write(CByte(&H79)) : w.Write(0)                     ' RETURNSTATUS 0
            w.Write(Done(&HFE, 0, 0, 0))
        End If
        Return Bytes(w)
    End Function

    ' Runs the SQL and writes each statement's result with the given DONE token; the error, if any.
    Function RunSql(w As BinaryWriter, sql As String, params As Dictionary(Of String, Object), doneToken As Byte) As String
        Dim err As String = Nothing
        Dim results As List(Of StatementResult)
        SyncLock Database.Lock
            If conn Is Nothing Then conn = Database.Open()
            results = Database.Execute(conn, sql, params, err)
        End SyncLock
        For Each r In results
            If r.Columns IsNot Nothing Then
                ColMetadata(w, r.Columns)
                For Each row In r.Rows
                    w.Write(CByte(&HD1))
                    For i = 0 To row.Length - 1
                        WriteValue(w, r.Columns(i), row(i))
                    Next
                Next
            End If
            w.Write(Done(doneToken, If(r.Command <> 0, &H11, &H1), r.Command, r.Count))
        Next
        Return err
    End Function

    Sub ErrorToken(w As BinaryWriter, message As String)
        If message.Length > 2000 Then message = message.Substring(0, 2000)
        Dim server = BVarChar("127.0.0.1"), procName = BVarChar("")
        w.Write(CByte(&HAA))
        w.Write(CUShort(4 + 1 + 1 + 2 + message.Length * 2 + server.Length + procName.Length + 4))
        w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
        w.Write(CUShort(message.Length)) : w.Write(Encoding.Unicode.GetBytes(message))
        w.Write(server) : w.Write(procName)
        w.Write(1)
    End Sub

    Shared Function Done(token As Byte, status As Integer, curCmd As Integer, count As Long) As Byte()
        Dim w = NewWriter()
        w.Write(token) : w.Write(CUShort(status)) : w.Write(CUShort(curCmd)) : w.Write(count)
        Return Bytes(w)
    End Function

    Sub ColMetadata(w As BinaryWriter, cols As List(Of Column))
        w.Write(CByte(&H81))
        w.Write(CUShort(cols.Count))
        For Each c In cols
            w.Write(0)                                            ' user type
            ' Every column is flagged nullable, unlike SQL Server, which reports each column's own
            ' nullability.
            w.Write(CUShort(1))                                   ' flags: nullable
            Select Case c.Type
                Case "int" : w.Write(New Byte() {&H26, 4})
                Case "bigint" : w.Write(New Byte() {&H26, 8})
                Case "smallint" : w.Write(New Byte() {&H26, 2})
                Case "tinyint" : w.Write(New Byte() {&H26, 1})
                Case "bit" : w.Write(New Byte() {&H68, 1})
                Case "float" : w.Write(New Byte() {&H6D, 8})
                ' Decimals always report precision 38 here, whatever precision the column
                ' declares.
                Case "decimal" : w.Write(New Byte() {&H6A, 17, 38, CByte(c.Scale)})
                Case "datetime" : w.Write(New Byte() {&H6F, 8})
                Case "guid" : w.Write(New Byte() {&H24, 16})
                Case "varbinary" : w.Write(New Byte() {&HA5, &HFF, &HFF})
                ' Any type not listed above is described as nvarchar(max) with this one collation.
                ' SQL Server sends the column's declared type and length.
                Case Else : w.Write(New Byte() {&HE7, &HFF, &HFF}) : w.Write(Collation)
            End Select
            Dim name = If(c.Name.Length > 128, c.Name.Substring(0, 128), c.Name)
            w.Write(BVarChar(name))
        Next
    End Sub

    Sub WriteValue(w As BinaryWriter, c As Column, v As Object)
        Dim isNull = v Is Nothing OrElse v Is DBNull.Value
        Select Case c.Type
            Case "int", "bigint", "smallint", "tinyint", "bit", "float", "datetime", "guid", "decimal"
                If isNull Then w.Write(CByte(0)) : Return
        End Select
        Select Case c.Type
            Case "int" : w.Write(CByte(4)) : w.Write(CInt(ToNumber(v)))
            Case "bigint" : w.Write(CByte(8)) : w.Write(CLng(ToNumber(v)))
            Case "smallint" : w.Write(CByte(2)) : w.Write(CShort(ToNumber(v)))
            Case "tinyint" : w.Write(CByte(1)) : w.Write(CByte(ToNumber(v)))
            Case "bit" : w.Write(CByte(1)) : w.Write(CByte(If(ToNumber(v) <> 0, 1, 0)))
            Case "float" : w.Write(CByte(8)) : w.Write(CDbl(ToNumber(v)))
            Case "decimal"
                Dim d = Decimal.Round(CDec(ToNumber(v)), c.Scale, MidpointRounding.AwayFromZero)
                Dim m = Decimal.Truncate(d * CDec(Math.Pow(10, c.Scale)))
                Dim bits = Decimal.GetBits(m)
                w.Write(CByte(17)) : w.Write(CByte(If(m < 0, 0, 1)))
                w.Write(bits(0)) : w.Write(bits(1)) : w.Write(bits(2)) : w.Write(0)
            Case "datetime"
                Dim d = If(TypeOf v Is DateTime, CDate(v), Database.ToDate(v))
                Dim days = (d.Date - New DateTime(1900, 1, 1)).Days
                Dim ticks = CLng(Math.Round(d.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond))
                If ticks >= 25920000 Then days += 1 : ticks = 0
                w.Write(CByte(8)) : w.Write(days) : w.Write(CUInt(ticks))
            Case "guid"
                w.Write(CByte(16)) : w.Write(If(TypeOf v Is Guid, CType(v, Guid), New Guid(CStr(v))).ToByteArray())
            Case Else
                If isNull Then w.Write(&HFFFFFFFFFFFFFFFFUL) : Return
                Dim b As Byte()
                If c.Type = "varbinary" Then
                    b = If(TypeOf v Is Byte(), CType(v, Byte()), Encoding.UTF8.GetBytes(CStr(v)))
                ElseIf TypeOf v Is Byte() Then
                    b = Encoding.Unicode.GetBytes(Encoding.UTF8.GetString(CType(v, Byte())))
                ElseIf TypeOf v Is DateTime Then
                    b = Encoding.Unicode.GetBytes(CDate(v).ToString(Database.DateFormat))
                Else
                    b = Encoding.Unicode.GetBytes(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
                End If
                w.Write(CULng(b.Length))                          ' PLP: total, one chunk, terminator
                If b.Length > 0 Then w.Write(b.Length) : w.Write(b)
                w.Write(0)
        End Select
    End Sub

    ' A value as a number, for numeric columns (bits stored as text count too).
    Shared Function ToNumber(v As Object) As Object
        If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
        If TypeOf v Is String Then
            Dim s = CStr(v).Trim()
            If s = "" Then Return 0
            If s.Equals("true", StringComparison.OrdinalIgnoreCase) Then Return 1
            If s.Equals("false", StringComparison.OrdinalIgnoreCase) Then Return 0
            Return Decimal.Parse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture)
        End If
        Return v
    End Function

    ' One RPC parameter value (TYPE_INFO then the value), as a .NET value; pos moves past it.
    Function ReadValue(b As Byte(), ByRef pos As Integer) As Object
        Dim t = b(pos) : pos += 1
        Select Case t
            Case &H26, &H68, &H6D, &H6F, &H24
                pos += 1                                          ' max length
                Dim n = b(pos) : pos += 1
                pos += n
                Return If(n = 0, DBNull.Value, FixedValue(t, b, pos - n, n))
            Case &H6A, &H6C
                Dim scale = b(pos + 2) : pos += 3
                Dim n = b(pos) : pos += 1
                pos += n
                If n = 0 Then Return DBNull.Value
                Dim m(3) As Integer
                For i = 0 To (n - 1) \ 4 - 1
                    m(i) = BitConverter.ToInt32(b, pos - n + 1 + i * 4)
                Next
                Return New Decimal(m(0), m(1), m(2), b(pos - n) = 0, scale)
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD
                Dim isText = t = &HE7 OrElse t = &HEF OrElse t = &HA7 OrElse t = &HAF
                Dim max = BitConverter.ToUInt16(b, pos) : pos += 2
                If isText Then pos += 5
                Dim data As Byte()
                If max = &HFFFF Then
                    Dim total = BitConverter.ToUInt64(b, pos) : pos += 8
                    If total = &HFFFFFFFFFFFFFFFFUL Then Return DBNull.Value
                    Dim ms As New MemoryStream
                    Do
                        Dim chunk = BitConverter.ToInt32(b, pos) : pos += 4
                        If chunk = 0 Then Exit Do
                        ms.Write(b, pos, chunk) : pos += chunk
                    Loop
                    data = ms.ToArray()
                Else
                    Dim n = BitConverter.ToUInt16(b, pos) : pos += 2
                    If n = &HFFFF Then Return DBNull.Value
                    data = New Byte(n - 1) {}
                    Buffer.BlockCopy(b, pos, data, 0, n) : pos += n
                End If
                Return Decode(t, data)
            Case &H63, &H23, &H22
                pos += 4
                If t <> &H22 Then pos += 5
                Dim n = BitConverter.ToInt32(b, pos) : pos += 4
                If n = -1 Then Return DBNull.Value
                Dim data(n - 1) As Byte
                Buffer.BlockCopy(b, pos, data, 0, n) : pos += n
                Return Decode(If(t = &H63, CByte(&HE7), If(t = &H23, CByte(&HA7), CByte(&HA5))), data)
        End Select
        Throw New NotSupportedException("parameter type 0x" & t.ToString("X2"))
    End Function

    Shared Function Decode(t As Byte, data As Byte()) As Object
        If t = &HE7 OrElse t = &HEF Then Return Encoding.Unicode.GetString(data)
        If t = &HA7 OrElse t = &HAF Then Return Encoding.GetEncoding(28591).GetString(data)
        Return data
    End Function

    ' Fixed-size values of the nullable types: integers, bits, floats, datetimes, GUIDs.
    Shared Function FixedValue(t As Byte, b As Byte(), p As Integer, n As Integer) As Object
        Select Case t
            Case &H26 : Return If(n = 1, CLng(b(p)), If(n = 2, CLng(BitConverter.ToInt16(b, p)), If(n = 4, CLng(BitConverter.ToInt32(b, p)), BitConverter.ToInt64(b, p))))
            Case &H68 : Return b(p) <> 0
            Case &H6D : Return If(n = 4, CDbl(BitConverter.ToSingle(b, p)), BitConverter.ToDouble(b, p))
            Case &H6F
                If n = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, p)).AddMinutes(BitConverter.ToUInt16(b, p + 2))
                Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, p)).AddTicks(CLng(Math.Round(BitConverter.ToUInt32(b, p + 4) * TimeSpan.TicksPerSecond / 300.0)))
            Case Else
                Dim g(15) As Byte
                Buffer.BlockCopy(b, p, g, 0, 16)
                Return New Guid(g)
        End Select
    End Function

    Shared Function BVarChar(s As String) As Byte()
        Return {CByte(s.Length)}.Concat(Encoding.Unicode.GetBytes(s)).ToArray()
    End Function

    Shared Function NewWriter() As BinaryWriter
        Return New BinaryWriter(New MemoryStream, Encoding.Unicode)
    End Function

    Shared Function Bytes(w As BinaryWriter) As Byte()
        w.Flush()
        Return CType(w.BaseStream, MemoryStream).ToArray()
    End Function

End Class
