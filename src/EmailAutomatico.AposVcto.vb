' Sends overdue-payment reminder emails for one branch, attaching saved boleto PDFs where they
' exist. It first loads the client's open, overdue installments into the work table
' TEMPTabelaTitulosEnvioEmail. It then reads that table grouped by client, due date and address.
' The body comes from the template in fEmailAutomaticoTextoAposVcto. If the template holds the
' [INICIO_TITULO]/[FIM_TITULO] markers, one email lists all installments of the group; otherwise
' each installment gets its own email. Each send is logged in EmailEnviado, and later runs use
' those rows to avoid sending again.
Option Compare Text

Imports System.IO

Partial Public Class EmailAutomatico


    ''' <summary>
    ''' Returns at once unless the branch is selected, the feature is on and the configured hour has
    ''' been reached. Recipients are looked up from the database. The SMTP arguments are passed
    ''' unchanged to the mail call.
    ''' </summary>
    Public Sub EnviaEmailAposVcto(ByVal byCodigoFilial As Integer, ByVal byNomeFilial As String, ByVal byRazaoSocial As String, ByVal byDocumento As String, ByVal byServidor As String, ByVal bySSL As String, ByVal byTLS As String, ByVal byPorta As String, ByVal byUsuario As String, ByVal bySenha As String, ByVal byEmail As String, ByVal byEmailExibicao As String, ByVal byNomeExibicao As String, ByVal byEmailsTeste As String, Optional ByVal byMeEnviarUmaCopia As Integer = 0)
        ' fFiliaisSelecionadas is a list of codes wrapped in semicolons. For example, ";3;7;"
        ' matches branch 7 through ";7;", while branch 17 gives ";17;" and does not match.
        If InStr(fFiliaisSelecionadas, ";" & byCodigoFilial & ";", vbTextCompare) = 0 Then
            Exit Sub
        End If
        ' A zero flag turns off the after-due-date reminders completely.
        If fEmailAutomaticoAposVcto = 0 Then
            Exit Sub
        End If

        ' This header recordset holds one row per distinct client, adjusted due date and address.
        ' The second recordset holds the installments of the current header row.
        Dim tblEmailUnificadoCab As New PlugIn.Recordset
        Dim tblEmailUnificado As New PlugIn.Recordset
        ' tblPara builds the field list for each EmailEnviado insert.
        Dim tblPara As New PlugIn.Recordset
        Dim tblDadosEmail As New PlugIn.Recordset
        Dim tblBoleto As New PlugIn.Recordset


        Dim mEnviado As String
        Dim mResposta As String
        Dim mCorpo As String = ""
        Dim SQL As String
        Dim msgErro As String = ""

        Dim mPrimeiraPosicao As Integer, mSegundaPosicao As Integer
        Dim mTituloInicio As String = ""
        Dim mTituloFim As String = ""
        ' Sum of the installment values for one grouped email. It is reset for each header row.
        Dim ValorTotal As Double = 0

        ' No emails go out before this hour. For example, a value of 8 lets the routine run only
        ' from 08:00 onward.
        If Now.Hour < fHorarioMaximoParaEnviarEmail Then
            Exit Sub
        End If
        'Recuperando dados para envio de email paga condominios
        On Error Resume Next
        ' The drop is allowed to fail when the table does not exist yet, so the CREATE below
        ' always starts from an empty table.
        db.Execute("DROP TABLE TEMPTabelaTitulosEnvioEmail")
        On Error GoTo 0

        ' Codigo holds the client code and ControleParcela the installment key. Valor holds the
        ' net balance of the grouped installment.
        db.Execute("CREATE TABLE TEMPTabelaTitulosEnvioEmail (EmailEnvio VARCHAR(300), Codigo FLOAT, Nome VARCHAR(200), Titulo FLOAT, Parcela INT, ControleParcela FLOAT, DataVcto DATETIME, DataEmissao DATETIME, Valor MONEY)")

        'Jogando os titulos que estão em atraso na tabela temporaria
        SQL = "INSERT INTO TEMPTabelaTitulosEnvioEmail"
        ' For company type 16 the address comes from ForCli.Email. For other types it is the
        ' client's first Email row, in the order Financeiro, Comercial, NF-e, then any other type.
        If fTblRamoAtividade("TipoEmpresaConfiguracao") <> 16 Then
            SQL = SQL & " SELECT (select top 1 email from Geral..Email where email.forcli = Titulo.Forcli order by Case Email.Tipo When 'Financeiro' then 0 when 'Comercial' then 1 when 'NF-e' then 2 else 3 end) as EmailEnvio,"
        Else
            SQL = SQL & " SELECT (SELECT Email FROM ForCli WHERE ForCli.Codigo = Titulo.ForCli) as EmailEnvio,"
        End If
        ' Valor nets each line by TipoAcao. Controle is taken only from Grupo 1 lines. DataVcto is
        ' pushed past weekends: with the server's default week start, a Saturday (7) moves +2 days
        ' and a Sunday (1) moves +1 day, both landing on Monday.
        SQL = SQL & " ForCli.Codigo, Forcli.Nome, Titulo.Titulo, TituloParcelas.Parcela, MAX(CASE WHEN TipoContas.Grupo = 1 THEN TituloParcelas.Controle END) AS Controle, max(DataVcto + case datepart(w,DataVcto) when 7 then 2  when 1 then 1 else 0 End) As DataVcto, min(TituloParcelas.Data) AS Data, sum(Valor * TipoContas.TipoAcao) as Valor"
        SQL = SQL & " FROM CRP0001..Titulo as TItulo"
        SQL = SQL & " INNER JOIN CRP0001..TituloParcelas as TituloParcelas ON Titulo.Controle = TituloParcelas.controletitulo"
        SQL = SQL & " INNER JOIN crp0001..tipocontas as tipocontas ON tituloparcelas.tipo = tipocontas.codigo"
        SQL = SQL & " LEFT JOIN Forcli ON Titulo.Forcli = Forcli.Codigo"
        ' Only receivables of clients that have an email address are selected.
        SQL = SQL & " WHERE recpag = 0"
        SQL = SQL & " AND ISNULL(Forcli, 0) > 0"
        If fTblRamoAtividade("TipoEmpresaConfiguracao") <> 16 Then
            SQL = SQL & " AND EXISTS (Select 1 from Email WHERE Email.ForCli = Titulo.Forcli)"
        Else
            SQL = SQL & " AND ISNULL((Select Email from ForCli WHERE ForCli.Codigo = Titulo.Forcli), '') <> ''"
        End If
        ' "999" means any due date already past. A single number N means at least N days late; for
        ' example, "5" becomes datediff <= -5.
        If fEmailAutomaticoDiasAposVcto <> "999" Then
            If InStr(fEmailAutomaticoDiasAposVcto, ",", vbTextCompare) = 0 Then
                SQL = SQL & " AND datediff(d, convert(nvarchar(10), getdate(),102), DataVcto) <= -" & fEmailAutomaticoDiasAposVcto
            Else
                ' A comma list picks exact lateness values. For example, "3,10" becomes "-3, -10",
                ' so installments exactly 3 or 10 days late are chosen.
                Dim FrmAux As String = "-" & Replace(fEmailAutomaticoDiasAposVcto, ",", ", -", 1, -1, vbTextCompare)
                SQL = SQL & " AND datediff(d, convert(nvarchar(10), getdate(),102), DataVcto) IN (" & FrmAux & ")"
            End If
        Else
            SQL = SQL & " AND TituloParcelas.DataVcto < CONVERT(VARCHAR(10), GETDATE(),102)"
        End If
        ' Installments that already have an AposVencimento log row are skipped. In "999" or list
        ' mode only a row sent today blocks, so a reminder can be sent again on later days. In
        ' single-number mode any earlier row blocks it for good.
        SQL = SQL & " AND Not EXISTS (SELECT 1 FROM EmailEnviado WHERE TituloParcelas.Controle = EmailEnviado.ChaveOrigem AND OrigemEnvio LIKE 'AposVencimento'"
        If fEmailAutomaticoDiasAposVcto = "999" Or (InStr(fEmailAutomaticoDiasAposVcto, ",", vbTextCompare) > 0) Then  'Para as empresas que só vão enviar email após o vencimento, ou após o vencimento X dias
            SQL = SQL & " AND CONVERT(VARCHAR(10), DataEnvio, 102) = CONVERT(VARCHAR(10), GETDATE(),102) AND TituloParcelas.DataVcto <> CONVERT(VARCHAR(10), GETDATE(),102)"
        End If
        SQL = SQL & ")"
        SQL = SQL & " AND Titulo.filial = " & byCodigoFilial
        ' fDataVctoIncial sets the earliest due date considered.
        SQL = SQL & " and datavcto >= '" & Format(fDataVctoIncial, "yyyy/MM/dd") & "'"
        SQL = SQL & " group by  Forcli.Nome, Titulo.Forcli, Titulo.Controle, Titulo.Titulo, TituloParcelas.Parcela, ForCli.Codigo"
        ' Only groups with a positive net balance remain. If types are configured, a SomaDuplicata
        ' line of a listed type is also required.
        SQL = SQL & " having sum(Valor * TipoContas.TipoAcao) > 0"
        If fEmailAutomaticoTipoEnvioEmail <> "" Then
            SQL = SQL & " AND max(CASE WHEN TipoContas.SomaDuplicata = 1 THEN TituloParcelas.Tipo END) IN (" & fEmailAutomaticoTipoEnvioEmail & ")"
        End If
        ' Groups with no Grupo 1 line are dropped, so ControleParcela is never zero or null in the
        ' work table.
        SQL = SQL & " AND ISNULL(MAX(CASE WHEN TipoContas.Grupo = 1 THEN TituloParcelas.Controle END), 0) > 0"
        SQL = SQL & " order by Titulo.Forcli, Titulo.Controle, Titulo.Titulo, TituloParcelas.Parcela"
        db.Execute(SQL)


        ' When boleto fees are shown separately, installments of the fee type are added for titles
        ' already in the work table. They are added raw, with no grouping or weekend shift.
        If fTipoContasTaxaBoleto > 0 And fDestacarTaxaBoleto = 1 Then
            'Inserindo as taxas de boleto na tabela temporária
            SQL = "INSERT INTO TEMPTabelaTitulosEnvioEmail"
            If fTblRamoAtividade("TipoEmpresaConfiguracao") <> 16 Then
                SQL = SQL & " SELECT (select top 1 email from Geral..Email where email.forcli = Titulo.Forcli order by Case Email.Tipo When 'Financeiro' then 0 when 'Comercial' then 1 when 'NF-e' then 2 else 3 end) as EmailEnvio,"
            Else
                SQL = SQL & " SELECT (SELECT Email FROM ForCli WHERE ForCli.Codigo = Titulo.ForCli) as EmailEnvio,"
            End If
            SQL = SQL & " Titulo.Forcli, Forcli.Nome, Titulo.Titulo, TituloParcelas.Parcela, TituloParcelas.Controle, TituloParcelas.DataVcto, TituloParcelas.Data, Valor"
            SQL = SQL & " FROM CRP0001..Titulo "
            SQL = SQL & " INNER JOIN CRP0001..TituloParcelas ON TituloParcelas.ControleTitulo = Titulo.Controle"
            SQL = SQL & " INNER JOIN Forcli ON Forcli.Codigo = Titulo.Forcli"
            SQL = SQL & " WHERE Titulo.Titulo IN (SELECT Titulo FROM TEMPTabelaTitulosEnvioEmail)"
            SQL = SQL & " AND Titulo.Filial = " & byCodigoFilial
            SQL = SQL & " AND TituloParcelas.Tipo = " & fTipoContasTaxaBoleto
            tblBoleto.Open(db, SQL, False)
        End If

        ' Both markers are needed to switch to grouped mode. The search ignores case because of
        ' vbTextCompare.
        mPrimeiraPosicao = InStr(fEmailAutomaticoTextoAposVcto, "[INICIO_TITULO]", vbTextCompare)
        mSegundaPosicao = InStr(fEmailAutomaticoTextoAposVcto, "[FIM_TITULO]", vbTextCompare)
        If mPrimeiraPosicao > 0 And mSegundaPosicao > 0 Then
            mTituloInicio = ""

            ' The title block is the text between the markers. The +17 skips the 15-character
            ' start marker and the two characters after it, which is a line break when the marker
            ' sits on its own line.
            mTituloInicio = Mid(fEmailAutomaticoTextoAposVcto, mPrimeiraPosicao + 17, mSegundaPosicao - mPrimeiraPosicao - 17)
            mTituloInicio = mTituloInicio & vbNewLine

            ' A length of Len(...) takes everything after the 12-character end marker through to
            ' the end of the template.
            mTituloFim = Mid(fEmailAutomaticoTextoAposVcto, mSegundaPosicao + 12, Len(fEmailAutomaticoTextoAposVcto))
        End If
        ' DISTINCT applies to the whole row. A client with two adjusted due dates, or two
        ' addresses, gets two header rows and therefore two emails.
        SQL = "SELECT DISTINCT(Codigo), DataVcto, EmailEnvio FROM TEMPTabelaTitulosEnvioEmail"

        ' The header table is opened, and the loop below reads it to its end.
        tblEmailUnificadoCab.Open(SQL, db, False, 0, 10, 0, "")
        While Not tblEmailUnificadoCab.EOF
            If mPrimeiraPosicao > 0 And mSegundaPosicao > 0 Then
                ' In grouped mode the body starts with the template text before [INICIO_TITULO].
                mCorpo = Mid(fEmailAutomaticoTextoAposVcto, 1, mPrimeiraPosicao - 1)
            End If
            ' Loads every work-table row for this client and due date. The date is formatted
            ' yyyy/MM/dd to match the stored DataVcto.
            tblEmailUnificado.Open("SELECT * FROM TEMPTabelaTitulosEnvioEmail WHERE Codigo = " & fCommander.ValNull(tblEmailUnificadoCab("Codigo"), 0) & " AND DataVcto = '" & Format(tblEmailUnificadoCab("DataVcto"), "yyyy/MM/dd") & "'", db, False, 0, 10, 0, "")
            ' mResposta collects the attachment paths, one per line, for the email being built.
            mResposta = ""
            ValorTotal = 0
            While Not tblEmailUnificado.EOF
                ' A boleto is only looked for when the installment's account type is marked to
                ' print one.
                SQL = "SELECT TipoContas.ImprimeBoleto"
                SQL = SQL & " FROM CRP0001..TituloParcelas AS TituloParcelas"
                SQL = SQL & " INNER JOIN CRP0001..TipoContas AS TipoContas ON TipoContas.Codigo = TituloParcelas.Tipo"
                SQL = SQL & " WHERE Controle = " & tblEmailUnificado("ControleParcela")
                tblDadosEmail.Open(SQL, db, False, 0, 10, 0, "")
                If fCommander.ValNull(tblDadosEmail("ImprimeBoleto"), 0) = 1 Then

                    ' Finds the bank movements for this installment that are set to print and are
                    ' not direct debit. Newest emission comes first, so the row read is the
                    ' latest.
                    SQL = "SELECT MovtoBanco.Codigo, DataEmissao"
                    SQL = SQL & " FROM MovtoBanco as MovtoBanco "
                    SQL = SQL & " INNER JOIN MovtoBancoTitulos as MovtoBancoTitulos  ON MovtoBanco.Codigo = MovtoBancoTitulos.Codigo "
                    SQL = SQL & " INNER JOIN CRP0001..TituloParcelas AS TituloParcelas ON TituloParcelas.Controle = MovtoBancoTitulos.ControleParcela "
                    SQL = SQL & " WHERE MovtoBancoTitulos.ControleParcela = " & tblEmailUnificado("ControleParcela") & " AND MovtoBanco.Imprimir = 1 AND MovtoBanco.DebitoEmConta = 0 "
                    ' The allowed Situacao values come from
                    ' EmailAutomaticoVencimentoBoletoSituacoes when the boleto-notice setting is 1
                    ' and that list is filled in. Otherwise 2 and 9 are used.
                    If fCommander.ValNull(fCommander.BuscaEntradaPadrao("EmailAutomaticoEnviarAvisoBoleto", db), "**") = 1 And fCommander.ValNull(fCommander.BuscaEntradaPadrao("EmailAutomaticoVencimentoBoletoSituacoes", db), "") <> "" Then
                        SQL = SQL & " AND MovtoBanco.Situacao IN (" & fCommander.BuscaEntradaPadrao("EmailAutomaticoVencimentoBoletoSituacoes", db) & ")"
                    Else
                        SQL = SQL & " AND MovtoBanco.Situacao IN (2, 9)"
                    End If
                    SQL = SQL & " ORDER BY MovtoBanco.DataEmissao DESC"
                    tblDadosEmail.Open(SQL, db, False, 0, 10, 0, "")
                    If Not tblDadosEmail.EOF Then
                        Dim mRepositorioBoleto As String
                        ' The folder is the repository plus the digits of byDocumento plus the
                        ' emission month. For example, code 42 emitted in a month M is looked for
                        ' as <repo><digits>\yyyy-MM\Boleto\Boleto0000042.pdf.
                        mRepositorioBoleto = fRepositorio & fCommander.SoNumeros(byDocumento, "") & "\" & Format(tblDadosEmail("DataEmissao"), "yyyy-MM")
                        'Verificando se o nome arquivo pdf existe
                        If File.Exists(mRepositorioBoleto & "\Boleto\Boleto" & Format(tblDadosEmail("Codigo"), "0000000") & ".pdf") Then
                            'VERIFICANDO SE ESTE BOLETO JÁ FOI ANEXADO
                            If InStr(mResposta, mRepositorioBoleto & "\Boleto\Boleto" & Format(tblDadosEmail("Codigo"), "0000000") & ".pdf", vbTextCompare) = 0 Or mPrimeiraPosicao = 0 Then  'Se o primeiro posição não existir tentarei anexar todos  os boletos
                                ' A path already in the list is not added twice. Without markers
                                ' the check is skipped, so duplicates can be attached.
                                mResposta = mResposta & mRepositorioBoleto & "\Boleto\Boleto" & Format(tblDadosEmail("Codigo"), "0000000") & ".pdf" & vbNewLine
                            End If
                        End If
                    End If

                End If
                ' Per-installment mode: every row of the group builds and sends its own email.
                If mTituloInicio = "" Then
                    'Criando Corpo do email
                    mCorpo = Replace(fEmailAutomaticoTextoAposVcto, "[NomeCliente]", tblEmailUnificado("Nome"), 1, -1, vbTextCompare)
                    mCorpo = Replace(mCorpo, "[NomeFilial]", byNomeFilial, 1, -1, vbTextCompare)
                    mCorpo = Replace(mCorpo, "[RazaoSocialFilial]", byRazaoSocial, 1, -1, vbTextCompare)
                    mCorpo = Replace(mCorpo, "[VencimentoParcela]", tblEmailUnificado("DataVcto"), 1, -1, vbTextCompare)
                    mCorpo = Replace(mCorpo, "[Emissao]", tblEmailUnificado("DataEmissao"), 1, -1, vbTextCompare)
                    mCorpo = Replace(mCorpo, "[Parcela]", tblEmailUnificado("Parcela"), 1, -1, vbTextCompare)
                    mCorpo = Replace(mCorpo, "[ValorParcela]", Format(tblEmailUnificado("Valor"), "##,###.00"), 1, -1, vbTextCompare)
                    mCorpo = Replace(mCorpo, "[Titulo]", tblEmailUnificado("Titulo"), 1, -1, vbTextCompare)
                    mCorpo = Replace(mCorpo, "[NomeCliente]", tblEmailUnificado("Nome"), 1, -1, vbTextCompare)

                    ' The installment's own comment fills [Comentario], or the tag is removed when
                    ' the comment is blank.
                    tblBoleto.Open(db, "SELECT Comentario FROM CRP0001..TituloParcelas WHERE Controle = " & tblEmailUnificado("ControleParcela"), False)
                    If tblBoleto("Comentario") <> "" Then
                        mCorpo = Replace(mCorpo, "[Comentario]", tblBoleto("Comentario"), 1, -1, vbTextCompare)
                    Else
                        mCorpo = Replace(mCorpo, "[Comentario]", "", 1, -1, vbTextCompare)
                    End If

                    ' Line breaks become <br>, so the text keeps its layout when sent as the mail
                    ' body.
                    mCorpo = Replace(mCorpo, vbNewLine, "<br>", 1, -1, vbTextCompare)

                    'Se o sistema estiver configurado para enviar para email copia
                    If (fEnviarEmailParaOEmitente = 1 Or byMeEnviarUmaCopia = 1) And InStr(tblEmailUnificadoCab("EmailEnvio"), "; " & byEmail) = 0 Then
                        'Adicionando email do próprio emitente: byEmail
                        tblEmailUnificadoCab("EmailEnvio") = tblEmailUnificadoCab("EmailEnvio") & "; " & byEmail
                    End If
                    ' With the boleto-notice setting at 1, an email goes out only if at least one
                    ' PDF was found. With 0 it always goes out. Any other value sends nothing and
                    ' writes no log row.
                    If (fCommander.ValNull(fCommander.BuscaEntradaPadrao("EmailAutomaticoEnviarAvisoBoleto", db), "**") = 1 And mResposta <> "") Or fCommander.ValNull(fCommander.BuscaEntradaPadrao("EmailAutomaticoEnviarAvisoBoleto", db), "**") = 0 Then
                        ' In test mode the email goes only to the sender address, and "- Teste" is
                        ' added to the subject.
                        If fEmalAutomaticoEmTeste = 0 Then
                            mEnviado = DranolixMailFramework.EnviarEmailDranolixMailKit(byServidor, byPorta, byUsuario, bySenha, byEmail, byEmailExibicao, byNomeExibicao, "Atraso de pagamento", mCorpo, tblEmailUnificadoCab("EmailEnvio"), "", "", True, byTLS, bySSL, mResposta, msgErro)
                        Else
                            mEnviado = DranolixMailFramework.EnviarEmailDranolixMailKit(byServidor, byPorta, byUsuario, bySenha, byEmail, byEmailExibicao, byNomeExibicao, "Atraso de pagamento - Teste", mCorpo, byEmail, "", "", True, byTLS, bySSL, mResposta, msgErro)
                        End If
                        ' The contact history is recorded for the installment and client together
                        ' with any error text.
                        GravaHistoricoContato(tblEmailUnificado("ControleParcela"), tblEmailUnificadoCab("Codigo"), mCorpo, msgErro)

                        ' The EmailEnviado row written here is what the NOT EXISTS filter checks
                        ' on later runs. The address is cut to 100 characters.
                        tblPara.Add("", Nothing, PlugIn.Recordset.TP.Decimal_0)
                        tblPara.Add("TabelaOrigem", "TituloParcelas", PlugIn.Recordset.TP.Texto_2)
                        tblPara.Add("ChaveOrigem", tblEmailUnificado("ControleParcela"), PlugIn.Recordset.TP.Decimal_0)
                        tblPara.Add("Email", Left(tblEmailUnificado("EmailEnvio"), 100), PlugIn.Recordset.TP.Texto_2)
                        tblPara.Add("Texto", mCorpo, PlugIn.Recordset.TP.Texto_2)
                        tblPara.Add("OrigemEnvio", "AposVencimento", PlugIn.Recordset.TP.Texto_2)
                        tblPara.Add("DataEnvio", "Getdate()", PlugIn.Recordset.TP.Inteiro_1)
                        ' A successful send leaves Erro empty. A failure stores the message
                        ' returned by the mail call.
                        If mEnviado Then
                            tblPara.Add("Erro", "", PlugIn.Recordset.TP.Texto_2)
                        Else
                            tblPara.Add("Erro", msgErro, PlugIn.Recordset.TP.Texto_2)
                        End If
                        fCommander.AtribuirDataOperador(tblPara)
                        db.Execute("INSERT INTO EmailEnviado " & tblPara.Insert(False))
                    End If
                    ' The attachments are cleared so the next installment's email starts with
                    ' none.
                    mResposta = ""
                Else
                    ' Grouped mode: one title block per row is added to the body. The placeholders
                    ' are replaced in the whole body, but earlier blocks have no tags left to
                    ' match.
                    mCorpo = mCorpo & Replace(mTituloInicio, "[NomeCliente]", tblEmailUnificado("Nome"), 1, -1, vbTextCompare)
                    mCorpo = Replace(mCorpo, "[NomeFilial]", byNomeFilial, 1, -1, vbTextCompare)
                    mCorpo = Replace(mCorpo, "[RazaoSocialFilial]", byRazaoSocial, 1, -1, vbTextCompare)
                    mCorpo = Replace(mCorpo, "[VencimentoParcela]", tblEmailUnificado("DataVcto"), 1, -1, vbTextCompare)
                    mCorpo = Replace(mCorpo, "[Emissao]", tblEmailUnificado("DataEmissao"), 1, -1, vbTextCompare)
                    mCorpo = Replace(mCorpo, "[Parcela]", tblEmailUnificado("Parcela"), 1, -1, vbTextCompare)
                    mCorpo = Replace(mCorpo, "[ValorParcela]", Format(tblEmailUnificado("Valor"), "##,###.00"), 1, -1, vbTextCompare)
                    mCorpo = Replace(mCorpo, "[Titulo]", tblEmailUnificado("Titulo"), 1, -1, vbTextCompare)
                    mCorpo = Replace(mCorpo, "[NomeCliente]", tblEmailUnificado("Nome"), 1, -1, vbTextCompare)

                    tblBoleto.Open(db, "SELECT Comentario FROM CRP0001..TituloParcelas WHERE Controle = " & tblEmailUnificado("ControleParcela"), False)
                    If tblBoleto("Comentario") <> "" Then
                        mCorpo = Replace(mCorpo, "[Comentario]", tblBoleto("Comentario"), 1, -1, vbTextCompare)
                    Else
                        mCorpo = Replace(mCorpo, "[Comentario]", "", 1, -1, vbTextCompare)
                    End If

                    mCorpo = Replace(mCorpo, vbNewLine, "<br>", 1, -1, vbTextCompare)
                    ' Builds the grand total for [ValorTotal]. For example, rows of 100 and 50.5
                    ' give 150.5.
                    ValorTotal = ValorTotal + tblEmailUnificado("Valor")
                End If
                tblEmailUnificado.MoveNext()
            End While
            ' Grouped mode closes the body with the text after [FIM_TITULO] and fills in the
            ' total, for example "R$ 150.50" in the locale's separators.
            If mTituloInicio <> "" Then
                mCorpo = mCorpo & mTituloFim
                mCorpo = Replace(mCorpo, "[ValorTotal]", "R$ " & Format(ValorTotal, "##,###.00"), 1, -1, vbTextCompare)

                'Se o sistema estiver configurado para enviar para email copia
                If fEnviarEmailParaOEmitente = 1 Or byMeEnviarUmaCopia = 1 Then
                    'Adicionando email do próprio emitente: byEmail
                    tblEmailUnificadoCab("EmailEnvio") = tblEmailUnificadoCab("EmailEnvio") & "; " & byEmail
                End If
                ' The same send condition as per-installment mode applies, here to the single
                ' combined email.
                If (fCommander.ValNull(fCommander.BuscaEntradaPadrao("EmailAutomaticoEnviarAvisoBoleto", db), "**") = 1 And mResposta <> "") Or fCommander.ValNull(fCommander.BuscaEntradaPadrao("EmailAutomaticoEnviarAvisoBoleto", db), "**") = 0 Then
                    If fEmalAutomaticoEmTeste = 0 Then
                        mEnviado = DranolixMailFramework.EnviarEmailDranolixMailKit(byServidor, byPorta, byUsuario, bySenha, byEmail, byEmailExibicao, byNomeExibicao, "Atraso de pagamento", mCorpo, tblEmailUnificadoCab("EmailEnvio"), "", "", True, byTLS, bySSL, mResposta, msgErro)
                    Else
                        mEnviado = DranolixMailFramework.EnviarEmailDranolixMailKit(byServidor, byPorta, byUsuario, bySenha, byEmail, byEmailExibicao, byNomeExibicao, "Atraso de pagamento - Teste", mCorpo, byEmail, "", "", True, byTLS, bySSL, mResposta, msgErro)
                    End If
                    GravaHistoricoContato(tblEmailUnificado("ControleParcela"), tblEmailUnificadoCab("Codigo"), mCorpo, msgErro)
                    mCorpo = ""
                    ' The recordset is rewound so every installment of the group gets its own
                    ' EmailEnviado row. All of these rows carry the result of the one send.
                    tblEmailUnificado.MoveFirst()
                    While Not tblEmailUnificado.EOF
                        tblPara.Add("", Nothing, PlugIn.Recordset.TP.Decimal_0)
                        tblPara.Add("TabelaOrigem", "TituloParcelas", PlugIn.Recordset.TP.Texto_2)
                        tblPara.Add("ChaveOrigem", tblEmailUnificado("ControleParcela"), PlugIn.Recordset.TP.Decimal_0)
                        tblPara.Add("Email", Left(tblEmailUnificado("EmailEnvio"), 100), PlugIn.Recordset.TP.Texto_2)
                        tblPara.Add("Texto", mCorpo, PlugIn.Recordset.TP.Texto_2)
                        tblPara.Add("OrigemEnvio", "AposVencimento", PlugIn.Recordset.TP.Texto_2)
                        tblPara.Add("DataEnvio", "Getdate()", PlugIn.Recordset.TP.Inteiro_1)
                        If mEnviado Then
                            tblPara.Add("Erro", "", PlugIn.Recordset.TP.Texto_2)
                        Else
                            tblPara.Add("Erro", msgErro, PlugIn.Recordset.TP.Texto_2)
                        End If
                        fCommander.AtribuirDataOperador(tblPara)
                        db.Execute("INSERT INTO EmailEnviado " & tblPara.Insert(False))
                        tblEmailUnificado.MoveNext()
                    End While
                End If
            End If

            ' Moves to the next client, due date and address combination.
            tblEmailUnificadoCab.MoveNext()
        End While
    End Sub

End Class
