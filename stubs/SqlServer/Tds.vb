' Stands in for SQL Server: TDS 7.4 packets and tokens as Mono's System.Data.SqlClient reads them.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

''' <summary>One column of a result set and the TDS type that carries it.</summary>
Friend Class Column
    Public Name As String
    Public Kind As String          ' int, bigint, bit, float, datetime, decimal, guid, nvarchar, varbinary
    Public Nullable As Boolean = True
    Public MaxLength As Integer = 8000   ' bytes; -1 = max (PLP)
    Public Precision As Byte = 18
    Public Scale As Byte
    Public BaseTable As String
    Public BaseColumn As String
    Public IsKey As Boolean
    Public IsIdentity As Boolean
    Public Hidden As Boolean
End Class

''' <summary>Reads and writes whole TDS messages over one socket.</summary>
Friend Class TdsStream
    Private ReadOnly s As NetworkStream
    Public PacketSize As Integer = 4096
    Public LastStatus As Byte

    Sub New(stream As NetworkStream)
        s = stream
    End Sub

    Private Function ReadExact(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Dim got = 0
        While got < n
            Dim r = s.Read(b, got, n - got)
            If r <= 0 Then Return Nothing
            got += r
        End While
        Return b
    End Function

    ''' <summary>Returns the message type and its payload, Nothing at end of stream.</summary>
    Function ReadMessage(ByRef type As Byte) As Byte()
        Dim ms As New MemoryStream()
        Dim first = True
        Do
            Dim h = ReadExact(8)
            If h Is Nothing Then Return Nothing
            If first Then type = h(0) : LastStatus = h(1) : first = False
            Dim len = (CInt(h(2)) << 8) Or h(3)
            Dim body = ReadExact(len - 8)
            If body Is Nothing Then Return Nothing
            ms.Write(body, 0, body.Length)
            If (h(1) And 1) <> 0 Then Exit Do
        Loop
        Return ms.ToArray()
    End Function

    Sub WriteMessage(type As Byte, data As Byte())
        Dim max = PacketSize - 8
        Dim pos = 0, id = 1
        Do
            Dim n = Math.Min(max, data.Length - pos)
            Dim last = pos + n >= data.Length
            Dim p(n + 7) As Byte
            p(0) = type : p(1) = If(last, CByte(1), CByte(0))
            p(2) = CByte((n + 8) >> 8) : p(3) = CByte((n + 8) And &HFF)
            ' The header's SPID bytes stay zero in this stub, whereas SQL Server fills them with
            ' the session's process ID in every packet it sends.
            p(6) = CByte(id And &HFF)
            Array.Copy(data, pos, p, 8, n)
            s.Write(p, 0, p.Length)
            pos += n : id += 1
            If last Then Exit Do
        Loop
        s.Flush()
    End Sub
End Class

''' <summary>Builds a response: tokens little-endian, strings UCS-2.</summary>
Friend Class TokenWriter
    Public ReadOnly Ms As New MemoryStream()
    Private lastDone As Long = -1
    ''' <summary>
    ''' Every character column in this stub carries this one fixed collation, whereas SQL Server
    ''' sends the actual collation of each column.
    ''' </summary>
    Public Shared ReadOnly Collation As Byte() = {&H11, &H4, &HD0, &H0, &H0}  ' LCID 0x0411, case/kana/width-insensitive

    Sub B(v As Integer)
        Ms.WriteByte(CByte(v And &HFF))
    End Sub
    Sub U16(v As Integer)
        B(v) : B(v >> 8)
    End Sub
    Sub I32(v As Integer)
        Ms.Write(BitConverter.GetBytes(v), 0, 4)
    End Sub
    Sub I64(v As Long)
        Ms.Write(BitConverter.GetBytes(v), 0, 8)
    End Sub
    Sub Raw(b As Byte())
        Ms.Write(b, 0, b.Length)
    End Sub
    Sub BVarChar(s As String)
        s = If(s, "")
        B(s.Length) : Raw(Encoding.Unicode.GetBytes(s))
    End Sub
    Sub UsVarChar(s As String)
        s = If(s, "")
        U16(s.Length) : Raw(Encoding.Unicode.GetBytes(s))
    End Sub

    ''' <summary>Writes a token whose body is prefixed by a 2-byte length.</summary>
    Sub Sized(token As Integer, body As Action(Of TokenWriter))
        Dim t As New TokenWriter()
        body(t)
        B(token) : U16(CInt(t.Ms.Length)) : Raw(t.Ms.ToArray())
    End Sub

    Sub EnvString(type As Integer, newValue As String, oldValue As String)
        Sized(&HE3, Sub(t)
                        t.B(type) : t.BVarChar(newValue) : t.BVarChar(oldValue)
                    End Sub)
    End Sub
    Sub EnvBytes(type As Integer, newValue As Byte(), oldValue As Byte())
        Sized(&HE3, Sub(t)
                        t.B(type)
                        t.B(newValue.Length) : t.Raw(newValue)
                        t.B(oldValue.Length) : t.Raw(oldValue)
                    End Sub)
    End Sub

    Sub Message(isError As Boolean, number As Integer, cls As Integer, text As String, server As String)
        Sized(If(isError, &HAA, &HAB), Sub(t)
                                           ' State and line number are always 1 and the procedure
                                           ' name is always empty in this stub, whereas SQL Server
                                           ' reports the error's own state, the line in the batch
                                           ' and any procedure name.
                                           t.I32(number) : t.B(1) : t.B(cls)
                                           t.UsVarChar(text) : t.BVarChar(server) : t.BVarChar("") : t.I32(1)
                                       End Sub)
    End Sub

    ''' <summary>DONE (0xFD), DONEPROC (0xFE) or DONEINPROC (0xFF); status 0x01 more, 0x02 error, 0x10 count, 0x20 attention.</summary>
    Sub Done(token As Integer, status As Integer, cmd As Integer, count As Long)
        B(token)
        If token = &HFD Then lastDone = Ms.Position
        U16(status) : U16(cmd) : I64(count)
    End Sub

    ''' <summary>Clears the "more" bit of the last DONE so the batch ends there.</summary>
    Sub EndBatch()
        If lastDone < 0 OrElse Ms.Position > lastDone + 12 Then
            Done(&HFD, 0, 0, 0)
        End If
        Dim buf = Ms.GetBuffer()
        buf(CInt(lastDone)) = CByte(buf(CInt(lastDone)) And &HFE)
    End Sub

    Sub ColMetadata(cols As List(Of Column))
        B(&H81) : U16(cols.Count)
        For Each c In cols
            I32(0)
            Dim flags = If(c.Nullable, 1, 0) Or If(c.BaseTable IsNot Nothing, 8, 0) Or If(c.IsIdentity, &H10, 0) Or If(c.IsKey, &H4000, 0) Or If(c.Hidden, &H2000, 0)
            U16(flags)
            Select Case c.Kind
                Case "int" : If c.Nullable Then B(&H26) : B(4) Else B(&H38)
                Case "bigint" : If c.Nullable Then B(&H26) : B(8) Else B(&H7F)
                Case "smallint" : If c.Nullable Then B(&H26) : B(2) Else B(&H34)
                Case "tinyint" : If c.Nullable Then B(&H26) : B(1) Else B(&H30)
                Case "real" : If c.Nullable Then B(&H6D) : B(4) Else B(&H3B)
                Case "bit" : If c.Nullable Then B(&H68) : B(1) Else B(&H32)
                Case "float" : If c.Nullable Then B(&H6D) : B(8) Else B(&H3E)
                Case "datetime" : If c.Nullable Then B(&H6F) : B(8) Else B(&H3D)
                ' The maximum length is always 17 in this stub, and Value always writes 17 bytes,
                ' whereas SQL Server uses 5, 9, 13 or 17 bytes depending on the precision.
                Case "decimal" : B(&H6A) : B(17) : B(c.Precision) : B(c.Scale)
                Case "guid" : B(&H24) : B(16)
                Case "varbinary" : B(&HA5) : U16(If(c.MaxLength < 0 OrElse c.MaxLength > 8000, &HFFFF, c.MaxLength))
                Case Else : B(&HE7) : U16(If(c.MaxLength < 0 OrElse c.MaxLength > 8000, &HFFFF, c.MaxLength)) : Raw(Collation)
            End Select
            BVarChar(c.Name)
        Next
    End Sub

    ''' <summary>TABNAME and COLINFO for browse-mode (KeyInfo) readers.</summary>
    Sub BrowseInfo(cols As List(Of Column))
        Dim tables As New List(Of String)
        For Each c In cols
            If c.BaseTable IsNot Nothing AndAlso Not tables.Contains(c.BaseTable) Then tables.Add(c.BaseTable)
        Next
        Sized(&HA4, Sub(t)
                        For Each n In tables
                            t.B(1) : t.UsVarChar(n)
                        Next
                    End Sub)
        Sized(&HA5, Sub(t)
                        For i = 0 To cols.Count - 1
                            Dim c = cols(i)
                            t.B(i + 1)
                            If c.BaseTable Is Nothing Then
                                t.B(0) : t.B(4)
                            Else
                                Dim different = Not String.Equals(c.BaseColumn, c.Name, StringComparison.Ordinal)
                                t.B(tables.IndexOf(c.BaseTable) + 1)
                                t.B(If(c.IsKey, 8, 0) Or If(c.Hidden, &H10, 0) Or If(different, &H20, 0))
                                If different Then t.BVarChar(c.BaseColumn)
                            End If
                        Next
                    End Sub)
    End Sub

    Sub Row(cols As List(Of Column), values As Object())
        B(&HD1)
        For i = 0 To cols.Count - 1
            Value(cols(i), values(i))
        Next
    End Sub

    Private Sub Value(c As Column, v As Object)
        Dim isNull = v Is Nothing OrElse TypeOf v Is DBNull
        Select Case c.Kind
            Case "int", "bigint", "bit", "float", "datetime", "smallint", "tinyint", "real"
                Dim size = If(c.Kind = "int" OrElse c.Kind = "real", 4, If(c.Kind = "bit" OrElse c.Kind = "tinyint", 1, If(c.Kind = "smallint", 2, 8)))
                If c.Nullable Then
                    If isNull Then B(0) : Return
                    B(size)
                End If
                Select Case c.Kind
                    Case "int" : I32(CInt(v))
                    Case "bigint" : I64(CLng(v))
                    Case "smallint" : U16(CShort(v))
                    Case "tinyint" : B(CByte(v))
                    Case "real" : Raw(BitConverter.GetBytes(CSng(v)))
                    Case "bit" : B(If(CBool(v), 1, 0))
                    Case "float" : Raw(BitConverter.GetBytes(CDbl(v)))
                    Case Else
                        Dim d = CDate(v)
                        Dim days = CInt((d.Date - New Date(1900, 1, 1)).TotalDays)
                        I32(days) : I32(CInt(Math.Round(d.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond)))
                End Select
            Case "decimal"
                If isNull Then B(0) : Return
                Dim dv = CDec(v)
                Dim bits = Decimal.GetBits(Decimal.Truncate(Math.Abs(Decimal.Round(dv, c.Scale)) * CDec(Math.Pow(10, c.Scale))))
                B(17) : B(If(dv < 0, 0, 1))
                I32(bits(0)) : I32(bits(1)) : I32(bits(2)) : I32(0)
            Case "guid"
                If isNull Then B(0) : Return
                B(16) : Raw(CType(v, Guid).ToByteArray())
            Case Else
                Dim data As Byte() = Nothing
                If Not isNull Then data = If(TypeOf v Is Byte(), CType(v, Byte()), Encoding.Unicode.GetBytes(CStr(v)))
                If c.MaxLength < 0 OrElse c.MaxLength > 8000 Then
                    If isNull Then I64(-1) : Return
                    I64(data.Length)
                    If data.Length > 0 Then I32(data.Length) : Raw(data)
                    I32(0)
                Else
                    If isNull Then U16(&HFFFF) : Return
                    U16(data.Length) : Raw(data)
                End If
        End Select
    End Sub
End Class
