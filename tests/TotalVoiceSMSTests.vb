''' <summary>TotalVoiceSMS.Processa through the SQL Server and SMS API replacements.</summary>
Public Class TotalVoiceSMSTests

    ''' <summary>
    ''' A new folder name for each test instance; it ends with "/" because the log path is joined to
    ''' it by plain concatenation.
    ''' </summary>
    Private ReadOnly fPasta As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "sms" & Guid.NewGuid().ToString("N")) & "/"

    ''' <summary>
    ''' Clears and reseeds every table the sender reads. Entry 1 is a purchase of 1234.5 points and
    ''' entry 2 a birthday message that already has DadosEnvio text, both for client 1. Entry 3,
    ''' with Acao -1, is for client 2, whose phone has only three digits. The token is a parameter
    ''' so that tests can pass a wrong one or none.
    ''' </summary>
    Private Function Preparar(ByVal byToken As String) As Connection
        Dim db = Abrir()
        For Each comando In {"DELETE FROM CRP0001..Filial", "DELETE FROM GERAL..ConfigRelatorio", "DELETE FROM DIVERSOS..FidelizacaoConfig",
                         "DELETE FROM DIVERSOS..FidelizacaoPontos", "DELETE FROM GERAL..Forcli", "DELETE FROM GERAL..Telefone",
                         "INSERT INTO CRP0001..Filial (Codigo, Nome) VALUES (1, 'Loja Centro')",
                         "INSERT INTO GERAL..ConfigRelatorio (Chave, Dado) VALUES ('TotalVoiceSMS_Token', '" & byToken & "')",
                         "INSERT INTO DIVERSOS..FidelizacaoConfig (EnviarSMSPontos, TempoEnvioSMS, TextoSMS, TextoSMSCancelamento, ValidadePontos) VALUES (1, 0, 'Olá {NomeCliente}, a {NomeEmpresa} creditou {PONTOS} pontos. Saldo {SALDO}', 'Estorno de {PONTOS} pontos', 30)",
                         "INSERT INTO GERAL..Forcli (Codigo, Nome) VALUES (1, 'Maria da Silva')",
                         "INSERT INTO GERAL..Forcli (Codigo, Nome) VALUES (2, 'João Souza')",
                         "INSERT INTO GERAL..Telefone (Codigo, TabelaOrigem, Tipo, DDD, Fone) VALUES (1, 'Forcli', 'CELULAR', '51', '99999-0000')",
                         "INSERT INTO GERAL..Telefone (Codigo, TabelaOrigem, Tipo, DDD, Fone) VALUES (2, 'Forcli', 'CELULAR', '51', '123')",
                         "INSERT INTO DIVERSOS..FidelizacaoPontos (Controle, Forcli, FilialInclusao, Data, Historico, Acao, Pontos) VALUES (1, 1, 1, DATEADD(mi, -1, GETDATE()), 'Compra', 1, 1234.5)",
                         "INSERT INTO DIVERSOS..FidelizacaoPontos (Controle, Forcli, FilialInclusao, Data, Historico, Acao, Pontos, DadosEnvio) VALUES (2, 1, 1, DATEADD(mi, -1, GETDATE()), 'Mensagem no Dia do Aniversário', 1, 10, 'Antes')",
                         "INSERT INTO DIVERSOS..FidelizacaoPontos (Controle, Forcli, FilialInclusao, Data, Historico, Acao, Pontos) VALUES (3, 2, 1, DATEADD(mi, -1, GETDATE()), 'Compra', -1, 5)",
                         "DELETE FROM GERAL..EntradaPadrao WHERE Entrada IN ('TotalVoiceSMS_Url', 'FidelizacaoEmailDiaAniversário')",
                         "INSERT INTO GERAL..EntradaPadrao (Entrada, Valor) VALUES ('TotalVoiceSMS_Url', '" & Environment.GetEnvironmentVariable("TOTALVOICE_URL") & "')",
                         "INSERT INTO GERAL..EntradaPadrao (Entrada, Valor) VALUES ('FidelizacaoEmailDiaAniversário', 'Parabéns, {NomeCliente}!')"}
            db.Execute(comando)
        Next
        Return db
    End Function

    Private Function Enviados() As String()
        ' Reads the lines recorded in the file that TOTALVOICE_FILE names; a missing file counts
        ' as no lines.
        Dim arquivo = Environment.GetEnvironmentVariable("TOTALVOICE_FILE")
        Return If(System.IO.File.Exists(arquivo), System.IO.File.ReadAllLines(arquivo), New String() {})
    End Function

    Private Function Processar(ByVal db As Connection) As String()
        ' Counts the existing lines first, so that only lines added by this run are returned. Each
        ' line loses everything up to its first "|": "x|51999990000|OLÁ" becomes
        ' "51999990000|OLÁ".
        Dim antes = Enviados().Length
        ' Caminho is the folder under which the run writes its log, later read from log/Log
        ' yyyy-MM-dd.txt.
        Dim nCommander As New Commander With {.Caminho = fPasta}
        Call New TotalVoiceSMS(db, nCommander).Processa()
        Return Enviados().Skip(antes).Select(Function(l) l.Substring(l.IndexOf("|"c) + 1)).ToArray()
    End Function

    <Fact>
    Public Sub SendsTodaysPendingEntriesAndMarksThem()
        Dim db = Preparar(Environment.GetEnvironmentVariable("TOTALVOICE_TOKEN"))
        Dim sms = Processar(db)
        ' The text uses the first name only, the branch name and the points in Brazilian format,
        ' and it is uppercased. The balance is 1234.5 + 10 = 1244.5, since entry 3 belongs to
        ' client 2. The number is DDD plus phone without the hyphen. Sorting by length fixes the
        ' order for the assertion.
        Assert.Equal({"51999990000|OLÁ MARIA, A LOJA CENTRO CREDITOU 1.234,5 PONTOS. SALDO 1.244,5", "51999990000|PARABÉNS, MARIA!"}, sms.OrderByDescending(Function(s) s.Length).ToArray())
        Assert.Equal(1, CInt(Valor(db, "SELECT SMSEnviado FROM DIVERSOS..FidelizacaoPontos WHERE Controle = 1")))
        ' SMSEnviado 1 marks a sent entry. DadosEnvio records the time, the status and the phone
        ' as "51" joined to "99999-0000".
        Assert.Matches("^Data/Hora Envio SMS: .* \| Status: Sucesso \| Fone: 5199999-0000$", CStr(Valor(db, "SELECT DadosEnvio FROM DIVERSOS..FidelizacaoPontos WHERE Controle = 1")))
        ' The new record goes before the text the entry already had, separated by a line break.
        Assert.EndsWith("Fone: 5199999-0000" & vbCrLf & "Antes", CStr(Valor(db, "SELECT DadosEnvio FROM DIVERSOS..FidelizacaoPontos WHERE Controle = 2")))
        ' The API refuses the short number: the entry is marked failed with the error.
        Assert.Equal(2, CInt(Valor(db, "SELECT SMSEnviado FROM DIVERSOS..FidelizacaoPontos WHERE Controle = 3")))
        Assert.Contains("Status: Erro (", CStr(Valor(db, "SELECT DadosEnvio FROM DIVERSOS..FidelizacaoPontos WHERE Controle = 3")))
        ' Sent and failed entries are not picked up again.
        Assert.Empty(Processar(db))
    End Sub

    <Fact>
    Public Sub WrongTokenIsRefusedAndNoTokenSendsNothing()
        ' With a wrong token nothing is sent, and entry 1 is marked 2, as a failure.
        Dim db = Preparar("outro-token")
        Assert.Empty(Processar(db))
        Assert.Equal(2, CInt(Valor(db, "SELECT SMSEnviado FROM DIVERSOS..FidelizacaoPontos WHERE Controle = 1")))

        ' With no token nothing is sent, no entry is marked, and the log records why.
        db = Preparar("")
        Assert.Empty(Processar(db))
        Assert.Equal(0, CInt(Valor(db, "SELECT COUNT(*) FROM DIVERSOS..FidelizacaoPontos WHERE SMSEnviado <> 0")))
        Assert.Contains("Token não informado", System.IO.File.ReadAllText(fPasta & "log/Log " & Format(Today, "yyyy-MM-dd") & ".txt"))
    End Sub

End Class
