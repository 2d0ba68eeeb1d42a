Imports System.Net
Imports System.Net.Sockets
Imports MimeKit

''' <summary>An SMTP server on 127.0.0.1 that keeps each message it takes, for the tests to read.</summary>
Public Class SmtpCaptura
    Implements IDisposable

    Private ReadOnly fServidor As New TcpListener(IPAddress.Loopback, 0)
    Public ReadOnly Mensagens As New Concurrent.ConcurrentQueue(Of MimeMessage)
    Public ReadOnly Destinatarios As New Concurrent.ConcurrentQueue(Of String)

    Public Sub New()
        fServidor.Start()
        Dim t As New Threading.Thread(AddressOf Atender) With {.IsBackground = True}
        t.Start()
    End Sub

    Public ReadOnly Property Porta As Integer
        Get
            Return CType(fServidor.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>
    ''' Serves one connection at a time. Each client gets a 220 greeting and then one reply per line
    ''' until QUIT or until the client closes the stream.
    ''' </summary>
    Private Sub Atender()
        ' Any exception ends the accept loop silently, including the one that Dispose causes by
        ' stopping the listener.
        Try
            Do
                Using cliente = fServidor.AcceptTcpClient(), fluxo = cliente.GetStream(),
                      leitor As New System.IO.StreamReader(fluxo, System.Text.Encoding.ASCII), escritor As New System.IO.StreamWriter(fluxo, System.Text.Encoding.ASCII)
                    ' SMTP replies must end in CRLF, and AutoFlush sends each reply before the
                    ' next ReadLine blocks.
                    escritor.NewLine = vbCrLf : escritor.AutoFlush = True
                    escritor.WriteLine("220 localhost")
                    Do
                        Dim linha = leitor.ReadLine()
                        If linha Is Nothing Then Exit Do
                        Dim comando = linha.ToUpperInvariant()
                        If comando.StartsWith("EHLO") Or comando.StartsWith("HELO") Then
                            escritor.WriteLine("250 localhost")
                        ElseIf comando.StartsWith("RCPT TO:") Then
                            Destinatarios.Enqueue(linha.Substring(8).Trim(" "c, "<"c, ">"c))
                            escritor.WriteLine("250 OK")
                        ElseIf comando = "DATA" Then
                            escritor.WriteLine("354 go on")
                            Dim corpo As New System.Text.StringBuilder
                            Do
                                linha = leitor.ReadLine()
                                If linha = "." Then Exit Do
                                ' Undoes dot-stuffing: a body line sent as "..x" is stored as
                                ' ".x". A line holding a single "." ends the message.
                                corpo.Append(If(linha.StartsWith(".."), linha.Substring(1), linha)).Append(vbCrLf)
                            Loop
                            ' Parses the collected text as ASCII with MimeKit and queues it for
                            ' the test thread, which is why the queues are concurrent.
                            Mensagens.Enqueue(MimeMessage.Load(New System.IO.MemoryStream(System.Text.Encoding.ASCII.GetBytes(corpo.ToString()))))
                            escritor.WriteLine("250 OK")
                        ElseIf comando = "QUIT" Then
                            escritor.WriteLine("221 bye")
                            Exit Do
                        Else
                            ' Any other command, such as MAIL FROM, gets 250 OK so that the client
                            ' goes on to RCPT and DATA.
                            escritor.WriteLine("250 OK")
                        End If
                    Loop
                End Using
            Loop
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Stopping the listener makes the blocked AcceptTcpClient throw, which the Catch in Atender
    ''' swallows, ending the background thread.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        fServidor.Stop()
    End Sub

End Class
