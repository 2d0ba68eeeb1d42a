' Sends reminder emails for registered bank slips of one branch, one message per open installment,
' attaching the slip PDF when it exists in the repository. The query selects installments that are
' due, printable, not on direct debit and have no earlier "LembreteRegistro" row in EmailEnviado.
' Each row then gets an HTML body, is sent through the mail framework, is logged to contact
' history, and gets its own EmailEnviado row keyed by ControleParcela. That row is what stops
' later runs from picking the same installment again.
Option Compare Text

Imports System.IO

Partial Public Class EmailAutomatico

    Public Sub EnviaEmailBoleto(ByVal byCodigoFilial As Integer, ByVal byNomeFilial As String, ByVal byRazaoSocial As String, ByVal byDocumento As String, ByVal byServidor As String, ByVal bySSL As String, ByVal byTLS As String, ByVal byPorta As String, ByVal byUsuario As String, ByVal bySenha As String, ByVal byEmail As String, ByVal byEmailExibicao As String, ByVal byNomeExibicao As String, ByVal byEmailsTeste As String)

        ' Runs only when the branch code appears between semicolons in fFiliaisSelecionadas and
        ' the boleto process flag is 1. For example, ";3;" matches ";1;3;7;" but not ";13;".
        If (InStr(fFiliaisSelecionadas, ";" & byCodigoFilial & ";", CompareMethod.Text) <> 0) AndAlso fEmailBoletoProcesso = 1 Then
            Dim RsMovtoBanco As New Recordset
            Dim RsInsert As New Recordset
            Dim byMsg As String
            Dim byRetorno As String
            Dim byMsgErro As String = ""
            Dim bySQL As String
            Dim byArquivoAnexo As String
            Dim byDiretorio As String

            ' With configuration type 16 the recipient comes from Forcli.Email. Any other type
            ' takes one address from the Email table, preferring Financeiro, then Comercial, then
            ' NF-e, then any other type.
            If fTblRamoAtividade("TipoEmpresaConfiguracao") <> 16 Then
                bySQL = " SELECT (SELECT TOP 1 Email FROM Email WHERE Email.forcli = MovtoBanco.Forcli ORDER BY CASE Email.Tipo WHEN 'Financeiro' THEN 0 WHEN 'Comercial' THEN 1 WHEN'NF-e' THEN 2 ELSE 3 END) as EmailEnvio, "
            Else
                bySQL = " SELECT (SELECT Email FROM Forcli WHERE ForCli.Codigo = MovtoBanco.Forcli) as EmailEnvio, "
            End If
            bySQL += " MovtoBanco.Codigo, DataVcto, MovtoBanco.Titulo, MovtoBanco.Parcela, Parcelas, Valor, DataEmissao, ForCli, MovtoBancoTitulos.ControleParcela "
            bySQL += " FROM MovtoBanco INNER JOIN MovtoBancoTitulos on MovtoBanco.Codigo = MovtoBancoTitulos.Codigo"
            ' The NOT EXISTS clause skips installments that this routine has already recorded in
            ' EmailEnviado, whatever their Erro value.
            bySQL += " WHERE Situacao = 2 AND NOT EXISTS (SELECT * FROM EmailEnviado WHERE TabelaOrigem = 'MovtoBanco' AND OrigemEnvio = 'LembreteRegistro' AND ChaveOrigem = MovtoBancoTitulos.ControleParcela) AND DataVcto > GETDATE()"

            bySQL += " AND DataVcto > '" & Format(fDataVctoIncial, "yyyy/MM/dd") & "'"

            bySQL += " AND Imprimir = 1 AND DebitoEmConta = 0"
            bySQL += " AND MovtoBanco.Filial = " & CStr(byCodigoFilial)
            ' Uses the same address source as the SELECT above, so only installments that have a
            ' recipient address are returned.
            If fTblRamoAtividade("TipoEmpresaConfiguracao") <> 16 Then
                bySQL += " And EXISTS (Select 1 from Email WHERE Email.ForCli = MovtoBanco.Forcli)"
            Else
                bySQL += " And ISNULL((Select Email from ForCli WHERE ForCli.Codigo = MovtoBanco.Forcli), '') <> ''"
            End If
            RsMovtoBanco.Open(bySQL, db)
            While Not RsMovtoBanco.EOF
                'Enviar o boleto
                byArquivoAnexo = ""
                byDiretorio = ""
                byMsg = "Boleto - " & byNomeFilial & "<br>" & vbCrLf
                byMsg = byMsg & "Data de vcto: " & RsMovtoBanco("DataVcto") & " | "
                byMsg = byMsg & "Titulo: " & RsMovtoBanco("Titulo") & " | "
                ' The installment number is shown only when Parcelas is greater than zero.
                If RsMovtoBanco("Parcelas") > 0 Then
                    byMsg = byMsg & " Parcela - " & RsMovtoBanco("Parcela") & " | "
                End If
                byMsg += "Valor: R$" & Format(RsMovtoBanco("Valor"), "0.00") & "<br>"
                byMsg += "<br>Atenciosamente, <br>" & byNomeFilial
                ' The folder is the repository, then the digits of byDocumento, then the emission
                ' month as yyyy-MM. The PDF name pads Codigo to seven digits, so code 42 gives
                ' Boleto0000042.pdf.
                byDiretorio = fRepositorio & fCommander.SoNumeros(byDocumento, "") & "\" & Format(RsMovtoBanco("DataEmissao"), "yyyy-MM")
                If File.Exists(byDiretorio & "\Boleto\Boleto" & Format(RsMovtoBanco("Codigo"), "0000000") & ".pdf") Then
                    ' byArquivoAnexo is cleared at the start of each row, so each message has at
                    ' most one attachment, or none when the PDF is missing.
                    If InStr(byArquivoAnexo, byDiretorio & "\Boleto\Boleto" & Format(RsMovtoBanco("Codigo"), "0000000") & ".pdf", CompareMethod.Text) = 0 Then
                        byArquivoAnexo = byDiretorio & "\Boleto\Boleto" & Format(RsMovtoBanco("Codigo"), "0000000") & ".pdf"
                    End If
                End If

                If fEnviarEmailParaOEmitente = 1 Then
                    ' Adds the sender to the row's recipient list, so the stored Email column also
                    ' includes it.
                    RsMovtoBanco("EmailEnvio") = RsMovtoBanco("EmailEnvio") & "; " & byEmail
                End If

                ' In test mode the message goes only to byEmail, and the subject is marked
                ' "Teste".
                If fEmalAutomaticoEmTeste = 0 Then
                    byRetorno = DranolixMailFramework.EnviarEmailDranolixMailKit(byServidor, byPorta, byUsuario, bySenha, byEmail, byEmailExibicao, byNomeExibicao, "Lembrete de boleto registrado!", byMsg, RsMovtoBanco("EmailEnvio"), "", "", True, byTLS, bySSL, byArquivoAnexo, byMsgErro)
                Else
                    byRetorno = DranolixMailFramework.EnviarEmailDranolixMailKit(byServidor, byPorta, byUsuario, bySenha, byEmail, byEmailExibicao, byNomeExibicao, "Lembrete de boleto registrado! - Teste", byMsg, byEmail, "", "", True, byTLS, bySSL, byArquivoAnexo, byMsgErro)
                End If

                'Gravar Historico de contato
                GravaHistoricoContato(RsMovtoBanco("Codigo"), RsMovtoBanco("ForCli"), byMsg, byMsgErro)

                RsInsert.Add("", Nothing, Recordset.TP.Decimal_0) 'chave primary
                RsInsert.Add("TabelaOrigem", "MovtoBanco", Recordset.TP.Texto_2)
                RsInsert.Add("ChaveOrigem", RsMovtoBanco("ControleParcela"), Recordset.TP.Inteiro_1)
                ' Recipients are cut to 100 characters before storing.
                RsInsert.Add("Email", Left(RsMovtoBanco("EmailEnvio"), 100), Recordset.TP.Texto_2)
                RsInsert.Add("Texto", byMsg, Recordset.TP.Texto_2)
                RsInsert.Add("OrigemEnvio", "LembreteRegistro", Recordset.TP.Texto_2)
                RsInsert.Add("DataEnvio", "Getdate()", Recordset.TP.Inteiro_1)
                ' A successful send stores an empty Erro. Otherwise it stores the message that the
                ' send call wrote into byMsgErro.
                If CBool(byRetorno) Then
                    RsInsert.Add("Erro", "", Recordset.TP.Texto_2)
                Else
                    RsInsert.Add("Erro", byMsgErro, Recordset.TP.Texto_2)
                End If
                fCommander.AtribuirDataOperador(RsInsert)
                ' The insert runs even when sending failed, so failed installments are also left
                ' out of later runs.
                db.Execute("INSERT INTO EmailEnviado " & RsInsert.Insert)

                RsMovtoBanco.MoveNext()
            End While

        End If

    End Sub

End Class
