' Stand-in for SQL Server's network protocol (TDS): writes the tokens of a response (login
' acknowledgement, environment changes, result sets, row counts, errors).
Friend Class TdsWriter

    Public Const ErrorToken = &HAA, InfoToken = &HAB, DoneToken = &HFD, DoneProcToken = &HFE, DoneInProcToken = &HFF
    Public Const DoneMore = 1, DoneError = 2, DoneCount = &H10, DoneAttn = &H20
    ''' <summary>Latin1_General, case-insensitive, code page 1252.</summary>
    Public Shared ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}

    Public ReadOnly Buffer As New MemoryStream
    Public HadError As Boolean
    Private _lastDone As Integer = -1

    Private Sub WriteByte(b As Integer)
        Buffer.WriteByte(CByte(b And &HFF))
    End Sub

    Private Sub WriteBytes(b As Byte())
        Buffer.Write(b, 0, b.Length)
    End Sub

    Private Sub WriteUShort(v As Integer)
        WriteBytes(BitConverter.GetBytes(CUShort(v And &HFFFF)))
    End Sub

    Private Sub WriteInt(v As Integer)
        WriteBytes(BitConverter.GetBytes(v))
    End Sub

    Private Sub WriteLong(v As Long)
        WriteBytes(BitConverter.GetBytes(v))
    End Sub

    ''' <summary>B_VARCHAR: length in characters (one byte), then UTF-16.</summary>
    Public Shared Function BVarChar(s As String) As Byte()
        If s.Length > 255 Then s = s.Substring(0, 255)
        Return {CByte(s.Length)}.Concat(Encoding.Unicode.GetBytes(s)).ToArray()
    End Function

    Public Shared Function BVarByte(b As Byte()) As Byte()
        Return {CByte(b.Length)}.Concat(b).ToArray()
    End Function

    Public Sub EnvChange(type As Integer, newValue As Byte(), oldValue As Byte())
        WriteByte(&HE3)
        WriteUShort(1 + newValue.Length + oldValue.Length)
        WriteByte(type)
        WriteBytes(newValue)
        WriteBytes(oldValue)
        _lastDone = -1
    End Sub

    Public Sub LoginAck()
        Dim name = BVarChar("SqlServer stand-in")
        WriteByte(&HAD)
        WriteUShort(1 + 4 + name.Length + 4)
        WriteBytes({1, &H74, 0, 0, 4})
        WriteBytes(name)
        WriteBytes({15, 0, 7, &HD0})
    End Sub

    ''' <summary>ERROR or INFO token: number, state, class, message, server, procedure, line.</summary>
    Public Sub Message(token As Integer, number As Integer, severity As Integer, text As String)
        If text.Length > 4000 Then text = text.Substring(0, 4000)
        Dim server = BVarChar(Environment.MachineName)
        WriteByte(token)
        WriteUShort(4 + 1 + 1 + 2 + text.Length * 2 + server.Length + 1 + 4)
        WriteInt(number)
        WriteByte(1)
        WriteByte(severity)
        WriteUShort(text.Length)
        WriteBytes(Encoding.Unicode.GetBytes(text))
        WriteBytes(server)
        WriteByte(0)
        WriteInt(1)
        If token = ErrorToken Then HadError = True
    End Sub

    Public Sub Done(token As Integer, status As Integer, curCmd As Integer, count As Long)
        WriteByte(token)
        _lastDone = CInt(Buffer.Position)
        WriteUShort(status)
        WriteUShort(curCmd)
        WriteLong(count)
    End Sub

    Public Sub ReturnStatus(value As Integer)
        WriteByte(&H79)
        WriteInt(value)
        _lastDone = -1
    End Sub

    ''' <summary>Ends a batch's response: the last DONE loses its "more" bit, or a final DONE follows.</summary>
    Public Sub EndBatch()
        If _lastDone < 0 Then
            Done(DoneToken, 0, 0, 0)
        Else
            Buffer.GetBuffer()(_lastDone) = Buffer.GetBuffer()(_lastDone) And CByte(&HFE)
        End If
    End Sub

    ''' <summary>Each item closed by a DONE (or DONEINPROC) with the "more" bit set.</summary>
    Public Sub Results(items As List(Of Object), token As Integer)
        For Each item In items
            If TypeOf item Is ResultTable Then
                Dim t = DirectCast(item, ResultTable)
                If t.Columns.Count > 0 Then Table(t)
                Done(token, DoneMore Or DoneCount, &HC1, t.Rows.Count)
            ElseIf TypeOf item Is ResultCount Then
                Done(token, DoneMore Or DoneCount, 0, DirectCast(item, ResultCount).Count)
            ElseIf TypeOf item Is ResultError Then
                Dim e = DirectCast(item, ResultError)
                Message(If(e.Severity > 10, ErrorToken, InfoToken), e.Number, e.Severity, If(e.Message, ""))
                Done(token, DoneMore Or If(e.Severity > 10, DoneError, 0), 0, 0)
            End If
        Next
    End Sub

    ''' <summary>COLMETADATA (every column nullable and writable), then a ROW token a row.</summary>
    Private Sub Table(t As ResultTable)
        WriteByte(&H81)
        WriteUShort(t.Columns.Count)
        For Each c In t.Columns
            WriteInt(0)
            ' Every column gets the same flags word, 9, whatever its real nullability, whereas SQL
            ' Server reports each column's own nullability.
            WriteUShort(9)
            Select Case TdsType(c.ClrType)
                Case &H6A : WriteBytes({&H6A, 17, c.Precision, c.Scale})
                ' Every string column is declared as NVARCHAR(MAX) with this fixed collation, even
                ' one created as VARCHAR(50). SQL Server would declare such a column as VARCHAR
                ' with its own length and collation.
                Case &HE7 : WriteBytes(New Byte() {&HE7, &HFF, &HFF}.Concat(Collation).ToArray())
                Case &HA5 : WriteBytes({&HA5, &HFF, &HFF})
                Case &H2A : WriteBytes({&H2A, 7})
                Case Else : WriteBytes({TdsType(c.ClrType), CByte(FixedBytes(c.ClrType, Activator.CreateInstance(c.ClrType)).Length)})
            End Select
            WriteBytes(BVarChar(If(c.Name, "")))
        Next
        For Each row In t.Rows
            WriteByte(&HD1)
            For i = 0 To t.Columns.Count - 1
                Value(t.Columns(i), row(i))
            Next
        Next
    End Sub

    Private Shared Function TdsType(t As Type) As Byte
        If t Is GetType(Integer) OrElse t Is GetType(Long) OrElse t Is GetType(Short) OrElse t Is GetType(Byte) Then Return &H26
        If t Is GetType(Byte()) Then Return &HA5
        If t Is GetType(Decimal) Then Return &H6A
        If t Is GetType(Date) Then Return &H2A
        If t Is GetType(Guid) Then Return &H24
        If t Is GetType(Boolean) Then Return &H68
        If t Is GetType(Double) OrElse t Is GetType(Single) Then Return &H6D
        Return &HE7
    End Function

    Private Shared Function FixedBytes(t As Type, v As Object) As Byte()
        Dim inv = CultureInfo.InvariantCulture
        If t Is GetType(Guid) Then Return If(TypeOf v Is Guid, DirectCast(v, Guid), Guid.Parse(v.ToString())).ToByteArray()
        If t Is GetType(Boolean) Then Return {CByte(If(Convert.ToBoolean(v, inv), 1, 0))}
        If t Is GetType(Double) Then Return BitConverter.GetBytes(Convert.ToDouble(v, inv))
        If t Is GetType(Single) Then Return BitConverter.GetBytes(Convert.ToSingle(v, inv))
        If t Is GetType(Long) Then Return BitConverter.GetBytes(Convert.ToInt64(v, inv))
        If t Is GetType(Short) Then Return BitConverter.GetBytes(Convert.ToInt16(v, inv))
        If t Is GetType(Byte) Then Return {Convert.ToByte(v, inv)}
        Return BitConverter.GetBytes(Convert.ToInt32(v, inv))
    End Function

    Private Sub Value(c As ResultColumn, v As Object)
        Dim type = TdsType(c.ClrType)
        If v Is Nothing OrElse TypeOf v Is DBNull Then
            If type = &HE7 OrElse type = &HA5 Then WriteLong(-1) Else WriteByte(0)
            Return
        End If
        Select Case type
            Case &HE7 : Plp(Encoding.Unicode.GetBytes(Convert.ToString(v, CultureInfo.InvariantCulture)))
            Case &HA5 : Plp(DirectCast(v, Byte()))
            Case &H6A : DecimalValue(Convert.ToDecimal(v, CultureInfo.InvariantCulture), c.Scale)
            Case &H2A ' time in 100 ns (5 bytes), days since 0001-01-01 (3 bytes)
                Dim d = Convert.ToDateTime(v, CultureInfo.InvariantCulture)
                WriteByte(8)
                WriteBytes(BitConverter.GetBytes(d.TimeOfDay.Ticks).Take(5).ToArray())
                WriteBytes(BitConverter.GetBytes(CInt(d.Date.Ticks \ TimeSpan.TicksPerDay)).Take(3).ToArray())
            Case Else
                Dim b = FixedBytes(c.ClrType, v)
                WriteByte(b.Length)
                WriteBytes(b)
        End Select
    End Sub

    ''' <summary>PLP: total length, one chunk, zero terminator.</summary>
    Private Sub Plp(b As Byte())
        WriteLong(b.Length)
        If b.Length > 0 Then
            WriteInt(b.Length)
            WriteBytes(b)
        End If
        WriteInt(0)
    End Sub

    ''' <summary>Rounded to the column's scale: sign (1 positive), then the unscaled magnitude in
    ''' 16 little-endian bytes.</summary>
    Private Sub DecimalValue(d As Decimal, scale As Integer)
        If scale <= 28 Then d = Math.Round(d, scale, MidpointRounding.AwayFromZero)
        Dim bits = Decimal.GetBits(d), raw(12) As Byte
        For i = 0 To 2
            BitConverter.GetBytes(bits(i)).CopyTo(raw, i * 4)
        Next
        Dim magnitude = New BigInteger(raw) * BigInteger.Pow(10, scale - ((bits(3) >> 16) And &HFF))
        Dim b(15) As Byte, m = magnitude.ToByteArray()
        Array.Copy(m, b, Math.Min(16, m.Length))
        WriteByte(17)
        WriteByte(If(d < 0, 0, 1))
        WriteBytes(b)
    End Sub

End Class
