' Sends automatic due-date reminder emails for the open receivable parcels of one filial,
' attaching boleto PDFs found in the repository folder. EnviaEmailAvisoVcto first fills the work
' table TEMPTabelaTitulosEnvioEmail with parcels due within the configured day window. It then
' walks that table by client and adjusted due date, building each body from the template
' fEmailAutomaticoTextoAvisoVcto. If the template has both [INICIO_TITULO] and [FIM_TITULO]
' markers, the block between them is repeated per parcel inside one email with a total; otherwise
' each parcel gets its own email. Each send writes EmailEnviado rows, and the first query reads
' those rows to avoid notifying a parcel twice. Option Compare Text makes the plain string
' comparisons and InStr calls here case-insensitive.
Option Compare Text

Imports CentralNFe.Net
Imports Mensageiro.Interop
Imports System.IO

Partial Public Class EmailAutomatico

    ''' <summary>
    ''' Receives the filial identity and the SMTP settings used for every email it sends. The
    ''' optional byMeEnviarUmaCopia = 1 adds byEmail as a copy recipient, as
    ''' fEnviarEmailParaOEmitente = 1 also does.
    ''' </summary>
    Public Sub EnviaEmailAvisoVcto(byCodigoFilial As Integer, byNomeFilial As String, byRazaoSocial As String, byDocumento As String, byServidor As String, bySSL As String, byTLS As String, byPorta As String, byUsuario As String, bySenha As String, byEmail As String, byEmailExibicao As String, byNomeExibicao As String, byEmailsTeste As String, Optional byMeEnviarUmaCopia As Integer = 0)

        ' fFiliaisSelecionadas is matched with a semicolon on each side of the code. For example,
        ' ";1;3;" accepts filial 3, but does not accept filial 13 because ";13;" is not found.
        If InStr(fFiliaisSelecionadas, ";" & byCodigoFilial & ";") = 0 Then
            Exit Sub
        End If

        ' A value of zero disables these reminders entirely.
        If fEmailAutomaticoAvisoVcto = 0 Then
            Exit Sub
        End If

        Dim rsTitulosEnviar As New Recordset
        Dim rsMovtoEmail As New Recordset
        Dim rsTitulosEnviaEmail As New Recordset
        Dim rsTbTipoContas As New Recordset
        Dim rsTMPTituloTaxaBoleto As New Recordset
        Dim fEnvio As String
        Dim fTexto As String = ""
        Dim fSQL As String
        Dim fRetorno As String = ""
        Dim fIndexeInicioCliente As Integer
        Dim fIndexeFimCliente As Integer
        Dim fEsquemaCliente As String = ""
        Dim fMensagemAux As String = ""
        Dim fAnexo As String
        Dim fCaminhoAnexo As String
        Dim fTotalValorEmberado As Double = 0

        ' Reminders go out only from the configured hour onward. For example, a value of 8 makes
        ' any call before 08:00 return without doing anything.
        If Date.Now.Hour < fHorarioMaximoParaEnviarEmail Then
            Exit Sub
        End If

        ' The work table is an ordinary table that is rebuilt on each run. Errors are ignored here
        ' so that a missing table on the first run does not stop the method.
        On Error Resume Next
        db.Execute("DROP TABLE TEMPTabelaTitulosEnvioEmail")
        On Error GoTo 0

        db.Execute("CREATE TABLE TEMPTabelaTitulosEnvioEmail (EmailEnvio VARCHAR(300), Codigo FLOAT, Nome VARCHAR(200), Titulo FLOAT, Parcela INT, ControleParcela FLOAT, DataVcto DATETIME, DataEmissao DATETIME, Valor MONEY)")

        fSQL = "INSERT INTO TEMPTabelaTitulosEnvioEmail "

        ' Configuration 16 takes the address stored on ForCli. Other configurations pick one row
        ' from Geral..Email, preferring the types Financeiro, then Comercial, then NF-e, then any
        ' other.
        If fTblRamoAtividade("TipoEmpresaConfiguracao") <> 16 Then
            fSQL = fSQL & " SELECT (select top 1 email from Geral..Email where email.forcli = Titulo.Forcli order by case Email.Tipo when 'Financeiro' then 0 when 'Comercial' then 1 when 'NF-e' then 2 else 3 end) as EmailEnvio, "
        Else
            fSQL = fSQL & " SELECT (SELECT Email FROM ForCli WHERE ForCli.Codigo = Titulo.ForCli) as EmailEnvio, "
        End If

        ' Only the parcel row whose account type is in Grupo 1 supplies ControleParcela. The later
        ' boleto, comment and EmailEnviado lookups all key on that value.
        fSQL = fSQL & " Forcli.Codigo, Forcli.Nome, Titulo.Titulo, TituloParcelas.Parcela, MAX(CASE WHEN TipoContas.Grupo = 1 THEN TituloParcelas.Controle END) AS Controle, "
        ' With weekday 7 as Saturday and 1 as Sunday, a weekend due date moves forward to Monday
        ' (Saturday +2, Sunday +1). Summing Valor times TipoAcao nets the parcel's entries into a
        ' single balance.
        fSQL = fSQL & " max(DataVcto + case datepart(w,DataVcto) when 7 then 2  when 1 then 1 else 0 End ) as DataVcto, min(TituloParcelas.Data) AS Data, sum(Valor *  TipoContas.TipoAcao) as Valor"
        fSQL = fSQL & " FROM CRP0001..Titulo as TItulo"
        fSQL = fSQL & " INNER Join CRP0001..TituloParcelas as TituloParcelas on Titulo.Controle = TituloParcelas.controletitulo"
        fSQL = fSQL & " INNER Join crp0001..tipocontas as tipocontas on tituloparcelas.tipo = tipocontas.codigo"
        fSQL = fSQL & " LEFT JOIN Forcli ON Titulo.Forcli = Forcli.Codigo"
        ' recpag = 0 restricts the query to one side of the ledger, and ISNULL excludes títulos
        ' that have no client code.
        fSQL = fSQL & " WHERE recpag = 0"
        fSQL = fSQL & " AND ISNULL(Forcli, 0) > 0"

        ' Parcels are kept only when their client has an address from the same source used above
        ' for EmailEnvio.
        If fTblRamoAtividade("TipoEmpresaConfiguracao") <> 16 Then
            fSQL = fSQL & " AND EXISTS (Select 1 from Email WHERE Email.ForCli = Titulo.Forcli)"
        Else
            fSQL = fSQL & " AND ISNULL((Select Email from ForCli WHERE ForCli.Codigo = Titulo.Forcli), '') <> ''"
        End If

        ' A single number means a window. For example, "5" keeps parcels due 1 to 5 days from
        ' today. A comma list such as "1,3,7" keeps only those exact offsets. Here a Sunday due
        ' date is counted from the Saturday before it.
        If InStr(fEmailAutomaticoDiasAvisoVcto, ",") = 0 Then
            fSQL &= " AND DateDiff(d, Convert(nvarchar(10), getdate(), 102), DataVcto + case datepart(w,DataVcto) when 7 then 0 when 1 then -1 else 0 End ) between 1 And " & fEmailAutomaticoDiasAvisoVcto
        Else
            fSQL &= " AND DateDiff(d, Convert(nvarchar(10), getdate(), 102), DataVcto + case datepart(w,DataVcto) when 7 then 0 when 1 then -1 else 0 End ) IN (" & fEmailAutomaticoDiasAvisoVcto & ")"
        End If

        ' Skips parcels that already have an AvisoVencimento row in EmailEnviado. For "999" or a
        ' list of days, only a row dated today blocks the parcel, so it can be reminded again on
        ' later days.
        fSQL = fSQL & " AND NOT EXISTS (SELECT 1 FROM EmailEnviado WHERE TituloParcelas.Controle = EmailEnviado.ChaveOrigem  AND OrigemEnvio LIKE 'AvisoVencimento'"
        If fEmailAutomaticoDiasAvisoVcto = "999" Or InStr(fEmailAutomaticoDiasAvisoVcto, ",") > 0 Then
            fSQL = fSQL & " AND CONVERT(VARCHAR(10), DataEnvio, 102) = CONVERT(VARCHAR(10), GETDATE(),102)"
        End If
        fSQL = fSQL & " )"

        fSQL &= " AND Titulo.filial = " & byCodigoFilial
        ' fDataVctoIncial sets a lower bound on the weekend-shifted due date.
        fSQL &= " AND (datavcto + case datepart(w,DataVcto) when 7 then 2  when 1 then 1 else 0 End) >= '" & Format(fDataVctoIncial, "yyyy/MM/dd") & "'"

        fSQL = fSQL & " GROUP BY Forcli.Nome, Titulo.Forcli, Titulo.Titulo, TituloParcelas.Parcela, Forcli.Codigo"

        ' Groups whose net balance is zero or negative are dropped, so only amounts still owed are
        ' reminded.
        fSQL = fSQL & " HAVING sum(Valor * TipoContas.TipoAcao) > 0"

        ' When set, this filter restricts parcels to the listed account types, checked on the
        ' Grupo 1 row.
        If fEmailAutomaticoTipoEnvioEmail <> "" Then
            fSQL &= " AND max(CASE WHEN TipoContas.Grupo = 1 THEN TituloParcelas.Tipo END) IN (" & fEmailAutomaticoTipoEnvioEmail & ")"
        End If

        fSQL = fSQL & " ORDER BY Titulo.Forcli, Titulo.Titulo, TituloParcelas.Parcela"

        db.Execute(fSQL)

        If fTipoContasTaxaBoleto > 0 And fDestacarTaxaBoleto = 1 Then
            'Colocar o valor do imposto bancário dentro do suíte de email
            fSQL = "INSERT INTO TEMPTabelaTitulosEnvioEmail"

            If fTblRamoAtividade("TipoEmpresaConfiguracao") <> 16 Then
                fSQL = fSQL & " SELECT (select top 1 email from Geral..Email where email.forcli = Titulo.Forcli order by Case Email.Tipo When 'Financeiro' then 0 when 'Comercial' then 1 when 'NF-e' then 2 else 3 end) as EmailEnvio,"
            Else
                fSQL = fSQL & " SELECT (SELECT Email FROM ForCli WHERE ForCli.Codigo = Titulo.ForCli) as EmailEnvio,"
            End If

            fSQL = fSQL & " Titulo.Forcli, Forcli.Nome, Titulo.Titulo, TituloParcelas.Parcela, TituloParcelas.Controle, TituloParcelas.DataVcto, TituloParcelas.Data, Valor"
            fSQL = fSQL & " FROM CRP0001..Titulo "
            fSQL = fSQL & " INNER JOIN CRP0001..TituloParcelas ON TituloParcelas.ControleTitulo = Titulo.Controle"
            fSQL = fSQL & " INNER JOIN Forcli ON Forcli.Codigo = Titulo.Forcli"
            fSQL = fSQL & " WHERE Titulo.Titulo IN (SELECT Titulo FROM TEMPTabelaTitulosEnvioEmail)"
            fSQL &= " AND Titulo.Filial = " & byCodigoFilial
            fSQL &= " AND TituloParcelas.Tipo = " & fTipoContasTaxaBoleto
            rsTMPTituloTaxaBoleto.Open(db, fSQL, False)
        End If

        ' The marker positions decide the mode. If both markers are found, the template is split
        ' into a header, a repeated block and a footer.
        fIndexeInicioCliente = InStr(fEmailAutomaticoTextoAvisoVcto, "[INICIO_TITULO]", CompareMethod.Text)

        fIndexeFimCliente = InStr(fEmailAutomaticoTextoAvisoVcto, "[FIM_TITULO]", CompareMethod.Text)

        If fIndexeInicioCliente > 0 And fIndexeFimCliente > 0 Then
            ' "[INICIO_TITULO]" is 15 characters long, so +17 also skips the two characters that
            ' follow it. For example, with the start marker at 10 and the end marker at 60,
            ' Mid(text, 27, 33) takes characters 27 to 59.
            fEsquemaCliente = Mid(fEmailAutomaticoTextoAvisoVcto, fIndexeInicioCliente + 17, fIndexeFimCliente - fIndexeInicioCliente - 17)
            fEsquemaCliente = fEsquemaCliente & vbCrLf
            ' "[FIM_TITULO]" is 12 characters long, so the footer begins right after it and runs
            ' to the end of the template.
            fMensagemAux = Mid(fEmailAutomaticoTextoAvisoVcto, fIndexeFimCliente + 12, Len(fEmailAutomaticoTextoAvisoVcto))
        End If

        ' Each distinct combination of client, adjusted due date and address becomes one pass of
        ' the outer loop.
        rsTitulosEnviar.Open("SELECT DISTINCT(Codigo), DataVcto, EmailEnvio FROM TEMPTabelaTitulosEnvioEmail", db, False, 0, 10, 0, "")

        If rsTitulosEnviar.EOF Then
            Exit Sub
        End If

        While Not rsTitulosEnviar.EOF

            If fIndexeInicioCliente > 0 And fIndexeFimCliente > 0 Then
                ' In block mode the body starts as the template text before the start marker.
                fTexto = Mid(fEmailAutomaticoTextoAvisoVcto, 1, fIndexeInicioCliente - 1)
            End If

            ' Loads every work-table row for this client and due date, so one pass can cover
            ' several títulos and parcels.
            rsTitulosEnviaEmail.Open("SELECT * FROM TEMPTabelaTitulosEnvioEmail WHERE Codigo = " & fCommander.ValNull(rsTitulosEnviar("Codigo"), 0) & " AND DataVcto = '" & Format(rsTitulosEnviar("DataVcto"), "yyyy/MM/dd") & "'", db, False, 0, 10, 0, "")

            fAnexo = ""
            ' The attachment list and the total restart for each client and date.
            fTotalValorEmberado = 0

            While Not rsTitulosEnviaEmail.EOF

                fSQL = "SELECT TipoContas.ImprimeBoleto"
                fSQL = fSQL & " FROM CRP0001..TituloParcelas AS TituloParcelas"
                fSQL = fSQL & " INNER JOIN CRP0001..TipoContas AS TipoContas ON TipoContas.Codigo = TituloParcelas.Tipo"
                fSQL = fSQL & " WHERE Controle = " & rsTitulosEnviaEmail("ControleParcela")
                ' ImprimeBoleto on the parcel's account type decides whether a boleto PDF is
                ' looked for at all.
                rsTbTipoContas.Open(fSQL, db, False, 0, 10, 0, "")

                If fCommander.ValNull(rsTbTipoContas("ImprimeBoleto"), 0) = 1 Then

                    fSQL = "SELECT MovtoBanco.Codigo, DataEmissao"
                    fSQL = fSQL & " FROM MovtoBanco as MovtoBanco "
                    fSQL = fSQL & " INNER JOIN MovtoBancoTitulos as MovtoBancoTitulos  ON MovtoBanco.Codigo = MovtoBancoTitulos.Codigo "
                    fSQL = fSQL & " INNER JOIN CRP0001..TituloParcelas AS TituloParcelas ON TituloParcelas.Controle = MovtoBancoTitulos.ControleParcela "
                    ' Only bank movements flagged for printing and not set as direct debit are
                    ' considered.
                    fSQL = fSQL & " WHERE MovtoBancoTitulos.ControleParcela = " & rsTitulosEnviaEmail("ControleParcela") & " AND MovtoBanco.Imprimir = 1 AND MovtoBanco.DebitoEmConta = 0 "

                    ' If EmailAutomaticoEnviarAvisoBoleto is 1 and a situation list is configured,
                    ' that list filters the movements. Otherwise situations 2 and 9 are used.
                    If fCommander.ValNull(fCommander.BuscaEntradaPadrao("EmailAutomaticoEnviarAvisoBoleto", db), "**") = 1 And fCommander.ValNull(fCommander.BuscaEntradaPadrao("EmailAutomaticoVencimentoBoletoSituacoes", db), "") <> "" Then
                        fSQL = fSQL & " AND MovtoBanco.Situacao IN (" & fCommander.BuscaEntradaPadrao("EmailAutomaticoVencimentoBoletoSituacoes", db) & ")"
                    Else
                        fSQL = fSQL & " AND MovtoBanco.Situacao IN (2, 9)"
                    End If

                    ' Only the first row is read, so the newest movement by DataEmissao wins.
                    fSQL = fSQL & " ORDER BY MovtoBanco.DataEmissao DESC"
                    rsTbTipoContas.Open(fSQL, db, False, 0, 10, 0, "")

                    If Not rsTbTipoContas.EOF Then

                        ' The folder is the repository, then the digits of byDocumento, then the
                        ' movement's emission month. For example, "2024-03" holds
                        ' Boleto0000123.pdf for movement code 123.
                        fCaminhoAnexo = fRepositorio & fCommander.SoNumeros(byDocumento, "") & "\" & Format(rsTbTipoContas("DataEmissao"), "yyyy-MM")

                        If File.Exists(fCaminhoAnexo & "\Boleto\" & "Boleto" & Format(rsTbTipoContas("Codigo"), "0000000") & ".pdf") Then
                            ' When the start marker is present, a path already listed is not added
                            ' again. Attachments are one path per CRLF-terminated line.
                            If InStr(fAnexo, fCaminhoAnexo & "\Boleto\" & "Boleto" & Format(rsTbTipoContas("Codigo"), "0000000") & ".pdf") = 0 Or fIndexeInicioCliente = 0 Then
                                fAnexo = fAnexo & fCaminhoAnexo & "\Boleto\" & "Boleto" & Format(rsTbTipoContas("Codigo"), "0000000") & ".pdf" & vbCrLf
                            End If
                        End If

                    End If

                End If

                ' Without a block template, each parcel is sent on its own with the whole template
                ' filled in.
                If fEsquemaCliente = "" Then

                    fTexto = Replace(fEmailAutomaticoTextoAvisoVcto, "[NomeCliente]", rsTitulosEnviaEmail("Nome"), compare:=CompareMethod.Text)
                    fTexto = Replace(fTexto, "[NomeFilial]", byNomeFilial, compare:=CompareMethod.Text)
                    fTexto = Replace(fTexto, "[RazaoSocialFilial]", byRazaoSocial, compare:=CompareMethod.Text)
                    fTexto = Replace(fTexto, "[VencimentoParcela]", rsTitulosEnviaEmail("DataVcto"), compare:=CompareMethod.Text)
                    fTexto = Replace(fTexto, "[Emissao]", rsTitulosEnviaEmail("DataEmissao"), compare:=CompareMethod.Text)
                    fTexto = Replace(fTexto, "[Parcela]", rsTitulosEnviaEmail("Parcela"), compare:=CompareMethod.Text)
                    fTexto = Replace(fTexto, "[ValorParcela]", Format(rsTitulosEnviaEmail("Valor"), "##,###.00"), compare:=CompareMethod.Text)
                    fTexto = Replace(fTexto, "[Titulo]", rsTitulosEnviaEmail("Titulo"), compare:=CompareMethod.Text)
                    fTexto = Replace(fTexto, "[NomeCliente]", rsTitulosEnviaEmail("Nome"), compare:=CompareMethod.Text)

                    ' rsTMPTituloTaxaBoleto is reused here only to read the parcel's Comentario.
                    rsTMPTituloTaxaBoleto.Open(db, "SELECT Comentario FROM CRP0001..TituloParcelas WHERE Controle = " & rsTitulosEnviaEmail("ControleParcela"), False)

                    If rsTMPTituloTaxaBoleto("Comentario") <> "" Then
                        fTexto = Replace(fTexto, "[Comentario]", rsTMPTituloTaxaBoleto("Comentario"), compare:=CompareMethod.Text)
                    Else
                        fTexto = Replace(fTexto, "[Comentario]", "", compare:=CompareMethod.Text)
                    End If

                    ' Line breaks are turned into <br> tags before sending.
                    fTexto = Replace(fTexto, vbCrLf, "<br>", compare:=CompareMethod.Text)

                    ' The outer row is reused for every parcel of this client, so the check on ";
                    ' " & byEmail keeps the copy address from being appended repeatedly.
                    If (fEnviarEmailParaOEmitente = 1 Or byMeEnviarUmaCopia = 1) And InStr(rsTitulosEnviar("EmailEnvio"), "; " & byEmail) = 0 Then
                        rsTitulosEnviar("EmailEnvio") = rsTitulosEnviar("EmailEnvio") & "; " & byEmail
                    End If

                    ' A setting of 1 sends only when at least one boleto was found. A setting of 0
                    ' always sends. With any other value, nothing is sent or logged.
                    If (fCommander.ValNull(fCommander.BuscaEntradaPadrao("EmailAutomaticoEnviarAvisoBoleto", db), "**") = 1 And fAnexo <> "") Or fCommander.ValNull(fCommander.BuscaEntradaPadrao("EmailAutomaticoEnviarAvisoBoleto", db), "**") = 0 Then

                        ' In test mode the email goes only to byEmail, with " - Teste" added to
                        ' the subject.
                        If fEmalAutomaticoEmTeste = 0 Then
                            fEnvio = DranolixMailFramework.EnviarEmailDranolixMailKit(byServidor, byPorta, byUsuario, bySenha, byEmail, byEmailExibicao, byNomeExibicao, "Lembrete de vencimento de título", fTexto, rsTitulosEnviar("EmailEnvio"), "", "", True, byTLS, bySSL, fAnexo, fRetorno)
                        Else
                            fEnvio = DranolixMailFramework.EnviarEmailDranolixMailKit(byServidor, byPorta, byUsuario, bySenha, byEmail, byEmailExibicao, byNomeExibicao, "Lembrete de vencimento de título - Teste", fTexto, byEmail, "", "", True, byTLS, bySSL, fAnexo, fRetorno)
                        End If
                        Call GravaHistoricoContato(rsTitulosEnviaEmail("ControleParcela"), rsTitulosEnviar("Codigo"), fTexto, fRetorno)

                        rsMovtoEmail.Add("", Nothing, Recordset.TP.Decimal_0)
                        rsMovtoEmail.Add("TabelaOrigem", "TituloParcelas", Recordset.TP.Texto_2)
                        rsMovtoEmail.Add("ChaveOrigem", rsTitulosEnviaEmail("ControleParcela"), Recordset.TP.Decimal_0)
                        rsMovtoEmail.Add("Email", Left(rsTitulosEnviaEmail("EmailEnvio"), 100), Recordset.TP.Texto_2)
                        rsMovtoEmail.Add("Texto", fTexto, Recordset.TP.Texto_2)
                        rsMovtoEmail.Add("OrigemEnvio", "AvisoVencimento", Recordset.TP.Texto_2)
                        rsMovtoEmail.Add("DataEnvio", "Getdate()", Recordset.TP.Inteiro_1)
                        If fEnvio Then
                            rsMovtoEmail.Add("Erro", "", Recordset.TP.Texto_2)
                        Else
                            rsMovtoEmail.Add("Erro", fRetorno, Recordset.TP.Texto_2)
                        End If
                        fCommander.AtribuirDataOperador(rsMovtoEmail)
                        db.Execute("INSERT INTO EmailEnviado " & rsMovtoEmail.Insert(False))
                    End If

                    ' Clearing the list keeps one parcel's boletos off the next parcel's email.
                    fAnexo = ""

                Else

                    ' The block is appended with the parcel's values. Because the replacements run
                    ' over the whole accumulated text, placeholders left in the header are filled
                    ' by the first parcel.
                    fTexto = fTexto & Replace(fEsquemaCliente, "[NomeCliente]", rsTitulosEnviaEmail("Nome"), compare:=CompareMethod.Text)
                    fTexto = Replace(fTexto, "[NomeFilial]", byNomeFilial, compare:=CompareMethod.Text)
                    fTexto = Replace(fTexto, "[RazaoSocialFilial]", byRazaoSocial, compare:=CompareMethod.Text)
                    fTexto = Replace(fTexto, "[VencimentoParcela]", rsTitulosEnviaEmail("DataVcto"), compare:=CompareMethod.Text)
                    fTexto = Replace(fTexto, "[Emissao]", rsTitulosEnviaEmail("DataEmissao"), compare:=CompareMethod.Text)
                    fTexto = Replace(fTexto, "[Parcela]", rsTitulosEnviaEmail("Parcela"), compare:=CompareMethod.Text)
                    fTexto = Replace(fTexto, "[ValorParcela]", Format(rsTitulosEnviaEmail("Valor"), "##,###.00"), compare:=CompareMethod.Text)
                    fTexto = Replace(fTexto, "[Titulo]", rsTitulosEnviaEmail("Titulo"), compare:=CompareMethod.Text)
                    fTexto = Replace(fTexto, "[NomeCliente]", rsTitulosEnviaEmail("Nome"), compare:=CompareMethod.Text)

                    rsTMPTituloTaxaBoleto.Open(db, "SELECT Comentario FROM CRP0001..TituloParcelas WHERE Controle = " & rsTitulosEnviaEmail("ControleParcela"), False)

                    If rsTMPTituloTaxaBoleto("Comentario") <> "" Then
                        fTexto = Replace(fTexto, "[Comentario]", rsTMPTituloTaxaBoleto("Comentario"), compare:=CompareMethod.Text)
                    Else
                        fTexto = Replace(fTexto, "[Comentario]", "", compare:=CompareMethod.Text)
                    End If

                    ' Adds the parcel value to the total that fills [ValorTotal]. For example,
                    ' 150.00 and 250.50 give "R$ " followed by 400.50 in the two-decimal format.
                    fTotalValorEmberado = fTotalValorEmberado + rsTitulosEnviaEmail("Valor")

                    fTexto = Replace(fTexto, vbCrLf, "<br>", compare:=CompareMethod.Text)

                End If

                rsTitulosEnviaEmail.MoveNext()

            End While

            ' In block mode the footer is appended and one email carries every parcel and every
            ' boleto collected for this client and date.
            If fEsquemaCliente <> "" Then

                fTexto = fTexto & fMensagemAux
                fTexto = Replace(fTexto, "[ValorTotal]", "R$ " & Format(fTotalValorEmberado, "##,###.00"), compare:=CompareMethod.Text)

                If fEnviarEmailParaOEmitente = 1 Or byMeEnviarUmaCopia = 1 Then
                    rsTitulosEnviar("EmailEnvio") = rsTitulosEnviar("EmailEnvio") & "; " & byEmail
                End If

                ' The same send rule as for single parcels applies, here using the attachments
                ' gathered across all blocks.
                If (fCommander.ValNull(fCommander.BuscaEntradaPadrao("EmailAutomaticoEnviarAvisoBoleto", db), "**") = 1 And fAnexo <> "") Or fCommander.ValNull(fCommander.BuscaEntradaPadrao("EmailAutomaticoEnviarAvisoBoleto", db), "**") = 0 Then

                    If fEmalAutomaticoEmTeste = 0 Then
                        fEnvio = DranolixMailFramework.EnviarEmailDranolixMailKit(byServidor, byPorta, byUsuario, bySenha, byEmail, byEmailExibicao, byNomeExibicao, "Lembrete de vencimento de título", fTexto, rsTitulosEnviar("EmailEnvio"), "", "", True, byTLS, bySSL, fAnexo, fRetorno)
                    Else
                        fEnvio = DranolixMailFramework.EnviarEmailDranolixMailKit(byServidor, byPorta, byUsuario, bySenha, byEmail, byEmailExibicao, byNomeExibicao, "Lembrete de vencimento de título - Teste", fTexto, byEmail, "", "", True, byTLS, bySSL, fAnexo, fRetorno)
                    End If
                    Call GravaHistoricoContato(rsTitulosEnviaEmail("ControleParcela"), rsTitulosEnviar("Codigo"), fTexto, fRetorno)

                    fTexto = ""

                    ' Rewinds the parcels so that each one gets its own EmailEnviado row and is
                    ' marked as reminded.
                    rsTitulosEnviaEmail.MoveFirst()

                    While Not rsTitulosEnviaEmail.EOF

                        rsMovtoEmail.Add("", Nothing, Recordset.TP.Decimal_0)
                        rsMovtoEmail.Add("TabelaOrigem", "TituloParcelas", Recordset.TP.Texto_2)
                        rsMovtoEmail.Add("ChaveOrigem", rsTitulosEnviaEmail("ControleParcela"), Recordset.TP.Decimal_0)
                        rsMovtoEmail.Add("Email", Left(rsTitulosEnviaEmail("EmailEnvio"), 100), Recordset.TP.Texto_2)
                        rsMovtoEmail.Add("Texto", fTexto, Recordset.TP.Texto_2)
                        rsMovtoEmail.Add("OrigemEnvio", "AvisoVencimento", Recordset.TP.Texto_2)
                        rsMovtoEmail.Add("DataEnvio", "Getdate()", Recordset.TP.Inteiro_1)
                        If fEnvio Then
                            rsMovtoEmail.Add("Erro", "", Recordset.TP.Texto_2)
                        Else
                            rsMovtoEmail.Add("Erro", fRetorno, Recordset.TP.Texto_2)
                        End If
                        fCommander.AtribuirDataOperador(rsMovtoEmail)
                        db.Execute("INSERT INTO EmailEnviado " & rsMovtoEmail.Insert(False))

                        rsTitulosEnviaEmail.MoveNext()

                    End While

                End If

            End If

            ' Moves on to the next client and due date; the body and attachments are rebuilt at
            ' the top of the loop.
            rsTitulosEnviar.MoveNext()

        End While

    End Sub
End Class
