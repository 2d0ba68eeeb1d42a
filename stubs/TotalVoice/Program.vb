' Stand-in for the SMS web API (not to be had here): takes the POST that TotalVoiceSMS.PostSMS
' makes, checks the token and the number, records each SMS it accepts by appending it to a file,
' and answers the JSON that SmsGet and SmsDadosGet read.
' Arguments: --port N (8085), --token T, --file F.
Imports System.Net
Imports System.Text
Imports System.Text.Json

Module Program

    Sub Main(args As String())
        Dim porta = Argumento(args, "--port", "8085")
        Dim token = Argumento(args, "--token", "")
        Dim arquivo = Argumento(args, "--file", "sms.txt")
        Dim ultimoId As Integer = 0
        Dim servidor As New HttpListener()
        servidor.Prefixes.Add("http://127.0.0.1:" & porta & "/")
        servidor.Start()
        Console.WriteLine("SMS API replacement on 127.0.0.1:" & porta)
        Do
            Dim ctx = servidor.GetContext()
            Dim campos As Specialized.NameValueCollection
            Using leitor As New IO.StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                campos = Web.HttpUtility.ParseQueryString(leitor.ReadToEnd())
            End Using
            Dim numero = campos("numero_destino") & ""
            Dim resposta As Object
            Dim status As Integer = 200
            If ctx.Request.HttpMethod <> "POST" OrElse ctx.Request.Url.AbsolutePath <> "/sms" Then
                status = 404 : resposta = Erro(status, 1, "Recurso não encontrado")
            ElseIf token = "" OrElse ctx.Request.Headers("Access-Token") <> token Then
                status = 403 : resposta = Erro(status, 5, "Token de acesso inválido")
            ElseIf Not Text.RegularExpressions.Regex.IsMatch(numero, "^\d{10,11}$") Then
                status = 400 : resposta = Erro(status, 8, "Número de destino inválido")
            ElseIf (campos("mensagem") & "") = "" Then
                status = 400 : resposta = Erro(status, 8, "Mensagem vazia")
            Else
                ultimoId += 1
                Dim agora = Now.ToString("yyyy-MM-dd HH:mm:ss")
                IO.File.AppendAllText(arquivo, agora & "|" & numero & "|" & campos("mensagem").Replace(vbCrLf, " ").Replace(vbLf, " ") & vbLf)
                ' Price, delivery status and status time are fixed here (0.09, "enviada", the
                ' creation time), and the reply list is always empty. The real service reports
                ' each message's own values.
                resposta = New With {.status = 200, .sucesso = True, .motivo = 0, .mensagem = "dados retornados com sucesso",
                    .dados = New With {.id = ultimoId, .numero_destino = numero, .data_criacao = agora, .mensagem = campos("mensagem"),
                        .preco = 0.09, .status_envio = "enviada", .data_status = agora, .respostas = New Object() {}}}
            End If
            Dim corpo = Encoding.UTF8.GetBytes(JsonSerializer.Serialize(resposta))
            ctx.Response.StatusCode = status
            ctx.Response.ContentType = "application/json; charset=utf-8"
            ctx.Response.OutputStream.Write(corpo, 0, corpo.Length)
            ctx.Response.Close()
        Loop
    End Sub

    Private Function Erro(status As Integer, motivo As Integer, mensagem As String) As Object
        Return New With {.status = status, .sucesso = False, .motivo = motivo, .mensagem = mensagem, .dados = CType(Nothing, Object)}
    End Function

    Private Function Argumento(args As String(), nome As String, padrao As String) As String
        Dim i = Array.IndexOf(args, nome)
        Return If(i >= 0 AndAlso i + 1 < args.Length, args(i + 1), padrao)
    End Function

End Module
