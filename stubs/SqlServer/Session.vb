' Stand-in for SQL Server, used because SQL Server can't be had here: one TDS client connection,
' served by its own PostgreSQL connection (so lastval() is per session).
Imports System.Globalization
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text
Imports System.Text.RegularExpressions
Imports Npgsql
Imports NpgsqlTypes

''' <summary>An RPC parameter as PostgreSQL gets it.</summary>
Public Class Prm
    Public Name As String
    Public Type As NpgsqlDbType
    Public Value As Object
End Class

Public Class Session
    Private ReadOnly tds As TdsStream
    Private ReadOnly pg As NpgsqlConnection
    Private Shared ReadOnly Day0 As New DateTime(1, 1, 1)
    Private Shared ReadOnly trace As Boolean = Environment.GetEnvironmentVariable("SQLSTANDIN_TRACE") IsNot Nothing

    Private Sub New(client As TcpClient, pgConn As String)
        tds = New TdsStream(client.GetStream())
        pg = New NpgsqlConnection(pgConn)
    End Sub

    Public Shared Sub Serve(client As TcpClient, pgConn As String)
        Dim s As New Session(client, pgConn)
        Try
            s.Run()
        Catch ex As Exception
            Console.Error.WriteLine("connection ended: " & ex.Message)
        Finally
            s.pg.Dispose()
            client.Dispose()
        End Try
    End Sub

    Private Sub Run()
        Dim type, status As Byte
        Dim msg = tds.Read(type, status)
        If msg Is Nothing OrElse type <> &H12 Then Return
        ' PRELOGIN reply: VERSION 15.0.2000, ENCRYPTION = 2 (not supported), INSTOPT = 0, MARS = 0.
        tds.Send(4, New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                                15, 0, 7, &HD0, 0, 0, 2, 0, 0})
        msg = tds.Read(type, status)
        If msg Is Nothing OrElse type <> &H10 OrElse Not Login(msg) Then Return
        Do
            msg = tds.Read(type, status)
            If msg Is Nothing Then Return
            If trace Then Console.Error.WriteLine($"{DateTime.Now:HH:mm:ss.fff} request type {type} status {status} length {msg.Length}")
            Select Case type
                Case 1 ' SQL batch: ALL_HEADERS, then the text
                    Dim skip = BitConverter.ToInt32(msg, 0)
                    Execute(Encoding.Unicode.GetString(msg, skip, msg.Length - skip), New List(Of Prm), False)
                Case 3
                    Rpc(msg)
                Case 6 ' ATTENTION: everything already ran; acknowledge.
                    Dim t As New Tok
                    t.Done(&HFD, &H20, 0, 0)
                    tds.Send(4, t.Bytes())
                Case Else
                    Dim t As New Tok
                    t.ErrorToken("Request type " & type & " is not supported by the SQL Server stand-in.")
                    t.Done(&HFD, 2, 0, 0)
                    tds.Send(4, t.Bytes())
            End Select
        Loop
    End Sub

    ''' <summary>LOGIN7: packet size at 8, database name (offset, length) at 68; opens PostgreSQL.</summary>
    Private Function Login(msg As Byte()) As Boolean
        Dim size = BitConverter.ToInt32(msg, 8)
        If size < 512 OrElse size > 32767 Then size = 4096
        Dim cch = BitConverter.ToUInt16(msg, 70)
        Dim db = If(cch > 0, Encoding.Unicode.GetString(msg, BitConverter.ToUInt16(msg, 68), cch * 2), "events")
        Dim t As New Tok
        Try
            pg.Open()
        Catch ex As Exception
            t.ErrorToken("Login failed: " & ex.Message)
            t.Done(&HFD, 2, 0, 0)
            tds.Send(4, t.Bytes())
            Return False
        End Try
        t.EnvChange(1, db, "master")
        Dim c As New Tok
        c.B(7) : c.B(5) : c.Write(Tok.Collation) : c.B(0)
        t.Token(&HE3, c)
        Dim ack As New Tok ' LOGINACK: SQL interface, TDS 7.4, server name and version
        ack.B(1) : ack.Write(New Byte() {&H74, 0, 0, 4}) : ack.BVar("Microsoft SQL Server") : ack.Write(New Byte() {15, 0, 7, &HD0})
        t.Token(&HAD, ack)
        t.EnvChange(4, size.ToString(CultureInfo.InvariantCulture), "4096")
        t.Done(&HFD, 0, 0, 0)
        tds.Send(4, t.Bytes())
        tds.PacketSize = size
        Return True
    End Function

    ''' <summary>RPC: only sp_executesql (by name or proc id 10), its @stmt, @params, then the values.</summary>
    Private Sub Rpc(msg As Byte())
        Dim b As New Buf(msg)
        b.P = BitConverter.ToInt32(msg, 0)
        Dim nameLen = b.U16()
        Dim isExec = If(nameLen = &HFFFF, b.U16() = 10, b.Ucs2(nameLen).EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase))
        b.U16() ' option flags
        Dim prms As New List(Of Prm)
        Try
            If Not isExec Then Throw New NotSupportedException("Only sp_executesql is supported by the SQL Server stand-in.")
            ' 0x80 / 0xFF would start another RPC in the same request: not used by SqlCommand.
            While b.P < msg.Length AndAlso msg(b.P) <> &H80 AndAlso msg(b.P) <> &HFF
                prms.Add(ReadParam(b))
            End While
        Catch ex As Exception
            Dim t As New Tok
            t.ErrorToken(ex.Message)
            t.Done(&HFE, 2, 0, 0)
            tds.Send(4, t.Bytes())
            Return
        End Try
        Execute(CStr(prms(0).Value), prms.Skip(2).ToList(), True)
    End Sub

    ''' <summary>One RPC parameter: name, status, TYPE_INFO, value.</summary>
    Private Shared Function ReadParam(b As Buf) As Prm
        Dim p As New Prm With {.Name = b.Ucs2(b.U8())}
        b.U8() ' status (output parameters get no value back)
        Dim type = b.U8()
        Dim n As Integer
        Select Case type
            Case &H26 ' INTN: tinyint 1, smallint 2, int 4, bigint 8
                Dim size = b.U8() : n = b.U8()
                p.Type = If(size = 8, NpgsqlDbType.Bigint, If(size = 4, NpgsqlDbType.Integer, NpgsqlDbType.Smallint))
                If n = 1 Then p.Value = CShort(b.U8())
                If n = 2 Then p.Value = CShort(b.UInt(2) - If(b.D(b.P - 1) >= 128, 65536, 0))
                If n = 4 Then p.Value = b.I32()
                If n = 8 Then p.Value = b.UInt(8)
            Case &H68 ' BITN
                b.U8() : n = b.U8()
                p.Type = NpgsqlDbType.Boolean
                If n > 0 Then p.Value = b.U8() <> 0
            Case &H6D ' FLTN
                b.U8() : n = b.U8()
                p.Type = NpgsqlDbType.Double
                If n = 4 Then p.Value = CDbl(BitConverter.ToSingle(b.Bytes(4), 0))
                If n = 8 Then p.Value = BitConverter.ToDouble(b.Bytes(8), 0)
            Case &H6A, &H6C ' DECIMALN, NUMERICN: sign byte, then the magnitude
                b.U8() : b.U8() : Dim scale = b.U8() : n = b.U8()
                p.Type = NpgsqlDbType.Numeric
                If n > 0 Then
                    Dim sign = b.U8()
                    Dim mag = New BigInteger(b.Bytes(n - 1), isUnsigned:=True)
                    p.Value = CDec(mag) / CDec(BigInteger.Pow(10, scale)) * If(sign = 1, 1D, -1D)
                End If
            Case &H6F ' DATETIMN: days since 1900 and 1/300 s (or smalldatetime: days and minutes)
                b.U8() : n = b.U8()
                p.Type = NpgsqlDbType.Timestamp
                If n = 8 Then
                    Dim days = b.I32(), ticks = b.UInt(4)
                    p.Value = New DateTime(1900, 1, 1).AddDays(days).AddTicks(CLng(Math.Floor(ticks / 0.3 + 0.5)) * 10000)
                ElseIf n = 4 Then
                    Dim days = b.UInt(2)
                    p.Value = New DateTime(1900, 1, 1).AddDays(days).AddMinutes(b.UInt(2))
                End If
            Case &H24 ' GUID
                b.U8() : n = b.U8()
                p.Type = NpgsqlDbType.Uuid
                If n = 16 Then p.Value = New Guid(b.Bytes(16))
            Case &H28 ' DATEN
                n = b.U8()
                p.Type = NpgsqlDbType.Date
                If n = 3 Then p.Value = Day0.AddDays(b.UInt(3))
            Case &H29, &H2A, &H2B ' TIMEN, DATETIME2N, DATETIMEOFFSETN
                Dim scale = b.U8() : n = b.U8()
                p.Type = If(type = &H29, NpgsqlDbType.Time, If(type = &H2A, NpgsqlDbType.Timestamp, NpgsqlDbType.TimestampTz))
                If n > 0 Then
                    Dim timeLen = n - If(type = &H29, 0, If(type = &H2A, 3, 5))
                    Dim ticks = b.UInt(timeLen) * CLng(Math.Pow(10, 7 - scale))
                    If type = &H29 Then
                        p.Value = New TimeSpan(ticks)
                    Else
                        Dim dt = Day0.AddDays(b.UInt(3)).AddTicks(ticks)
                        If type = &H2B Then b.UInt(2) : dt = DateTime.SpecifyKind(dt, DateTimeKind.Utc)
                        p.Value = dt
                    End If
                End If
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD ' n/var/char, var/binary: sized or MAX (PLP)
                Dim size = b.U16()
                Dim isText = type <> &HA5 AndAlso type <> &HAD
                If isText Then b.Bytes(5) ' collation
                Dim data As Byte()
                If size = &HFFFF Then
                    data = b.Plp()
                Else
                    n = b.U16()
                    data = If(n = &HFFFF, Nothing, b.Bytes(n))
                End If
                p.Type = If(isText, NpgsqlDbType.Unknown, NpgsqlDbType.Bytea)
                p.Value = If(data Is Nothing OrElse Not isText, CObj(data), DecodeText(type, data))
            Case &H63, &H23, &H22 ' NTEXT, TEXT, IMAGE (a long @stmt comes as NTEXT)
                b.I32()
                If type <> &H22 Then b.Bytes(5)
                n = b.I32()
                p.Type = If(type = &H22, NpgsqlDbType.Bytea, NpgsqlDbType.Unknown)
                If n >= 0 Then
                    Dim data = b.Bytes(n)
                    p.Value = If(type = &H22, CObj(data), DecodeText(If(type = &H63, &HE7, &HA7), data))
                End If
            Case Else
                Throw New NotSupportedException($"Parameter {p.Name}: TDS type 0x{type:X2} is not supported by the SQL Server stand-in.")
        End Select
        Return p
    End Function

    Private Shared Function DecodeText(type As Integer, data As Byte()) As String
        If type = &HE7 OrElse type = &HEF Then Return Encoding.Unicode.GetString(data)
        Return Encoding.GetEncoding(1252).GetString(data)
    End Function

    ''' <summary>Runs a T-SQL batch on PostgreSQL and sends back results, counts or the error.</summary>
    Private Sub Execute(sql As String, prms As List(Of Prm), rpc As Boolean)
        Dim t As New Tok
        Dim doneId = If(rpc, &HFF, &HFD)
        Dim lastDone = -1
        Dim failed = False
        Try
            For Each st In Rewriter.Rewrite(sql)
                Dim mark = t.Ms.Length
                Try
                    Using cmd As New NpgsqlCommand(st, pg)
                        For Each p In prms
                            cmd.Parameters.Add(New NpgsqlParameter(p.Name, p.Type) With {.Value = If(p.Value, DBNull.Value)})
                        Next
                        Using rd = cmd.ExecuteReader()
                            Dim count As Long = rd.RecordsAffected
                            Dim cur = CurCmd(st)
                            If rd.FieldCount > 0 Then count = WriteRows(t, rd) : cur = &HC1
                            lastDone = CInt(t.Ms.Length) + 1
                            t.Done(doneId, If(count >= 0, &H11, 1), cur, Math.Max(count, 0))
                        End Using
                    End Using
                Catch
                    t.Flush() : t.Ms.SetLength(mark)
                    Throw
                End Try
            Next
        Catch ex As Exception
            failed = True
            Console.Error.WriteLine("error: " & ex.Message & " in: " & sql)
            t.ErrorToken(ErrorText(ex))
        End Try
        If rpc Then
            If Not failed Then t.B(&H79) : t.Write(0) ' RETURNSTATUS
            t.Done(&HFE, If(failed, 2, 0), 0, 0)
        ElseIf failed OrElse lastDone < 0 Then
            t.Done(&HFD, If(failed, 2, 0), 0, 0)
        Else
            t.Flush()
            t.Ms.GetBuffer()(lastDone) = CByte(t.Ms.GetBuffer()(lastDone) And &HFE) ' last DONE: no more
        End If
        ' An ATTENTION that came while the batch ran (the client cancelled): answer it instead.
        If tds.Pending() Then
            Dim type, status As Byte
            If tds.Read(type, status) IsNot Nothing AndAlso type = 6 Then t = New Tok : t.Done(&HFD, &H20, 0, 0)
        End If
        tds.Send(4, t.Bytes())
    End Sub

    ''' <summary>PostgreSQL's message, with its detail when there is one.</summary>
    Private Shared Function ErrorText(ex As Exception) As String
        Dim pe = TryCast(ex, PostgresException)
        If pe Is Nothing Then Return ex.Message
        Return pe.MessageText & If(String.IsNullOrEmpty(pe.Detail), "", " (" & pe.Detail & ")")
    End Function

    Private Shared Function CurCmd(st As String) As Integer
        Select Case Regex.Match(st, "^\s*(\w+)").Groups(1).Value.ToUpperInvariant()
            Case "INSERT" : Return &HC3
            Case "DELETE" : Return &HC4
            Case "UPDATE" : Return &HC5
            Case "MERGE" : Return &H117
            Case Else : Return 0
        End Select
    End Function

    ' Column kinds: 1 smallint, 2 int, 3 bigint, 4 bit, 5 float, 6 decimal, 7 nvarchar(max),
    ' 8 varbinary(max), 9 date, 10 time, 11 datetime2, 12 uniqueidentifier.
    Private Shared ReadOnly IntSize As Integer() = {0, 2, 4, 8}

    ''' <summary>COLMETADATA with the PostgreSQL column types, then one ROW token a row.</summary>
    Private Shared Function WriteRows(t As Tok, rd As NpgsqlDataReader) As Long
        Dim n = rd.FieldCount
        Dim kinds(n - 1), scales(n - 1) As Integer
        t.B(&H81) : t.U16(n)
        For i = 0 To n - 1
            t.Write(0) : t.U16(1) ' user type; flags: nullable
            Select Case rd.GetDataTypeOID(i)
                Case 21 : kinds(i) = 1
                Case 23 : kinds(i) = 2
                Case 20 : kinds(i) = 3
                Case 16 : kinds(i) = 4
                Case 700, 701 : kinds(i) = 5
                Case 1700 : kinds(i) = 6
                Case 17 : kinds(i) = 8
                Case 1082 : kinds(i) = 9
                Case 1083 : kinds(i) = 10
                Case 1114, 1184 : kinds(i) = 11
                Case 2950 : kinds(i) = 12
                Case Else : kinds(i) = 7
            End Select
            Select Case kinds(i)
                Case 1, 2, 3 : t.B(&H26) : t.B(IntSize(kinds(i)))
                Case 4 : t.B(&H68) : t.B(1)
                Case 5 : t.B(&H6D) : t.B(8)
                Case 6
                    Dim m = Regex.Match(rd.GetDataTypeName(i), ",\s*(\d+)\)")
                    scales(i) = Math.Min(If(m.Success, Integer.Parse(m.Groups(1).Value), 10), 28)
                    t.B(&H6A) : t.B(17) : t.B(38) : t.B(scales(i))
                Case 7 : t.B(&HE7) : t.U16(&HFFFF) : t.Write(Tok.Collation)
                Case 8 : t.B(&HA5) : t.U16(&HFFFF)
                Case 9 : t.B(&H28)
                Case 10 : t.B(&H29) : t.B(7)
                Case 11 : t.B(&H2A) : t.B(7)
                Case 12 : t.B(&H24) : t.B(16)
            End Select
            t.BVar(rd.GetName(i))
        Next
        Dim rows As Long = 0
        While rd.Read()
            rows += 1
            t.B(&HD1)
            For i = 0 To n - 1
                If rd.IsDBNull(i) Then
                    If kinds(i) = 7 OrElse kinds(i) = 8 Then t.Write(UInt64.MaxValue) Else t.B(0)
                    Continue For
                End If
                Select Case kinds(i)
                    Case 1 : t.B(2) : t.Write(rd.GetInt16(i))
                    Case 2 : t.B(4) : t.Write(rd.GetInt32(i))
                    Case 3 : t.B(8) : t.Write(rd.GetInt64(i))
                    Case 4 : t.B(1) : t.B(If(rd.GetBoolean(i), 1, 0))
                    Case 5 : t.B(8) : t.Write(Convert.ToDouble(rd.GetValue(i)))
                    Case 6 : WriteDecimal(t, rd.GetDecimal(i), scales(i))
                    Case 7 : t.Plp(Encoding.Unicode.GetBytes(Convert.ToString(rd.GetValue(i), CultureInfo.InvariantCulture)))
                    Case 8 : t.Plp(rd.GetFieldValue(Of Byte())(i))
                    Case 9 : t.B(3) : t.UInt((rd.GetDateTime(i).Date - Day0).Days, 3)
                    Case 10 : t.B(5) : t.UInt(rd.GetTimeSpan(i).Ticks, 5)
                    Case 11
                        Dim d = rd.GetDateTime(i)
                        t.B(8) : t.UInt(d.TimeOfDay.Ticks, 5) : t.UInt((d.Date - Day0).Days, 3)
                    Case 12 : t.B(16) : t.Write(rd.GetGuid(i).ToByteArray())
                End Select
            Next
        End While
        Return rows
    End Function

    ''' <summary>DECIMALN value: length 17, sign (1 = positive), 16-byte magnitude at the column scale.</summary>
    Private Shared Sub WriteDecimal(t As Tok, v As Decimal, scale As Integer)
        Dim frac = Math.Abs(v - Decimal.Truncate(v))
        For k = 1 To scale
            frac *= 10D
        Next
        Dim mag = BigInteger.Abs(New BigInteger(Decimal.Truncate(v))) * BigInteger.Pow(10, scale) + New BigInteger(Decimal.Round(frac))
        Dim bytes = mag.ToByteArray(isUnsigned:=True)
        t.B(17) : t.B(If(v < 0, 0, 1))
        t.Write(bytes) : t.Write(New Byte(15 - bytes.Length) {})
    End Sub
End Class
