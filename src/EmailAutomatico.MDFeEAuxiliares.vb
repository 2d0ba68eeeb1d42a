' Sends the XML and PDF of each pending MDF-e by email and records the outcome on the movement
' row. EnviaEmailMDFe may first run TesteEmailAutomatico, then loads recent unsent movements,
' builds the attachment paths, picks the filial's email account and sends. Each handled row gets
' EmailEnviado set to 1 on success or 2 on failure, with a line added to EmailHistorico. The
' remaining members build an HTML template, record a contact entry, convert a file to Base64 and
' append a dated log line. Option Compare Text makes string comparisons here, such as the tests
' against "", case-insensitive.
Option Compare Text

Imports CentralNFe.Net

Partial Public Class EmailAutomatico

    ''' <summary>
    ''' Processes every row returned by the pending-movement query in one pass; each row either gets
    ''' its EmailEnviado and EmailHistorico updated or, when its ControleEmailConta is zero, is left
    ''' untouched and stays pending.
    ''' </summary>
    Public Sub EnviaEmailMDFe()
        Dim EmailBoxSMPT As String = Nothing
        Dim Porta As String = Nothing
        Dim SSL As Boolean = Nothing
        Dim TLS As Boolean = Nothing
        Dim byUsuario As String = Nothing
        Dim bySenha As String = Nothing
        Dim byEmailDE As String = Nothing
        Dim byEmailRespostaPara As String = Nothing
        Dim byDeNome As String = Nothing
        Dim byEmailCopia As String = Nothing
        Dim byAssunto As String = Nothing
        Dim byMensagem As String = Nothing
        Dim byMSG As String = Nothing
        Dim byCaminhoArquivos As String = Nothing
        Dim byEmailEnvio As String = Nothing
        Dim byEmailAutorizado As String = Nothing
        Dim byAmbiente As Byte = Nothing
        Dim byControleEmailConta As Long = Nothing
        Dim byRSMovimentoMDFe As New Recordset
        Dim rsEmailConta As New Recordset
        Dim rsEmailContato As New Recordset
        Dim byRSPDVTerminal As New Recordset
        Dim rsClienteEmailContato As New Recordset

        Dim byCaminhoAnexos As String = ""
        Dim byAnexar As String = ""
        Dim bySQL As String = ""
        Dim byRetornoEmail As String = ""

        ' The test send runs only when a PDVTerminal row with pda = 1 exists; TesteEmailAutomatico
        ' then returns at once unless the stored entry contains "Enviar: ".
        byRSPDVTerminal.Open("select pda from PDVTerminal where pda = 1", db, True, 0, 10, 0, "")
        If Not byRSPDVTerminal.EOF Then
            Dim byFilialTeste As String = fCommander.BuscaEntradaPadrao("FilialTesteEnvioEmailAutomatico", db)
            TesteEmailAutomatico(byFilialTeste)
        End If

        bySQL = "SELECT MovimentoMDFe.Ambiente,MovimentoMDFe.Controle,MovimentoMDFe.EmailEnviado,MovimentoMDFe.NumeroMDFE AS MDFe,MovimentoMDFe.SerieMDFE AS Serie," & vbCrLf &
                    "                    MovimentoMDFe.Chave,MovimentoMDFe.Protocolo,Filial.Nome AS FilialNome,Filial.Documento AS FilialDocumento,Filial.ControleEmailConta,Filial.AssuntoEmail," & vbCrLf &
                    "                    Filial.HtmlEmailPersonalizado,MovimentoMDFe.DataMDFE,MovimentoMDFe.ProtocoloCancelar,ManifestoMDFE.Filial,MovimentoMDFe.EmailHistorico,Filial.Nome AS FilialNome,"
        ' FOR XML PATH('') joins the addresses as "<Email>a</Email><Email>b</Email>"; STUFF drops
        ' the first "<", and the three REPLACE calls turn "Email>a</Email><Email>b</Email>" into
        ' "Email>a,b</Email>", then "Email>a,b", then "a,b".
        bySQL += "(SELECT REPLACE(REPLACE(REPLACE(
                            STUFF((
                                SELECT Email 
                                FROM CRP0001..FilialEmailAutorizado
                                WHERE FilialEmailAutorizado.Filial = MovimentoMDFe.FilialMDFE
                                    AND FilialEmailAutorizado.Modelo = 'MDFe'
                                FOR XML PATH('')
                            ), 1, 1, ''), 
                        '</Email><Email>', ','), '</Email>',''), 'Email>','')
                    ) AS EmailAutorizado"
        ' Keeps only movements dated within the last seven days, with Status 3 or 4, DAMDFE = 3
        ' and EmailEnviado = 0, whose filial uses an account with EnviarEmailAutomaticoNFe = 1; a
        ' movement without a matching manifest and filial drops out through the inner join.
        bySQL += " FROM GERAL.DBO.MovimentoMDFe AS MovimentoMDFe
                    LEFT JOIN GERAL.DBO.ManifestoMDFE AS ManifestoMDFE ON ManifestoMDFE.Controle = MovimentoMDFe.ControleOriginal
                    INNER JOIN CRP0001.DBO.Filial AS Filial ON Filial.Codigo = ManifestoMDFE.Filial 
                    INNER JOIN GERAL..EmailConta  ON Filial.ControleEmailConta = EmailConta.Controle AND EnviarEmailAutomaticoNFe = 1
                    WHERE MovimentoMDFe.DataMDFE>= DATEADD(DAY, -7, GETDATE())
                      AND MovimentoMDFe.Status IN (3,4)
                      AND MovimentoMDFe.EmailEnviado = 0
                      AND MovimentoMDFe.DAMDFE = 3"
        ' Requires at least one non-empty authorized address, so the EmailAutorizado column is
        ' never NULL when it is read into a String below.
        bySQL += " AND EXISTS (
                          SELECT 1
                          FROM CRP0001..FilialEmailAutorizado FEA
                          WHERE FEA.Filial = MovimentoMDFe.FilialMDFE
                            AND FEA.Modelo = 'MDFe'
                            AND ISNULL(FEA.Email, '') <> ''
                      )"
        byRSMovimentoMDFe.Open(bySQL, db, True, 0, 10, 0, "")

        Do While Not byRSMovimentoMDFe.EOF

            ' The message is rebuilt for every row because the cancellation replace below edits
            ' it; otherwise the "Cancelada" wording would carry over to the next movement.
            byMensagem = "Segue em anexo arquivos referente a MDF Eletrônica." & "<BR>"
            byMensagem &= "________________________________________________________________" & "<BR>"
            byMensagem &= "Sistema desenvolvido por Dranolix Sistemas & Serviços Ltda." & "<BR>"
            byMensagem &= "Fone:(51)5550-0101 - www.dranolix.example"

            ' The folder is fRepositorio, then the SoNumeros result for the filial document, then
            ' "\" and DataMDFE formatted yyyy-MM, so a movement dated in March goes to a folder
            ' ending in "-03".
            byCaminhoArquivos = fRepositorio & fCommander.SoNumeros(byRSMovimentoMDFe("FilialDocumento"), "") & "\" & Format(byRSMovimentoMDFe("DataMDFE"), "yyyy-MM")

            byCaminhoAnexos = ""
            ' The string "1" converts to True in the If below, so the attachment block runs for
            ' every row.
            byAnexar = "1"

            byEmailAutorizado = byRSMovimentoMDFe("EmailAutorizado")

            If byRSMovimentoMDFe("ProtocoloCancelar") <> 0 Then
                byMensagem = byMensagem.Replace("Segue em anexo arquivos referente a MDF Eletrônica.", "Segue em anexo arquivos referente a MDF Eletrônica Cancelada.")
            End If

            If byAnexar Then
                Dim strCaminhoAnexar As String = "\MDF-e\"
                ' Or evaluates both File.Exists checks; SalvarNFE is called when either the PDF or
                ' the XML for the key is missing from the MDF-e folder.
                If Not System.IO.File.Exists(byCaminhoArquivos & strCaminhoAnexar & byRSMovimentoMDFe("Chave") & ".pdf") _
                Or Not System.IO.File.Exists(byCaminhoArquivos & strCaminhoAnexar & byRSMovimentoMDFe("Chave") & ".xml") _
                Then Call fNFE.SalvarNFE(byCaminhoArquivos & strCaminhoAnexar, byRSMovimentoMDFe("Controle"), False)
                ' Attachments form a vbCrLf-separated list that begins with a leading vbCrLf, XML
                ' first and PDF second.
                byCaminhoAnexos &= vbCrLf & byCaminhoArquivos & strCaminhoAnexar & byRSMovimentoMDFe("Chave") & ".xml"
                byCaminhoAnexos &= vbCrLf & byCaminhoArquivos & strCaminhoAnexar & byRSMovimentoMDFe("Chave") & ".pdf"
            End If

            byAmbiente = byRSMovimentoMDFe("Ambiente")
            byControleEmailConta = byRSMovimentoMDFe("ControleEmailConta")
            ' A zero account control skips all sending and updating, so the row is read again on
            ' later runs while it stays within the seven-day window.
            If byControleEmailConta <> 0 Then

                ' In ambiente 1, an empty authorized list marks the row as failed (2) with an
                ' explanatory history; Left caps the text at 4000 characters.
                If byAmbiente = 1 And byEmailAutorizado = "" Then
                    rsEmailContato.Add("", Nothing, Recordset.TP.Decimal_0)
                    rsEmailContato.Add("EmailEnviado", 2, Recordset.TP.Inteiro_1)
                    rsEmailContato.Add("EmailHistorico", Left("E-mail não encontrado para nota [" & byRSMovimentoMDFe("MDFe") & "], chave [" & byRSMovimentoMDFe("Chave") & "]. " & "Controle: " & byControleEmailConta, 4000), Recordset.TP.Texto_2)
                    fCommander.AtribuirDataOperador(rsEmailContato)
                    db.Execute("UPDATE GERAL.DBO.MovimentoMDFE " & rsEmailContato.Update(False) & " WHERE MovimentoMDFE.Controle = " & byRSMovimentoMDFe("Controle"))
                Else


                    ' ORDER BY Padrao DESC puts rows flagged Padrao first, and only the first row
                    ' of the result is read.
                    bySQL = "SELECT EmailConta.*, isnull(Operador.Nome,'(NF-e) Não Responder') AS NomeOperador, SempreMeEnviarCopia"
                    bySQL &= " FROM EmailConta"
                    bySQL &= " LEFT JOIN Operador ON Operador.Codigo = EmailConta.Operador"
                    bySQL &= " WHERE Controle = " & byControleEmailConta
                    bySQL &= " ORDER BY Padrao DESC"

                    rsEmailConta.Open(bySQL, db, True, 0, 10, 0, "")

                    ' Exit Sub ends the whole method, so any movements after this one are not
                    ' handled in this run and stay at EmailEnviado = 0.
                    If rsEmailConta.EOF Then
                        byMSG = "Conta de e-mail não encontrada para operador. Controle: " & byControleEmailConta
                        fNFE.Imprime(byMSG, 0, 0, True, False, False, 0)
                        Exit Sub
                    End If

                    ' When the account asks for a copy to itself, its own address is passed as the
                    ' copy recipient; otherwise an empty string is passed.
                    If fCommander.ValNull(rsEmailConta("SempreMeEnviarCopia"), 0) = 1 Then
                        byEmailCopia = Trim(rsEmailConta("Email"))
                    Else
                        byEmailCopia = ""
                    End If

                    EmailBoxSMPT = rsEmailConta("Servidor")
                    ' Each flag is True only when the column equals 1; any other value disables
                    ' it.
                    SSL = (rsEmailConta("SSL") = 1)
                    TLS = (rsEmailConta("TLS") = 1)
                    Porta = rsEmailConta("Porta")
                    byUsuario = rsEmailConta("Usuario")
                    bySenha = rsEmailConta("Senha")
                    byEmailDE = rsEmailConta("Email")
                    ' Sender and reply-to are both the account address, while the display name is
                    ' the filial name.
                    byEmailRespostaPara = rsEmailConta("Email")
                    byDeNome = byRSMovimentoMDFe("FilialNome")
                    byEmailEnvio = rsEmailConta("Email")
                    byAssunto = "MDF-e " & byRSMovimentoMDFe("FilialNome")

                    ' In ambiente 2 the message goes only to the account's own address instead of
                    ' the authorized list.
                    If byAmbiente = 2 Then byEmailAutorizado = byEmailEnvio
                    If byEmailAutorizado <> "" Then
                        Try
                            ' Strips both the literal words "vbCrLf", "vbCr" and "vbLf" and the
                            ' real line-break characters, case-insensitively; removing vbCrLf
                            ' before vbCr and vbLf deletes each pair in one step.
                            byEmailAutorizado = Replace(byEmailAutorizado, "vbCrLf", "", , , vbTextCompare)
                            byEmailAutorizado = Replace(byEmailAutorizado, vbCrLf, "", , , vbTextCompare)
                            byEmailAutorizado = Replace(byEmailAutorizado, "vbCr", "", , , vbTextCompare)
                            byEmailAutorizado = Replace(byEmailAutorizado, vbCr, "", , , vbTextCompare)
                            byEmailAutorizado = Replace(byEmailAutorizado, "vbLf", "", , , vbTextCompare)
                            byEmailAutorizado = Replace(byEmailAutorizado, vbLf, "", , , vbTextCompare)
                            ' The call returns True on success; byRetornoEmail is read afterwards
                            ' as the error text. The account's CC column is passed as an extra
                            ' recipient, with "" used when it is null.
                            If DranolixMailFramework.EnviarEmailDranolixMailKit(EmailBoxSMPT, Porta, byUsuario, bySenha, byEmailDE, byEmailRespostaPara, byDeNome, byAssunto, byMensagem, byEmailAutorizado, fCommander.ValNull(rsEmailConta("CC"), ""), byEmailCopia, True, TLS, SSL, byCaminhoAnexos, byRetornoEmail) Then

                                rsEmailContato.Add("", Nothing, Recordset.TP.Decimal_0)
                                rsEmailContato.Add("EmailEnviado", 1, Recordset.TP.Inteiro_1)
                                ' New history lines go on top, and Left keeps the first 4000
                                ' characters, so the oldest entries are the ones cut off.
                                If Trim(DranolixHelpers.ValNull(byRSMovimentoMDFe("EmailHistorico"), "")) = "" Then
                                    rsEmailContato.Add("EmailHistorico", Left("Automático - Data/Hora Envio: " & FormatDateTime(Now, DateFormat.GeneralDate) & " Email: " & byEmailAutorizado, 4000), Recordset.TP.Texto_2)
                                Else
                                    rsEmailContato.Add("EmailHistorico", Left("Automático - Data/Hora Envio: " & FormatDateTime(Now, DateFormat.GeneralDate) & " Email: " & byEmailAutorizado & vbCrLf & byRSMovimentoMDFe("EmailHistorico"), 4000), Recordset.TP.Texto_2)
                                End If
                                fCommander.AtribuirDataOperador(rsEmailContato)
                                db.Execute("UPDATE GERAL.DBO.MovimentoMDFE " & rsEmailContato.Update(False) & " WHERE MovimentoMDFE.Controle = " & byRSMovimentoMDFe("Controle"))

                            Else
                                ' A False return marks the row failed (2), puts the error above
                                ' the old history and also reports it through fNFE.Imprime with
                                ' the movement's Controle.
                                rsEmailContato.Add("", Nothing, Recordset.TP.Decimal_0)
                                rsEmailContato.Add("EmailEnviado", 2, Recordset.TP.Inteiro_1)
                                rsEmailContato.Add("EmailHistorico", Left("Automático - Erro no envio de e-mail. Erro: " & byRetornoEmail & vbCrLf & DranolixHelpers.ValNull(byRSMovimentoMDFe("EmailHistorico"), ""), 4000), Recordset.TP.Texto_2)
                                fCommander.AtribuirDataOperador(rsEmailContato)
                                db.Execute("UPDATE GERAL.DBO.MovimentoMDFE " & rsEmailContato.Update(False) & " WHERE MovimentoMDFE.Controle = " & byRSMovimentoMDFe("Controle"))
                                byMSG = "Não foi possível enviar e-mail para [" & byEmailAutorizado & "]." & vbCrLf & byRetornoEmail
                                Call fNFE.Imprime(byMSG, byRSMovimentoMDFe("Controle"), 0, False, True, True, 0)
                            End If

                        Catch Ex As Exception
                            ' An exception is recorded the same way as a failed send, using
                            ' Ex.Message, and the loop moves on to the next movement.
                            rsEmailContato.Add("", Nothing, Recordset.TP.Decimal_0)
                            rsEmailContato.Add("EmailEnviado", 2, Recordset.TP.Inteiro_1)
                            rsEmailContato.Add("EmailHistorico", Left("Automático - Erro no envio de e-mail. Erro: " & Ex.Message & vbCrLf & DranolixHelpers.ValNull(byRSMovimentoMDFe("EmailHistorico"), ""), 4000), Recordset.TP.Texto_2)
                            fCommander.AtribuirDataOperador(rsEmailContato)
                            db.Execute("UPDATE GERAL.DBO.MovimentoMDFE " & rsEmailContato.Update(False) & " WHERE MovimentoMDFE.Controle = " & byRSMovimentoMDFe("Controle"))
                            byMSG = "Não foi possível enviar e-mail para [" & byEmailAutorizado & "]. Erro: " & Ex.Message
                            Call fNFE.Imprime(byMSG, byRSMovimentoMDFe("Controle"), 0, False, True, True, 0)
                        End Try

                    Else
                        ' Reached when the list is empty outside ambiente 1; in ambiente 2 this
                        ' happens when the account's own address is empty. The history is re-read
                        ' from the table for this Controle.
                        rsClienteEmailContato.Open("SELECT EmailHistorico FROM MovimentoMDFE WHERE Controle = " & byRSMovimentoMDFe("Controle"), db, True, 0, 10, 0, "")
                        rsEmailContato.Add("", Nothing, Recordset.TP.Decimal_0)
                        rsEmailContato.Add("EmailEnviado", 2, Recordset.TP.Inteiro_1)
                        rsEmailContato.Add("EmailHistorico", Left("Automático - Não foi encontrado e-mail para cliente." & vbCrLf & fCommander.ValNull(rsClienteEmailContato("EmailHistorico"), ""), 4000), Recordset.TP.Texto_2)
                        fCommander.AtribuirDataOperador(rsEmailContato)
                        db.Execute("UPDATE GERAL.DBO.MovimentoMDFE " & rsEmailContato.Update(False) & " WHERE MovimentoMDFE.Controle = " & byRSMovimentoMDFe("Controle"))
                    End If

                End If
            End If

            ' MoveNext must stay the last step of the loop; every branch reaches it except the
            ' Exit Sub above.
            byRSMovimentoMDFe.MoveNext()

        Loop

    End Sub

    ''' <summary>
    ''' Returns bracketed placeholders [NUMERONOTA] and [SERIE], which this method does not fill.
    ''' </summary>
    Public Function AssuntoPadrao() As String
        Return "Arquivo XML e PDF, referente a NF-e [NUMERONOTA], Série [SERIE]"
    End Function

    'Método referente a elaboração do padrão de envio de e-mail, substituindo a mensagem padrão do sistema.
    Public Function MensagemPadrao(byNFSeLayout As Integer, byAmbiente As Integer) As String
        ' Builds the HTML as one string and returns it with its brace placeholders, such as
        ' {emissorRazaoSocial} and {nfeChaveIdentificacao}, still unfilled.
        Dim byHTML As String = ""

        byHTML = "<!DOCTYPE html PUBLIC '-//W3C//DTD XHTML 1.0 Transitional//EN' 'http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd'>"
        byHTML = byHTML & "<html Then xmlns='http://www.w3.org/1999/xhtml'>"
        byHTML = byHTML & "<head>"
        byHTML = byHTML & "<meta http-equiv='Content-Type' content='text/html; charset=utf-8' />"
        byHTML = byHTML & "<title>Nfe</title>"
        byHTML = byHTML & "</head>"
        byHTML = byHTML & "<body>"
        byHTML = byHTML & "<table width='98%' border='1' cellspacing='0' cellpadding='5' align='center' bordercolor='#000000' bordercolordark='#000000' bordercolorlight='#000000'>"
        byHTML = byHTML & "  <tr>"
        byHTML = byHTML & "<td><strong>"
        byHTML = byHTML & "<p align='center' style=""font-size:120%"">Segue em anexo o arquivo XML{DocumentosAEnviar} referente a Nota Fiscal Eletrônica</p></strong></td>"
        byHTML = byHTML & "  </tr>"
        byHTML = byHTML & "  <tr>"
        byHTML = byHTML & "    <td height='220'><p><strong>Prezado Cliente,</strong></p>"
        byHTML = byHTML & "      <p><strong>Esta mensagem refere-se a Nota Fiscal Eletrônica.</strong></p>"
        byHTML = byHTML & "    <p style=""font-family:'Courier New', Courier, monospace;font-size:90%""><strong>"
        byHTML = byHTML & "    Empresa emissora da NF-e.....: &nbsp;{emissorRazaoSocial}"
        byHTML = byHTML & "    <br />"
        byHTML = byHTML & "    CNPJ/CPF da Empresa Emissora.: &nbsp;{emissorDocumento}"
        byHTML = byHTML & "    <br />"
        byHTML = byHTML & "    </strong></p>"
        byHTML = byHTML & "    <p style=""font-family:'Courier New', Courier, monospace;font-size:90%""><strong>"
        byHTML = byHTML & "    Empresa destacada na NF-e....: &nbsp;{destinatarioRazaoSocial}"
        byHTML = byHTML & "    <br />"
        byHTML = byHTML & "    CNPJ/CPF da Empresa destacada: &nbsp;{destinatarioDocumento}"
        byHTML = byHTML & "    <br />"
        byHTML = byHTML & "    Número da NF-e...............: &nbsp;{nfeNumero} &nbsp;&nbsp;Série: &nbsp; {nfeSerie}"
        byHTML = byHTML & "    <br />"
        byHTML = byHTML & "    Chave de Identificação.......: &nbsp;{nfeChaveIdentificacao}"
        ' Layout 8 leaves out the protocol line; every other layout value shows {nfeProtocolo}.
        If byNFSeLayout <> 8 Then
            byHTML = byHTML & "    <br />"
            byHTML = byHTML & "    Protocolo....................: &nbsp;{nfeProtocolo}"
        End If
        byHTML = byHTML & "    </strong></p>"
        byHTML = byHTML & "    </td>"
        byHTML = byHTML & "  </tr>"
        byHTML = byHTML & "  <tr>"
        If byNFSeLayout = 8 Then
            Dim byLinkConsulta As String
            ' For layout 8, ambiente 1 links to the production NFS-e consultation host and any
            ' other value links to the restricted-production host, both carrying the key
            ' placeholder.
            If byAmbiente = 1 Then
                byLinkConsulta = "https://www.nfse.gov.br/ConsultaPublica/?tpc=1&chave={nfeChaveIdentificacao}"
            Else
                byLinkConsulta = "https://www.producaorestrita.nfse.gov.br/ConsultaPublica/?tpc=1&chave={nfeChaveIdentificacao}"
            End If
            byHTML = byHTML & "    <td align='center'><strong>Consulte no <a href='" & byLinkConsulta & "'>Portal Nacional da NFS-e</a></strong>"
        Else
            byHTML = byHTML & "    <td align='center'><strong>Consulte no <a href='http://www.nfe.fazenda.gov.br/portal/consultaRecaptcha.aspx?tipoConsulta=completa&tipoConteudo=XbSeqxE8pl8='>Portal Nacional da NF-e</a> ou pela página da SEFAZ autorizadora. </strong>"
        End If
        byHTML = byHTML & "    <br />"
        byHTML = byHTML & "    </td>"
        byHTML = byHTML & "  </tr>"
        byHTML = byHTML & "</table>"
        ' A second table without borders holds the footer in a smaller font.
        byHTML = byHTML & "<table width='98%' border='0' cellspacing='0' cellpadding='5' align='center' bordercolor='#000000' bordercolordark='#000000' bordercolorlight='#000000' style=""font:'Courier New', Courier, monospace;font-size:80%"">"
        byHTML = byHTML & "  <tr>"
        byHTML = byHTML & "    <td>"
        byHTML = byHTML & "   <p align='left'><i>"
        byHTML = byHTML & "      Sistema desenvolvido por Dranolix Softwares Corporativos."
        byHTML = byHTML & "        <br />"
        byHTML = byHTML & "        Fone:(51)5550-0102 - <a href='www.dranolix.example'> www.dranolix.example</a>"
        byHTML = byHTML & "     </i></p>"
        byHTML = byHTML & "    </td>"
        byHTML = byHTML & "  </tr>"
        byHTML = byHTML & " </table>"
        byHTML = byHTML & "</body>"
        byHTML = byHTML & "</html>"

        Return byHTML
    End Function

    ''' <summary>
    ''' Expects byDados shaped as "Enviar: &lt;filial&gt;-&lt;addresses&gt;". For "Enviar:
    ''' 12-a@x-y.com", the prefix is removed and Split with a limit of 2 gives "12" and "a@x-y.com",
    ''' so hyphens after the first stay in the address.
    ''' </summary>
    Public Sub TesteEmailAutomatico(byDados As String)
        Dim bySQL As String = ""
        Dim byDadosSplit() As String
        Dim byRSFilial As New Recordset
        Dim byRetorno As String = ""
        Dim byMsgRetornoEnvio As String = ""
        Dim bySSL As Boolean
        Dim byTLS As Boolean

        Try
            ' InStr with vbTextCompare matches the prefix in any letter case; without it the
            ' method does nothing.
            If InStr(byDados, "Enviar: ", vbTextCompare) = 0 Then Exit Sub
            byDadosSplit = Split(Replace(byDados, "Enviar: ", "", , , vbTextCompare), "-", 2, vbTextCompare)
            bySQL = "SELECT EmailConta.*, Filial.Nome AS FilialNome, ISNULL(Operador.Nome,'(NF-e) Não Responder') AS NomeOperador"
            bySQL = bySQL & " FROM CRP0001..Filial Filial"
            bySQL = bySQL & " INNER JOIN EmailConta ON EmailConta.Controle = Filial.ControleEmailConta"
            bySQL = bySQL & " LEFT JOIN Operador ON Operador.CODIGO = EmailConta.Operador"
            ' Val then CLng turns the first part into the filial code; for example, " 12 " becomes
            ' 12.
            bySQL = bySQL & " WHERE Filial.Codigo = " & CLng(Val(Trim(byDadosSplit(0))))
            byRSFilial.Open(bySQL, db, True, 0, 10, 0, "")

            If Not byRSFilial.EOF Then
                ' The SSL and TLS columns are converted directly to Boolean.
                bySSL = byRSFilial("SSL")
                byTLS = byRSFilial("TLS")

                ' The Boolean result is stored in a String, so byRetorno becomes "True" or "False"
                ' before the returned message is appended below.
                byRetorno = DranolixMailFramework.EnviarEmailDranolixMailKit(byRSFilial("Servidor"),
                                                                               byRSFilial("Porta"),
                                                                               byRSFilial("Usuario"),
                                                                               byRSFilial("Senha"),
                                                                               byRSFilial("Email"),
                                                                               byRSFilial("Email"),
                                                                               byRSFilial("FilialNome"),
                                                                               "Teste de envio do e-mail automático",
                                                                               "Teste de envio do e-mail automático.",
                                                                               Trim(byDadosSplit(1)),
                                                                               fCommander.ValNull(byRSFilial("CC"), ""),
                                                                               "", True,
                                                                               byTLS,
                                                                               bySSL,
                                                                               "", byMsgRetornoEnvio)

                ' For example, a failed send yields "False - " followed by the text returned in
                ' byMsgRetornoEnvio.
                byRetorno = byRetorno & " - " & byMsgRetornoEnvio
            Else
                byRetorno = "Conta de e-mail não encontrada para Filial."
            End If
        Catch ex As Exception
            ' A missing "-" in byDados makes byDadosSplit(1) throw, so that case also ends here,
            ' with the exception message saved as the result.
            byRetorno = "Retorno envio: Problema na sub de envio." & vbCrLf & ex.Message
        End Try

        ' The result is written under the same key that EnviaEmailMDFe reads, prefixed with
        ' "Retorno envio: ", which does not contain the "Enviar: " trigger.
        Call fCommander.GravaEntradaPadrao("FilialTesteEnvioEmailAutomatico", "Retorno envio: " & byRetorno, db, 0)
    End Sub

    ''' <summary>
    ''' Writes nothing unless fGravarEmailEnviadoNoHistoricoDeConatos is nonzero.
    ''' </summary>
    Private Sub GravaHistoricoContato(byControleOrigem As Long, byForcli As Long, byDescricao As String, byObs As String)
        Dim byRS As New Recordset
        If fGravarEmailEnviadoNoHistoricoDeConatos <> 0 Then
            byRS.Add("", Nothing, Recordset.TP.Decimal_0)
            byRS.Add("Forcli", byForcli, Recordset.TP.Texto_2)
            ' Data holds only the day, as yyyy-MM-dd text, while DataInclusao keeps the full
            ' current time.
            byRS.Add("Data", Format(Now, "yyyy-MM-dd"), Recordset.TP.Data_Hora_3)
            byRS.Add("DataInclusao", Now, Recordset.TP.Data_Hora_3)
            ' String.Replace is case-sensitive regardless of Option Compare, so only the exact
            ' lowercase "<br>" becomes a space.
            byRS.Add("Descricao", byDescricao.Replace("<br>", " "), Recordset.TP.Texto_2)
            byRS.Add("Status", 0, Recordset.TP.Inteiro_1)
            byRS.Add("Tipo", "", Recordset.TP.Texto_2)
            byRS.Add("ControleOrigem", byControleOrigem, Recordset.TP.Inteiro_1)
            ' Obs is cut to its first 50 characters.
            byRS.Add("Obs", Left(byObs, 50), Recordset.TP.Texto_2)
            fCommander.AtribuirDataOperador(byRS)
            ' The record is passed together with the table name ForcliContatos and
            ' fCommander.IDTerminal.
            db.Execute("ForcliContatos", byRS, fCommander.IDTerminal, "", True)
        End If
    End Sub

    'Função para transformar arquivo para Base64.
    Public Function ConverterImagemParaBase64(byCaminhoImagem As String) As String
        ' Reads the whole file into memory with no exception handling, so a missing or locked file
        ' throws to the caller; Base64 turns every 3 bytes into 4 characters.
        Dim byBytes() As Byte = System.IO.File.ReadAllBytes(byCaminhoImagem)
        Return Convert.ToBase64String(byBytes)
    End Function

    Private Sub Imprime(ByRef byMSG As String)
        ' FreeFile supplies an unused file number; the FileClose before FileOpen closes anything
        ' left open under that number.
        Dim byFile As Integer = FreeFile()
        Try
            FileClose(byFile)
            ' Appends to a per-day file "EmailAutomatico yyyy-MM-dd.txt" in the log folder under
            ' the application directory, opened shared so other writers are not blocked.
            FileOpen(byFile, My.Application.Info.DirectoryPath & "\log\EmailAutomatico " & Format(Today, "yyyy-MM-dd") & ".txt", OpenMode.Append, OpenAccess.ReadWrite, OpenShare.Shared)
            PrintLine(byFile, "(" & TimeOfDay & ") " & byMSG)
            FileClose(byFile)
        Catch ex As Exception
            ' Errors only close the file and are otherwise swallowed, so logging never throws to
            ' the caller.
            FileClose(byFile)
        End Try
    End Sub

End Class
