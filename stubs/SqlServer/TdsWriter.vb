' A small stand-in for SQL Server (which can't be had here): it speaks TDS to the program's SqlClient and
' hands the SQL to PostgreSQL 15. This file writes the TDS tokens of a reply: COLMETADATA/ROW, DONE, ERROR,
' ENVCHANGE, LOGINACK, and sends them as packets.
Imports System.IO
Imports System.Numerics
Imports System.Text

Public Class TdsWriter
    Public Const DONE_MORE = &H1, DONE_ERROR = &H2, DONE_COUNT = &H10, DONE_ATTN = &H20
    ' Latin1_General_CI_AS, as SQL Server's default collation
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Public ReadOnly Buf As New MemoryStream()
    Private lastDone As Long = -1
    Public HasDone As Boolean

    Public Sub B(v As Integer)
        Buf.WriteByte(CByte(v And &HFF))
    End Sub
    Public Sub U16(v As Integer)
        B(v) : B(v >> 8)
    End Sub
    Public Sub I32(v As Integer)
        Buf.Write(BitConverter.GetBytes(v), 0, 4)
    End Sub
    Public Sub I64(v As Long)
        Buf.Write(BitConverter.GetBytes(v), 0, 8)
    End Sub
    Public Sub Bytes(b As Byte())
        Buf.Write(b, 0, b.Length)
    End Sub
    Public Sub BVarChar(s As String)
        B(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub
    Public Sub UsVarChar(s As String)
        U16(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub Done(token As Integer, status As Integer, curCmd As Integer, count As Long)
        B(token)
        If token = &HFD Then lastDone = Buf.Position
        U16(status) : U16(curCmd) : I64(count)
        HasDone = True
    End Sub

    ''' <summary>The batch's last DONE must not say that more follows.</summary>
    Public Sub FinishBatch()
        If lastDone < 0 Then Done(&HFD, 0, 0, 0)
        Dim p = Buf.Position
        Buf.Position = lastDone
        Dim st = Buf.ReadByte()
        Buf.Position = lastDone
        B(st And Not DONE_MORE)
        Buf.Position = p
    End Sub

    Public Sub ErrorToken(msg As String, Optional number As Integer = 50000)
        If msg.Length > 4000 Then msg = msg.Substring(0, 4000)
        Dim server = "HOLZLISTE-STANDIN"
        B(&HAA)
        U16(4 + 1 + 1 + 2 + msg.Length * 2 + 1 + server.Length * 2 + 1 + 4)
        I32(number) : B(1) : B(16)
        UsVarChar(msg) : BVarChar(server) : BVarChar("") : I32(1)
    End Sub

    Public Sub EnvChange(type As Integer, newV As String, oldV As String)
        B(&HE3) : U16(1 + 1 + newV.Length * 2 + 1 + oldV.Length * 2)
        B(type) : BVarChar(newV) : BVarChar(oldV)
    End Sub

    ''' <summary>
    ''' LOGINACK sends the same fixed TDS and server version whatever version the client asked for.
    ''' </summary>
    Public Sub LoginAck()
        Dim prog = "Microsoft SQL Server"
        B(&HAD) : U16(1 + 4 + 1 + prog.Length * 2 + 4)
        B(1) : Bytes({&H74, 0, 0, 4}) : BVarChar(prog) : Bytes({16, 0, &H3, &HE8})
    End Sub

    ' ---------- result sets ----------
    Private Enum Col
        I2
        I4
        I8
        Bit
        F4
        F8
        Dec
        Dt
        Bin
        NStr
        NMax
    End Enum

    ''' <summary>COLMETADATA, one ROW per row, then DONE with the row count.</summary>
    Public Sub ResultSet(names As String(), types As Type(), rows As List(Of Object()), doneToken As Integer)
        Dim n = names.Length
        Dim kinds(n - 1) As Col, scales(n - 1) As Integer
        For c = 0 To n - 1
            Dim t = types(c)
            ' Byte and SByte go out as smallint, so SqlClient returns Int16 where SQL Server would
            ' give tinyint as Byte. Types not listed, such as Guid, are sent as nvarchar text.
            kinds(c) = If(t Is GetType(Short) OrElse t Is GetType(Byte) OrElse t Is GetType(SByte), Col.I2,
                       If(t Is GetType(Integer) OrElse t Is GetType(UShort), Col.I4,
                       If(t Is GetType(Long) OrElse t Is GetType(UInteger), Col.I8,
                       If(t Is GetType(Boolean), Col.Bit, If(t Is GetType(Single), Col.F4, If(t Is GetType(Double), Col.F8,
                       If(t Is GetType(Decimal), Col.Dec, If(t Is GetType(DateTime), Col.Dt,
                       If(t Is GetType(Byte()), Col.Bin, Col.NStr)))))))))
            If kinds(c) = Col.NStr Then
                For Each r In rows
                    If r(c) IsNot Nothing Then
                        r(c) = Convert.ToString(r(c), Globalization.CultureInfo.InvariantCulture)
                        If CStr(r(c)).Length > 4000 Then kinds(c) = Col.NMax
                    End If
                Next
            ElseIf kinds(c) = Col.Dec Then
                ' SqlClient turns DECIMAL into System.Decimal: scale at most 28, digits within 96 bits
                Dim sc = 0, intDigits = 1
                For Each r In rows
                    If r(c) IsNot Nothing Then
                        Dim d = CDec(r(c))
                        sc = Math.Max(sc, (Decimal.GetBits(d)(3) >> 16) And &HFF)
                        intDigits = Math.Max(intDigits, Decimal.Truncate(Math.Abs(d)).ToString().Length)
                    End If
                Next
                scales(c) = Math.Max(0, Math.Min(sc, 28 - intDigits))
            End If
        Next
        B(&H81) : U16(n)
        For c = 0 To n - 1
            I32(0) : U16(&H1 Or &H8)
            Select Case kinds(c)
                Case Col.I2 : B(&H26) : B(2)
                Case Col.I4 : B(&H26) : B(4)
                Case Col.I8 : B(&H26) : B(8)
                Case Col.Bit : B(&H68) : B(1)
                Case Col.F4 : B(&H6D) : B(4)
                Case Col.F8 : B(&H6D) : B(8)
                ' Precision is always declared as 38, not as the column's own precision.
                Case Col.Dec : B(&H6A) : B(17) : B(38) : B(scales(c))
                ' Dates and timestamps all go out as datetime, rounded to 1/300 second, so date
                ' and datetime2 columns reach the client as DateTime with that precision.
                Case Col.Dt : B(&H6F) : B(8)
                Case Col.Bin : B(&HA5) : U16(&HFFFF)
                Case Col.NStr : B(&HE7) : U16(8000) : Bytes(Collation)
                Case Col.NMax : B(&HE7) : U16(&HFFFF) : Bytes(Collation)
            End Select
            BVarChar(If(names(c).Length > 128, names(c).Substring(0, 128), names(c)))
        Next
        For Each r In rows
            B(&HD1)
            For c = 0 To n - 1
                Dim v = r(c)
                Select Case kinds(c)
                    Case Col.I2 : If v Is Nothing Then B(0) Else B(2) : U16(CInt(Convert.ToInt16(v)))
                    Case Col.I4 : If v Is Nothing Then B(0) Else B(4) : I32(Convert.ToInt32(v))
                    Case Col.I8 : If v Is Nothing Then B(0) Else B(8) : I64(Convert.ToInt64(v))
                    Case Col.Bit : If v Is Nothing Then B(0) Else B(1) : B(If(CBool(v), 1, 0))
                    Case Col.F4 : If v Is Nothing Then B(0) Else B(4) : Bytes(BitConverter.GetBytes(CSng(v)))
                    Case Col.F8 : If v Is Nothing Then B(0) Else B(8) : Bytes(BitConverter.GetBytes(CDbl(v)))
                    Case Col.Dec
                        If v Is Nothing Then
                            B(0)
                        Else
                            Dim d = Decimal.Round(CDec(v), scales(c), MidpointRounding.AwayFromZero)
                            Dim digits = Math.Abs(d).ToString("F" & scales(c), Globalization.CultureInfo.InvariantCulture).Replace(".", "")
                            Dim m = BigInteger.Parse(digits).ToByteArray()
                            B(17) : B(If(d < 0, 0, 1))
                            Dim m16(15) As Byte
                            Array.Copy(m, m16, Math.Min(16, m.Length))
                            Bytes(m16)
                        End If
                    Case Col.Dt
                        If v Is Nothing Then
                            B(0)
                        Else
                            Dim dt = CDate(v)
                            Dim days = CInt((dt.Date - New DateTime(1900, 1, 1)).TotalDays)
                            Dim ticks = CLng(Math.Round(dt.TimeOfDay.TotalMilliseconds * 0.3))
                            If ticks >= 25920000 Then days += 1 : ticks = 0
                            B(8) : I32(days) : I32(CInt(ticks))
                        End If
                    Case Col.Bin : Plp(If(v Is Nothing, Nothing, CType(v, Byte())))
                    Case Col.NMax : Plp(If(v Is Nothing, Nothing, Encoding.Unicode.GetBytes(CStr(v))))
                    Case Col.NStr
                        If v Is Nothing Then
                            U16(&HFFFF)
                        Else
                            Dim bs = Encoding.Unicode.GetBytes(CStr(v))
                            U16(bs.Length) : Bytes(bs)
                        End If
                End Select
            Next
        Next
        Done(doneToken, DONE_MORE Or DONE_COUNT, &HC1, rows.Count)
    End Sub

    Private Sub Plp(b As Byte())
        If b Is Nothing Then I64(-1) : Return
        I64(b.Length)
        If b.Length > 0 Then I32(b.Length) : Bytes(b)
        I32(0)
    End Sub

    ''' <summary>Sends the collected tokens as packets of type 4 (tabular result).</summary>
    Public Sub Send(s As Stream, packetSize As Integer)
        Dim data = Buf.ToArray(), pos = 0, id = 1
        Dim max = packetSize - 8
        Do
            Dim len = Math.Min(max, data.Length - pos)
            Dim last = pos + len >= data.Length
            ' The SPID field of each header is 0 rather than a session id.
            Dim hdr As Byte() = {4, CByte(If(last, 1, 0)), CByte((len + 8) >> 8), CByte((len + 8) And &HFF), 0, 0, CByte(id And &HFF), 0}
            s.Write(hdr, 0, 8)
            s.Write(data, pos, len)
            pos += len : id += 1
            If last Then Exit Do
        Loop
        s.Flush()
    End Sub
End Class
