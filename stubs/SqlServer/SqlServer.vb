' SqlServer.exe: a stand-in for SQL Server, holding the EVAT and PVAT databases of the e-invoice
' program. It speaks just enough TDS 7.4 for System.Data.SqlClient (Mono's managed-SNI client):
' PRELOGIN without encryption, LOGIN7 (any user and password), SQL batches and RPC (sp_executesql
' and the stand-in's own procedures), and keeps the data in SQLite files through Mono.Data.Sqlite.
'
'   mono SqlServer.exe PORT DATAFOLDER
'
' listens on 127.0.0.1:PORT; Initial Catalog EVAT or PVAT selects DATAFOLDER/EVAT.db or PVAT.db.
' T-SQL is rewritten for SQLite in TSql.vb; tables and procedures are in Procedures.vb.

Module SqlServer
    Public ReadOnly Databases As New Dictionary(Of String, Db)(StringComparer.OrdinalIgnoreCase)

    Sub Main(args As String())
        Dim port = Integer.Parse(args(0))
        Directory.CreateDirectory(args(1))
        For Each name In {"EVAT", "PVAT"}
            Databases(name) = New Db(Path.Combine(args(1), name & ".db"), Schema.Tables(name))
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & port)
        Console.Out.Flush()
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Call New Connection(client).Run()) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub
End Module

''' <summary>One client connection: reads TDS messages and answers each one.</summary>
Class Connection
    Private ReadOnly Client As TcpClient
    Private ReadOnly Net As NetworkStream
    Private PacketSize As Integer = 4096
    Private PacketId As Byte
    Private Db As Db
    Private Shared ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)

    Sub New(c As TcpClient)
        Client = c
        Net = c.GetStream()
    End Sub

    Sub Run()
        Try
            Do
                Dim type As Byte
                Dim msg = ReadMessage(type)
                If msg Is Nothing Then Exit Do
                Dim reply As Byte()
                Try
                    reply = Answer(type, msg)
                Catch ex As Exception ' a request it cannot read
                    Dim w As New Tw()
                    ' A request it cannot read gets error number 50000 with the exception text,
                    ' not the error number SQL Server would give for that case.
                    w.ErrorToken(50000, ex.Message)
                    w.Done(&HFD, 2, 0, 0)
                    reply = w.ToArray()
                End Try
                If reply IsNot Nothing Then Send(reply)
                If type = &H10 Then PacketSize = Math.Min(32767, Math.Max(512, BitConverter.ToInt32(msg, 8))) ' after the login answer
            Loop
        Catch ex As Exception ' the client has gone, or broke the protocol
        Finally
            Client.Close()
        End Try
    End Sub

    Private Function Answer(type As Byte, msg As Byte()) As Byte()
        Select Case type
            Case &H12 : Return PreloginResponse()
            Case &H10 : Return Login(msg)
            Case 1 : Return Batch(msg)
            Case 3 : Return Rpc(msg)
            Case 6 ' attention: acknowledged (requests run to their end before it is read)
                Dim w As New Tw()
                w.Done(&HFD, &H20, 0, 0)
                Return w.ToArray()
        End Select
        Return Nothing
    End Function

    ' ---- packets ----

    Private Function ReadExact(n As Integer) As Byte()
        Dim b(n - 1) As Byte, got = 0
        While got < n
            Dim k = Net.Read(b, got, n - got)
            If k <= 0 Then Return Nothing
            got += k
        End While
        Return b
    End Function

    ''' <summary>The data of one whole message (all its packets), Nothing when the client has gone.</summary>
    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim ms As New MemoryStream()
        Do
            Dim h = ReadExact(8)
            If h Is Nothing Then Return Nothing
            type = h(0)
            Dim body = ReadExact((CInt(h(2)) << 8 Or h(3)) - 8)
            If body Is Nothing Then Return Nothing
            ms.Write(body, 0, body.Length)
            If (h(1) And 1) <> 0 Then Return ms.ToArray() ' end of message; RESETCONNECTION (8) is ignored
        Loop
    End Function

    Private Sub Send(data As Byte())
        Dim max = PacketSize - 8, pos = 0
        Do
            Dim n = Math.Min(max, data.Length - pos)
            Dim last = pos + n >= data.Length
            PacketId = CByte((PacketId + 1) And &HFF)
            ' Every packet of every connection carries the same SPID in its header, while SQL
            ' Server gives each session its own.
            Dim h As Byte() = {4, If(last, 1, 0), CByte((n + 8) >> 8), CByte((n + 8) And &HFF), 0, &H34, PacketId, 0}
            Net.Write(h, 0, 8)
            Net.Write(data, pos, n)
            pos += n
            If last Then Exit Do
        Loop
    End Sub

    ' ---- login ----

    Private Shared Function PreloginResponse() As Byte()
        ' VERSION 13.0.4000, ENCRYPTION = ENCRYPT_NOT_SUP, INSTOPT 0, THREADID, MARS 0
        Return New Byte() {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 4, 4, 0, 38, 0, 1, &HFF,
                           13, 0, &HF, &HA0, 0, 0, 2, 0, 0, 0, 0, 0, 0}
    End Function

    Private Function Login(msg As Byte()) As Byte()
        Dim w As New Tw()
        ' Only the database name is read from LOGIN7, so any user name and password log in, where
        ' SQL Server checks them. An empty name opens EVAT rather than the login's default
        ' database.
        Dim name = Encoding.Unicode.GetString(msg, BitConverter.ToUInt16(msg, 68), BitConverter.ToUInt16(msg, 70) * 2)
        If name = "" Then name = "EVAT"
        If Not Databases.TryGetValue(name, Db) Then
            w.ErrorToken(4060, "Cannot open database """ & name & """ requested by the login. The login failed.")
            w.Done(&HFD, 2, 0, 0)
            Return w.ToArray()
        End If
        Dim size = Math.Min(32767, Math.Max(512, BitConverter.ToInt32(msg, 8))).ToString()
        w.EnvString(1, Db.Name, "master")
        w.B(&HE3) : w.U16(3 + Tw.Collation.Length) : w.B(7) : w.B(Tw.Collation.Length) : w.Bytes(Tw.Collation) : w.B(0)
        w.EnvString(4, size, "4096")
        Dim prog = "Microsoft SQL Server"
        w.B(&HAD) : w.U16(1 + 4 + 1 + prog.Length * 2 + 4) : w.B(1)
        w.Bytes({&H74, 0, 0, 4}) : w.BVar(prog) : w.Bytes({13, 0, &HF, &HA0})
        w.Done(&HFD, 0, 0, 0)
        Return w.ToArray()
    End Function

    ' ---- requests ----

    Private Function Batch(msg As Byte()) As Byte()
        Dim skip = BitConverter.ToInt32(msg, 0) ' ALL_HEADERS
        Dim sql = Encoding.Unicode.GetString(msg, skip, msg.Length - skip)
        Return Execute(Sub(r) r.RunBatch(sql), False)
    End Function

    Private Function Rpc(msg As Byte()) As Byte()
        Dim r As New Rd(msg) With {.Pos = BitConverter.ToInt32(msg, 0)}
        Dim nameLen = r.U16(), proc As String
        If nameLen = &HFFFF Then
            Dim id = r.U16()
            proc = If(id = 10, "sp_executesql", "#" & id)
        Else
            proc = r.Str(nameLen)
        End If
        r.U16() ' option flags
        Dim names As New List(Of String), values As New List(Of Object)
        While r.Pos < msg.Length AndAlso msg(r.Pos) <> &HFF AndAlso msg(r.Pos) <> &H80 ' later RPCs of a batch are not run
            names.Add(r.Str(r.U8()))
            r.U8() ' status flags
            values.Add(ReadValue(r))
        End While
        proc = proc.Split("."c).Last().Trim("["c, "]"c)
        Return Execute(
            Sub(x)
                If proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                    ' The second parameter, the declaration string, is skipped. Values are bound
                    ' by name without the type checks and conversions SQL Server applies from that
                    ' declaration.
                    For i = 2 To names.Count - 1
                        x.Params(names(i)) = values(i)
                    Next
                    x.RunBatch(CStr(values(0)))
                Else
                    Dim positional As New List(Of Object), named As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    For i = 0 To names.Count - 1
                        If names(i) = "" Then positional.Add(values(i)) Else named(names(i)) = values(i)
                    Next
                    x.CallProc(proc, positional, named)
                End If
            End Sub, True)
    End Function

    ''' <summary>Runs a request under the database lock and encodes its results, then an error if one stopped it.</summary>
    Private Function Execute(work As Action(Of Runner), isRpc As Boolean) As Byte()
        Dim x As New Runner(Db), failure As String = Nothing
        ' The one lock per database runs the requests of all connections one at a time, unlike SQL
        ' Server, which runs sessions concurrently.
        SyncLock Db
            Try
                work(x)
            Catch ex As Exception
                failure = ex.Message.Replace(vbCrLf, ": ").Replace(vbLf, ": ")
            End Try
        End SyncLock
        Dim w As New Tw(), doneToken = If(isRpc, &HFF, &HFD)
        For Each res In x.Results
            If res.Names IsNot Nothing Then w.ResultSet(res)
            If res.Count >= 0 Then w.Done(doneToken, &H11, res.Cmd, res.Count) Else w.Done(doneToken, 1, res.Cmd, 0)
        Next
        If failure IsNot Nothing Then w.ErrorToken(50000, failure)
        If isRpc Then
            ' The return status is always 0 and no RETURNVALUE tokens are sent, so OUTPUT
            ' parameters never come back to the client as they would from SQL Server.
            w.B(&H79) : w.I32(0)
            w.Done(&HFE, If(failure Is Nothing, 0, 2), 0, 0)
        Else
            w.Done(&HFD, If(failure Is Nothing, 0, 2), 0, 0)
        End If
        Return w.ToArray()
    End Function

    ''' <summary>A typed RPC parameter value (TYPE_INFO then the value); DBNull for NULL.</summary>
    Private Shared Function ReadValue(r As Rd) As Object
        Dim t = r.U8()
        Select Case t
            Case &H1F : Return DBNull.Value
            Case &H30 : Return CLng(r.U8())
            Case &H32 : Return r.U8() <> 0
            Case &H34 : Return CLng(BitConverter.ToInt16(r.Bytes(2), 0))
            Case &H38 : Return CLng(r.I32())
            Case &H7F : Return r.I64()
            Case &H3B : Return CDbl(BitConverter.ToSingle(r.Bytes(4), 0))
            Case &H3E : Return BitConverter.ToDouble(r.Bytes(8), 0)
            Case &H3D : Return FromDateTime(r.Bytes(8), 8)
            Case &H3A : Return FromDateTime(r.Bytes(4), 4)
            Case &H3C : Return FromMoney(r.Bytes(8), 8)
            Case &H7A : Return FromMoney(r.Bytes(4), 4)
            Case &H26, &H68, &H6D, &H6F, &H6E, &H24 ' INTN, BITN, FLTN, DATETIMN, MONEYN, GUID
                r.U8()
                Dim n = r.U8()
                If n = 0 Then Return DBNull.Value
                Dim b = r.Bytes(n)
                Select Case t
                    Case &H26 : Return If(n = 1, CLng(b(0)), If(n = 2, CLng(BitConverter.ToInt16(b, 0)), If(n = 4, CLng(BitConverter.ToInt32(b, 0)), BitConverter.ToInt64(b, 0))))
                    Case &H68 : Return b(0) <> 0
                    Case &H6D : Return If(n = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
                    Case &H6F : Return FromDateTime(b, n)
                    Case &H6E : Return FromMoney(b, n)
                    Case Else : Return New Guid(b).ToString()
                End Select
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                r.U8() : r.U8()
                Dim scale = r.U8(), n = r.U8()
                If n = 0 Then Return DBNull.Value
                Dim b = r.Bytes(n), m(15) As Byte
                Array.Copy(b, 1, m, 0, n - 1)
                ' DECIMAL and NUMERIC parameters become Double, so digits beyond its precision are
                ' lost, where SQL Server keeps them exact.
                Return CDbl(New Decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), b(0) = 0, scale))
            Case &H28, &H29, &H2A, &H2B ' DATE, TIME, DATETIME2, DATETIMEOFFSET
                Dim scale = If(t = &H28, 0, r.U8()), n = r.U8()
                If n = 0 Then Return DBNull.Value
                Dim b = r.Bytes(n), timeLen = If(t = &H28, 0, If(scale <= 2, 3, If(scale <= 4, 4, 5)))
                Dim units As Long = 0
                For i = timeLen - 1 To 0 Step -1
                    units = units << 8 Or b(i)
                Next
                Dim time = New TimeSpan(units * CLng(Math.Pow(10, 7 - scale)))
                If t = &H29 Then Return time.ToString()
                Dim days = b(timeLen) Or CInt(b(timeLen + 1)) << 8 Or CInt(b(timeLen + 2)) << 16
                Dim d = New DateTime(1, 1, 1).AddDays(days).Add(time)
                If t = &H2B Then d = d.AddMinutes(BitConverter.ToInt16(b, timeLen + 3))
                Return d
            Case &HE7, &HA7, &HEF, &HAF, &HA5, &HAD ' (N)VARCHAR, (N)CHAR, VARBINARY, BINARY
                Dim max = r.U16()
                If t <> &HA5 AndAlso t <> &HAD Then r.Bytes(5)
                Dim b As Byte()
                If max = &HFFFF Then
                    b = r.Plp()
                Else
                    Dim n = r.U16()
                    b = If(n = &HFFFF, Nothing, r.Bytes(n))
                End If
                If b Is Nothing Then Return DBNull.Value
                If t = &HE7 OrElse t = &HEF Then Return Encoding.Unicode.GetString(b)
                If t = &HA7 OrElse t = &HAF Then Return Latin1.GetString(b)
                Return b
            Case &HF1 ' XML
                If r.U8() = 1 Then r.Str(r.U8()) : r.Str(r.U8()) : r.Str(r.U16())
                Dim b = r.Plp()
                Return If(b Is Nothing, DBNull.Value, CObj(Encoding.Unicode.GetString(b)))
            Case &H63, &H23, &H22 ' NTEXT, TEXT, IMAGE
                r.I32()
                If t <> &H22 Then r.Bytes(5)
                Dim n = r.I32()
                If n = -1 Then Return DBNull.Value
                Dim b = r.Bytes(n)
                Return If(t = &H63, Encoding.Unicode.GetString(b), If(t = &H23, Latin1.GetString(b), CObj(b)))
            Case Else
                Throw New NotSupportedException("Parameter type 0x" & t.ToString("X2") & " is not supported.")
        End Select
    End Function

    Private Shared Function FromDateTime(b As Byte(), n As Integer) As DateTime
        If n = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
        Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) * 10 / 3.0))
    End Function

    Private Shared Function FromMoney(b As Byte(), n As Integer) As Double
        If n = 4 Then Return BitConverter.ToInt32(b, 0) / 10000.0
        Return (CLng(BitConverter.ToInt32(b, 0)) << 32 Or BitConverter.ToUInt32(b, 4)) / 10000.0
    End Function
End Class

''' <summary>Reads little-endian values from a message.</summary>
Class Rd
    Public ReadOnly Data As Byte()
    Public Pos As Integer

    Sub New(data As Byte())
        Me.Data = data
    End Sub

    Function Bytes(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Array.Copy(Data, Pos, b, 0, n)
        Pos += n
        Return b
    End Function

    Function U8() As Byte
        Pos += 1
        Return Data(Pos - 1)
    End Function

    Function U16() As Integer
        Pos += 2
        Return BitConverter.ToUInt16(Data, Pos - 2)
    End Function

    Function I32() As Integer
        Pos += 4
        Return BitConverter.ToInt32(Data, Pos - 4)
    End Function

    Function I64() As Long
        Pos += 8
        Return BitConverter.ToInt64(Data, Pos - 8)
    End Function

    Function Str(chars As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(chars * 2))
    End Function

    ''' <summary>A PLP value: total length, then chunks up to a zero-length one; Nothing for NULL.</summary>
    Function Plp() As Byte()
        If I64() = -1 Then Return Nothing
        Dim ms As New MemoryStream()
        Do
            Dim n = I32()
            If n = 0 Then Return ms.ToArray()
            ms.Write(Data, Pos, n)
            Pos += n
        Loop
    End Function
End Class

''' <summary>Builds a token stream.</summary>
Class Tw
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34} ' SQL_Latin1_General_CP1_CI_AS
    Private ReadOnly Ms As New MemoryStream()
    Private ReadOnly W As New BinaryWriter(Ms)

    Function ToArray() As Byte()
        Return Ms.ToArray()
    End Function

    Sub B(v As Integer)
        W.Write(CByte(v))
    End Sub

    Sub U16(v As Integer)
        W.Write(CUShort(v))
    End Sub

    Sub I32(v As Integer)
        W.Write(v)
    End Sub

    Sub Bytes(v As Byte())
        W.Write(v)
    End Sub


    Sub BVar(s As String)
        B(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    Sub EnvString(type As Integer, newValue As String, oldValue As String)
        B(&HE3) : U16(3 + 2 * (newValue.Length + oldValue.Length)) : B(type) : BVar(newValue) : BVar(oldValue)
    End Sub

    Sub Done(token As Integer, status As Integer, cmd As Integer, count As Long)
        B(token) : U16(status) : U16(cmd) : W.Write(count)
    End Sub

    Sub ErrorToken(number As Integer, message As String)
        Const server = "SqlServer"
        B(&HAA) : U16(4 + 1 + 1 + 2 + message.Length * 2 + 1 + server.Length * 2 + 1 + 4)
        I32(number) : B(1) : B(16)
        U16(message.Length) : Bytes(Encoding.Unicode.GetBytes(message))
        BVar(server) : BVar("") : I32(1)
    End Sub

    Sub Plp(b As Byte())
        W.Write(CLng(b.Length))
        If b.Length > 0 Then I32(b.Length) : Bytes(b)
        I32(0)
    End Sub

    ''' <summary>COLMETADATA and one ROW per row; nvarchar columns go as nvarchar(max) when a value is long.</summary>
    Sub ResultSet(r As Result)
        Dim n = r.Names.Count
        Dim isMax(n - 1) As Boolean
        B(&H81) : U16(n)
        For c = 0 To n - 1
            Dim ci = c
            isMax(c) = r.Types(c) = "nvarchar" AndAlso r.Rows.Any(Function(row) TypeOf row(ci) Is String AndAlso CStr(row(ci)).Length > 4000)
            I32(0) : U16(1) ' user type; flags: nullable
            Select Case r.Types(c)
                Case "int" : B(&H26) : B(4)
                Case "bigint" : B(&H26) : B(8)
                Case "float" : B(&H6D) : B(8)
                Case "bit" : B(&H68) : B(1)
                Case "datetime" : B(&H6F) : B(8)
                Case "varbinary" : B(&HA5) : U16(&HFFFF)
                Case Else : B(&HE7) : U16(If(isMax(c), &HFFFF, 8000)) : Bytes(Collation)
            End Select
            BVar(r.Names(c))
        Next
        For Each row In r.Rows
            B(&HD1)
            For c = 0 To n - 1
                Dim v = row(c)
                Dim isNull = v Is Nothing OrElse IsDBNull(v)
                Select Case r.Types(c)
                    Case "int" : If isNull Then B(0) Else B(4) : I32(CInt(v))
                    Case "bigint" : If isNull Then B(0) Else B(8) : W.Write(CLng(v))
                    Case "float" : If isNull Then B(0) Else B(8) : W.Write(CDbl(v))
                    Case "bit" : If isNull Then B(0) Else B(1) : B(If(CBool(v), 1, 0))
                    Case "datetime"
                        If isNull Then
                            B(0)
                        Else
                            Dim d = If(TypeOf v Is String, DateTime.Parse(CStr(v), CultureInfo.InvariantCulture), CDate(v))
                            Dim ticks = Math.Min(25919999L, CLng(Math.Round(d.TimeOfDay.Ticks * 3 / 100000.0)))
                            B(8) : I32((d.Date - New DateTime(1900, 1, 1)).Days) : W.Write(CUInt(ticks))
                        End If
                    Case "varbinary"
                        If isNull Then W.Write(-1L) Else Plp(If(TypeOf v Is Byte(), v, Encoding.UTF8.GetBytes(CStr(v))))
                    Case Else
                        Dim s = If(isNull, Nothing, Encoding.Unicode.GetBytes(If(TypeOf v Is Double, CDbl(v).ToString(CultureInfo.InvariantCulture), CStr(v))))
                        If isMax(c) Then
                            If isNull Then W.Write(-1L) Else Plp(s)
                        ElseIf isNull Then
                            U16(&HFFFF)
                        Else
                            U16(s.Length) : Bytes(s)
                        End If
                End Select
            Next
        Next
    End Sub
End Class
