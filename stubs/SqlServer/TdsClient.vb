' Stand-in for SQL Server's network protocol (TDS 7.4): one client connection, from PRELOGIN and
' LOGIN7 to SQL batches, RPCs, transaction manager requests and attentions, answered through a Session.
Friend Class TdsClient

    Private Class Message
        Public Type As Byte
        Public Data As Byte()
    End Class

    Private Shared _lastTransaction As Long
    Private ReadOnly _client As TcpClient
    Private ReadOnly _stream As NetworkStream
    Private ReadOnly _requests As New BlockingCollection(Of Message)
    Private _packetSize As Integer = 4096
    Private _session As Session
    Private _busy As Boolean
    Private _transaction As Long

    Public Sub New(client As TcpClient)
        _client = client
        _client.NoDelay = True
        _stream = client.GetStream()
    End Sub

    Public Sub Run()
        Try
            Dim first = ReadMessage()
            If first Is Nothing OrElse first.Type <> 18 Then Return
            Send(PreLoginResponse())
            Dim loginRequest = ReadMessage()
            If loginRequest Is Nothing OrElse loginRequest.Type <> 16 OrElse Not Login(loginRequest.Data) Then Return
            Dim reader As New Thread(AddressOf ReadRequests) With {.IsBackground = True}
            reader.Start()
            For Each request In _requests.GetConsumingEnumerable()
                Dim response As TdsWriter
                Try
                    Select Case request.Type
                        Case 1 : response = Batch(request.Data)
                        Case 3 : response = Rpc(request.Data)
                        Case 14 : response = TransactionRequest(request.Data)
                        Case 6
                            response = New TdsWriter
                            response.Done(TdsWriter.DoneToken, TdsWriter.DoneAttn, 0, 0)
                        Case Else : Continue For
                    End Select
                Catch ex As Exception
                    response = New TdsWriter
                    ' In this stub, every failure becomes error 50000 at severity 16 with the
                    ' exception's text, unlike SQL Server, which reports each error under its own
                    ' number, severity and state.
                    response.Message(TdsWriter.ErrorToken, 50000, 16, ex.Message)
                    response.Done(TdsWriter.DoneToken, TdsWriter.DoneError, 0, 0)
                End Try
                Send(response.Buffer.ToArray())
            Next
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        Catch ex As Exception
            Console.Error.WriteLine(ex)
        Finally
            _client.Close()
            If _session IsNot Nothing Then _session.Dispose()
        End Try
    End Sub

    ''' <summary>Reads requests while the main loop answers them, so that an attention can cancel
    ''' the statement that runs.</summary>
    Private Sub ReadRequests()
        Try
            Do
                Dim request = ReadMessage()
                If request Is Nothing Then Exit Do
                If request.Type = 6 AndAlso _busy Then _session.Cancel()
                _requests.Add(request)
            Loop
        Catch ex As Exception
        Finally
            _requests.CompleteAdding()
        End Try
    End Sub

    ''' <summary>Version, no encryption (the client then logs in without TLS), no instance, no MARS.</summary>
    Private Function PreLoginResponse() As Byte()
        Return {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                15, 0, 7, &HD0, 0, 0, 2, 0, 0}
    End Function

    Private Function Login(data As Byte()) As Boolean
        Dim user = Field(data, 40), database = Field(data, 68)
        Dim password = Field(data, 44, True)
        Dim requested = BitConverter.ToInt32(data, 8)
        Try
            _session = New Session(user, password, database)
        Catch ex As Exception
            Console.Error.WriteLine("login of '" & user & "' failed: " & ex.Message)
            Dim failed As New TdsWriter
            failed.Message(TdsWriter.ErrorToken, 18456, 14, "Login failed for user '" & user & "'.")
            failed.Done(TdsWriter.DoneToken, TdsWriter.DoneError, 0, 0)
            Send(failed.Buffer.ToArray())
            Return False
        End Try
        Dim size = If(requested = 0, _packetSize, Math.Max(512, Math.Min(32767, requested)))
        Dim w As New TdsWriter
        w.EnvChange(1, TdsWriter.BVarChar(_session.Database), TdsWriter.BVarChar("master"))
        w.EnvChange(7, TdsWriter.BVarByte(TdsWriter.Collation), TdsWriter.BVarByte({}))
        w.LoginAck()
        w.EnvChange(4, TdsWriter.BVarChar(CStr(size)), TdsWriter.BVarChar(CStr(_packetSize)))
        w.Done(TdsWriter.DoneToken, 0, 0, 0)
        Send(w.Buffer.ToArray())
        _packetSize = size
        Return True
    End Function

    ''' <summary>A LOGIN7 text field by its offset/length pair; the password's bytes have their
    ''' nibbles swapped and are XORed with A5.</summary>
    Private Shared Function Field(data As Byte(), pair As Integer, Optional password As Boolean = False) As String
        Dim offset = BitConverter.ToUInt16(data, pair), bytes(BitConverter.ToUInt16(data, pair + 2) * 2 - 1) As Byte
        Array.Copy(data, offset, bytes, 0, bytes.Length)
        If password Then
            For i = 0 To bytes.Length - 1
                Dim b = bytes(i) Xor &HA5
                bytes(i) = CByte(((b << 4) Or (b >> 4)) And &HFF)
            Next
        End If
        Return Encoding.Unicode.GetString(bytes)
    End Function

    Private Function Batch(data As Byte()) As TdsWriter
        Dim r As New TdsReader(data)
        Return Execute(r.ReadUnicode((data.Length - r.Position) \ 2), Nothing, False)
    End Function

    ''' <summary>sp_executesql: @stmt, @params (the declarations; values carry their own types),
    ''' then the values.</summary>
    Private Function Rpc(data As Byte()) As TdsWriter
        Dim r As New TdsReader(data)
        Dim nameLength = r.ReadUShort()
        Dim name = If(nameLength = &HFFFF, If(r.ReadUShort() = 10, "sp_executesql", "#"), r.ReadUnicode(nameLength))
        r.ReadUShort()
        Dim parameters As New List(Of KeyValuePair(Of String, Object))
        While r.Position < data.Length
            parameters.Add(r.ReadParameter())
        End While
        ' Only sp_executesql runs in this stub: any other procedure name gives error 2812, unlike
        ' SQL Server, which executes the stored procedure it finds by that name.
        If Not name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) OrElse parameters.Count = 0 Then
            Dim w As New TdsWriter
            w.Message(TdsWriter.ErrorToken, 2812, 16, "Could not find stored procedure '" & name & "'.")
            w.Done(TdsWriter.DoneProcToken, TdsWriter.DoneError, 0, 0)
            Return w
        End If
        Return Execute(CStr(parameters(0).Value), parameters.Skip(2).ToList(), True)
    End Function

    Private Function Execute(sql As String, parameters As IList(Of KeyValuePair(Of String, Object)), rpc As Boolean) As TdsWriter
        Dim database = _session.Database, items As List(Of Object)
        _busy = True
        Try
            items = _session.Execute(sql, parameters)
        Catch ex As Exception
            items = New List(Of Object) From {New ResultError With {.Message = ex.Message}}
        Finally
            _busy = False
        End Try
        Dim w As New TdsWriter
        w.Results(items, If(rpc, TdsWriter.DoneInProcToken, TdsWriter.DoneToken))
        If _session.Database <> database Then
            w.EnvChange(1, TdsWriter.BVarChar(_session.Database), TdsWriter.BVarChar(database))
        End If
        If rpc Then
            w.ReturnStatus(If(w.HadError, 1, 0))
            w.Done(TdsWriter.DoneProcToken, If(w.HadError, TdsWriter.DoneError, 0), 0, 0)
        Else
            w.EndBatch()
        End If
        Return w
    End Function

    ''' <summary>Begin (5), commit (7) and rollback (8) of the client's transaction, which the
    ''' client then names by an 8-byte descriptor.</summary>
    Private Function TransactionRequest(data As Byte()) As TdsWriter
        Dim r As New TdsReader(data), w As New TdsWriter, status = 0
        Dim kind = r.ReadUShort()
        Try
            Select Case kind
                Case 5
                    _session.BeginTransaction()
                    _transaction = Interlocked.Increment(_lastTransaction)
                    w.EnvChange(8, TdsWriter.BVarByte(BitConverter.GetBytes(_transaction)), TdsWriter.BVarByte({}))
                Case 7, 8
                    Try
                        If kind = 7 Then _session.Commit() Else _session.Rollback()
                    Catch ex As Exception
                        w.Message(TdsWriter.ErrorToken, 50000, 16, ex.Message)
                        status = TdsWriter.DoneError
                    End Try
                    ' A commit that fails leaves no transaction either: it is reported rolled back.
                    w.EnvChange(If(kind = 7 AndAlso status = 0, 9, 10), TdsWriter.BVarByte({}), TdsWriter.BVarByte(BitConverter.GetBytes(_transaction)))
                    _transaction = 0
                Case Else
                    ' In this stub, only begin, commit and rollback are answered, and any other
                    ' transaction manager request gives an error, unlike SQL Server, which also
                    ' handles requests such as saving a transaction.
                    Throw New NotSupportedException("transaction manager request " & kind)
            End Select
        Catch ex As Exception
            w.Message(TdsWriter.ErrorToken, 50000, 16, ex.Message)
            status = TdsWriter.DoneError
        End Try
        w.Done(TdsWriter.DoneToken, status, 0, 0)
        Return w
    End Function

    ''' <summary>One message: its packets' bodies up to the one marked end of message.</summary>
    Private Function ReadMessage() As Message
        Dim data As New MemoryStream, header(7) As Byte
        Do
            If Not Fill(header) Then Return Nothing
            Dim body((CInt(header(2)) << 8 Or header(3)) - 9) As Byte
            If Not Fill(body) Then Return Nothing
            data.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) <> 0
        Return New Message With {.Type = header(0), .Data = data.ToArray()}
    End Function

    Private Function Fill(buffer As Byte()) As Boolean
        Dim got = 0
        While got < buffer.Length
            Dim n = _stream.Read(buffer, got, buffer.Length - got)
            If n = 0 Then Return False
            got += n
        End While
        Return True
    End Function

    ''' <summary>A response, in packets of the negotiated size.</summary>
    Private Sub Send(payload As Byte())
        Dim offset = 0, id = 1, last As Boolean
        Do
            Dim n = Math.Min(_packetSize - 8, payload.Length - offset)
            last = offset + n = payload.Length
            Dim packet(n + 7) As Byte
            packet(0) = 4
            packet(1) = CByte(If(last, 1, 0))
            packet(2) = CByte((n + 8) >> 8)
            packet(3) = CByte((n + 8) And &HFF)
            ' In this stub, every connection reports the fixed server process id 51 in its packet
            ' headers, unlike SQL Server, which puts the session's own id there.
            packet(5) = 51
            packet(6) = CByte(id And &HFF)
            Array.Copy(payload, offset, packet, 8, n)
            _stream.Write(packet, 0, packet.Length)
            offset += n
            id += 1
        Loop Until last
    End Sub

End Class
