' Sends delivery-proof e-mails for one branch. A four-part UNION query collects receipt events
' from CT-e, NF-e (including failed-delivery events), orders and NFC-e that have no EmailEnviado
' row yet, each with the customer's preferred address. For each row, an HTML template is taken
' from the branch record or built as a default; its placeholders are filled with origin labels,
' receiver or failure details and optional images, and the message goes out through the mail
' framework using the SMTP parameters passed in. Every attempt is logged to EmailEnviado, failed
' or not, and that log is what keeps an event from being selected again. The class fields
' fEnviarEmailCE and fEmailCEEmTeste gate the run and switch it to test delivery, and
' fTextoEmailCE holds the template; Option Compare Text makes string comparisons here, such as
' Select Case on Origem, ignore case.
Option Compare Text

Partial Public Class EmailAutomatico

    ''' <summary>
    ''' The branch name, legal name and document only fill template placeholders. The server, port,
    ''' user, password, sender and display values go straight to the send call. byCodigoFilial is
    ''' concatenated as a number into every branch filter.
    ''' </summary>
    Public Sub EnviarComprovanteEntrega(ByVal byCodigoFilial As Integer, ByVal byNomeFilial As String, ByVal byRazaoSocial As String, ByVal byDocumentoFilial As String, ByVal byServidor As String, ByVal bySSL As String, ByVal byTLS As String, ByVal byPorta As String, ByVal byUsuario As String, ByVal bySenha As String, ByVal byEmail As String, ByVal byEmailExibicao As String, ByVal byNomeExibicao As String, ByVal byEmailsTeste As String)
        '===Envio de email de Comprovante de Entrega CTe, NFe, NFC-e
        If fEnviarEmailCE = 1 Then

            ' Holds the pending events from the UNION query below, one row per
            ' MovimentoComprovanteEntrega Guid still to be mailed.
            Dim rsConhecimentos As New Recordset
            ' This one object is reused for every event to build the column and value list that
            ' Insert turns into the EmailEnviado INSERT text.
            Dim rsEnviado As New Recordset
            Dim rsTextoEmailCE As New Recordset
            ' Reopened per event to fetch the images: first from the Arquivo table, then from the
            ' older ImagemBase64 column if Arquivo has nothing.
            Dim rsArquivoTeste As New Recordset
            Dim vTextoHTML As String = ""
            Dim vEnviouEmail As String = ""
            Dim vErro As String = ""
            ' The CT-e part of the UNION. All four SELECTs must return the same columns in the
            ' same order, because the loop reads them by name from one recordset.
            Dim vSql = "SELECT MCE.Guid, ConhecimentoE.Controle As Controle, ConhecimentoE.Numero AS NumeroRegistro, Forcli.Nome, MCE.NomeRecebedor, MCE.DocRecebedor, MCE.DataHoraEntrega, MCE.ChaveEvento, MCE.Origem, "
            ' Picks one address per customer by type priority: NF-e first, then Comercial, then
            ' Financeiro, then any other type. A customer with only Financeiro and Comercial
            ' addresses gets the Comercial one.
            vSql = vSql & " (select top 1 email from Geral..Email where email.forcli = Forcli.Codigo order by Case Email.Tipo When 'NF-e' then 0 when 'Comercial' then 1 when 'Financeiro' then 2 else 3 end) as EmailEnvio, "
            vSql = vSql & " MCE.tpMotivo, MCE.xJustMotivo, MCE.nTentativa"
            vSql = vSql & " FROM MovimentoComprovanteEntrega AS MCE"
            ' Characters 26 to 34 of the 44-digit access key are the nine-digit document number,
            ' so a key whose positions 26 to 34 read 000001234 is matched to conhecimento number
            ' 1234.
            vSql = vSql & " LEFT JOIN ConhecimentoE ON ConhecimentoE.Numero = SUBSTRING(ChaveEvento,26 ,9)"
            ' The customer is whoever pays the freight: Tomador 0 to 4 selects remetente,
            ' expedidor, recebedor, destinatario or the separate TomadorOutros code. Any other
            ' value yields NULL and no customer.
            vSql = vSql & " LEFT JOIN Forcli ON CASE ConhecimentoE.Tomador "
            vSql = vSql & " WHEN 0 THEN ConhecimentoE.Remetente WHEN 1 THEN ConhecimentoE.Expedidor "
            vSql = vSql & " WHEN 2 THEN ConhecimentoE.Recebedor WHEN 3 THEN ConhecimentoE.Destinatario "
            vSql = vSql & " WHEN 4 THEN ConhecimentoE.TomadorOutros END = Forcli.Codigo"
            ' Only events with status 3 or 4 are mailed, and not those whose cancel status (NULL
            ' treated as 0) is 3 or 4. The same pair of filters repeats in every part.
            vSql = vSql & " WHERE MCE.StatusEvento IN (3,4)"
            vSql = vSql & " AND ISNULL(MCE.StatusCancelar, 0) NOT IN (3,4)"
            ' An event is skipped once any EmailEnviado row carries its Guid. Since failed sends
            ' are logged too, a failure is not retried by this query.
            vSql = vSql & " AND NOT EXISTS (SELECT 1 FROM EmailEnviado WHERE ChaveOrigemGuid = MCE.Guid)"
            ' Besides requiring at least one address, this drops rows whose LEFT JOIN found no
            ' customer, because a NULL Forcli.Codigo never matches.
            vSql = vSql & " AND EXISTS (Select 1 from Email WHERE Email.ForCli = Forcli.Codigo)"
            vSql = vSql & " AND MCE.Origem = 'CTe'"
            ' For CT-e, both the conhecimento and the event must belong to the branch.
            vSql = vSql & " AND ConhecimentoE.Filial = " & byCodigoFilial
            vSql = vSql & " AND MCE.Filial = " & byCodigoFilial
            ' UNION, not UNION ALL, so identical rows coming from two parts collapse into one.
            vSql = vSql & " UNION"
            vSql = vSql & " SELECT MCE.Guid, Movimento.Controle As Controle, Movimento.Nota AS NumeroRegistro, Forcli.Nome, MCE.NomeRecebedor, MCE.DocRecebedor, MCE.DataHoraEntrega, MCE.ChaveEvento, MCE.Origem, "
            vSql = vSql & " (select top 1 email from Geral..Email where email.forcli = Forcli.Codigo order by Case Email.Tipo When 'NF-e' then 0 when 'Comercial' then 1 when 'Financeiro' then 2 else 3 end) as EmailEnvio, "
            vSql = vSql & " MCE.tpMotivo, MCE.xJustMotivo, MCE.nTentativa"
            vSql = vSql & " FROM MovimentoComprovanteEntrega AS MCE"
            ' Matching on the key's number alone could hit notes with the same number in other
            ' series. The MovimentoNFe lookup narrows it to the Movimento whose stored key equals
            ' the event key.
            vSql = vSql & " LEFT JOIN Movimento ON Movimento.Nota = SUBSTRING(ChaveEvento,26 ,9) AND Movimento.Controle IN (SELECT Controle FROM MovimentoNFe WHERE MovimentoNFe.Chave = MCE.ChaveEvento)"
            vSql = vSql & " LEFT JOIN Forcli ON Movimento.Forcli = Forcli.Codigo"
            vSql = vSql & " WHERE MCE.StatusEvento IN (3,4)"
            vSql = vSql & " AND ISNULL(MCE.StatusCancelar, 0) NOT IN (3,4)"
            vSql = vSql & " AND NOT EXISTS (SELECT 1 FROM EmailEnviado WHERE ChaveOrigemGuid = MCE.Guid)"
            vSql = vSql & " AND EXISTS (Select 1 from Email WHERE Email.ForCli = Forcli.Codigo)"
            ' Failed-delivery NF-e events share this part, so they get the same customer and
            ' number lookup as normal NF-e receipts.
            vSql = vSql & " AND (MCE.Origem = 'NFe' OR MCE.Origem = 'NFeInsu')"
            vSql = vSql & " AND MCE.Filial = " & byCodigoFilial
            vSql = vSql & " UNION"
            ' The order part reports Movimento.Pedido as the number. Here ChaveEvento holds the
            ' order number rather than an access key.
            vSql = vSql & " SELECT MCE.Guid, Movimento.Controle As Controle, Movimento.Pedido AS NumeroRegistro, Forcli.Nome, MCE.NomeRecebedor, MCE.DocRecebedor, MCE.DataHoraEntrega, MCE.ChaveEvento, MCE.Origem, "
            vSql = vSql & " (select top 1 email from Geral..Email where email.forcli = Forcli.Codigo order by Case Email.Tipo When 'NF-e' then 0 when 'Comercial' then 1 when 'Financeiro' then 2 else 3 end) as EmailEnvio, "
            vSql = vSql & " MCE.tpMotivo, MCE.xJustMotivo, MCE.nTentativa"
            vSql = vSql & " FROM MovimentoComprovanteEntrega AS MCE "
            ' The order number is converted to text to compare it with ChaveEvento. The branch
            ' must also match, and INNER JOINs drop events with no order or customer.
            vSql = vSql & " INNER JOIN Movimento ON CONVERT(VARCHAR(20), Movimento.Pedido) = MCE.ChaveEvento AND Movimento.Filial = MCE.Filial"
            vSql = vSql & " INNER JOIN Forcli ON Forcli.Codigo = Movimento.Forcli"
            vSql = vSql & " WHERE MCE.StatusEvento IN (3,4)"
            vSql = vSql & " AND ISNULL(MCE.StatusCancelar, 0) NOT IN (3,4)"
            vSql = vSql & " AND NOT EXISTS (SELECT 1 FROM EmailEnviado WHERE ChaveOrigemGuid = MCE.Guid)"
            vSql = vSql & " AND EXISTS (Select 1 from Email WHERE Email.ForCli = Forcli.Codigo)"
            vSql = vSql & " AND MCE.Origem = 'Pedido'"
            vSql = vSql & " AND MCE.Filial = " & byCodigoFilial
            vSql = vSql & " UNION"
            ' The NFC-e part uses the same key-number and MovimentoNFe matching as the NF-e part.
            vSql = vSql & " SELECT MCE.Guid, Movimento.Controle As Controle, Movimento.Nota AS NumeroRegistro, Forcli.Nome, MCE.NomeRecebedor, MCE.DocRecebedor, MCE.DataHoraEntrega, MCE.ChaveEvento, MCE.Origem, "
            vSql = vSql & " (select top 1 email from Geral..Email where email.forcli = Forcli.Codigo order by Case Email.Tipo When 'NF-e' then 0 when 'Comercial' then 1 when 'Financeiro' then 2 else 3 end) as EmailEnvio, "
            vSql = vSql & " MCE.tpMotivo, MCE.xJustMotivo, MCE.nTentativa"
            vSql = vSql & " FROM MovimentoComprovanteEntrega AS MCE"
            vSql = vSql & " LEFT JOIN Movimento ON Movimento.Nota = SUBSTRING(ChaveEvento,26 ,9) AND Movimento.Controle IN (SELECT Controle FROM MovimentoNFe WHERE MovimentoNFe.Chave = MCE.ChaveEvento)"
            vSql = vSql & " LEFT JOIN Forcli ON Movimento.Forcli = Forcli.Codigo"
            vSql = vSql & " WHERE MCE.StatusEvento IN (3,4)"
            vSql = vSql & " AND ISNULL(MCE.StatusCancelar, 0) NOT IN (3,4)"
            vSql = vSql & " AND NOT EXISTS (SELECT 1 FROM EmailEnviado WHERE ChaveOrigemGuid = MCE.Guid)"
            vSql = vSql & " AND EXISTS (SELECT 1 FROM Email WHERE Email.ForCli = Forcli.Codigo)"
            vSql = vSql & " AND MCE.Origem = 'NFCe'"
            vSql = vSql & " AND MCE.Filial = " & byCodigoFilial
            rsConhecimentos.Open(vSql, db, False, 0, 10, 0, "")
            ' With no pending events, neither the template nor any mail is touched.
            If rsConhecimentos.EOF = False Then
                ' The branch's custom HTML template is read from the Filial table of the CRP0001
                ' database.
                rsTextoEmailCE.Open("SELECT HtmlEmailPersonalizadoCE FROM CRP0001..Filial WHERE Codigo = " & byCodigoFilial, db, False, 0, 10, 0, "")
                If rsTextoEmailCE.EOF = False Then
                    ' A NULL column becomes an empty string. If the branch row is missing, the
                    ' field keeps whatever value it held before this call.
                    fTextoEmailCE = fCommander.ValNull(rsTextoEmailCE("HtmlEmailPersonalizadoCE"), "")
                End If
                ' Builds the default template when none is set. Its placeholders are filled per
                ' event below; it has no {ImagemBase64} or {FilialRazaoSocial}, so those take
                ' effect only in a custom template.
                If fTextoEmailCE = "" Then
                    fTextoEmailCE = " <!DOCTYPE html Public '-//W3C//DTD XHTML 1.0 Transitional//EN' 'http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd'>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "    <head>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "        <meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8"" />" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "        <title>Comprovante de Entrega</title>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "    </head>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "    <body>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "        <table width=""98%"" border=""1"" cellspacing=""0"" cellpadding=""5"" align=""center"" bordercolor=""#000000"" bordercolordark=""#000000"" bordercolorlight=""#000000"">" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "            <tr>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                <td>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                    <strong> <p align=""center"" style=""font-size: 120%;"">Dados referente {TipoEntrega} {ModeloExRegistro}</p></strong>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                </td>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "            </tr>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "            <tr>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                <td height=""220"">" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                    <p><strong>Prezado Cliente,</strong></p>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                    <p><strong>Esta mensagem refere-se {TipoEntrega} de mercadoria.</strong></p>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                    <p style=""font-family: 'Courier New', Courier, monospace; font-size: 90%;"">" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                        <strong>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                            Empresa emissora............: &nbsp;{FilialNome} <br/>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                            CNPJ/CPF da Empresa Emissora: &nbsp;{FilialDocumento} <br/>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                        </strong>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                    </p>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                    <p style=""font-family: 'Courier New', Courier, monospace; font-size: 90%;"">" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                        <strong>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                            {ModeloAbrevSemRegistro} entregue.....: &nbsp;Nº{RegistroNumero}" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                            <br/>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                            Chave registro....: &nbsp;{RegistroChave}" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                            <br/>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                        </strong>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                    </p>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & vbTab & vbTab & vbTab & vbTab & vbTab & "<p style=""font-family: 'Courier New', Courier, monospace; font-size: 90%;"">" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                        <strong>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                            Recebedor...........: &nbsp;{NomeRecebedor}" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                            <br/>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                            Documento recebedor.: &nbsp;{DocumentoRecebedor}" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                            <br/>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                            Data/Hora entrega...: &nbsp;{DataHoraEntrega}" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                            <br/>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                        </strong>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                    </p>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                </td>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "            </tr>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "            <tr>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                <td align=""center"">" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                    <strong>Consulte no <a href=""{LinkConsulta}"">Portal Nacional {ModeloAbrevRegistro}</a> ou pela página da SEFAZ autorizadora. </strong>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                    <br/>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                </td>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "            </tr>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "        </table>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "        <table width=""98%"" border=""0"" cellspacing=""0"" cellpadding=""5"" align=""center"" bordercolor=""#000000"" bordercolordark=""#000000"" bordercolorlight=""#000000"" style=""font: Courier New, Courier, monospace; font-size: 80%;"">" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "            <tr>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                <td>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                    <p align=""left"">" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                        <i>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                            Sistema desenvolvido por Dranolix Softwares Corporativos." & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                            <br/>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                            Fone:(00)0000-0000 - <a href=""www.fornecedor.example""> www.fornecedor.example</a>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                        </i>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                    </p>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "                </td>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "            </tr>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "        </table>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "    </body>" & vbNewLine
                    fTextoEmailCE = fTextoEmailCE & "</html>" & vbNewLine
                End If
                ' Each event builds its own message, sends it and logs it before moving to the
                ' next row.
                Do While rsConhecimentos.EOF = False
                    ' Each case starts again from fTextoEmailCE, so no text carries over from the
                    ' previous event. The query limits Origem to these five values, so one case
                    ' always runs.
                    Select Case rsConhecimentos("Origem")
                        Case "Pedido"
                            ' Orders have no public portal, so the link target is left empty.
                            vTextoHTML = Replace(fTextoEmailCE, "{ModeloExRegistro}", "do Pedido", 1, -1, vbTextCompare)
                            vTextoHTML = Replace(vTextoHTML, "{ModeloAbrevRegistro}", "do Pedido", 1, -1, vbTextCompare)
                            vTextoHTML = Replace(vTextoHTML, "{ModeloAbrevSemRegistro}", "Pedido", 1, -1, vbTextCompare)
                            vTextoHTML = Replace(vTextoHTML, "{LinkConsulta}", "", 1, -1, vbTextCompare)
                            vTextoHTML = Replace(vTextoHTML, "{TipoEntrega}", "a entrega", 1, -1, vbTextCompare)
                        Case "NFe"
                            vTextoHTML = Replace(fTextoEmailCE, "{ModeloExRegistro}", "da Nota Fiscal Eletrônica", 1, -1, vbTextCompare)
                            vTextoHTML = Replace(vTextoHTML, "{ModeloAbrevRegistro}", "da NF-e", 1, -1, vbTextCompare)
                            vTextoHTML = Replace(vTextoHTML, "{ModeloAbrevSemRegistro}", "NF-e", 1, -1, vbTextCompare)
                            vTextoHTML = Replace(vTextoHTML, "{LinkConsulta}", "http://www.nfe.fazenda.gov.br/portal/consultaRecaptcha.aspx?tipoConsulta=completa&tipoConteudo=XbSeqxE8pl8=", 1, -1, vbTextCompare)
                            vTextoHTML = Replace(vTextoHTML, "{TipoEntrega}", "a entrega", 1, -1, vbTextCompare)
                        Case "CTe"
                            vTextoHTML = Replace(fTextoEmailCE, "{ModeloExRegistro}", "do Conhecimento de Transporte Eletrônico", 1, -1, vbTextCompare)
                            vTextoHTML = Replace(vTextoHTML, "{ModeloAbrevRegistro}", "do CT-e", 1, -1, vbTextCompare)
                            vTextoHTML = Replace(vTextoHTML, "{ModeloAbrevSemRegistro}", "CT-e", 1, -1, vbTextCompare)
                            vTextoHTML = Replace(vTextoHTML, "{LinkConsulta}", "https://www.cte.fazenda.gov.br/portal/consultaRecaptcha.aspx?tipoConsulta=resumo&tipoConteudo=cktLvUUKqh0=", 1, -1, vbTextCompare)
                            vTextoHTML = Replace(vTextoHTML, "{TipoEntrega}", "a entrega", 1, -1, vbTextCompare)
                        ' For a failed delivery the heading reads "Dados referente ao insucesso de
                        ' entrega da Nota Fiscal Eletrônica".
                        Case "NFeInsu"
                            vTextoHTML = Replace(fTextoEmailCE, "{ModeloExRegistro}", "da Nota Fiscal Eletrônica", 1, -1, vbTextCompare)
                            vTextoHTML = Replace(vTextoHTML, "{TipoEntrega}", "ao insucesso de entrega", 1, -1, vbTextCompare)
                            vTextoHTML = Replace(vTextoHTML, "{ModeloAbrevSemRegistro}", "NF-e", 1, -1, vbTextCompare)
                            vTextoHTML = Replace(vTextoHTML, "{ModeloAbrevRegistro}", "da NF-e", 1, -1, vbTextCompare)
                            vTextoHTML = Replace(vTextoHTML, "{LinkConsulta}", "http://www.nfe.fazenda.gov.br/portal/consultaRecaptcha.aspx?tipoConsulta=completa&tipoConteudo=XbSeqxE8pl8=", 1, -1, vbTextCompare)
                        Case "NFCe"
                            vTextoHTML = Replace(fTextoEmailCE, "{ModeloExRegistro}", "da Nota Fiscal de Consumidor Eletrônica", 1, -1, vbTextCompare)
                            vTextoHTML = Replace(vTextoHTML, "{ModeloAbrevSemRegistro}", "NFC-e", 1, -1, vbTextCompare)
                            vTextoHTML = Replace(vTextoHTML, "{ModeloAbrevRegistro}", "da NFC-e", 1, -1, vbTextCompare)
                            vTextoHTML = Replace(vTextoHTML, "{LinkConsulta}", "https://www.cte.fazenda.gov.br/portal/consultaRecaptcha.aspx?tipoConsulta=resumo&tipoConteudo=cktLvUUKqh0=", 1, -1, vbTextCompare)
                            vTextoHTML = Replace(vTextoHTML, "{TipoEntrega}", "a entrega", 1, -1, vbTextCompare)
                    End Select
                    ' Placeholders common to every origin. vbTextCompare matches them regardless
                    ' of case, so {filialnome} in a custom template is filled too.
                    vTextoHTML = Replace(vTextoHTML, "{FilialNome}", byNomeFilial, 1, -1, vbTextCompare)
                    vTextoHTML = Replace(vTextoHTML, "{FilialRazaoSocial}", byRazaoSocial, 1, -1, vbTextCompare)
                    vTextoHTML = Replace(vTextoHTML, "{FilialDocumento}", byDocumentoFilial, 1, -1, vbTextCompare)
                    vTextoHTML = Replace(vTextoHTML, "{RegistroNumero}", rsConhecimentos("NumeroRegistro"), 1, -1, vbTextCompare)
                    ' An order has no access key, since its ChaveEvento is the order number, so
                    ' the key line is left blank.
                    If rsConhecimentos("Origem") <> "Pedido" Then
                        vTextoHTML = Replace(vTextoHTML, "{RegistroChave}", rsConhecimentos("ChaveEvento"), 1, -1, vbTextCompare)
                    Else
                        vTextoHTML = Replace(vTextoHTML, "{RegistroChave}", "", 1, -1, vbTextCompare)
                    End If
                    ' For a failed delivery, the receiver line carries the failure reason and the
                    ' receiver document line is blanked.
                    If rsConhecimentos("Origem") <> "NFeInsu" Then
                        vTextoHTML = Replace(vTextoHTML, "{NomeRecebedor}", rsConhecimentos("NomeRecebedor"), 1, -1, vbTextCompare)
                        vTextoHTML = Replace(vTextoHTML, "{DocumentoRecebedor}", rsConhecimentos("DocRecebedor"), 1, -1, vbTextCompare)
                    Else
                        Dim vMotivoInsuSucesso As String = ""
                        ' Reason codes 1 to 4 map to fixed texts, and 4 appends the free-text
                        ' justification. Any other code leaves the reason empty.
                        Select Case rsConhecimentos("tpMotivo")
                            Case 1
                                vMotivoInsuSucesso = "Recebedor não encontrado"
                            Case 2
                                vMotivoInsuSucesso = "Recusa do recebedor"
                            Case 3
                                vMotivoInsuSucesso = "Endereço inexistente"
                            Case 4
                                vMotivoInsuSucesso = "Outros - " & rsConhecimentos("xJustMotivo")
                        End Select
                        ' With tpMotivo 4, xJustMotivo "Portão fechado" and nTentativa 2, the
                        ' receiver line becomes "Outros - Portão fechado - Tentativas: 2".
                        vMotivoInsuSucesso = vMotivoInsuSucesso & " - Tentativas: " & rsConhecimentos("nTentativa")
                        vTextoHTML = Replace(vTextoHTML, "{NomeRecebedor}", vMotivoInsuSucesso, 1, -1, vbTextCompare)
                        vTextoHTML = Replace(vTextoHTML, "{DocumentoRecebedor}", "", 1, -1, vbTextCompare)
                    End If

                    vTextoHTML = Replace(vTextoHTML, "{DataHoraEntrega}", Format(rsConhecimentos("DataHoraEntrega"), "dd/MM/yyy HH:mm"), 1, -1, vbTextCompare)
                    ' Images are looked up only when the template asks for them through
                    ' {ImagemBase64}.
                    If InStr(vTextoHTML, "{ImagemBase64}", vbTextCompare) > 0 Then

                        ' The full file path is built in SQL as the system path plus a fixed
                        ' folder plus the file name. A system path of C:\Sys\ and a file a.png
                        ' give C:\Sys\Arquivo\MovimentoComprovanteEntrega\a.png. The system path
                        ' must end with a backslash, since none is added. ModoNovo 1 marks these
                        ' rows.
                        vSql = "SELECT Arquivo, '" & Replace(fCommander.Caminho & "", "'", "''") & "Arquivo\MovimentoComprovanteEntrega\' + Arquivo Caminho, 1 ModoNovo"
                        vSql = vSql & " FROM Arquivo"
                        vSql = vSql & " WHERE Origem = 'MovimentoComprovanteEntrega'"
                        ' Single quotes in the key are doubled so the value stays inside the SQL
                        ' string literal.
                        vSql = vSql & " AND Chave = '" & Replace(rsConhecimentos("ChaveEvento") & "", "'", "''") & "'"
                        vSql = vSql & " ORDER BY Item ASC"
                        rsArquivoTeste.Open(vSql, db, True, 0, 10, 0, "")
                        '----Se não encontrar, verifica na tabela antiga
                        If rsArquivoTeste.EOF Then
                            ' The older storage keeps one already-encoded image on the event row
                            ' itself, marked with ModoNovo 0.
                            vSql = "SELECT ImagemBase64, 0 ModoNovo"
                            vSql = vSql & " FROM MovimentoComprovanteEntrega"
                            vSql = vSql & " WHERE Guid = '" & Replace(rsConhecimentos("GUID").ToString, "'", "''") & "'"
                            rsArquivoTeste.Open(vSql, db, True, 0, 10, 0, "")
                        End If
                        ' In new mode every file is appended in Item order.
                        Do While rsArquivoTeste.EOF = False
                            If rsArquivoTeste("ModoNovo") = 1 Then
                                If fCommander.ValNull(rsArquivoTeste("Caminho"), "") <> "" Then
                                    ' Every row except the last re-adds the placeholder after its
                                    ' image so the next image lands after it. With three files the
                                    ' text goes <img1>{ImagemBase64}, then
                                    ' <img1><img2>{ImagemBase64}, then <img1><img2><img3>.
                                    If rsArquivoTeste.AbsolutePosition <> rsArquivoTeste.RecordCount - 1 Then
                                        vTextoHTML = Replace(vTextoHTML, "{ImagemBase64}", "<img src=""data:image/png;base64, " & ConverterImagemParaBase64(rsArquivoTeste("Caminho")) & """ height=""400"" width=""550""/>{ImagemBase64}", 1, -1, vbTextCompare)
                                    Else
                                        vTextoHTML = Replace(vTextoHTML, "{ImagemBase64}", "<img src=""data:image/png;base64, " & ConverterImagemParaBase64(rsArquivoTeste("Caminho")) & """ height=""400"" width=""550""/>", 1, -1, vbTextCompare)
                                    End If
                                End If
                                rsArquivoTeste.MoveNext()
                            Else
                                ' The stored text is already base64, so it goes into the data URI
                                ' without reading any file.
                                vTextoHTML = Replace(vTextoHTML, "{ImagemBase64}", "<img src=""data:image/png;base64, " & rsArquivoTeste("ImagemBase64") & """ height=""400"" width=""550""/>", 1, -1, vbTextCompare)
                                rsArquivoTeste.MoveNext()
                            End If
                        Loop
                    End If

                    ' In test mode the message goes to the sender's own address with " - Teste" in
                    ' the subject. The log below still records the customer's address, so the
                    ' event counts as sent.
                    If fEmailCEEmTeste = 0 Then
                        vEnviouEmail = DranolixMailFramework.EnviarEmailDranolixMailKit(byServidor, byPorta, byUsuario, bySenha, byEmail, byEmailExibicao, byNomeExibicao, _
                                                                         "Comprovante de Entrega", vTextoHTML, rsConhecimentos("EmailEnvio"), "", "", True, byTLS, bySSL, "", vErro)
                    Else
                        vEnviouEmail = DranolixMailFramework.EnviarEmailDranolixMailKit(byServidor, byPorta, byUsuario, bySenha, byEmail, byEmailExibicao, byNomeExibicao, _
                                                                         "Comprovante de Entrega - Teste", vTextoHTML, byEmail, "", "", True, byTLS, bySSL, "", vErro)
                    End If
                    ' These calls build the EmailEnviado row. ChaveOrigemGuid is the value the
                    ' main query's NOT EXISTS checks.
                    rsEnviado.Add("", Nothing, Recordset.TP.Decimal_0)
                    rsEnviado.Add("TabelaOrigem", "MovimentoComprovanteEntrega", Recordset.TP.Texto_2)
                    rsEnviado.Add("ChaveOrigem", rsConhecimentos("Controle"), Recordset.TP.Texto_2)
                    rsEnviado.Add("ChaveOrigemGuid", rsConhecimentos("Guid").ToString, Recordset.TP.Texto_2)
                    rsEnviado.Add("Email", rsConhecimentos("EmailEnvio"), Recordset.TP.Texto_2)
                    rsEnviado.Add("Texto", "Envio do Comprovante de Entrega", Recordset.TP.Texto_2)
                    rsEnviado.Add("OrigemEnvio", "GeracaoComprovanteEntrega", Recordset.TP.Texto_2)
                    rsEnviado.Add("DataEnvio", "Getdate()", Recordset.TP.Inteiro_1)
                    ' The row is written whether or not the send succeeded; only the Erro text
                    ' differs, holding the error the send call returned through vErro.
                    If vEnviouEmail Then
                        rsEnviado.Add("Erro", "", Recordset.TP.Texto_2)
                    Else
                        rsEnviado.Add("Erro", vErro, Recordset.TP.Texto_2)
                    End If
                    ' fCommander adds the date and operator fields to the row before the INSERT
                    ' text is built.
                    fCommander.AtribuirDataOperador(rsEnviado)
                    db.Execute("INSERT INTO EmailEnviado " & rsEnviado.Insert(False))
                    ' Advancing only after the INSERT means each event is logged before the next
                    ' one is processed.
                    rsConhecimentos.MoveNext()
                Loop
            End If
        End If

    End Sub

End Class
