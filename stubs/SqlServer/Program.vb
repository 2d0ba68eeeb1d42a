' Stand-in for SQL Server's network protocol: applies T-SQL scripts (--schema, in order) when asked, then
' listens for TDS clients on 127.0.0.1, one thread per client.
Module Program

    Function Main(args As String()) As Integer
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Dim port = 1433, user = "", password = "", schemas As New List(Of String)
        Session.PgConnectionString = "Host=127.0.0.1;Port=5432;Database=dranolix"
        For i = 0 To args.Length - 2
            Select Case args(i)
                Case "--port" : port = CInt(args(i + 1))
                Case "--pg" : Session.PgConnectionString = args(i + 1)
                Case "--schema" : schemas.Add(args(i + 1))
                Case "--user" : user = args(i + 1)
                Case "--password" : password = args(i + 1)
            End Select
        Next
        For Each script In schemas
            If Not ApplySchema(script, user, password) Then Return 1
        Next

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & port)
        Do
            Dim client = New TdsClient(listener.AcceptTcpClient())
            Dim worker As New Thread(AddressOf client.Run) With {.IsBackground = True}
            worker.Start()
        Loop
    End Function

    ''' <summary>Runs the script batch by batch (batches end at lines holding only GO); reports the
    ''' first error on stderr and returns False.</summary>
    Private Function ApplySchema(file As String, user As String, password As String) As Boolean
        Try
            Using s As New Session(user, password, "GERAL")
                Dim batch As New StringBuilder, start = 1, lineNo = 0
                For Each line In IO.File.ReadAllLines(file).Append("GO")
                    lineNo += 1
                    ' Only a line holding GO alone ends a batch here; sqlcmd also takes GO
                    ' followed by a repeat count, and this loop would add such a line to the batch
                    ' as code.
                    If Not line.Trim().Equals("GO", StringComparison.OrdinalIgnoreCase) Then
                        batch.AppendLine(line)
                        Continue For
                    End If
                    If batch.ToString().Trim() <> "" Then
                        For Each item In s.Execute(batch.ToString(), Nothing)
                            If TypeOf item Is ResultError Then
                                Console.Error.WriteLine(file & ", batch at line " & start & ": " & DirectCast(item, ResultError).Message)
                                Return False
                            End If
                        Next
                    End If
                    batch.Clear()
                    start = lineNo + 1
                Next
            End Using
            Return True
        Catch ex As Exception
            Console.Error.WriteLine(file & ": " & ex.Message)
            Return False
        End Try
    End Function

End Module
