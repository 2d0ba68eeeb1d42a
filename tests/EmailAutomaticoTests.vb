Imports MimeMessage = MimeKit.MimeMessage
Imports MimePart = MimeKit.MimePart

''' <summary>
''' EmailAutomatico's senders end to end: an instance built as the start builds it, a pass run
''' against the SQL Server replacement, the mail caught by an SMTP server on this machine.
''' </summary>
Public Class EmailAutomaticoTests
    Implements IDisposable

    ''' <summary>
    ''' A new folder under the temp path for each instance, with a random name and a trailing "/".
    ''' Processar hands it to Commander as Caminho, and Boleto and the delivery-proof test write
    ''' files beneath it. xUnit builds a new instance for every fact, so no two tests share files.
    ''' </summary>
    Private ReadOnly fPasta As String = IO.Path.Combine(IO.Path.GetTempPath(), "email" & Guid.NewGuid().ToString("N")) & "/"
    ''' <summary>
    ''' The capture server each fact sends to. Its Porta goes into the seeded mail account, and
    ''' Mensagens and Destinatarios collect what arrives during this instance's life.
    ''' </summary>
    Private ReadOnly fSmtp As New SmtpCaptura
    ' Weekdays, so that no weekend shift moves them: one to three days ahead, and overdue.
    Private ReadOnly fVcto As Date = DiaUtil(Today.AddDays(1), 1)
    ''' <summary>
    ''' The date steps backwards over a weekend, so it always stays in the past. It ends three to
    ''' five days overdue: on a Wednesday, minus three is Sunday, then Saturday, then Friday, five
    ''' days back. That sits well inside the 999-day window the overdue tests set.
    ''' </summary>
    Private ReadOnly fAtraso As Date = DiaUtil(Today.AddDays(-3), -1)

    ''' <summary>
    ''' xUnit calls this after each fact, so every test's capture server is closed even when an
    ''' assertion fails.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        fSmtp.Dispose()
    End Sub

    ''' <summary>
    ''' Moves the date by passo, one day at a time, until it is a weekday. A date that already falls
    ''' Monday to Friday comes back unchanged. passo must not be zero, or a weekend date would loop
    ''' forever.
    ''' </summary>
    Private Shared Function DiaUtil(ByVal dia As Date, ByVal passo As Integer) As Date
        While dia.DayOfWeek = DayOfWeek.Saturday Or dia.DayOfWeek = DayOfWeek.Sunday
            dia = dia.AddDays(passo)
        End While
        Return dia
    End Function

    ''' <summary>
    ''' Empties the tables the senders read; writes branch 1 with its mail account on the given
    ''' port, the company, terminal 1, customer 1 with one address, and the settings given as
    ''' name, value pairs.
    ''' </summary>
    Private Function Preparar(ByVal byPorta As Integer, ByVal ParamArray byEntradas() As String) As Connection
        ' This connection is the one everything in the test reads and writes. It is also what
        ' Processar hands to the senders.
        Dim db = Abrir()
        ' Every table any fact fills is emptied, so rows left by an earlier fact cannot be picked
        ' up and sent again. A table a new fact starts writing must be added here.
        For Each tabela In {"CRP0001..Filial", "CRP0001..FilialEmailAutorizado", "CRP0001..TipoContas", "CRP0001..Titulo", "CRP0001..TituloParcelas",
                            "GERAL..EntradaPadrao", "GERAL..EmailConta", "GERAL..Empresa", "GERAL..Terminal", "GERAL..Forcli", "GERAL..Email",
                            "GERAL..EmailEnviado", "GERAL..ForcliContatos", "GERAL..Contato", "GERAL..ContatoTipo", "GERAL..MovtoBanco",
                            "GERAL..MovtoBancoTitulos", "GERAL..TipoContasGeral", "GERAL..CondicoesPgto", "GERAL..Transportadora", "GERAL..Movimento",
                            "GERAL..MovimentoNFe", "GERAL..MovimentoCCe", "GERAL..MovimentoMDFe", "GERAL..ManifestoMDFE", "GERAL..ConhecimentoE",
                            "GERAL..MovimentoComprovanteEntrega", "GERAL..Arquivo", "GERAL..PDVTerminal", "DIVERSOS..FidelizacaoConfig",
                            "DIVERSOS..FidelizacaoPontos", "DOCE..PDF", "NFE..NFE"}
            db.Execute("DELETE FROM " & tabela)
        Next
        For Each comando In {"INSERT INTO GERAL..EmailConta (Controle, Servidor, Porta, Email, EnviarEmailAutomaticoNFe, Padrao) VALUES (1, '127.0.0.1', " & byPorta & ", 'loja@exemplo.com.br', 1, 1)",
                             "INSERT INTO CRP0001..Filial (Codigo, Nome, RazaoSocial, Documento, TipoDocumento, ControleEmailConta) VALUES (1, 'Loja Centro', 'Loja Centro Ltda', '12.345.678/0001-90', 1, 1)",
                             "INSERT INTO GERAL..Empresa (TipoEmpresaConfiguracao) VALUES (0)",
                             "INSERT INTO GERAL..Terminal (Codigo, UltimoControle) VALUES (1, 0)",
                             "INSERT INTO GERAL..Forcli (Codigo, Nome, RazaoSocial, Documento) VALUES (1, 'Maria da Silva', 'Maria da Silva ME', '123.456.789-09')",
                             "INSERT INTO GERAL..Email (Forcli, Email, Tipo) VALUES (1, 'maria@cliente.com.br', 'Financeiro')"}
            db.Execute(comando)
        Next
        ' byEntradas holds name and value pairs, read two at a time. ("FiliaisSelecionadas", "1",
        ' "EmailBoletoProcesso", "1") runs with i = 0 and i = 2. An empty list skips the loop. An
        ' odd count reads past the end and throws.
        For i = 0 To byEntradas.Length - 1 Step 2
            Call New Commander().GravaEntradaPadrao(byEntradas(i), byEntradas(i + 1), db)
        Next
        Return db
    End Function

    ''' <summary>One pass of the senders, as Processa runs it (its errors reach the test); the mail it sent.</summary>
    Private Function Processar(ByVal db As Connection) As MimeMessage()
        ' Only messages arriving after this count belong to this pass. Several facts call
        ' Processar a second time and expect an empty result, which would fail if earlier mail
        ' were included.
        Dim antes = fSmtp.Mensagens.Count
        ' A fresh EmailAutomatico and Commander are built on every pass, with Caminho set to this
        ' instance's folder. The captured messages are read as soon as IniciaProcesso returns.
        Call New EmailAutomatico(db, New Commander With {.Caminho = fPasta}).IniciaProcesso()
        Return fSmtp.Mensagens.Skip(antes).ToArray()
    End Function

    ''' <summary>
    ''' The subject must match exactly. Recipients are compared as an ordered array, so an expected
    ''' copy to the sender must be listed after the customer. Single fails unless there is exactly
    ''' one From mailbox.
    ''' </summary>
    Private Sub Conferir(ByVal byMsg As MimeMessage, ByVal byAssunto As String, ByVal ParamArray byPara() As String)
        Assert.Equal(byAssunto, byMsg.Subject)
        Assert.Equal(byPara, byMsg.To.Mailboxes.Select(Function(m) m.Address).ToArray())
        Assert.Equal("loja@exemplo.com.br", byMsg.From.Mailboxes.Single().Address)
    End Sub

    ''' <summary>The HTML body, line breaks as LF and without the one the transport ends it with.</summary>
    Private Shared Function Corpo(ByVal byMsg As MimeMessage) As String
        ' CRLF is normalised to LF first, then every trailing LF is removed, so "a<br>b" followed
        ' by CRLF compares as "a<br>b". Trailing spaces are kept. A message without an HTML body
        ' throws here.
        Return byMsg.HtmlBody.Replace(vbCrLf, vbLf).TrimEnd(ChrW(10))
    End Function

    Private Shared Function Anexos(ByVal byMsg As MimeMessage) As String()
        ' Only MimePart attachments are counted. Their file names are sorted ordinally, so the
        ' order of attaching does not matter and expected arrays must follow ordinal order.
        Return byMsg.Attachments.OfType(Of MimePart)().Select(Function(p) p.FileName).OrderBy(Function(n) n, StringComparer.Ordinal).ToArray()
    End Function

    ''' <summary>Each row's fields joined with "|".</summary>
    Private Shared Function Linhas(ByVal db As Connection, ByVal sql As String) As String()
        Dim rs As New Recordset, ret As New List(Of String)
        rs.Open(sql, db)
        While Not rs.EOF
            ' Fields are read by their position, written as text. Convert.ToString turns Nothing
            ' and DBNull into an empty string, so a NULL Erro column shows up as the trailing
            ' empty segment after the last "|".
            ret.Add(String.Join("|", Enumerable.Range(0, rs.FieldsCount).Select(Function(i) Convert.ToString(rs(CStr(i))))))
            rs.MoveNext()
        End While
        ' The rows come back in the order the SQL gives. Callers add ORDER BY wherever more than
        ' one row is compared.
        Return ret.ToArray()
    End Function

    ''' <summary>A 44-digit access key of branch 1 for this month.</summary>
    Private Shared Function Chave(ByVal byModelo As String, ByVal byNumero As Integer) As String
        ' The parts are 2 + 4 + 14 + 2 + 3 + 9 + 10 = 44 characters. The 14 digits are branch 1's
        ' Documento without punctuation. Chave("55", 1235) puts "55", series "001" and "000001235"
        ' in the middle. A number above nine digits would lengthen the key.
        Return "43" & Format(Today, "yyMM") & "12345678000190" & byModelo & "001" & Format(byNumero, "000000000") & "1000000010"
    End Function

    ''' <summary>
    ''' Receivable titles 500 (parcel 101, 1.234,50, with a comment) and 501 (parcel 102, 100,00)
    ''' of customer 1, issued ten days ago, of an account type that prints slips.
    ''' </summary>
    Private Sub Titulos(ByVal db As Connection, ByVal byVcto500 As Date, ByVal byVcto501 As Date)
        ' The parcels use Tipo 1, the slip-printing account type inserted first. Their Controle
        ' values, 101 and 102, are what EmailEnviado records as ChaveOrigem. Values are SQL
        ' literals with a dot, such as 1234.5, and the mail shows them as "1.234,50". An empty
        ' Comentario leaves nothing after the ". " in the rendered text.
        For Each comando In {"INSERT INTO CRP0001..TipoContas (Codigo, Grupo, TipoAcao, ImprimeBoleto, SomaDuplicata) VALUES (1, 1, 1, 1, 1)",
                             "INSERT INTO CRP0001..Titulo (Controle, Titulo, Filial, Forcli, RecPag) VALUES (10, 500, 1, 1, 0)",
                             "INSERT INTO CRP0001..Titulo (Controle, Titulo, Filial, Forcli, RecPag) VALUES (11, 501, 1, 1, 0)",
                             "INSERT INTO CRP0001..TituloParcelas (Controle, ControleTitulo, Tipo, Parcela, Data, DataVcto, Valor, Comentario) VALUES (101, 10, 1, 1, '" & Format(Today.AddDays(-10), "yyyy/MM/dd") & "', '" & Format(byVcto500, "yyyy/MM/dd") & "', 1234.5, 'Ref. janeiro')",
                             "INSERT INTO CRP0001..TituloParcelas (Controle, ControleTitulo, Tipo, Parcela, Data, DataVcto, Valor, Comentario) VALUES (102, 11, 1, 1, '" & Format(Today.AddDays(-10), "yyyy/MM/dd") & "', '" & Format(byVcto501, "yyyy/MM/dd") & "', 100, '')"}
            db.Execute(comando)
        Next
    End Sub

    ''' <summary>A registered slip to print, issued today, for the parcel; its PDF where the senders look for it.</summary>
    Private Sub Boleto(ByVal db As Connection, ByVal byCodigo As Integer, ByVal byParcela As Integer, ByVal byTitulo As Integer)
        ' The slip always falls due on fVcto with value 99.9, whatever the parcel's own date and
        ' value. The slip test expects "R$99,90" and fVcto in the body.
        db.Execute("INSERT INTO GERAL..MovtoBanco (Codigo, Filial, Forcli, Titulo, Parcela, Parcelas, Valor, DataVcto, DataEmissao, Situacao, Imprimir, DebitoEmConta, Carne) VALUES (" & byCodigo & ", 1, 1, " & byTitulo & ", 1, 2, 99.9, '" & Format(fVcto, "yyyy/MM/dd") & "', '" & Format(Today, "yyyy/MM/dd") & "', 2, 1, 0, 0)")
        ' This row ties slip code byCodigo to parcel Controle byParcela. That is how the slip of
        ' parcel 101 reaches both the due-date notice and the EmailEnviado row keyed 101.
        db.Execute("INSERT INTO GERAL..MovtoBancoTitulos (Codigo, ControleParcela, Titulo) VALUES (" & byCodigo & ", " & byParcela & ", " & byTitulo & ")")
        ' The path is the branch document digits, then this month as yyyy-MM, then Boleto plus the
        ' code in seven digits. Code 3 gives Boleto0000003.pdf, the attachment name the NF-e facts
        ' expect.
        Dim pdf = fPasta & "Repositorio/12345678000190/" & Format(Today, "yyyy-MM") & "/Boleto/Boleto" & Format(byCodigo, "0000000") & ".pdf"
        ' CreateDirectory builds any missing parents and does nothing if the folder exists. A
        ' second Boleto call in the same month therefore succeeds.
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(pdf))
        ' The code is written into the content so each slip's file differs. The facts check only
        ' the file's presence and its attachment name.
        IO.File.WriteAllText(pdf, "%PDF-1.4 boleto " & byCodigo)
    End Sub

    ''' <summary>MDF-e 12 (production, key Chave("58", 12)) and 13 (homologation) of branch 1, which has two authorized addresses.</summary>
    Private Sub Manifestos(ByVal db As Connection)
        ' Both MDF-e rows hang off manifest 60 through ControleOriginal. The two authorized rows
        ' are expected, in insertion order, as the production mail's recipients.
        For Each comando In {"INSERT INTO GERAL..ManifestoMDFE (Controle, Filial) VALUES (60, 1)",
                             "INSERT INTO GERAL..MovimentoMDFe (Controle, ControleOriginal, FilialMDFE, Ambiente, NumeroMDFE, SerieMDFE, Chave, Protocolo, DataMDFE, Status, DAMDFE) VALUES (61, 60, 1, 1, 12, 1, '" & Chave("58", 12) & "', '958260000000012', GETDATE(), 3, 3)",
                             "INSERT INTO GERAL..MovimentoMDFe (Controle, ControleOriginal, FilialMDFE, Ambiente, NumeroMDFE, SerieMDFE, Chave, Protocolo, DataMDFE, Status, DAMDFE) VALUES (62, 60, 1, 2, 13, 1, '" & Chave("58", 13) & "', '958260000000013', GETDATE(), 3, 3)",
                             "INSERT INTO CRP0001..FilialEmailAutorizado (Filial, Modelo, Email) VALUES (1, 'MDFe', 'fiscal@loja.com.br')",
                             "INSERT INTO CRP0001..FilialEmailAutorizado (Filial, Modelo, Email) VALUES (1, 'MDFe', 'contabil@loja.com.br')"}
            db.Execute(comando)
        Next
    End Sub

    ''' <summary>NF-e number byNota (also its Controle) of today, waiting to be mailed, and its movement.</summary>
    Private Sub NotaFiscal(ByVal db As Connection, ByVal byNota As Integer, ByVal byFilial As Integer, ByVal byForcli As Integer, ByVal byFormaPgto As Integer)
        ' EmailEnviado starts at 5. The facts expect 1 after a successful send and 2 after a
        ' failure. It stays at 5 while the note must wait, so a later pass picks it up again.
        db.Execute("INSERT INTO GERAL..MovimentoNFe (Controle, FilialNFe, Ambiente, ModeloNFE, NotaNFE, SerieNFE, Chave, DataNFE, Status, DANFE, Servico, EmailEnviado) VALUES (" & byNota & ", " & byFilial & ", 1, 55, " & byNota & ", 1, '" & Chave("55", byNota) & "', GETDATE(), 3, 3, 0, 5)")
        ' The movement shares the note's Controle. A FormaPgto of 1 matches the CondicoesPgto row
        ' with ImpBoleto 1 that some facts insert, marking the note as paid by slips. 0 matches no
        ' row.
        db.Execute("INSERT INTO GERAL..Movimento (Controle, Filial, Forcli, Nota, FormaPgto) VALUES (" & byNota & ", " & byFilial & ", " & byForcli & ", " & byNota & ", " & byFormaPgto & ")")
    End Sub

    <Fact>
    Public Sub PontosFidelizacaoSendsTodaysEntriesAndMarksThem()
        ' The setting name, accent included, must match exactly. The entry whose Historico is the
        ' birthday message is expected to get this text instead of the configured credit text.
        Dim db = Preparar(fSmtp.Porta, "FidelizacaoEmailDiaAniversário", "Parabéns, {NomeCliente}!")
        ' Entries dated five seconds ago count as today's with TempoEnvioEmail 0. Entry 4, dated a
        ' day back, must stay pending. Entry 2 has Acao -1 and gets the cancellation text, its 3
        ' points shown as "3". Entry 1's 12.5 points appear as "12,5".
        For Each comando In {"INSERT INTO DIVERSOS..FidelizacaoConfig (EnviarEmailPontos, TempoEnvioEmail, TextoEmail, TextoEmailCancelamento) VALUES (1, 0, 'Olá {NomeCliente}, a {NomeEmpresa} creditou {PONTOS} pontos.', 'Estorno de {PONTOS} pontos na {NomeEmpresa}.')",
                             "INSERT INTO DIVERSOS..FidelizacaoPontos (Controle, Forcli, FilialInclusao, Data, Historico, Acao, Pontos) VALUES (1, 1, 1, DATEADD(s, -5, GETDATE()), 'Compra', 1, 12.5)",
                             "INSERT INTO DIVERSOS..FidelizacaoPontos (Controle, Forcli, FilialInclusao, Data, Historico, Acao, Pontos, DadosEnvio) VALUES (2, 1, 1, DATEADD(s, -5, GETDATE()), 'Devolução', -1, 3, 'Antes')",
                             "INSERT INTO DIVERSOS..FidelizacaoPontos (Controle, Forcli, FilialInclusao, Data, Historico, Acao, Pontos) VALUES (3, 1, 1, DATEADD(s, -5, GETDATE()), 'Mensagem no Dia do Aniversário', 1, 5)",
                             "INSERT INTO DIVERSOS..FidelizacaoPontos (Controle, Forcli, FilialInclusao, Data, Historico, Acao, Pontos) VALUES (4, 1, 1, DATEADD(d, -1, GETDATE()), 'Compra', 1, 7)"}
            db.Execute(comando)
        Next
        Dim enviados = Processar(db)
        For Each msg In enviados
            Conferir(msg, "Programa Fidelização", "maria@cliente.com.br")
        Next
        ' Only the first word of the customer's Nome replaces {NomeCliente}, and the branch's Nome
        ' replaces {NomeEmpresa}. The bodies are sorted because the order of sending is not
        ' asserted.
        Assert.Equal({"Estorno de 3 pontos na Loja Centro.", "Olá Maria, a Loja Centro creditou 12,5 pontos.", "Parabéns, Maria!"}, enviados.Select(Function(m) Corpo(m)).OrderBy(Function(s) s).ToArray())
        ' Yesterday's entry stays pending; the sent ones are marked, stamped and their history kept.
        Assert.Equal({"1|" & Environment.UserName, "1|" & Environment.UserName, "1|" & Environment.UserName, "0|"}, Linhas(db, "SELECT EmailEnviado, OperadorAlteracao FROM DIVERSOS..FidelizacaoPontos ORDER BY Controle"))
        ' The new stamp line goes first, with the date as dd/MM/yyyy and the address, and the
        ' earlier DadosEnvio follows after a CRLF.
        Assert.Matches("^Data/Hora Envio: \d\d/\d\d/\d{4} .+ Email: maria@cliente.com.br\r\nAntes$", CStr(Valor(db, "SELECT DadosEnvio FROM DIVERSOS..FidelizacaoPontos WHERE Controle = 2")))
        ' The marks alone keep a second pass from sending these entries again.
        Assert.Empty(Processar(db))
    End Sub

    <Fact>
    Public Sub AvisoVctoSendsEachParcelWithItsSlipAndACopyToTheSender()
        Dim db = Preparar(fSmtp.Porta, "FiliaisSelecionadas", "1", "EmailAutomaticoAvisoVcto", "1", "EmailAutomaticoDiasAvisoVcto", "5", "EmailAutomaticoEnviarAvisoBoleto", "1",
                          "EmailAutomaticoTextoAvisoVcto", "[NomeCliente]: título [Titulo]/[Parcela] de [Emissao] vence em [VencimentoParcela], [ValorParcela]. [Comentario]" & vbCrLf & "[NomeFilial] - [RazaoSocialFilial]")
        ' With SempreMeEnviarCopia set, the account's own address is expected as a second To after
        ' the customer's, not as a separate message.
        db.Execute("UPDATE GERAL..EmailConta SET SempreMeEnviarCopia = 1")
        ' Both parcels fall due on fVcto, one to three days ahead, inside the 5-day window. Only
        ' parcel 101 gets a slip.
        Titulos(db, fVcto, fVcto)
        Boleto(db, 1, 101, 500)
        ' Parcel 102 has no slip, and with EmailAutomaticoEnviarAvisoBoleto 1 it is neither sent nor recorded.
        Dim msg = Assert.Single(Processar(db))
        Conferir(msg, "Lembrete de vencimento de título", "maria@cliente.com.br", "loja@exemplo.com.br")
        ' [Emissao] is the parcel's issue date, ten days back, and [ValorParcela] formats 1234.5
        ' as "1.234,50". The CRLF in the template becomes "<br>" in the body.
        Dim texto = "Maria da Silva: título 500/1 de " & Format(Today.AddDays(-10), "dd/MM/yyyy") & " vence em " & Format(fVcto, "dd/MM/yyyy") & ", 1.234,50. Ref. janeiro<br>Loja Centro - Loja Centro Ltda"
        Assert.Equal(texto.Replace(vbCrLf, vbLf), Corpo(msg))
        Assert.Equal({"Boleto0000001.pdf"}, Anexos(msg))
        ' The stored Texto is the rendered body, "<br>" included. TabelaOrigem names the parcel
        ' table, and ChaveOrigem is the parcel Controle.
        Assert.Equal({"TituloParcelas|101|maria@cliente.com.br|" & texto & "|AvisoVencimento|"}, Linhas(db, "SELECT TabelaOrigem, ChaveOrigem, Email, Texto, OrigemEnvio, Erro FROM GERAL..EmailEnviado"))
        Assert.Empty(Processar(db))
    End Sub

    <Fact>
    Public Sub AvisoVctoListsACustomersParcelsOfOneDayInOneMessage()
        ' The block between [INICIO_TITULO] and [FIM_TITULO] is expected once per parcel of the
        ' same customer and due day. [ValorTotal] sums them: 1234,50 + 100,00 = "R$ 1.334,50",
        ' with a currency sign that [ValorParcela] lacks.
        Dim db = Preparar(fSmtp.Porta, "FiliaisSelecionadas", "1", "EmailAutomaticoAvisoVcto", "1", "EmailAutomaticoDiasAvisoVcto", "5", "EmailAutomaticoEnviarAvisoBoleto", "1",
                          "EmailAutomaticoTextoAvisoVcto", "Olá [NomeCliente]:[INICIO_TITULO]" & vbCrLf & "[Titulo]/[Parcela] [ValorParcela][FIM_TITULO]Total [ValorTotal]")
        Titulos(db, fVcto, fVcto)
        Boleto(db, 1, 101, 500)
        Dim msg = Assert.Single(Processar(db))
        Conferir(msg, "Lembrete de vencimento de título", "maria@cliente.com.br")
        ' Parcel 102 has no slip yet still appears here. This differs from the single-parcel
        ' template, where it was left out.
        Assert.Equal("Olá Maria da Silva:500/1 1.234,50<br>501/1 100,00<br>Total R$ 1.334,50", Corpo(msg))
        Assert.Equal({"Boleto0000001.pdf"}, Anexos(msg))
        ' One row a parcel, without the text.
        Assert.Equal({"101||AvisoVencimento|", "102||AvisoVencimento|"}, Linhas(db, "SELECT ChaveOrigem, Texto, OrigemEnvio, Erro FROM GERAL..EmailEnviado ORDER BY ChaveOrigem"))
        Assert.Empty(Processar(db))
    End Sub

    <Fact>
    Public Sub AposVctoSendsEachOverdueParcelOnceADay()
        ' The 999-day window covers fAtraso's three to five days.
        Dim db = Preparar(fSmtp.Porta, "FiliaisSelecionadas", "1", "EmailAutomaticoAposVcto", "1", "EmailAutomaticoDiasAposVcto", "999",
                          "EmailAutomaticoTextoAposVcto", "[NomeCliente], o título [Titulo]/[Parcela] venceu em [VencimentoParcela]: [ValorParcela]. [Comentario]")
        Titulos(db, fAtraso, fAtraso)
        Dim enviados = Processar(db)
        For Each msg In enviados
            Conferir(msg, "Atraso de pagamento", "maria@cliente.com.br")
        Next
        ' Title 501's empty Comentario leaves "100,00. " with its trailing space. Corpo trims only
        ' line feeds, so the space is compared.
        Dim textos = {"Maria da Silva, o título 500/1 venceu em " & Format(fAtraso, "dd/MM/yyyy") & ": 1.234,50. Ref. janeiro",
                      "Maria da Silva, o título 501/1 venceu em " & Format(fAtraso, "dd/MM/yyyy") & ": 100,00. "}
        Assert.Equal(textos, enviados.Select(Function(m) Corpo(m)).OrderBy(Function(s) s).ToArray())
        Assert.Equal({"101|" & textos(0) & "|AposVencimento|", "102|" & textos(1) & "|AposVencimento|"}, Linhas(db, "SELECT ChaveOrigem, Texto, OrigemEnvio, Erro FROM GERAL..EmailEnviado ORDER BY ChaveOrigem"))
        ' Each overdue parcel goes once a day. The second pass on the same day finds them recorded
        ' and sends nothing.
        Assert.Empty(Processar(db))
    End Sub

    <Fact>
    Public Sub ComprovanteEntregaSendsEachOriginWithItsImages()
        Dim db = Preparar(fSmtp.Porta, "CEImpressaoEmailEntregaCE", "1")
        ' Entry n uses chaves(n - 1). The keys are a CT-e key (model 57), two NF-e keys (55) and
        ' an NFC-e key (65). Entry 4, an order, carries the order number "77" instead of an access
        ' key.
        Dim chaves = {Chave("57", 1234), Chave("55", 1235), Chave("55", 1236), "77", Chave("65", 1237)}
        ' The Guid ends in the single digit n, so n must stay between 1 and 9. resto supplies
        ' tpMotivo, nTentativa and ImagemBase64 in that order.
        Dim entrega = Function(n As Integer, origem As String, resto As String) "INSERT INTO GERAL..MovimentoComprovanteEntrega (Guid, Filial, Origem, ChaveEvento, StatusEvento, NomeRecebedor, DocRecebedor, DataHoraEntrega, tpMotivo, nTentativa, ImagemBase64) VALUES ('00000000-0000-0000-0000-00000000000" & n & "', 1, '" & origem & "', '" & chaves(n - 1) & "', 3, 'Ana', '111', '2026/01/10 14:30:00', " & resto & ")"
        ' The custom template joins each placeholder with "|", so every field's position is
        ' checked. Movement 44 repeats note 1235 for branch 2 and a second customer. The NF-e
        ' proof must still be linked to movement 40 and customer 1's address.
        For Each comando In {"UPDATE CRP0001..Filial SET HtmlEmailPersonalizadoCE = '{TipoEntrega} {ModeloExRegistro}|{ModeloAbrevSemRegistro} {RegistroNumero}|{RegistroChave}|{NomeRecebedor}|{DocumentoRecebedor}|{DataHoraEntrega}|{FilialNome}|{ImagemBase64}'",
                             "INSERT INTO GERAL..ConhecimentoE (Controle, Filial, Numero, Tomador, Destinatario) VALUES (30, 1, 1234, 3, 1)",
                             "INSERT INTO GERAL..Movimento (Controle, Filial, Forcli, Nota) VALUES (40, 1, 1, 1235)",
                             "INSERT INTO GERAL..Movimento (Controle, Filial, Forcli, Nota) VALUES (41, 1, 1, 1236)",
                             "INSERT INTO GERAL..Movimento (Controle, Filial, Forcli, Pedido) VALUES (42, 1, 1, 77)",
                             "INSERT INTO GERAL..Movimento (Controle, Filial, Forcli, Nota) VALUES (43, 1, 1, 1237)",
                             "INSERT INTO GERAL..MovimentoNFe (Controle, Ambiente, ModeloNFE, NotaNFE, SerieNFE, Chave) VALUES (40, 1, 55, 1235, 1, '" & chaves(1) & "')",
                             "INSERT INTO GERAL..MovimentoNFe (Controle, Ambiente, ModeloNFE, NotaNFE, SerieNFE, Chave) VALUES (41, 1, 55, 1236, 1, '" & chaves(2) & "')",
                             "INSERT INTO GERAL..MovimentoNFe (Controle, Ambiente, ModeloNFE, NotaNFE, SerieNFE, Chave) VALUES (43, 1, 65, 1237, 1, '" & chaves(4) & "')",
                             "INSERT INTO GERAL..Forcli (Codigo, Nome) VALUES (2, 'João Souza')",
                             "INSERT INTO GERAL..Email (Forcli, Email, Tipo) VALUES (2, 'joao@cliente.com.br', 'NF-e')",
                             "INSERT INTO GERAL..Movimento (Controle, Filial, Forcli, Nota) VALUES (44, 2, 2, 1235)",
                             entrega(1, "CTe", "0, NULL, NULL"), entrega(2, "NFe", "0, NULL, 'QUJD'"), entrega(3, "NFeInsu", "2, 3, NULL"), entrega(4, "Pedido", "0, NULL, NULL"), entrega(5, "NFCe", "0, NULL, NULL"),
                             "INSERT INTO GERAL..Arquivo (Origem, Chave, Item, Arquivo) VALUES ('MovimentoComprovanteEntrega', '" & chaves(0) & "', 1, 'foto.png')"}
            db.Execute(comando)
        Next
        ' The file named in the Arquivo row for entry 1's key is read from under Caminho. Its
        ' bytes are expected base64-encoded in that entry's image.
        IO.Directory.CreateDirectory(fPasta & "Arquivo/MovimentoComprovanteEntrega")
        IO.File.WriteAllBytes(fPasta & "Arquivo/MovimentoComprovanteEntrega/foto.png", {1, 2, 3})

        Dim enviados = Processar(db)
        For Each msg In enviados
            Conferir(msg, "Comprovante de Entrega", "maria@cliente.com.br")
        Next
        ' Every image is expected as a fixed 400 by 550 tag with a data URI. Entries with neither
        ' a file nor an ImagemBase64 value get an empty source.
        Dim img = Function(b As String) "<img src=""data:image/png;base64, " & b & """ height=""400"" width=""550""/>"
        ' DataHoraEntrega is expected as day/month/year hour:minute without seconds, followed by
        ' the branch Nome and then the image.
        Dim fim = "|10/01/2026 14:30|Loja Centro|"
        Dim textos = {"a entrega do Conhecimento de Transporte Eletrônico|CT-e 1234|" & chaves(0) & "|Ana|111" & fim & img("AQID"),
                      "a entrega da Nota Fiscal Eletrônica|NF-e 1235|" & chaves(1) & "|Ana|111" & fim & img("QUJD"),
                      "ao insucesso de entrega da Nota Fiscal Eletrônica|NF-e 1236|" & chaves(2) & "|Recusa do recebedor - Tentativas: 3|" & fim & img(""),
                      "a entrega do Pedido|Pedido 77||Ana|111" & fim & img(""),
                      "a entrega da Nota Fiscal de Consumidor Eletrônica|NFC-e 1237|" & chaves(4) & "|Ana|111" & fim & img("")}
        Assert.Equal(textos.OrderBy(Function(s) s), enviados.Select(Function(m) Corpo(m)).OrderBy(Function(s) s))
        ' Each row's ChaveOrigem is the origin's Controle: the CT-e 30 and movements 40 to 43.
        ' Pairing index i with Guid i + 1 relies on ORDER BY ChaveOrigem following entry order.
        ' Texto holds a fixed phrase, not the body.
        Assert.Equal({30, 40, 41, 42, 43}.Select(Function(c, i) c & "|00000000-0000-0000-0000-00000000000" & (i + 1) & "|maria@cliente.com.br|Envio do Comprovante de Entrega|GeracaoComprovanteEntrega|"),
                     Linhas(db, "SELECT ChaveOrigem, ChaveOrigemGuid, Email, Texto, OrigemEnvio, Erro FROM GERAL..EmailEnviado ORDER BY ChaveOrigem"))
        Assert.Empty(Processar(db))
        ' The default text: a failed delivery's mail leaves no placeholder and links to the NF-e portal.
        db.Execute("UPDATE CRP0001..Filial SET HtmlEmailPersonalizadoCE = NULL")
        ' Only the Guid changes, to end in 6, while the key stays NF-e 1236's. The single new
        ' message shows that sends are tracked per Guid, not per note.
        db.Execute(entrega(3, "NFeInsu", "2, 3, NULL").Replace("00000000003", "00000000006"))
        Dim insu = Corpo(Assert.Single(Processar(db)))
        Assert.DoesNotMatch("\{\w+\}", insu)
        Assert.Contains("<a href=""http://www.nfe.fazenda.gov.br/portal/", insu)
    End Sub

    <Fact>
    Public Sub BoletoSendsEachRegisteredSlipOnceAndKeepsTheContactHistory()
        Dim db = Preparar(fSmtp.Porta, "FiliaisSelecionadas", "1", "EmailBoletoProcesso", "1", "GravarEnvioDeEmailNoHistoricoDeContatos", "1")
        Boleto(db, 1, 101, 500)
        Dim msg = Assert.Single(Processar(db))
        Conferir(msg, "Lembrete de boleto registrado!", "maria@cliente.com.br")
        ' The slip text keeps its CRLF after the first "<br>". The value has no space after "R$",
        ' unlike [ValorTotal].
        Dim texto = "Boleto - Loja Centro<br>" & vbCrLf & "Data de vcto: " & Format(fVcto, "dd/MM/yyyy") & " | Titulo: 500 |  Parcela - 1 | Valor: R$99,90<br><br>Atenciosamente, <br>Loja Centro"
        Assert.Equal(texto.Replace(vbCrLf, vbLf), Corpo(msg))
        Assert.Equal({"Boleto0000001.pdf"}, Anexos(msg))
        ' ChaveOrigem is 101, the parcel Controle from MovtoBancoTitulos. It is not the slip's own
        ' Codigo.
        Assert.Equal({"MovtoBanco|101|maria@cliente.com.br|" & texto & "|LembreteRegistro|"}, Linhas(db, "SELECT TabelaOrigem, ChaveOrigem, Email, Texto, OrigemEnvio, Erro FROM GERAL..EmailEnviado"))
        ' The contact history takes the text with its <br> as spaces, under a Controle from terminal 1.
        Assert.Equal({"1001|1|1|" & texto.Replace("<br>", " ") & "|0|"}, Linhas(db, "SELECT Controle, Forcli, ControleOrigem, Descricao, Status, Obs FROM GERAL..ForcliContatos"))
        Assert.Empty(Processar(db))
    End Sub

    <Fact>
    Public Sub NFeSendsXmlPdfSlipsAndCorrectionLetterToCustomerAndCarrier()
        Dim db = Preparar(fSmtp.Porta, "chkTransportadorafrmListaEmail", "1")
        Dim nfe = Chave("55", 1235)
        ' Customer 1's two contacts, both of ContatoTipo 1, and the branch's authorized NF-e
        ' address form the customer-side recipients. The customer's own Email row is not among
        ' them. The CC-e row keyed by the note's key is expected to add the correction letter
        ' files. DOCE..PDF rows 3 and 4 match the slip codes used below.
        For Each comando In {"INSERT INTO GERAL..MovimentoNFe (Controle, FilialNFe, Ambiente, ModeloNFE, NotaNFE, SerieNFE, Chave, Protocolo, DataNFE, Status, DANFE, Servico, EmailEnviado) VALUES (50, 1, 1, 55, 1235, 1, '" & nfe & "', '143260000012345', GETDATE(), 3, 3, 0, 5)",
                             "INSERT INTO GERAL..Movimento (Controle, Filial, Forcli, Nota, FormaPgto, Transportadora) VALUES (50, 1, 1, 1235, 1, 1)",
                             "INSERT INTO GERAL..CondicoesPgto (Codigo, ImpBoleto) VALUES (1, 1)",
                             "INSERT INTO GERAL..Transportadora (Codigo, Email) VALUES (1, 'frete@transportadora.com.br')",
                             "INSERT INTO GERAL..Contato (Controle, OrigemTabela, OrigemCodigo, Email) VALUES (1, 'Forcli', 1, 'compras@cliente.com.br')",
                             "INSERT INTO GERAL..Contato (Controle, OrigemTabela, OrigemCodigo, Email) VALUES (2, 'Forcli', 1, 'fiscal@cliente.com.br')",
                             "INSERT INTO GERAL..ContatoTipo (ContatoControle, Tipo) VALUES (1, 1)",
                             "INSERT INTO GERAL..ContatoTipo (ContatoControle, Tipo) VALUES (2, 1)",
                             "INSERT INTO CRP0001..FilialEmailAutorizado (Filial, Modelo, Email, GrupoProduto) VALUES (1, 'NFe', 'contador@escritorio.com.br', '')",
                             "INSERT INTO GERAL..MovimentoCCe (ChaveEvento) VALUES ('" & nfe & "')",
                             "INSERT INTO NFE..NFE (Controle, XMLDistribuicao) VALUES (50, '<nfeProc>autorizada</nfeProc>')",
                             "INSERT INTO GERAL..TipoContasGeral (Codigo, ImprimeBoleto) VALUES (1, 1)",
                             "INSERT INTO CRP0001..Titulo (Controle, Titulo, Filial, Forcli, RecPag, ControleNota) VALUES (20, 600, 1, 1, 0, 50)",
                             "INSERT INTO CRP0001..TituloParcelas (Controle, ControleTitulo, Tipo, Parcela, Data, DataVcto, Valor) VALUES (201, 20, 1, 1, '" & Format(Today, "yyyy/MM/dd") & "', '" & Format(fVcto, "yyyy/MM/dd") & "', 50)",
                             "INSERT INTO CRP0001..TituloParcelas (Controle, ControleTitulo, Tipo, Parcela, Data, DataVcto, Valor) VALUES (202, 20, 1, 2, '" & Format(Today, "yyyy/MM/dd") & "', '" & Format(fVcto, "yyyy/MM/dd") & "', 50)",
                             "INSERT INTO DOCE..PDF (ControleOrigem, Arquivo) VALUES (3, '')",
                             "INSERT INTO DOCE..PDF (ControleOrigem, Arquivo) VALUES (4, '')"}
            db.Execute(comando)
        Next
        ' Both parcels of title 600, which is tied to note 50 by ControleNota, get slips. Their
        ' files are expected in both messages.
        Boleto(db, 3, 201, 600)
        Boleto(db, 4, 202, 600)

        Dim enviados = Processar(db)
        ' The carrier gets a separate message after the customer-side one, and the indexes below
        ' rely on that order.
        Assert.Equal(2, enviados.Length)
        ' The note number is formatted with a thousands separator, 1235 as "1.235".
        Dim assunto = "Arquivo XML, PDF e Boleto, referente a NF-e 1.235, Série 1"
        Conferir(enviados(0), assunto, "compras@cliente.com.br", "fiscal@cliente.com.br", "contador@escritorio.com.br")
        Conferir(enviados(1), assunto, "frete@transportadora.com.br")
        For Each msg In enviados
            ' The names are in ordinal order. The key-led names come first because digits sort
            ' before "B", and "-" sorts before ".", so "-CCe.pdf" precedes ".pdf".
            Assert.Equal({nfe & "-CCe.pdf", nfe & "-CCe.xml", nfe & ".pdf", nfe & ".xml", "Boleto0000003.pdf", "Boleto0000004.pdf"}, Anexos(msg))
            For Each trecho In {"Segue em anexo o arquivo XML, PDF e Boleto referente a Nota Fiscal Eletrônica", "&nbsp;Loja Centro", "&nbsp;Maria da Silva ME",
                                "&nbsp;1.235 &nbsp;&nbsp;Série: &nbsp; 1", "&nbsp;" & nfe, "&nbsp;143260000012345"}
                Assert.Contains(trecho, msg.HtmlBody)
            Next
        Next
        Using xml As New IO.MemoryStream
            ' DecodeTo undoes the transfer encoding. The bytes must then equal XMLDistribuicao
            ' exactly as stored.
            enviados(0).Attachments.OfType(Of MimePart)().Single(Function(p) p.FileName = nfe & ".xml").Content.DecodeTo(xml)
            Assert.Equal("<nfeProc>autorizada</nfeProc>", System.Text.Encoding.UTF8.GetString(xml.ToArray()))
        End Using
        Assert.Equal({"1|1"}, Linhas(db, "SELECT EmailEnviado, EmailEnviadoTransportadora FROM GERAL..MovimentoNFe"))
        ' The carrier's line, sent second, is expected above the customer's line. The two are
        ' separated by CRLF, and the customer line lists its addresses comma-separated.
        Assert.Matches("^Automático - Data/Hora Envio: .+ Email: frete@transportadora.com.br\r\nAutomático - Data/Hora Envio: .+ Email: compras@cliente.com.br,", CStr(Valor(db, "SELECT EmailHistorico FROM GERAL..MovimentoNFe")))
        ' The pass is expected to leave XMLRepositorio1 pointing at Repositorio under Caminho,
        ' written with backslashes.
        Assert.Equal(fPasta & "\Repositorio\", New Commander().BuscaEntradaPadrao("XMLRepositorio1", db))
        Assert.Empty(Processar(db))
    End Sub

    <Fact>
    Public Sub NFeOfACustomerWithoutAddressFailsAloneAndTheNextIsSent()
        Dim db = Preparar(fSmtp.Porta)
        db.Execute("UPDATE GERAL..Forcli SET EmailNFE = 'maria@cliente.com.br'")
        db.Execute("INSERT INTO GERAL..Forcli (Codigo, Nome, RazaoSocial, Documento) VALUES (2, 'João Souza', 'João Souza', '987.654.321-00')")
        ' Note 51 belongs to customer 2, who has no address. Note 52 belongs to customer 1, whose
        ' only address here is EmailNFE.
        NotaFiscal(db, 51, 1, 2, 0)
        NotaFiscal(db, 52, 1, 1, 0)
        Conferir(Assert.Single(Processar(db)), "Arquivo XML e PDF, referente a NF-e 52, Série 1", "maria@cliente.com.br")
        ' The failed note is marked 2 and the next note is still sent and marked 1, so one failure
        ' does not stop the pass.
        Assert.Equal({"51|2", "52|1"}, Linhas(db, "SELECT Controle, EmailEnviado FROM GERAL..MovimentoNFe ORDER BY Controle"))
        Assert.StartsWith("E-mail não encontrado para nota [51]", CStr(Valor(db, "SELECT EmailHistorico FROM GERAL..MovimentoNFe WHERE Controle = 51")))
    End Sub

    <Fact>
    Public Sub NFeWaitsForAMissingSlipFileAndOnlyAnAttachedSlipIsAnnounced()
        Dim db = Preparar(fSmtp.Porta)
        ' The parcels fall due today. Slips 3 and 4 are created below for them, and note 53 is
        ' tied to title 600 through ControleNota.
        For Each comando In {"UPDATE GERAL..Forcli SET EmailNFE = 'maria@cliente.com.br'",
                             "INSERT INTO GERAL..CondicoesPgto (Codigo, ImpBoleto) VALUES (1, 1)",
                             "INSERT INTO GERAL..TipoContasGeral (Codigo, ImprimeBoleto) VALUES (1, 1)",
                             "INSERT INTO CRP0001..Titulo (Controle, Titulo, Filial, Forcli, RecPag, ControleNota) VALUES (20, 600, 1, 1, 0, 53)",
                             "INSERT INTO CRP0001..TituloParcelas (Controle, ControleTitulo, Tipo, Parcela, Data, DataVcto, Valor) VALUES (201, 20, 1, 1, GETDATE(), GETDATE(), 50)",
                             "INSERT INTO CRP0001..TituloParcelas (Controle, ControleTitulo, Tipo, Parcela, Data, DataVcto, Valor) VALUES (202, 20, 1, 2, GETDATE(), GETDATE(), 50)",
                             "INSERT INTO DOCE..PDF (ControleOrigem) VALUES (3)",
                             "INSERT INTO DOCE..PDF (ControleOrigem) VALUES (4)"}
            db.Execute(comando)
        Next
        ' 53 is paid by slips, 54 and 55 are not.
        NotaFiscal(db, 53, 1, 1, 1)
        NotaFiscal(db, 54, 1, 1, 0)
        NotaFiscal(db, 55, 1, 1, 0)
        Boleto(db, 3, 201, 600)
        Boleto(db, 4, 202, 600)
        ' Only slip 3's file is removed. Slip 4's file stays, yet note 53 is still held back.
        IO.File.Delete(fPasta & "Repositorio/12345678000190/" & Format(Today, "yyyy-MM") & "/Boleto/Boleto0000003.pdf")
        ' The first slip's file is missing: 53 waits; the others name no slip.
        Dim enviados = Processar(db)
        ' Notes 54 and 55 are not paid by slips, and their subjects name only XML and PDF.
        Assert.Equal({"Arquivo XML e PDF, referente a NF-e 54, Série 1", "Arquivo XML e PDF, referente a NF-e 55, Série 1"}, enviados.Select(Function(m) m.Subject).OrderBy(Function(s) s).ToArray())
        ' Note 53 keeps status 5, so a later pass retries it once the file exists.
        Assert.Equal({"53|5", "54|1", "55|1"}, Linhas(db, "SELECT Controle, EmailEnviado FROM GERAL..MovimentoNFe ORDER BY Controle"))
    End Sub

    <Fact>
    Public Sub ACopyToTheSenderGoesOnlyWithItsAccountsMail()
        Dim db = Preparar(fSmtp.Porta)
        Manifestos(db)
        ' The copy flag is set on account 1 only. Deleting MDF-e 62 leaves one MDF-e per branch.
        ' Account 2 is bound to branch 2, which gets its own manifest and an authorized address.
        For Each comando In {"UPDATE GERAL..EmailConta SET Email = 'filial1@exemplo.com.br', SempreMeEnviarCopia = 1",
                             "DELETE FROM GERAL..MovimentoMDFe WHERE Controle = 62",
                             "INSERT INTO GERAL..EmailConta (Controle, Servidor, Porta, Email, EnviarEmailAutomaticoNFe, Padrao) VALUES (2, '127.0.0.1', " & fSmtp.Porta & ", 'filial2@exemplo.com.br', 1, 1)",
                             "INSERT INTO CRP0001..Filial (Codigo, Nome, Documento, ControleEmailConta) VALUES (2, 'Loja Dois', '12.345.678/0002-71', 2)",
                             "UPDATE GERAL..Forcli SET EmailNFE = 'maria@cliente.com.br'",
                             "INSERT INTO GERAL..ManifestoMDFE (Controle, Filial) VALUES (63, 2)",
                             "INSERT INTO GERAL..MovimentoMDFe (Controle, ControleOriginal, FilialMDFE, Ambiente, NumeroMDFE, SerieMDFE, Chave, Protocolo, DataMDFE, Status, DAMDFE) VALUES (64, 63, 2, 1, 14, 1, '" & Chave("58", 14) & "', '958260000000014', GETDATE(), 3, 3)",
                             "INSERT INTO CRP0001..FilialEmailAutorizado (Filial, Modelo, Email) VALUES (2, 'MDFe', 'fiscal@loja2.com.br')"}
            db.Execute(comando)
        Next
        NotaFiscal(db, 56, 2, 1, 0)
        NotaFiscal(db, 57, 1, 1, 0)
        ' An NF-e and an MDF-e a branch; only branch 1's account always sends itself a copy.
        Dim enviados = Processar(db)
        Assert.Equal(4, enviados.Length)
        ' Destinatarios holds every recipient the server received. Branch 1's address appears
        ' exactly twice, once for its NF-e and once for its MDF-e, and never on branch 2's mail.
        Assert.Equal(2, fSmtp.Destinatarios.Where(Function(d) d = "filial1@exemplo.com.br").Count())
    End Sub

    <Fact>
    Public Sub MDFeSendsToAuthorizedAddressesOrInHomologationToTheSender()
        Dim db = Preparar(fSmtp.Porta)
        Manifestos(db)
        ' Sorting by the To header puts the production message first, because its first authorized
        ' address sorts before the sender's.
        Dim enviados = Processar(db).OrderBy(Function(m) m.To.ToString()).ToArray()
        Assert.Equal(2, enviados.Length)
        Conferir(enviados(0), "MDF-e Loja Centro", "fiscal@loja.com.br", "contabil@loja.com.br")
        ' The homologation MDF-e goes only to the sending account's address, not to the authorized
        ' ones.
        Conferir(enviados(1), "MDF-e Loja Centro", "loja@exemplo.com.br")
        Assert.Equal({Chave("58", 12) & ".pdf", Chave("58", 12) & ".xml"}, Anexos(enviados(0)))
        Assert.Equal({Chave("58", 13) & ".pdf", Chave("58", 13) & ".xml"}, Anexos(enviados(1)))
        Assert.StartsWith("Segue em anexo arquivos referente a MDF Eletrônica.<BR>", enviados(0).HtmlBody)
        Assert.Equal({"61|1", "62|1"}, Linhas(db, "SELECT Controle, EmailEnviado FROM GERAL..MovimentoMDFe ORDER BY Controle"))
        ' The history line lists both authorized addresses joined by a comma without a space.
        Assert.Matches("^Automático - Data/Hora Envio: .+ Email: fiscal@loja.com.br,contabil@loja.com.br$", CStr(Valor(db, "SELECT EmailHistorico FROM GERAL..MovimentoMDFe WHERE Controle = 61")))
        Assert.Empty(Processar(db))
    End Sub

    <Fact>
    Public Sub TesteEmailAutomaticoSendsTheRequestedTestAndStoresTheResult()
        ' The setting's value names the address after " - ". The pass is expected to send a test
        ' mail there.
        Dim db = Preparar(fSmtp.Porta, "FilialTesteEnvioEmailAutomatico", "Enviar: 1 - teste@destino.com.br")
        db.Execute("INSERT INTO GERAL..PDVTerminal (pda) VALUES (1)")
        Dim msg = Assert.Single(Processar(db))
        Conferir(msg, "Teste de envio do e-mail automático", "teste@destino.com.br")
        Assert.Equal("Teste de envio do e-mail automático.", Corpo(msg))
        ' The pass overwrites the setting with its result. That is why the second pass below sends
        ' nothing.
        Assert.Equal("Retorno envio: True - ", New Commander().BuscaEntradaPadrao("FilialTesteEnvioEmailAutomatico", db))
        Assert.Empty(Processar(db))
    End Sub

    <Fact>
    Public Sub FailedSendIsRecordedWithItsError()
        ' The port comes from a server that is then closed, so nothing listens on it and every
        ' send in this fact fails.
        Dim morto As New SmtpCaptura
        Dim porta = morto.Porta
        morto.Dispose()
        Dim db = Preparar(porta, "FiliaisSelecionadas", "1", "EmailBoletoProcesso", "1")
        db.Execute("INSERT INTO DIVERSOS..FidelizacaoConfig (EnviarEmailPontos, TempoEnvioEmail, TextoEmail) VALUES (1, 0, 'Pontos')")
        db.Execute("INSERT INTO DIVERSOS..FidelizacaoPontos (Controle, Forcli, FilialInclusao, Data, Acao, Pontos, DadosEnvio) VALUES (1, 1, 1, DATEADD(s, -5, GETDATE()), 1, 10, 'Antes')")
        Boleto(db, 1, 101, 500)
        Manifestos(db)
        ' No mail arrives, yet Processar returns normally. A failed send is recorded rather than
        ' thrown.
        Assert.Empty(Processar(db))
        Const erro = "Erro ao enviar email (Mensageiro) - "
        ' A failed loyalty entry is marked 2, and the error is written at the start of DadosEnvio.
        Assert.Equal(2, CInt(Valor(db, "SELECT EmailEnviado FROM DIVERSOS..FidelizacaoPontos")))
        Assert.StartsWith(erro, CStr(Valor(db, "SELECT DadosEnvio FROM DIVERSOS..FidelizacaoPontos")))
        ' The failed slip still gets its EmailEnviado row, keyed by parcel 101, with the error in
        ' Erro.
        Assert.StartsWith("101|LembreteRegistro|" & erro, Assert.Single(Linhas(db, "SELECT ChaveOrigem, OrigemEnvio, Erro FROM GERAL..EmailEnviado")))
        For Each linha In Linhas(db, "SELECT EmailEnviado, EmailHistorico FROM GERAL..MovimentoMDFe")
            ' Both MDF-e rows, production and homologation, are expected marked 2 with the error
            ' in their history.
            Assert.StartsWith("2|Automático - Erro no envio de e-mail. Erro: " & erro, linha)
        Next
    End Sub

    <Fact>
    Public Sub TestModeSendsToTheSenderAloneAndStillRecords()
        ' No slip setting is given here, so both parcels go without slips.
        Dim db = Preparar(fSmtp.Porta, "FiliaisSelecionadas", "1", "EmailAutomaticoAvisoVcto", "1", "EmailAutomaticoDiasAvisoVcto", "5", "EmalAutomaticoEmTeste", "1",
                          "EmailAutomaticoTextoAvisoVcto", "[NomeCliente] [Titulo]")
        Titulos(db, fVcto, fVcto)
        Dim enviados = Processar(db)
        Assert.Equal(2, enviados.Length)
        For Each msg In enviados
            ' In test mode, mail goes only to the sender's address and the subject gains " -
            ' Teste".
            Conferir(msg, "Lembrete de vencimento de título - Teste", "loja@exemplo.com.br")
        Next
        ' EmailEnviado still records the customer's address, not the sender's.
        Assert.Equal({"101|maria@cliente.com.br", "102|maria@cliente.com.br"}, Linhas(db, "SELECT ChaveOrigem, Email FROM GERAL..EmailEnviado ORDER BY ChaveOrigem"))
    End Sub

    <Fact>
    Public Sub NothingIsSentBeforeTheSendingHour()
        ' An hour of 24 is never reached, since the clock runs from 0 to 23. Nothing goes,
        ' whatever time the fact runs.
        Dim db = Preparar(fSmtp.Porta, "FiliaisSelecionadas", "1", "EmailAutomaticoHoraEnvio", "24",
                          "EmailAutomaticoAvisoVcto", "1", "EmailAutomaticoDiasAvisoVcto", "5", "EmailAutomaticoTextoAvisoVcto", "Aviso [Titulo]",
                          "EmailAutomaticoAposVcto", "1", "EmailAutomaticoDiasAposVcto", "999", "EmailAutomaticoTextoAposVcto", "Atraso [Titulo]")
        Titulos(db, fVcto, fAtraso)
        Assert.Empty(Processar(db))
        ' Nothing is recorded either, so the parcels stay eligible for the next pass.
        Assert.Empty(Linhas(db, "SELECT Controle FROM GERAL..EmailEnviado"))
        ' From hour 0 on, both go.
        Call New Commander().GravaEntradaPadrao("EmailAutomaticoHoraEnvio", "0", db)
        ' Parcel 500 is due soon and gets the notice text. Parcel 501 is overdue and gets the
        ' overdue text, in the same pass.
        Assert.Equal({"Atraso 501", "Aviso 500"}, Processar(db).Select(Function(m) Corpo(m)).OrderBy(Function(s) s).ToArray())
    End Sub

End Class
