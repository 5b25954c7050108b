' Stands in for SQL Server: one client connection (PRELOGIN, LOGIN7, SQL batch, RPC, transaction manager, attention).
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

Friend Class Session
    Private ReadOnly srv As Server
    Private ReadOnly tcp As TcpClient
    Private io As TdsStream
    Private db As Executor

    Sub New(server As Server, client As TcpClient)
        srv = server : tcp = client
    End Sub

    Private ReadOnly inbox As New Collections.Concurrent.BlockingCollection(Of Tuple(Of Byte, Byte, Byte()))
    Private ReadOnly gate As New Object
    Private executing, attention As Boolean

    ''' <summary>Reads messages on its own thread, so an attention can interrupt the running statement.</summary>
    Private Sub Receive()
        Try
            Do
                Dim type As Byte
                Dim data = io.ReadMessage(type)
                If data Is Nothing Then Exit Do
                If type = 6 Then
                    If Executor.Trace Then Console.Error.WriteLine("attention " & Date.Now.ToString("HH:mm:ss.fff") & " executing=" & executing)
                    SyncLock gate
                        If executing Then
                            attention = True
                            If db IsNot Nothing Then db.Interrupt()
                            Continue Do
                        End If
                    End SyncLock
                End If
                inbox.Add(Tuple.Create(type, io.LastStatus, data))
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException
        Finally
            inbox.CompleteAdding()
        End Try
    End Sub

    Sub Run()
        Try
            io = New TdsStream(tcp.GetStream())
            Dim reader As New Threading.Thread(AddressOf Receive) With {.IsBackground = True}
            reader.Start()
            For Each m In inbox.GetConsumingEnumerable()
                Dim type = m.Item1, data = m.Item3
                If (m.Item2 And &H18) <> 0 AndAlso db IsNot Nothing Then db.Reset()
                Dim w As New TokenWriter()
                SyncLock gate
                    executing = True
                End SyncLock
                Select Case type
                    ' The client's PRELOGIN options are never read and the reply is fixed, unlike
                    ' SQL Server, which answers the encryption the client asks for.
                    Case &H12 : w.Raw(PreloginReply())
                    Case &H10 : Login(data, w)
                    Case 1 : db.Execute(Encoding.Unicode.GetString(data, HeadersLength(data), data.Length - HeadersLength(data)), Nothing, w, &HFD) : w.EndBatch()
                    Case 3
                        Try
                            Rpc(data, w)
                        Catch ex As Exception When TypeOf ex Is NotSupportedException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is OverflowException
                            w.Message(True, 8016, 16, "The incoming tabular data stream (TDS) remote procedure call (RPC) protocol stream is incorrect. " & ex.Message, srv.Name)
                            w.Done(&HFE, 2, 0, 0)
                        End Try
                    Case 14
                        Try
                            TransactionRequest(data, w)
                        Catch ex As Exception When TypeOf ex Is SqlError OrElse TypeOf ex Is Microsoft.Data.Sqlite.SqliteException
                            Dim e = srv.Describe(ex)
                            w.Message(True, e.Number, 16, e.Message, srv.Name)
                            w.Done(&HFD, 2, 0, 0)
                        End Try
                    Case 6 : w.Done(&HFD, &H20, 0, 0)
                    ' Message types not handled above, bulk load among them, get error 4002 here,
                    ' whereas SQL Server accepts bulk load messages.
                    Case Else : w.Message(True, 4002, 16, "Unsupported TDS message type " & type, srv.Name) : w.Done(&HFD, 2, 0, 0)
                End Select
                io.WriteMessage(4, w.Ms.ToArray())
                Dim ack As Boolean
                SyncLock gate
                    executing = False : ack = attention : attention = False
                End SyncLock
                If ack Then
                    Dim a As New TokenWriter()
                    a.Done(&HFD, &H20, 0, 0)
                    io.WriteMessage(4, a.Ms.ToArray())
                End If
            Next
        Catch ex As IOException
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        Catch ex As Exception
            Console.Error.WriteLine("SQL Server stand-in: connection ended by " & ex.ToString())
        Finally
            If db IsNot Nothing Then db.Dispose()
            tcp.Close()
        End Try
    End Sub

    Private Shared Function HeadersLength(data As Byte()) As Integer
        Return BitConverter.ToInt32(data, 0)
    End Function

    Private Shared Function PreloginReply() As Byte()
        ' VERSION, ENCRYPTION (2 = not supported), INSTOPT, THREADID, MARS, terminator
        Dim opts = {New Byte() {15, 0, 7, &HD0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}}
        Dim ms As New MemoryStream()
        Dim offset = opts.Length * 5 + 1
        For i = 0 To opts.Length - 1
            ms.WriteByte(CByte(i)) : ms.WriteByte(CByte(offset >> 8)) : ms.WriteByte(CByte(offset And &HFF))
            ms.WriteByte(0) : ms.WriteByte(CByte(opts(i).Length))
            offset += opts(i).Length
        Next
        ms.WriteByte(&HFF)
        For Each o In opts
            ms.Write(o, 0, o.Length)
        Next
        Return ms.ToArray()
    End Function

    Private Shared Function LoginString(data As Byte(), at As Integer) As String
        Dim ib = BitConverter.ToUInt16(data, at), cch = BitConverter.ToUInt16(data, at + 2)
        Return Encoding.Unicode.GetString(data, ib, cch * 2)
    End Function

    Private Sub Login(data As Byte(), w As TokenWriter)
        Dim size = BitConverter.ToInt32(data, 8)
        Dim user = LoginString(data, 40)
        Dim ib = BitConverter.ToUInt16(data, 44), cch = BitConverter.ToUInt16(data, 46)
        Dim pw(cch * 2 - 1) As Byte
        For i = 0 To pw.Length - 1
            Dim b = data(ib + i) Xor &HA5
            pw(i) = CByte(((b << 4) Or (b >> 4)) And &HFF)
        Next
        Dim password = Encoding.Unicode.GetString(pw)
        Dim database = LoginString(data, 68)
        If user = "" OrElse Not srv.Accepts(user, password) Then
            w.Message(True, 18456, 14, String.Format("Login failed for user '{0}'.", user), srv.Name)
            w.Done(&HFD, 2, 0, 0)
            Return
        End If
        If database = "" Then database = "master"
        Dim canonical = srv.FindDatabase(database)
        If canonical Is Nothing Then
            w.Message(True, 4060, 11, String.Format("Cannot open database ""{0}"" requested by the login. The login failed.", database), srv.Name)
            w.Done(&HFD, 2, 0, 0)
            Return
        End If
        db = New Executor(srv, canonical)
        If size >= 512 AndAlso size <= 32767 Then io.PacketSize = size
        w.EnvString(1, canonical, "master")
        w.EnvBytes(7, TokenWriter.Collation, New Byte() {})
        w.EnvString(4, io.PacketSize.ToString(), io.PacketSize.ToString())
        w.Sized(&HAD, Sub(t)
                          t.B(1) : t.Raw(New Byte() {&H74, 0, 0, 4})
                          Dim v = Version.Parse(Server.Version)
                          t.BVarChar("SQL Server stand-in") : t.Raw(New Byte() {CByte(v.Major), CByte(v.Minor), CByte(Math.Max(v.Build, 0) >> 8), CByte(Math.Max(v.Build, 0) And &HFF)})
                      End Sub)
        w.Done(&HFD, 0, 0, 0)
    End Sub

    Private Sub Rpc(data As Byte(), w As TokenWriter)
        Dim r As New TdsReader(data, HeadersLength(data))
        Dim nameLen = r.U16()
        Dim proc As String
        If nameLen = &HFFFF Then
            Dim id = r.U16()
            proc = If(id = 10, "sp_executesql", "#" & id)
        Else
            proc = r.Chars(nameLen)
        End If
        r.U16() ' option flags
        Dim values As New List(Of KeyValuePair(Of String, Object))
        ' Only the first call is read: the loop stops at a batch separator, while SQL Server runs
        ' every call of a batched RPC request.
        While r.Pos < data.Length AndAlso data(r.Pos) <> &H80 AndAlso data(r.Pos) <> &HFF
            Dim name = r.Chars(r.B())
            ' The status byte is skipped, so output parameters are never sent back here, whereas
            ' SQL Server returns their values after the call.
            r.B() ' status
            values.Add(New KeyValuePair(Of String, Object)(name, r.TypedValue()))
        End While
        ' Every procedure but sp_executesql fails with error 2812 here, while SQL Server runs
        ' them.
        If Not proc.Trim("["c, "]"c).EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            w.Message(True, 2812, 16, String.Format("Could not find stored procedure '{0}'.", proc), srv.Name)
            w.Done(&HFE, 2, 0, 0)
            Return
        End If
        Dim params As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        ' Values from the third one on become parameters; the declaration list in the second is
        ' not checked against them here, as SQL Server does.
        For i = 2 To values.Count - 1
            If params.ContainsKey(values(i).Key) Then
                w.Message(True, 134, 15, String.Format("The variable name '{0}' has already been declared. Variable names must be unique within a query batch or stored procedure.", values(i).Key), srv.Name)
                w.Done(&HFE, 2, 0, 0)
                Return
            End If
            params(values(i).Key) = values(i).Value
        Next
        Dim ok = db.Execute(CStr(values(0).Value), params, w, &HFF)
        w.B(&H79) : w.I32(If(ok, 0, -6))
        w.Done(&HFE, If(ok, 0, 2), &HE0, 0)
    End Sub

    Private Sub TransactionRequest(data As Byte(), w As TokenWriter)
        Dim r As New TdsReader(data, HeadersLength(data))
        Dim request = r.U16()
        ' Any other request type gets a plain DONE with no action here, whereas SQL Server carries
        ' out its other transaction manager requests.
        Select Case request
            Case 5 : db.Begin(w)
            Case 7, 8
                r.Chars(r.B()) ' name
                Dim flags = If(r.Pos < data.Length, r.B(), 0)
                If request = 7 Then db.Commit(w, True) Else db.Rollback(w, Nothing)
                If (flags And 1) <> 0 Then db.Begin(w)
            Case 9 : db.SavePoint(r.Chars(r.B()))
        End Select
        w.Done(&HFD, 0, 0, 0)
    End Sub
End Class

''' <summary>Reads RPC parameters: TYPE_INFO followed by the value.</summary>
Friend Class TdsReader
    Private ReadOnly d As Byte()
    Public Pos As Integer

    Sub New(data As Byte(), start As Integer)
        d = data : Pos = start
    End Sub

    Function B() As Integer
        Pos += 1 : Return d(Pos - 1)
    End Function
    Function U16() As Integer
        Pos += 2 : Return BitConverter.ToUInt16(d, Pos - 2)
    End Function
    Function I32() As Integer
        Pos += 4 : Return BitConverter.ToInt32(d, Pos - 4)
    End Function
    Function Bytes(n As Integer) As Byte()
        Dim r(n - 1) As Byte
        Array.Copy(d, Pos, r, 0, n) : Pos += n
        Return r
    End Function
    Function Chars(n As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(n * 2))
    End Function

    Private Function Plp() As Byte()
        Dim total = BitConverter.ToUInt64(d, Pos) : Pos += 8
        If total = UInt64.MaxValue Then Return Nothing
        Dim ms As New MemoryStream()
        Do
            Dim n = I32()
            If n = 0 Then Exit Do
            ms.Write(d, Pos, n) : Pos += n
        Loop
        Return ms.ToArray()
    End Function

    Private Shared Function FromUnits(units As Long, scale As Integer) As Long
        Return CLng(units * Math.Pow(10, 7 - scale))
    End Function

    Private Function UInt(n As Integer) As Long
        Dim v As Long = 0
        For i = n - 1 To 0 Step -1
            v = (v << 8) Or d(Pos + i)
        Next
        Pos += n
        Return v
    End Function

    Function TypedValue() As Object
        Dim t = B()
        Select Case t
            Case &H30 : Return B()
            Case &H34 : Pos += 2 : Return BitConverter.ToInt16(d, Pos - 2)
            Case &H38 : Return I32()
            Case &H7F : Pos += 8 : Return BitConverter.ToInt64(d, Pos - 8)
            Case &H32 : Return B() <> 0
            Case &H3E : Pos += 8 : Return BitConverter.ToDouble(d, Pos - 8)
            Case &H3B : Pos += 4 : Return CDbl(BitConverter.ToSingle(d, Pos - 4))
            Case &H3D : Return DateTimeValue(8)
            Case &H3A : Return DateTimeValue(4)
            Case &H26, &H68, &H6D, &H6F, &H6E, &H24
                B()
                Dim n = B()
                If n = 0 Then Return DBNull.Value
                Select Case t
                    Case &H26
                        Select Case n
                            Case 1 : Return B()
                            Case 2 : Pos += 2 : Return BitConverter.ToInt16(d, Pos - 2)
                            Case 4 : Return I32()
                            Case Else : Pos += 8 : Return BitConverter.ToInt64(d, Pos - 8)
                        End Select
                    Case &H68 : Return B() <> 0
                    Case &H6D
                        If n = 4 Then Pos += 4 : Return CDbl(BitConverter.ToSingle(d, Pos - 4))
                        Pos += 8 : Return BitConverter.ToDouble(d, Pos - 8)
                    Case &H6F : Return DateTimeValue(n)
                    Case &H6E
                        If n = 4 Then Return I32() / 10000D
                        Dim hi = I32(), lo = I32()
                        Return ((CLng(hi) << 32) Or CUInt(lo)) / 10000D
                    Case Else : Return New Guid(Bytes(16))
                End Select
            Case &H6A, &H6C
                B() : B()
                Dim scale = B()
                Dim n = B()
                If n = 0 Then Return DBNull.Value
                Dim sign = B()
                ' At most 12 magnitude bytes are used, so a value beyond Decimal's 96 bits loses
                ' its high bytes here; SQL Server keeps up to 38 digits.
                Dim mag = Bytes(n - 1)
                Dim parts(2) As Integer
                For i = 0 To Math.Min(mag.Length, 12) - 1
                    parts(i \ 4) = parts(i \ 4) Or (CInt(mag(i)) << (8 * (i Mod 4)))
                Next
                Return New Decimal(parts(0), parts(1), parts(2), sign = 0, CByte(scale))
            Case &H28
                Dim n = B()
                If n = 0 Then Return DBNull.Value
                Return New Date(1, 1, 1).AddDays(UInt(3))
            Case &H29, &H2A, &H2B
                Dim scale = B()
                Dim n = B()
                If n = 0 Then Return DBNull.Value
                Dim timeLen = If(scale <= 2, 3, If(scale <= 4, 4, 5))
                Dim time = FromUnits(UInt(timeLen), scale)
                If t = &H29 Then Return New Date(1900, 1, 1).AddTicks(time)
                Dim value = New Date(1, 1, 1).AddDays(UInt(3)).AddTicks(time)
                If t = &H2B Then value = value.AddMinutes(CShort(U16()))
                Return value
            Case &HA7, &HAF, &HE7, &HEF, &HA5, &HAD
                Dim max = U16()
                Dim coll As Byte() = Nothing
                If t <> &HA5 AndAlso t <> &HAD Then coll = Bytes(5)
                Dim raw As Byte()
                If max = &HFFFF Then
                    raw = Plp()
                Else
                    Dim n = U16()
                    raw = If(n = &HFFFF, Nothing, Bytes(n))
                End If
                Return Decode(t, raw, coll)
            Case &H23, &H63, &H22
                I32()
                Dim coll As Byte() = Nothing
                If t <> &H22 Then coll = Bytes(5)
                Dim n = I32()
                Return Decode(t, If(n = -1, Nothing, Bytes(n)), coll)
            Case &HF1
                If B() <> 0 Then Chars(B()) : Chars(B()) : Chars(U16())
                Return Decode(&HE7, Plp(), Nothing)
            Case Else
                ' Types not listed, such as sql_variant or table-valued parameters, end here and
                ' Run answers error 8016, whereas SQL Server accepts them.
                Throw New NotSupportedException("Parameter type 0x" & t.ToString("X2") & " is not supported.")
        End Select
    End Function

    Private Function DateTimeValue(n As Integer) As Date
        If n = 4 Then
            Dim days = U16(), minutes = U16()
            Return New Date(1900, 1, 1).AddDays(days).AddMinutes(minutes)
        End If
        Dim dd = I32()
        Dim ticks = CUInt(I32())
        ' The 1/300-second count is rounded to whole milliseconds: 1 tick, 3.33 ms in SQL Server,
        ' becomes 3 ms here.
        Return New Date(1900, 1, 1).AddDays(dd).AddTicks(CLng(Math.Round(ticks * TimeSpan.TicksPerSecond / 300.0 / TimeSpan.TicksPerMillisecond)) * TimeSpan.TicksPerMillisecond)
    End Function

    Private Shared Function Decode(t As Integer, raw As Byte(), coll As Byte()) As Object
        If raw Is Nothing Then Return DBNull.Value
        Select Case t
            Case &HA5, &HAD, &H22 : Return raw
            Case &HE7, &HEF, &H63 : Return Encoding.Unicode.GetString(raw)
            Case Else
                ' Only the LCID is read, and only 0x411 gives code page 932, all others 1252; SQL
                ' Server takes the code page from each collation.
                Dim lcid = If(coll Is Nothing, &H411, (coll(0) Or (CInt(coll(1)) << 8) Or ((CInt(coll(2)) And &HF) << 16)))
                Dim cp = If(lcid = &H411, 932, 1252)
                Return Encoding.GetEncoding(cp).GetString(raw)
        End Select
    End Function
End Class
