' Sends automatic emails from a service. The constructor reads the default settings once and keeps
' them in fields for the sending methods. Processa wraps IniciaProcesso so that an exception is
' only logged and the running flag is cleared. IniciaProcesso loops over every branch that has an
' email account and calls the per-branch senders with that branch's SMTP data, then sends NFe and
' MDFe emails once. EnviaEmailPontosFidelizacao fills a loyalty template for each due record and
' marks it sent (1) or failed (2). With Option Compare Text, string "=", "<>" and Select Case
' ignore case.
Option Compare Text

Imports CentralNFe.Net
Imports System.IO
Imports System.Security.Cryptography
Imports Mensageiro
Imports Mensageiro.Interop

Partial Public Class EmailAutomatico
    Private fProcessandoEvento As ProcessandoEvento
    Private db As Connection
    Private fCommander As Commander
    ''' <summary>
    ''' Guard against overlapping runs: IniciaProcesso sets it before the work and clears it at the
    ''' end, and Processa clears it if an exception escapes.
    ''' </summary>
    Private fRodando As Boolean
    ''' <summary>
    ''' Opened in the constructor on the Empresa table's TipoEmpresaConfiguracao column.
    ''' </summary>
    Private fTblRamoAtividade As RecordSet = New RecordSet
    Private fDataUlimaConsulta As String
    Private fRepositorio As String
    Private fFiliaisSelecionadas As String
    Private fEmalAutomaticoEmTeste As Integer
    ''' <summary>
    ''' Holds the configured initial due date, or 1900/01/01 when the setting is blank or still
    ''' shows the empty date mask.
    ''' </summary>
    Private fDataVctoIncial As Date
    Private fTextoDiaAniversario As String
    Private fTextoMesAniversario As String
    Private fTextoPosAniversario As String
    Private fTextoResgateCliente As String
    Private fEmailAutomaticoAvisoVcto As Integer
    Private fEmailAutomaticoDiasAvisoVcto As String
    Private fEmailAutomaticoTextoAvisoVcto As String
    Private fEmailAutomaticoAposVcto As Integer
    Private fEmailAutomaticoDiasAposVcto As String
    Private fEmailAutomaticoTextoAposVcto As String
    Private fEmailAutomaticoTipoEnvioEmail As String
    Private fDestacarTaxaBoleto As Integer
    Private fTipoContasTaxaBoleto As Integer
    Private fGravarEmailEnviadoNoHistoricoDeConatos As Integer
    Private fEnviarEmailParaOEmitente As Integer
    Private fEmailBoletoProcesso As Integer
    Private fEmailBoletoAvisoVencimento As Integer
    Private fEnviarEmailCE As Integer
    Private fTextoEmailCE As String
    Private fEmailCEEmTeste As Integer
    Private fNFE As NFE
    ''' <summary>
    ''' Taken from the EmailAutomaticoHoraEnvio setting, or 0 when that setting is null.
    ''' </summary>
    Private fHorarioMaximoParaEnviarEmail As Integer

    ''' <summary>
    ''' Reads every setting once when the object is built and keeps it in the fields that the
    ''' sending methods use. It also makes sure the XML repository folder exists and builds the NFE
    ''' helper that shares this connection and commander.
    ''' </summary>
    Public Sub New(byDB As Connection, byCommander As Commander)
        db = byDB
        fCommander = byCommander
        'CARREGA AS ENTRADAS PADRÕES Nº
        fTextoDiaAniversario = fCommander.ValNull(fCommander.BuscaEntradaPadrao("FidelizacaoEmailDiaAniversário", db), "")
        fTextoMesAniversario = fCommander.ValNull(fCommander.BuscaEntradaPadrao("FidelizacaoEmailMêsAniversário", db), "")
        fTextoPosAniversario = fCommander.ValNull(fCommander.BuscaEntradaPadrao("FidelizacaoEmailPósAniversário", db), "")
        fTextoResgateCliente = fCommander.ValNull(fCommander.BuscaEntradaPadrao("FidelizacaoEmailResgateCliente", db), "")
        ' Puts ';' around the stored list, so every branch code in it, including the first and
        ' last, has a ';' on both sides.
        fFiliaisSelecionadas = ";" & fCommander.BuscaEntradaPadrao("FiliaisSelecionadas", db) & ";"
        fEmalAutomaticoEmTeste = fCommander.ValNull(fCommander.BuscaEntradaPadrao("EmalAutomaticoEmTeste", db), "**")
        Dim l_Data As String = fCommander.BuscaEntradaPadrao("EmailAutomaticoDataVctoInicial", db)
        ' Both comparisons are always checked. Any other text is converted to a Date on
        ' assignment. For example, "__/__/____" or "" gives 1900/01/01.
        If l_Data <> "__/__/____" And l_Data <> "" Then : fDataVctoIncial = l_Data : Else : fDataVctoIncial = "1900/01/01" : End If
        fEmailAutomaticoAvisoVcto = fCommander.ValNull(fCommander.BuscaEntradaPadrao("EmailAutomaticoAvisoVcto", db), "**")
        fEmailAutomaticoDiasAvisoVcto = fCommander.ValNull(fCommander.BuscaEntradaPadrao("EmailAutomaticoDiasAvisoVcto", db), "")
        fEmailAutomaticoTextoAvisoVcto = fCommander.BuscaEntradaPadrao("EmailAutomaticoTextoAvisoVcto", db)
        fEmailAutomaticoAposVcto = fCommander.ValNull(fCommander.BuscaEntradaPadrao("EmailAutomaticoAposVcto", db), "**")
        fEmailAutomaticoDiasAposVcto = fCommander.ValNull(fCommander.BuscaEntradaPadrao("EmailAutomaticoDiasAposVcto", db), "")
        fEmailAutomaticoTextoAposVcto = fCommander.BuscaEntradaPadrao("EmailAutomaticoTextoAposVcto", db)
        fEmailAutomaticoTipoEnvioEmail = fCommander.ValNull(fCommander.BuscaEntradaPadrao("EmailAutomaticoTiposEnvio", db), "")
        fDestacarTaxaBoleto = fCommander.ValNull(fCommander.ValNull(fCommander.BuscaEntradaPadrao("EmpresaDestacarAcrescimoBoleto", db), "**"), "**")
        fTipoContasTaxaBoleto = fCommander.ValNull(fCommander.ValNull(fCommander.BuscaEntradaPadrao("BloquetoRemessaTipoContasAcrescimo", db), "**"), "**")
        fGravarEmailEnviadoNoHistoricoDeConatos = fCommander.ValNull(fCommander.BuscaEntradaPadrao("GravarEnvioDeEmailNoHistoricoDeContatos", db), "**")
        fEmailBoletoProcesso = fCommander.ValNull(fCommander.BuscaEntradaPadrao("EmailBoletoProcesso", db), "**")
        fEmailBoletoAvisoVencimento = fCommander.ValNull(fCommander.BuscaEntradaPadrao("EmailAutomaticoEnviarAvisoBoleto", db), "**")
        fEnviarEmailCE = fCommander.ValNull(fCommander.BuscaEntradaPadrao("CEImpressaoEmailEntregaCE", db), "**")
        fEmailCEEmTeste = fCommander.ValNull(fCommander.BuscaEntradaPadrao("EmailCEEmTeste", db), "**")
        ' The repository is the Repositorio subfolder of fCommander.Caminho, with a trailing
        ' backslash. It is also saved as the XMLRepositorio1 setting.
        fRepositorio = fCommander.Caminho & "\Repositorio" & "\"
        fCommander.GravaEntradaPadrao("XMLRepositorio1", fRepositorio, db)

        Try
            ' Any failure while checking or creating the folder is swallowed, so building the
            ' object goes on even if the folder is missing.
            If Not System.IO.Directory.Exists(fRepositorio) Then System.IO.Directory.CreateDirectory(fRepositorio)
        Catch ex As Exception
        End Try
        'coloquei por ser um campo obrigatório por maiores comentários ver o getXML da CentralNFe
        fTblRamoAtividade.Open("SELECT TipoEmpresaConfiguracao FROM Empresa", db)

        'Busca o horário em que o serviço se encerra
        fNFE = New CentralNFe.Net.NFE(fCommander, db)
        fHorarioMaximoParaEnviarEmail = fCommander.ValNull(fCommander.BuscaEntradaPadrao("EmailAutomaticoHoraEnvio", db), 0)
    End Sub


    ''' <summary>
    ''' Entry point for each service cycle. Without the Catch, an exception inside IniciaProcesso
    ''' would leave fRodando True, and every later call would skip all the work.
    ''' </summary>
    Public Sub Processa()
        'Código foi colocado aqui para envolver com um try catch e não parar o processamento do serviço
        Try
            IniciaProcesso()
        Catch ex As Exception
            fRodando = False
            Imprime("Catch do Processa: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs one full pass only if no pass is in progress. A call made while fRodando is True
    ''' returns at once and does nothing.
    ''' </summary>
    Public Sub IniciaProcesso()
        Dim l_IniciaProcesso As New RecordSet
        Dim l_Comando As String = ""
        Dim l_CodigoFilial As String = ""
        Dim l_NomeFilial As String = ""
        Dim l_RazaoSocial As String = ""
        Dim l_Documento As String = ""
        Dim l_Servidor As String = ""
        Dim l_SSL As Boolean = Nothing
        Dim l_TLS As Boolean = Nothing
        Dim l_Porta As String = ""
        Dim l_Usuario As String = ""
        Dim l_Senha As String = ""
        Dim l_Email As String = ""
        Dim l_EmailsTeste As String = ""
        Dim l_SempreMeEnviarCopia As Integer = 0
        'SQL SELECT Nº 1 SELECIONANDO AS FILIAIS QUE SERÁ FEITO AS VERIFICAÇÕES DE E-MAIL

        If Not fRodando Then
            ' Set before any query so that a second call that arrives during this pass is skipped.
            fRodando = True
            l_Comando = "SELECT Filial.Codigo, Filial.Nome, Filial.RazaoSocial, Filial.Documento, EmailConta.Servidor, EmailConta.SSL, EmailConta.TLS, EmailConta.Porta,"
            l_Comando = l_Comando & " EmailConta.Usuario, EmailConta.Senha, EmailConta.Email, TipoDocumento, EmailConta.SempreMeEnviarCopia"
            l_Comando = l_Comando & " FROM CRP0001.dbo.Filial AS Filial"
            ' The inner join keeps only branches whose ControleEmailConta matches an EmailConta
            ' row. A branch with no account gets no per-branch emails.
            l_Comando = l_Comando & " INNER JOIN GERAL..EmailConta ON Filial.ControleEmailConta = EmailConta.Controle"
            l_Comando = l_Comando & " ORDER BY Filial.Codigo ASC"
            l_IniciaProcesso.Open(l_Comando, db)
            l_SSL = Nothing
            l_TLS = Nothing
            While Not l_IniciaProcesso.EOF
                l_CodigoFilial = l_IniciaProcesso("Codigo")
                l_NomeFilial = l_IniciaProcesso("Nome")
                l_RazaoSocial = l_IniciaProcesso("RazaoSocial")
                l_Documento = l_IniciaProcesso("Documento")
                l_Servidor = l_IniciaProcesso("Servidor")
                ' The SSL and TLS columns become True only when they equal 1. Any other value
                ' gives False.
                If l_IniciaProcesso("SSL") = 1 Then
                    l_SSL = True
                Else
                    l_SSL = False
                End If
                If l_IniciaProcesso("TLS") = 1 Then
                    l_TLS = True
                Else
                    l_TLS = False
                End If
                l_Porta = l_IniciaProcesso("Porta")
                l_Usuario = l_IniciaProcesso("Usuario")
                l_Senha = l_IniciaProcesso("Senha")
                l_Email = l_IniciaProcesso("Email")
                l_SempreMeEnviarCopia = l_IniciaProcesso("SempreMeEnviarCopia")


                ' Every sender gets the current branch's account settings. A branch's emails are
                ' therefore sent through that branch's own account, in branch-code order.
                EnviaEmailPontosFidelizacao(l_CodigoFilial, l_NomeFilial, l_Servidor, l_SSL, l_TLS, l_Porta, l_Usuario, l_Senha, l_Email, l_Email, l_EmailsTeste, l_Email)
                EnviaEmailAvisoVcto(l_CodigoFilial, l_NomeFilial, l_RazaoSocial, l_Documento, l_Servidor, l_SSL, l_TLS, l_Porta, l_Usuario, l_Senha, l_Email, l_Email, l_EmailsTeste, l_Email, l_SempreMeEnviarCopia)
                EnviaEmailAposVcto(l_CodigoFilial, l_NomeFilial, l_RazaoSocial, l_Documento, l_Servidor, l_SSL, l_TLS, l_Porta, l_Usuario, l_Senha, l_Email, l_Email, l_EmailsTeste, l_Email, l_SempreMeEnviarCopia)
                EnviarComprovanteEntrega(l_CodigoFilial, l_NomeFilial, l_RazaoSocial, l_Documento, l_Servidor, l_SSL, l_TLS, l_Porta, l_Usuario, l_Senha, l_Email, l_Email, l_EmailsTeste, l_Email)
                EnviaEmailBoleto(l_CodigoFilial, l_NomeFilial, l_RazaoSocial, l_Documento, l_Servidor, l_SSL, l_TLS, l_Porta, l_Usuario, l_Senha, l_Email, l_Email, l_EmailsTeste, l_Email)
                l_IniciaProcesso.MoveNext()
            End While
            ' The recordset is closed only when State reports 1.
            If l_IniciaProcesso.State = 1 Then
                l_IniciaProcesso.Close()
            End If
            ' Runs once per pass, after all branches, with no branch arguments.
            EnviaEmailNFe()
            EnviaEmailMDFe()
            ' Cleared only when the pass ends normally. After an exception, Processa clears it
            ' instead.
            fRodando = False
        End If

    End Sub

    ''' <summary>
    ''' Sends loyalty-program emails for one branch. It runs only if a FidelizacaoConfig row has
    ''' EnviarEmailPontos = 1, and it handles points records that are not yet sent, belong to this
    ''' branch and became due today. Each record is updated after its attempt so that it is not
    ''' picked up again.
    ''' </summary>
    Public Sub EnviaEmailPontosFidelizacao(ByVal byCodigoFilial As Integer, ByVal byNomeFilial As String, ByVal byServidor As String, ByVal bySSL As String,
                    ByVal byTLS As String, ByVal byPorta As String, ByVal byUsuario As String, ByVal bySenha As String, ByVal byEmail As String, ByVal byEmailExibicao As String,
                    ByVal byNomeExibicao As String, ByVal byEmailsTeste As String)
        'DECLARA VARIÁVEL
        Dim l_Ponto As New RecordSet
        ' Reused for every record's UPDATE. Add("") is called before the fields on both the
        ' success and the failure path.
        Dim l_PontoAtualiza As New RecordSet
        Dim l_EmailConfig As New RecordSet
        Dim l_Comando As String
        ' Read after each send attempt as the failure text to store in DadosEnvio.
        Dim Msg As String = ""

        'FAZ SELECT PARA PEGAR ENVIAEMAILPONTOS PARA FAZER A VERIFICAÇÃO SE IRÁ ENVIAR EMAIL OU NÃO
        l_EmailConfig.Open("SELECT EnviarEmailPontos, TempoEnvioEmail, TextoEmail, TextoEmailCancelamento FROM DIVERSOS..FidelizacaoConfig WHERE ISNULL(EnviarEmailPontos,0) = 1", db)
        'VERIFICA SE NOSSA CONSULTA FOI OBTIDO TIRANDO AS FICHAS EM ABERTO
        If Not l_EmailConfig.EOF Then
            'VERIFICA SE NOSSO CAMPO ENVIAREMAILPONTOS É IGUAL A 1 SE FOR 1 ENTÃO IRA ENVIAR O EMAIL SE FOR 0 NÃO IRA ENVIAR O EMAIL
            If fCommander.ValNull(l_EmailConfig("EnviarEmailPontos"), 0) = 1 Then
                'DECLARA VARIÁVEL QUE É NOSSO RECORDSET
                Dim l_PontoForcli As New RecordSet
                'FAZ NOSSA SELECT NESTE CASO SEMPRE VAI SER COM MAIS DE 1 CLIENTE MULTICLIENTE
                l_Comando = "SELECT FidelizacaoPontos.Controle, FidelizacaoPontos.Historico, FidelizacaoPontos.DadosEnvio, FidelizacaoPontos.Acao, FidelizacaoPontos.Pontos, Forcli.Nome,"
                ' A client with several addresses gets only the first one when ordered by tipo.
                l_Comando = l_Comando & " (Select top 1 Email from Email where Forcli = FidelizacaoPontos.Forcli order by tipo) As Email, Forcli.DataNasc"
                l_Comando = l_Comando & " FROM DIVERSOS..FidelizacaoPontos as FidelizacaoPontos"
                l_Comando = l_Comando & " inner Join Forcli On FidelizacaoPontos.Forcli = Forcli.Codigo "
                l_Comando = l_Comando & " WHERE FidelizacaoPontos.EmailEnviado = 0"
                ' Skips clients with no address at all, so the subquery above always returns an
                ' address.
                l_Comando = l_Comando & " AND exists (Select 1 from Email where Forcli = FidelizacaoPontos.Forcli) "
                ' The branch code is joined into the SQL as a number.
                l_Comando = l_Comando & " AND  FidelizacaoPontos.FilialInclusao = " & byCodigoFilial
                ' TempoEnvioEmail is a delay in seconds. For example, with 3600 and Data at 10:00
                ' today, the record passes this test only after 11:00:00.
                l_Comando = l_Comando & " AND datediff(s,FidelizacaoPontos.Data, getdate()) > " & l_EmailConfig("TempoEnvioEmail")
                ' Only records that became due today, Data plus that delay, are picked up, comparing
                ' the yyyy.mm.dd form of both dates; one made shortly before midnight is sent after it.
                l_Comando = l_Comando & " AND convert(nvarchar(10), dateadd(s, " & l_EmailConfig("TempoEnvioEmail") & ", FidelizacaoPontos.Data), 102) = convert(nvarchar(10), getdate(), 102)"
                ' The result depends on EmailEnviado = 0, so records marked 1 or 2 below are never
                ' read again here.
                l_PontoForcli.Open(l_Comando, db)
                While Not l_PontoForcli.EOF = True
                    'DECLARA VARIÁVEL QUE IRA SOLICITAR ASSUNTO E O CORPO DO EMAIL
                    Dim l_TextoEmail As String
                    Dim l_PrimeiroNome() As String

                    'VERIFICA O VALOR COM LBL QUE FOI SOLICITADO
                    Select Case l_PontoForcli("Historico")
                        'CASO FOR DIA ANIVERSÁRIO
                        Case "Mensagem no Dia do Aniversário"
                            l_TextoEmail = fCommander.ValNull(fTextoDiaAniversario, "")
                            'CASO FOR MÊS ANIVERSÁRIO
                        Case "Mensagem no Mês do Aniversário"
                            l_TextoEmail = fCommander.ValNull(fTextoMesAniversario, "")
                            'CASO FOR PÓS ANIVERSÁRIO
                        Case "Mensagem Pós Aniversário"
                            l_TextoEmail = fCommander.ValNull(fTextoPosAniversario, "")
                            'CASO FOR RESGATE CLIENTE
                        Case "Resgate Cliente"
                            l_TextoEmail = fCommander.ValNull(fTextoResgateCliente, "")
                            'CASO FOR DEFAULT
                        Case Else
                            'SE FOR 1 É UM PEDIDO NORMAL DE PONTUAÇÃO E IRÁ ENVIAR
                            If l_PontoForcli("Acao") = 1 Then
                                ' Plain point records with Acao = 1 get the normal points text.
                                ' Any other Acao value, such as a reversal, gets the cancellation
                                ' text.
                                l_TextoEmail = l_EmailConfig("TextoEmail")
                                'SE NÃO FOR PONTUAÇÃO NORMAL SERÁ UM ESTORNO DE PONTOS OU UMA CANCELAMENTO DE UMA ENTREGA ONDE FOI ESTORNADO O PONTO
                            Else
                                l_TextoEmail = l_EmailConfig("TextoEmailCancelamento")
                            End If
                    End Select

                    'INICIALIZA COM A CORRETA PARA PODER FAZER A SUBSTITUIÇÃO DO PRIMEIRO NOME DO CLIENTE PARA MANTER PROFISSIONALISMO
                    'CASO EXISTA ALGUMA ALTERAÇÃO NESSE MODELO DE E-MAIL SERÁ NECESSÁRIO FAZER ALGUMA ALTERAÇÃO AQUI
                    l_PrimeiroNome = Split(l_PontoForcli("Nome"), " ")
                    'MONTA NOSSA MENSAGEM DO EMAIL FAZENDO AS PARAMETRIZAÇÃO DA NOSSA CONFIGURAÇÃO
                    l_TextoEmail = Replace(l_TextoEmail, "{NomeEmpresa}", byNomeFilial)
                    l_TextoEmail = Replace(l_TextoEmail, "{NomeCliente}", l_PrimeiroNome(0))
                    l_TextoEmail = Replace(l_TextoEmail, "{PONTOS}", l_PontoForcli("Pontos"))
                    ' Sends with the subject "Programa Fidelização" to the client's address, using
                    ' the branch account settings passed in. A True result takes the success path
                    ' below, and anything else takes the failure path.
                    If DranolixMailFramework.EnviarEmailDranolixMailKit(byServidor, byPorta, byUsuario, bySenha, byEmail, byEmailExibicao, byNomeExibicao, "Programa Fidelização", l_TextoEmail, l_PontoForcli("Email"), "", "", True, byTLS, bySSL, "", Msg) = True Then
                        l_PontoAtualiza.Add("")
                        ' A new send line goes in front of the earlier history, and the text is
                        ' cut to 4000 characters. For example, 3990 existing characters plus a new
                        ' line of about 60 characters drops about 50 characters from the oldest
                        ' end.
                        If Trim(l_PontoForcli("DadosEnvio")) = "" Then
                            l_PontoAtualiza.Add("DadosEnvio", Left("Data/Hora Envio: " & FormatDateTime(Now, DateFormat.GeneralDate) & " Email: " & l_PontoForcli("Email"), 4000), RecordSet.TP.Texto_2)
                        Else
                            l_PontoAtualiza.Add("DadosEnvio", Left("Data/Hora Envio: " & FormatDateTime(Now, DateFormat.GeneralDate) & " Email: " & l_PontoForcli("Email") & vbCrLf & l_PontoForcli("DadosEnvio"), 4000), RecordSet.TP.Texto_2)
                        End If
                        ' Setting 1 takes the record out of the EmailEnviado = 0 filter.
                        l_PontoAtualiza.Add("EmailEnviado", 1, RecordSet.TP.Inteiro_1)
                        ' The date and operator are set only when the send succeeds. The failure
                        ' update below does not call this.
                        fCommander.AtribuirDataOperador(l_PontoAtualiza)
                        db.Execute("UPDATE DIVERSOS..FidelizacaoPontos " & l_PontoAtualiza.Update(False) & "WHERE Controle = " & l_PontoForcli("Controle"))
                    Else
                        l_PontoAtualiza.Add("")
                        If Msg <> "" Then
                            l_PontoAtualiza.Add("DadosEnvio", Msg, RecordSet.TP.Texto_2)
                        End If
                        ' Setting 2 records the failure and also takes the record out of the = 0
                        ' filter, so this method does not retry a failed send.
                        l_PontoAtualiza.Add("EmailEnviado", 2, RecordSet.TP.Inteiro_1)
                        db.Execute("UPDATE DIVERSOS..FidelizacaoPontos " & l_PontoAtualiza.Update(False) & "WHERE Controle = " & l_PontoForcli("Controle"))
                    End If
                    ' Moves on to the next client whether this send succeeded or failed.
                    l_PontoForcli.MoveNext()
                End While
            End If
        End If
    End Sub

End Class
