' Stand-in for SQL Server's network protocol (TDS): reads a request's body (batch, RPC or
' transaction manager request) and decodes RPC parameters to CLR values.
Friend Class TdsReader

    Private ReadOnly _data As Byte()
    Public Position As Integer

    ''' <summary>Starts after ALL_HEADERS (its first DWORD is its own length), which these requests
    ''' carry first.</summary>
    Public Sub New(data As Byte())
        _data = data
        Position = BitConverter.ToInt32(data, 0)
    End Sub

    Public Function ReadByte() As Integer
        Position += 1
        Return _data(Position - 1)
    End Function

    Public Function ReadUShort() As Integer
        Position += 2
        Return BitConverter.ToUInt16(_data, Position - 2)
    End Function

    Public Function ReadBytes(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Array.Copy(_data, Position, b, 0, n)
        Position += n
        Return b
    End Function

    Public Function ReadUnicode(chars As Integer) As String
        Return Encoding.Unicode.GetString(ReadBytes(chars * 2))
    End Function

    ''' <summary>Name (with its @), status flags, TYPE_INFO and value.</summary>
    Public Function ReadParameter() As KeyValuePair(Of String, Object)
        Dim name = ReadUnicode(ReadByte())
        ReadByte()
        Return New KeyValuePair(Of String, Object)(name, ReadValue())
    End Function

    Private Function ReadValue() As Object
        Dim type = ReadByte()
        Select Case type
            Case &H30 : Return ReadNumber(type, ReadBytes(1))
            Case &H34 : Return ReadNumber(&H26, ReadBytes(2))
            Case &H38 : Return ReadNumber(&H26, ReadBytes(4))
            Case &H7F : Return ReadNumber(&H26, ReadBytes(8))
            Case &H32 : Return ReadNumber(&H68, ReadBytes(1))
            Case &H3B : Return ReadNumber(&H6D, ReadBytes(4))
            Case &H3E : Return ReadNumber(&H6D, ReadBytes(8))
            Case &H3D : Return ReadNumber(&H6F, ReadBytes(8))
            Case &H26, &H68, &H6D, &H6F, &H24 ' INTN, BITN, FLTN, DATETIMEN, UNIQUEIDENTIFIER
                ReadByte()
                Dim n = ReadByte()
                Return If(n = 0, DBNull.Value, ReadNumber(type, ReadBytes(n)))
            Case &H6A, &H6C ' DECIMALN, NUMERICN: length, precision, scale; sign then magnitude
                ReadByte()
                ReadByte()
                Dim scale = CByte(ReadByte()), n = ReadByte()
                If n = 0 Then Return DBNull.Value
                Dim b = ReadBytes(n), m(15) As Byte
                Array.Copy(b, 1, m, 0, n - 1)
                Return New Decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), b(0) = 0, scale)
            Case &H28 ' DATEN: days since 0001-01-01
                If ReadByte() = 0 Then Return DBNull.Value
                Return Date.MinValue.AddDays(ReadInt(ReadBytes(3)))
            Case &H2A ' DATETIME2N: scale; time in 10^-scale s, then days
                Dim scale = ReadByte(), n = ReadByte()
                If n = 0 Then Return DBNull.Value
                Dim b = ReadBytes(n)
                Return Date.MinValue.AddDays(ReadInt(b.Skip(n - 3).ToArray())).AddTicks(ReadInt(b.Take(n - 3).ToArray()) * CLng(10 ^ (7 - scale)))
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD ' NVARCHAR, NCHAR, VARCHAR, CHAR, VARBINARY, BINARY
                Dim max = ReadUShort(), b As Byte()
                If type <> &HA5 AndAlso type <> &HAD Then Position += 5 ' collation
                If max = &HFFFF Then
                    b = ReadPlp()
                Else
                    Dim n = ReadUShort()
                    b = If(n = &HFFFF, Nothing, ReadBytes(n))
                End If
                If b Is Nothing Then Return DBNull.Value
                If type = &HE7 OrElse type = &HEF Then Return Encoding.Unicode.GetString(b)
                If type = &HA7 OrElse type = &HAF Then Return Encoding.GetEncoding(1252).GetString(b)
                Return b
            Case Else
                Throw New NotSupportedException("parameter type 0x" & Hex(type))
        End Select
    End Function

    Private Shared Function ReadNumber(type As Integer, b As Byte()) As Object
        Select Case type
            Case &H30 : Return b(0)
            Case &H68 : Return b(0) <> 0
            Case &H24 : Return New Guid(b)
            Case &H6D : Return If(b.Length = 4, CObj(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
            Case &H6F ' DATETIME: days since 1900 and 1/300 s; SMALLDATETIME: days and minutes
                If b.Length = 4 Then Return New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) * 10 / 3))
        End Select
        Select Case b.Length
            Case 1 : Return b(0)
            Case 2 : Return BitConverter.ToInt16(b, 0)
            Case 4 : Return BitConverter.ToInt32(b, 0)
            Case Else : Return BitConverter.ToInt64(b, 0)
        End Select
    End Function

    ''' <summary>Little-endian unsigned integer of up to 7 bytes.</summary>
    Private Shared Function ReadInt(b As Byte()) As Long
        Dim v = 0L
        For i = b.Length - 1 To 0 Step -1
            v = (v << 8) Or b(i)
        Next
        Return v
    End Function

    ''' <summary>PLP value: total length (all ones for NULL), then chunks up to a zero length.</summary>
    Private Function ReadPlp() As Byte()
        If BitConverter.ToInt64(_data, Position) = -1 Then
            Position += 8
            Return Nothing
        End If
        Position += 8
        Dim all As New MemoryStream
        Do
            Dim n = BitConverter.ToInt32(_data, Position)
            Position += 4
            If n = 0 Then Return all.ToArray()
            all.Write(ReadBytes(n), 0, n)
        Loop
    End Function

End Class
