' Sends invoice e-mails automatically. One query picks the notes of the last seven days that have
' status 3 or 4, EmailEnviado 5 and DANFE 3, limited to branches whose e-mail account has
' automatic sending on. Each row is then handled in turn: the body and subject come from a
' template, and the attachments are gathered as one CrLf-separated list of paths. That list holds
' boleto PDFs, the note's XML and PDF, any CC-e files and product files, and missing note files
' are written to disk first. The customer and the carrier, when enabled, are e-mailed, and the
' outcome is written back to MovimentoNFE as a status and a history entry. Option Compare Text
' makes the = and <> string comparisons below case-insensitive.
Option Compare Text

Partial Public Class EmailAutomatico

  ''' <summary>
  ''' Notes with EnviaComAnexo False get no database update, so they keep EmailEnviado 5 and are
  ''' picked up again by a later run while they still fall inside the seven-day window.
  ''' </summary>
  Public Sub EnviaEmailNFe()
    Dim OperadorSmtp As Integer
    Dim Smtp As String = ""
    Dim SmtpPorta As String = ""
    Dim SmtpSSL As Boolean = False
    Dim SmtpTLS As Boolean = False
    Dim SmtpUser As String = ""
    Dim SmtpSenha As String = ""
    Dim SmtpEmailDe As String = ""
    Dim SmtpReplyTo As String = ""
    Dim SmtpNomeDe As String = ""
    Dim SmtpCopiaPara As String = ""
    Dim SmtpEmailPara As String = ""
    Dim SmtpEmailTransportadora As String = ""
    Dim SmtpAssunto As String = ""
    Dim SmtpHTML As String = ""
    Dim SmtpAnexo As String = ""
    Dim SmtpDocumentoPath As String = ""
    ' Holds its last value between loop iterations; each branch of the boleto check sets it before
    ' it is read at the attachment step.
    Dim EnviaComAnexo As Boolean = True
    Dim Rst1 As New Recordset, Rst2 As New Recordset, Rst3 As New Recordset, Rst4 As New Recordset, RstEmail As New Recordset, RstEmailConta As New Recordset
    Dim byteEnvioNFE As Byte
    Dim LongControleEmailConta As Long
    Dim Sql As String
    Dim MsgErroEmail As String = ""
    Dim EmailSempreMeEnviarCopia As String = ""
    Dim EnviarBoletoSemNota As Integer

    Dim RstPDVTerminal As New Recordset
    ' The same PDVTerminal check decides both the test call below and the extra NFC-e filter added
    ' to the main query.
    Call RstPDVTerminal.Open("select pda from PDVTerminal where pda = 1", db)

    If Not RstPDVTerminal.EOF Then
      Call TesteEmailAutomatico(fCommander.BuscaEntradaPadrao("FilialTesteEnvioEmailAutomatico", db))
    End If

    ' A missing setting counts as 0, which turns on the boleto-readiness filter and the boleto
    ' attachment path.
    EnviarBoletoSemNota = CInt(ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoEnviarNotaSemBoleto", db), 0))

    ' Each row carries everything needed for one note: numbering and key, branch and customer
    ' data, the branch's e-mail account and templates, and a boleto summary.
    Sql = "Select MovimentoNFE.Ambiente, MovimentoNFE.Controle, MovimentoNFE.EmailHistorico, MovimentoNFE.NotaNFE As Nota, MovimentoNFE.SerieNFE As Serie, MovimentoNFE.Chave, MovimentoNFE.Protocolo,"
    Sql &= " Filial.Nome As FilialNome, Filial.Documento As FilialDocumento, Filial.ControleEmailConta, Filial.AssuntoEmail, Filial.HtmlEmailPersonalizado,"
    Sql &= " Forcli.Nome As ForcliNome, Forcli.RazaoSocial As ForcliRazaoSocial, Forcli.Documento As ForcliDocumento, "
    ' Contact e-mails of type 1 win over the customer's EmailNFE column whenever at least one
    ' exists.
    Sql &= " CASE WHEN ISNULL(Emails.EmailNFe, '') <> '' THEN Emails.EmailNFe ELSE Forcli.EmailNFE END AS EmailNFE, "
    Sql &= " Transportadora.Email As EmailTransportadora, CondicoesPgto.ImpBoleto, MovimentoNFE.ModeloNFE, DataNFE, MovimentoNFe.ProtocoloCancelar, Endereco.Nome AS NomeEnderecoCobranca,"
    Sql &= " ISNULL(MovimentoNFe.Servico,0) AS Servico, ISNULL(MovimentoNFE.NFSeLayout,0) AS NFSeLayout, Movimento.Filial, Movimento.Natureza, "
    ' FOR XML PATH joins rows into one string. For a@x and b@y it yields
    ' "<Email>a@x</Email><Email>b@y</Email>", and STUFF drops the first "<". The three REPLACE
    ' calls then turn that into "a@x,b@y". With no rows the result is NULL.
    Sql &= " (SELECT REPLACE(REPLACE(REPLACE(STUFF((SELECT Email FROM CRP0001..FilialEmailAutorizado WHERE FilialEmailAutorizado.Filial = MovimentoNFe.FilialNFe And FilialEmailAutorizado.Modelo = 'NFe' FOR XML PATH('')), 1, 1, '') ,'</Email><Email>',  ',') ,'</Email>','') ,'Email>','')) EmailAutorizado,"
    ' Same concatenation for product groups, skipping empty ones; the comma list is later placed
    ' inside an IN (...) clause.
    Sql &= " (SELECT REPLACE(REPLACE(REPLACE(STUFF((SELECT GrupoProduto FROM CRP0001..FilialEmailAutorizado WHERE FilialEmailAutorizado.Filial = MovimentoNFe.FilialNFe And GrupoProduto <> '' AND FilialEmailAutorizado.Modelo = 'NFe' FOR XML PATH('')), 1, 1, '') ,'</GrupoProduto><GrupoProduto>',  ',') ,'</GrupoProduto>','') ,'GrupoProduto>','')) GrupoProdutoAutorizado"

    Sql &= " FROM GERAL.DBO.MovimentoNFe As MovimentoNFe"
    Sql &= " LEFT JOIN GERAL.DBO.Movimento As Movimento On Movimento.Controle = MovimentoNFE.Controle"
    Sql &= " LEFT JOIN NotaCancelada ON NotaCancelada.ControleNFE = MovimentoNFe.Controle"
    ' Customer and branch come from Movimento when a movement exists, otherwise from
    ' NotaCancelada, so notes with no movement row are still sent.
    Sql &= " INNER JOIN Forcli On Forcli.Codigo = CASE WHEN ISNULL(Movimento.Controle, 0) <> 0 THEN Movimento.Forcli ELSE NotaCancelada.Forcli END"
    Sql &= " INNER JOIN CRP0001.DBO.Filial As Filial On Filial.Codigo = CASE WHEN ISNULL(Movimento.Controle, 0) <> 0 THEN Movimento.Filial ELSE NotaCancelada.Filial END"
    ' The inner join drops notes whose branch account lacks EnviarEmailAutomaticoNFe = 1.
    Sql &= " INNER JOIN GERAL..EmailConta ON Filial.ControleEmailConta = EmailConta.Controle"
    Sql &= " AND EnviarEmailAutomaticoNFe = 1"
    Sql &= " LEFT JOIN CondicoesPgto On CondicoesPgto.CODIGO = Movimento.FormaPgto"
    Sql &= " LEFT JOIN Transportadora On Movimento.Transportadora = Transportadora.Codigo"
    Sql &= " LEFT JOIN Endereco ON Endereco.Codigo = Movimento.EndCobranca"
    Sql &= " OUTER APPLY ("
    ' Cont counts boleto PDFs already stored for the note's title parcels, and QtdBoletosTitulo
    ' counts the parcels whose type prints a boleto. When no PDF exists the grouped query returns
    ' no row and Boleto.Cont is NULL.
    Sql &= "    SELECT COUNT(0) AS Cont, QtdBoletosTitulo.Cont AS QtdBoletosTitulo, Carne.Carne"
    Sql &= "    FROM CRP0001..Titulo AS Titulo"
    Sql &= "    INNER JOIN CRP0001..TituloParcelas AS TituloParcelas ON TituloParcelas.ControleTitulo = Titulo.Controle"
    Sql &= "    INNER JOIN MovtoBancoTitulos ON MovtoBancoTitulos.ControleParcela = TituloParcelas.Controle"
    Sql &= "    INNER JOIN DOCE..PDF AS PDF ON PDF.ControleOrigem = MovtoBancoTitulos.Codigo"
    Sql &= "    OUTER APPLY (SELECT COUNT(TitulosParc.Controle) AS Cont FROM CRP0001..TituloParcelas AS TitulosParc INNER JOIN TipoContasGeral ON TipoContasGeral.Codigo = TitulosParc.Tipo WHERE ControleTitulo = Titulo.Controle AND TipoContasGeral.ImprimeBoleto = 1) AS QtdBoletosTitulo   "
    Sql &= "    OUTER APPLY (SELECT TOP 1 Carne FROM MovtoBanco WHERE Titulo = MovtoBancoTitulos.Titulo) AS Carne    "
    Sql &= "    WHERE Titulo.ControleNota = MovimentoNFe.Controle"
    Sql &= "    GROUP BY QtdBoletosTitulo.Cont, Carne.Carne"
    Sql &= " ) AS Boleto"
    Sql &= " OUTER APPLY ("
    Sql &= "   (SELECT REPLACE(REPLACE(REPLACE(STUFF((SELECT Email FROM Contato INNER JOIN ContatoTipo ON ContatoTipo.ContatoControle = Contato.Controle WHERE OrigemCodigo = Forcli.Codigo AND Contato.OrigemTabela = 'Forcli' AND ContatoTipo.Tipo = 1 FOR XML PATH('')), 1, 1, '') ,'</Email><Email>',  ',') ,'</Email>','') ,'Email>','') AS EmailNFe)"
    Sql &= " ) AS Emails"
    Sql &= " WHERE MovimentoNFE.DataNFE >= DATEADD(d, -7, GETDATE())"
    Sql &= " AND MovimentoNFE.Status IN (3,4)"
    ' Service notes are kept only for NFSeLayout 8.
    Sql &= " AND (MovimentoNFe.Servico <> 1 OR ISNULL(MovimentoNFE.NFSeLayout,0) = 8)"
    Sql &= " AND MovimentoNFe.EmailEnviado = 5"
    Sql &= " AND MovimentoNFe.DANFE = 3"
    If Not RstPDVTerminal.EOF Then
      ' Only on a PDV terminal: NFC-e (model 65) notes need a consumer document that is neither
      ' empty nor one of the two blank masks.
      Sql &= "AND (MovimentoNFe.ModeloNFE <> 65 OR (MovimentoNFe.ModeloNFE = 65 AND ISNULL(DocumentoECF,'') NOT IN ('','__.___.___/____-__','___.___.___-__')))"
    End If
    If EnviarBoletoSemNota = 0 Then
      ' A note passes if its payment condition prints no boleto, or it is a cancellation, or its
      ' boletos are complete. For example, 3 boleto parcels with 2 PDFs are held back until the
      ' third PDF exists; a single PDF marked as carne also passes.
      Sql &= " AND (ISNULL(CondicoesPgto.ImpBoleto,0) = 0"
      Sql &= "    OR ISNULL(MovimentoNFE.ProtocoloCancelar, 0) <> 0"
      Sql &= "    OR (ISNULL(CondicoesPgto.ImpBoleto,0) = 1"
      Sql &= "        AND Boleto.Cont IS NOT NULL"
      Sql &= "        AND ("
      Sql &= "            (ISNULL(Boleto.Cont,0) = ISNULL(Boleto.QtdBoletosTitulo,0))"
      Sql &= "            OR (ISNULL(Boleto.Cont,0) = 1 AND ISNULL(Boleto.Carne,0) = 1)"
      Sql &= "        )"
      Sql &= "    )"
      Sql &= " )"
    End If

    Call Rst1.Open(Sql, db)

    If Not Rst1.EOF Then
      ' A value of 1 enables the extra send to the carrier's address further down.
      OperadorSmtp = ValNull(fCommander.BuscaEntradaPadrao("chkTransportadorafrmListaEmail", db), "**") 'buscar email da transportadora
      Do Until Rst1.EOF
        ' The default template, built from layout and environment, is used when the branch has no
        ' custom HTML and always for NFS-e layout 8.
        If ValNull(Rst1("HtmlEmailPersonalizado"), "") = "" Or (ValNull(Rst1("Servico"), "**") = 1 And ValNull(Rst1("NFSeLayout"), "**") = 8) Then
          SmtpHTML = MensagemPadrao(CInt(Rst1("NFSeLayout")), CInt(Rst1("Ambiente")))
        Else
          SmtpHTML = Rst1("HtmlEmailPersonalizado")
        End If

        ' Files live under the repository root, then the branch document with only its digits kept
        ' (for example "12.345-6" gives "123456"), then a yyyy-MM folder of the note date.
        SmtpDocumentoPath = fRepositorio & fCommander.SoNumeros(Rst1("FilialDocumento"), "") & "\" & Format(Rst1("DataNFE"), "yyyy-MM")
        SmtpAnexo = ""
        ' A fresh recordset per note keeps the boleto check near the subject from seeing the
        ' previous note's rows.
        Rst2 = New Recordset
        ' Boletos are attached only when the condition prints them, the note is not a cancellation
        ' and the readiness filter is on.
        If ValNull(Rst1("ImpBoleto"), "**") = 1 And Rst1("ProtocoloCancelar") = 0 And EnviarBoletoSemNota = 0 Then

          Sql = "SELECT PDF.ControleOrigem,"
          Sql &= " (SELECT COUNT(TitulosParc.Controle) FROM CRP0001..TituloParcelas AS TitulosParc INNER JOIN TipoContasGeral ON TipoContasGeral.Codigo = TitulosParc.Tipo WHERE ControleTitulo = Titulo.Controle AND TipoContasGeral.ImprimeBoleto = 1) AS QtdBoletosTitulo, "
          Sql &= " (SELECT TOP 1 Carne FROM MovtoBanco WHERE Titulo = MovtoBancoTitulos.Titulo) AS Carne,"
          Sql &= " MovtoBanco.Hibrido, MovtoBanco.QRCode"
          Sql &= " FROM MovimentoNFE"
          Sql &= " INNER JOIN CRP0001..Titulo AS Titulo ON Titulo.ControleNota = MovimentoNFE.Controle"
          Sql &= " INNER JOIN CRP0001..TituloParcelas AS TituloParcelas ON TituloParcelas.ControleTitulo = Titulo.Controle"
          Sql &= " INNER JOIN MovtoBancoTitulos ON MovtoBancoTitulos.ControleParcela = TituloParcelas.Controle"
          Sql &= " INNER JOIN DOCE..PDF AS PDF ON PDF.ControleOrigem = MovtoBancoTitulos.Codigo"
          Sql &= " LEFT JOIN MovtoBanco ON MovtoBancoTitulos.Codigo = MovtoBanco.Codigo"
          Sql &= " WHERE MovimentoNFE.Controle = " & Rst1("Controle")

          Call Rst2.Open(Sql, db)

          If Not Rst2.EOF Then
            EnviaComAnexo = True
            Do Until Rst2.EOF

              ' Each row repeats the readiness test against the rows actually returned: row count
              ' equal to the expected boleto count, or one row marked as carne. A failed test
              ' marks the whole note as not ready.
              If Rst2.RecordCount = ValNull(Rst2("QtdBoletosTitulo"), "**") Or (Rst2.RecordCount = 1 And ValNull(Rst2("Carne"), "**") = 1) Then

                ' And binds tighter than Or here: a hybrid boleto needs a QR code, and a
                ' non-hybrid one needs nothing more.
                If Rst2("Hibrido") = 1 And ValNull(Rst2("qrcode"), "") <> "" Or Rst2("Hibrido") = 0 Then
                  ' The PDF name pads the origin code to seven digits, so 1234 becomes
                  ' Boleto0001234.pdf; a missing file holds the note back.
                  If System.IO.File.Exists(SmtpDocumentoPath & "\Boleto\Boleto" & Format(Rst2("ControleOrigem"), "0000000") & ".pdf") Then
                    'Anexos do email
                    If SmtpAnexo = "" Then
                      SmtpAnexo = SmtpAnexo & SmtpDocumentoPath & "\Boleto\Boleto" & Format(Rst2("ControleOrigem"), "0000000") & ".pdf"
                    Else
                      SmtpAnexo = SmtpAnexo & vbCrLf & SmtpDocumentoPath & "\Boleto\Boleto" & Format(Rst2("ControleOrigem"), "0000000") & ".pdf"
                    End If
                  Else
                    EnviaComAnexo = False
                  End If
                Else
                  EnviaComAnexo = False
                End If

              Else
                EnviaComAnexo = False
              End If

              Rst2.MoveNext()
            Loop

            ' Rewinds so the subject step can read ControleOrigem from the first boleto row.
            Rst2.MoveFirst()
          Else
            EnviaComAnexo = False
          End If

        Else
          EnviaComAnexo = True
          ' String.Replace is case-sensitive, so the placeholder must match exactly. On the boleto
          ' path it is filled later with ", PDF e Boleto" instead.
          SmtpHTML = SmtpHTML.Replace("{DocumentosAEnviar}", " e PDF")
          If Rst1("ProtocoloCancelar") <> 0 Then
            SmtpHTML = SmtpHTML.Replace("referente a Nota Fiscal Eletrônica", "referente a Nota Fiscal Eletrônica Cancelada")
          End If
        End If

        ' Only notes whose boletos are all present, or that need none, reach the send.
        If EnviaComAnexo Then
          'Salvar XML da nota
          Dim SmtpAnexoXML As String
          SmtpAnexoXML = ""

          ' NFS-e layout 8 files go to \NFS-e\, model 55 to \NF-e\, and every other model to
          ' \NFC-e\.
          If ValNull(Rst1("Servico"), "**") = 1 And ValNull(Rst1("NFSeLayout"), "**") = 8 Then
            SmtpAnexoXML = "\NFS-e\"
          ElseIf Rst1("ModeloNFE") = 55 Then
            SmtpAnexoXML = "\NF-e\"
          Else
            SmtpAnexoXML = "\NFC-e\"
          End If

          ' Both files are regenerated when either one is missing.
          If System.IO.File.Exists(SmtpDocumentoPath & SmtpAnexoXML & Rst1("Chave") & ".pdf") = False Or System.IO.File.Exists(SmtpDocumentoPath & SmtpAnexoXML & Rst1("Chave") & ".xml") = False Then

            If ValNull(Rst1("Servico"), "**") = 1 And ValNull(Rst1("NFSeLayout"), "**") = 8 Then

              If System.IO.Directory.Exists(SmtpDocumentoPath & SmtpAnexoXML) = False Then
                System.IO.Directory.CreateDirectory(SmtpDocumentoPath & SmtpAnexoXML)
              End If

              Dim SmtpByte As Byte()

              Dim Rst6 As New Recordset
              Call Rst6.Open("SELECT Arquivo FROM DOCE..PDF WHERE ControleOrigem = " & Rst1("Controle"), db)
              If Not Rst6.EOF Then
                ' The stored PDF field is turned into bytes with the system default encoding
                ' before being written.
                SmtpByte = System.Text.Encoding.Default.GetBytes(Rst6("Arquivo"))
                System.IO.File.WriteAllBytes(SmtpDocumentoPath & SmtpAnexoXML & Rst1("Chave") & ".pdf", SmtpByte)
              End If

              Call Rst6.Open("SELECT MovimentoNFE.Chave, NFE.XMLDistribuicao FROM GERAL..MovimentoNFE INNER JOIN NFE..NFE ON MovimentoNFE.Controle = NFE.Controle WHERE MovimentoNFE.Controle = " & Rst1("Controle"), db)
              If Not Rst6.EOF Then
                ' The distribution XML is written as UTF-8 without a byte-order mark, replacing
                ' any existing file.
                Dim SmtpArquivo As New System.IO.StreamWriter(SmtpDocumentoPath & SmtpAnexoXML & Rst1("Chave") & ".xml", False, New System.Text.UTF8Encoding(False), 512)
                SmtpArquivo.Write(Rst6("XMLDistribuicao"))
                SmtpArquivo.Close()
              End If

            Else
              ' For NF-e and NFC-e the save into the folder is delegated to SalvarNFE with the
              ' note's control number.
              Call fNFE.SalvarNFE(SmtpDocumentoPath & SmtpAnexoXML, Rst1("Controle"), False)
            End If

          End If

          ' The note's XML and PDF follow any boleto paths in the list.
          SmtpAnexo = SmtpAnexo & vbCrLf & SmtpDocumentoPath & SmtpAnexoXML & Rst1("Chave") & ".xml"
          SmtpAnexo = SmtpAnexo & vbCrLf & SmtpDocumentoPath & SmtpAnexoXML & Rst1("Chave") & ".pdf"

          ' A MovimentoCCe row with this key means a correction letter exists; quotes in the key
          ' are doubled for the SQL literal.
          Call Rst3.Open("SELECT 1 FROM MovimentoCCe WHERE ChaveEvento = '" & Replace(Rst1("Chave") & "", "'", "''") & "'", db)
          If Not Rst3.EOF Then
            'Salvar arquivo CCe
            If System.IO.File.Exists(SmtpDocumentoPath & SmtpAnexoXML & Rst1("Chave") & "-CCe.pdf") = False Or System.IO.File.Exists(SmtpDocumentoPath & SmtpAnexoXML & Rst1("Chave") & "-CCe.xml") = False Then
              Call fNFE.SalvarPDFCCe(Rst1("Chave"))
            End If

            SmtpAnexo = SmtpAnexo & vbCrLf & SmtpDocumentoPath & SmtpAnexoXML & Rst1("Chave") & "-CCe.xml"
            SmtpAnexo = SmtpAnexo & vbCrLf & SmtpDocumentoPath & SmtpAnexoXML & Rst1("Chave") & "-CCe.pdf"
          End If

          ' Reset per note so a previous note's carrier address is not reused.
          SmtpEmailTransportadora = ""
          byteEnvioNFE = Rst1("Ambiente")
          SmtpEmailPara = Rst1("EmailNFe")
          ' Authorized branch addresses are appended. When product groups are configured, they are
          ' appended only if the invoice has an item in one of those groups. The group list goes
          ' into IN (...) as it stands; when that query fails, they are appended as without groups.
          If fCommander.ValNull(Rst1("EmailAutorizado"), "") <> "" Then
            If fCommander.ValNull(Rst1("GrupoProdutoAutorizado"), "") <> "" Then
              Try
                Sql = "SELECT TOP 1 1"
                Sql &= " FROM Movimento"
                Sql &= " INNER JOIN MovimentoItem AS MovimentoItem ON Movimento.Controle = MovimentoItem.ItemControle"
                Sql &= " INNER JOIN Produto ON Produto.Codigo = MovimentoItem.produto"
                Sql &= " WHERE Movimento.Controle = " & Rst1("Controle") & " AND Produto.Grupo IN (" & Rst1("GrupoProdutoAutorizado") & ")"

                Call RstEmail.Open(Sql, db)

                If Not RstEmail.EOF Then
                  SmtpEmailPara &= "," & Rst1("EmailAutorizado")
                End If
              Catch ex As Exception
                SmtpEmailPara &= "," & Rst1("EmailAutorizado")
              End Try
            Else
              SmtpEmailPara &= "," & Rst1("EmailAutorizado")
            End If
          End If
          ' The carrier gets mail only when the setting read before the loop is 1 and its address
          ' is not empty.
          If Not IsDBNull(Rst1("EmailTransportadora")) Then
            If OperadorSmtp = 1 And Rst1("EmailTransportadora") <> "" Then
              SmtpEmailTransportadora = Rst1("EmailTransportadora")
            End If
          End If

          LongControleEmailConta = Rst1("ControleEmailConta")

          If LongControleEmailConta <> 0 Then

            ' The note is marked 2 without sending in two cases. One is environment 1 with neither
            ' customer nor carrier address. The other is when the note's Natureza is in the
            ' branch's comma list: with setting "5,12" and Natureza 12, ",5,12," contains ",12,",
            ' while Natureza 1 is not found. The history is overwritten, not prepended.
            If (byteEnvioNFE = 1 And SmtpEmailPara = "" And SmtpEmailTransportadora = "") Or (Trim(CentralNFe.Net.DranolixHelpers.ValNull(Rst1("Natureza"), "")) <> "" And InStr("," & fCommander.ValNull(fCommander.BuscaEntradaPadrao("FilialEmailAutomaticoNaoEnviarNatureza" & Rst1("Filial"), db), "") & ",", "," & Rst1("Natureza") & ",") > 0) Then

              Rst4.Add("", Nothing, Recordset.TP.Decimal_0)
              Rst4.Add("EmailEnviado", 2, Recordset.TP.Inteiro_1)
              Rst4.Add("EmailHistorico", Microsoft.VisualBasic.Left("E-mail não encontrado para nota [" & Rst1("Nota") & "], chave [" & Rst1("Chave") & "]. Controle: " & LongControleEmailConta, 4000), Recordset.TP.Texto_2)
              fCommander.AtribuirDataOperador(Rst4)
              db.Execute("UPDATE GERAL.DBO.MovimentoNFE " & Rst4.Update(False) & " WHERE MovimentoNFE.Controle = " & Rst1("Controle"))
            Else
              ' Reads the branch's e-mail account; the operator name falls back to a fixed label
              ' when the account has no operator.
              Sql = "SELECT EmailConta.*, isnull(Operador.Nome,'(NF-e) Não Responder') AS NomeOperador, SempreMeEnviarCopia"
              Sql &= " FROM EmailConta"
              Sql &= " LEFT JOIN Operador ON Operador.Codigo = EmailConta.Operador"
              Sql &= " WHERE Controle = " & LongControleEmailConta
              Sql &= " ORDER BY Padrao DESC"

              Call RstEmailConta.Open(Sql, db)

              ' A missing account ends the whole run, so the remaining notes are left for the next
              ' call.
              If RstEmailConta.EOF Then
                Call fNFE.Imprime("Conta de e-mail não encontrada para operador. Controle: " & LongControleEmailConta, 0, 0, True, False, False, 0)
                Exit Sub
              End If

              ' When set, the account's own address goes to the send call as an always-copy
              ' recipient.
              If ValNull(RstEmailConta("SempreMeEnviarCopia"), "0") = 1 Then
                EmailSempreMeEnviarCopia = Microsoft.VisualBasic.Trim(RstEmailConta("Email"))
              Else
                EmailSempreMeEnviarCopia = ""
              End If

              Smtp = RstEmailConta("Servidor")
              If RstEmailConta("SSL") = 1 Then
                SmtpSSL = True
              Else
                SmtpSSL = False
              End If
              If RstEmailConta("TLS") = 1 Then
                SmtpTLS = True
              Else
                SmtpTLS = False
              End If
              SmtpPorta = RstEmailConta("Porta")
              SmtpUser = RstEmailConta("Usuario")
              SmtpSenha = RstEmailConta("Senha")
              SmtpEmailDe = RstEmailConta("Email")
              ' Reply-to and the environment 2 redirect address both use the account's address.
              SmtpReplyTo = RstEmailConta("Email")
              SmtpNomeDe = Rst1("FilialNome")
              SmtpCopiaPara = RstEmailConta("Email")
              ' The default subject fills [NUMERONOTA] with a grouped number, so 1234567 becomes
              ' 1,234,567 with the current culture's separator, and fills [SERIE]. A custom
              ' subject uses the same brace placeholders as the body.
              If ValNull(Rst1("AssuntoEmail"), "") = "" Then
                SmtpAssunto = AssuntoPadrao()
                SmtpAssunto = Replace(SmtpAssunto, "[NUMERONOTA]", Format(Rst1("Nota"), "###,###,##0"))
                SmtpAssunto = Replace(SmtpAssunto, "[SERIE]", Rst1("Serie"))
              Else
                SmtpAssunto = ValNull(Rst1("AssuntoEmail"), "")
                SmtpAssunto = Replace(SmtpAssunto, "{emissorRazaoSocial}", Rst1("FilialNome"))
                SmtpAssunto = Replace(SmtpAssunto, "{emissorDocumento}", Rst1("FilialDocumento"))
                SmtpAssunto = Replace(SmtpAssunto, "{destinatarioRazaoSocial}", Rst1("ForcliRazaoSocial"))
                SmtpAssunto = Replace(SmtpAssunto, "{destinatarioNome}", Rst1("ForcliNome"))
                SmtpAssunto = Replace(SmtpAssunto, "{destinatarioDocumento}", Rst1("ForcliDocumento"))
                SmtpAssunto = Replace(SmtpAssunto, "{nfeNumero}", Format(Rst1("Nota"), "###,###,##0"))
                SmtpAssunto = Replace(SmtpAssunto, "{nfeSerie}", Rst1("Serie"))
                SmtpAssunto = Replace(SmtpAssunto, "{nfeChaveIdentificacao}", Rst1("Chave"))
                SmtpAssunto = Replace(SmtpAssunto, "{nfeProtocolo}", Rst1("Protocolo"))
                ' {observacao} takes a shared setting, or "0" when it is missing.
                SmtpAssunto = Replace(SmtpAssunto, "{observacao}", fCommander.ValNull(fCommander.BuscaEntradaPadrao("NFeImpressaoObservacoesEmail", db), "0"))
                SmtpAssunto = Replace(SmtpAssunto, "{NomeEnderecoCobranca}", ValNull(Rst1("NomeEnderecoCobranca"), ""))
              End If

              Dim SmtpHTMLPersonalizado As String
              ' Placeholders are filled into a copy so SmtpHTML still holds the unfilled template.
              SmtpHTMLPersonalizado = Replace(SmtpHTML, "{emissorRazaoSocial}", Rst1("FilialNome"))
              SmtpHTMLPersonalizado = Replace(SmtpHTMLPersonalizado, "{emissorDocumento}", Rst1("FilialDocumento"))
              SmtpHTMLPersonalizado = Replace(SmtpHTMLPersonalizado, "{destinatarioRazaoSocial}", Rst1("ForcliRazaoSocial"))
              SmtpHTMLPersonalizado = Replace(SmtpHTMLPersonalizado, "{destinatarioNome}", Rst1("ForcliNome"))
              SmtpHTMLPersonalizado = Replace(SmtpHTMLPersonalizado, "{destinatarioDocumento}", Rst1("ForcliDocumento"))
              SmtpHTMLPersonalizado = Replace(SmtpHTMLPersonalizado, "{nfeNumero}", Format(Rst1("Nota"), "###,###,##0"))
              SmtpHTMLPersonalizado = Replace(SmtpHTMLPersonalizado, "{nfeSerie}", Rst1("Serie"))
              SmtpHTMLPersonalizado = Replace(SmtpHTMLPersonalizado, "{nfeChaveIdentificacao}", Rst1("Chave"))
              SmtpHTMLPersonalizado = Replace(SmtpHTMLPersonalizado, "{nfeProtocolo}", Rst1("Protocolo"))
              SmtpHTMLPersonalizado = Replace(SmtpHTMLPersonalizado, "{observacao}", fCommander.ValNull(fCommander.BuscaEntradaPadrao("NFeImpressaoObservacoesEmail", db), "0"))
              SmtpHTMLPersonalizado = Replace(SmtpHTMLPersonalizado, "{NomeEnderecoCobranca}", ValNull(Rst1("NomeEnderecoCobranca"), ""))

              ' The stock wording names NF-e; NFS-e layout 8 and every model other than 55 get
              ' their own names in both subject and body.
              If ValNull(Rst1("Servico"), "**") = 1 And ValNull(Rst1("NFSeLayout"), "**") = 8 Then
                SmtpAssunto = Replace(SmtpAssunto, "NF-e", "NFS-e")
                SmtpHTMLPersonalizado = Replace(Replace(Replace(SmtpHTMLPersonalizado, "NF-e ", "NFS-e "), "NF-e..", "NFS-e."), "Nota Fiscal Eletrônica", "Nota Fiscal de Serviço Eletrônica")
              ElseIf Rst1("ModeloNFE") <> "55" Then
                SmtpAssunto = Replace(SmtpAssunto, "NF-e", "NFC-e")
                SmtpHTMLPersonalizado = Replace(Replace(Replace(SmtpHTMLPersonalizado, "NF-e ", "NFC-e "), "NF-e..", "NFC-e."), "Nota Fiscal Eletrônica", "Nota Fiscal de Consumidor Eletrônica")
              End If

              ' Rst2 only has rows when boletos were attached, and then the subject and the
              ' placeholder announce the boleto.
              If Not Rst2.EOF Then
                If ValNull(Rst2("ControleOrigem"), "0") <> 0 Then
                  SmtpAssunto = Replace(SmtpAssunto, " e PDF", ", PDF e Boleto")
                  SmtpHTMLPersonalizado = SmtpHTMLPersonalizado.Replace("{DocumentosAEnviar}", ", PDF e Boleto")
                End If
              End If

              'Incluir Camisa de Cabine
              Dim RstCamisa As New Recordset
              ' Product files flagged NFe = 1 for any item of the note are appended from the
              ' ProdutoArquivo folder under the application path.
              Call RstCamisa.Open("SELECT Arquivo FROM ProdutoArquivo WHERE NFe = 1 AND Produto IN (SELECT Produto FROM MovimentoItem WHERE ItemControle IN (" & Rst1("Controle") & "))", db)

              While Not RstCamisa.EOF
                SmtpAnexo = SmtpAnexo & vbCrLf & fCommander.Caminho & "\ProdutoArquivo\" & RstCamisa("Arquivo")
                RstCamisa.MoveNext()
              End While

              ' In environment 2 the customer addresses are replaced by the account's own address.
              If byteEnvioNFE = 2 Then
                SmtpEmailPara = SmtpCopiaPara
              End If
              If SmtpEmailPara <> "" Then
                Try
                  ' The literal text "vbCrLf" is removed before "vbCr". In the other order
                  ' "vbCrLf" would leave a stray "Lf". Real line breaks are stripped as well.
                  SmtpEmailPara = Replace(SmtpEmailPara, "vbCrLf", "")
                  SmtpEmailPara = Replace(SmtpEmailPara, vbCrLf, "")
                  SmtpEmailPara = Replace(SmtpEmailPara, "vbCr", "")
                  SmtpEmailPara = Replace(SmtpEmailPara, vbCr, "")
                  SmtpEmailPara = Replace(SmtpEmailPara, "vbLf", "")
                  SmtpEmailPara = Replace(SmtpEmailPara, vbLf, "")

                  ' The send gets the account's CC column and the always-copy address, and fills
                  ' MsgErroEmail on failure. On success EmailEnviado becomes 1 and a timestamped
                  ' entry goes in front of the history. Left keeps the first 4000 characters, so
                  ' the oldest text is cut first.
                  If EnviarEmailDranolixMailKit(Smtp, SmtpPorta, SmtpUser, SmtpSenha, SmtpEmailDe, SmtpReplyTo, SmtpNomeDe, SmtpAssunto, SmtpHTMLPersonalizado, SmtpEmailPara, ValNull(RstEmailConta("CC"), ""), EmailSempreMeEnviarCopia, True, SmtpTLS, SmtpSSL, SmtpAnexo, MsgErroEmail) Then
                    Rst4.Add("", Nothing, Recordset.TP.Decimal_0)
                    Rst4.Add("EmailEnviado", 1, Recordset.TP.Inteiro_1)
                    If Trim(Rst1("EmailHistorico")) = "" Then
                      Rst4.Add("EmailHistorico", Microsoft.VisualBasic.Left("Automático - Data/Hora Envio: " & FormatDateTime(Now, DateFormat.GeneralDate) & " Email: " & SmtpEmailPara, 4000), Recordset.TP.Texto_2)
                    Else
                      Rst4.Add("EmailHistorico", Microsoft.VisualBasic.Left("Automático - Data/Hora Envio: " & FormatDateTime(Now, DateFormat.GeneralDate) & " Email: " & SmtpEmailPara & vbCrLf & Rst1("EmailHistorico"), 4000), Recordset.TP.Texto_2)
                    End If
                    fCommander.AtribuirDataOperador(Rst4)
                    db.Execute("UPDATE GERAL.DBO.MovimentoNFE " & Rst4.Update(False) & " WHERE MovimentoNFE.Controle = " & Rst1("Controle"))
                  Else
                    Rst4.Add("", Nothing, Recordset.TP.Decimal_0)
                    Rst4.Add("EmailEnviado", 2, Recordset.TP.Inteiro_1)
                    ' On failure, the error text is prepended to the stored history, capped like a send.
                    Rst4.Add("EmailHistorico", Microsoft.VisualBasic.Left("Automático - Erro no envio de e-mail. Erro: " & MsgErroEmail & vbCrLf & Rst1("EmailHistorico"), 4000), Recordset.TP.Texto_2)
                    fCommander.AtribuirDataOperador(Rst4)
                    db.Execute("UPDATE GERAL.DBO.MovimentoNFE " & Rst4.Update(False) & " WHERE MovimentoNFE.Controle = " & Rst1("Controle"))
                    Call fNFE.Imprime("Não foi possível enviar e-mail para [" & SmtpEmailPara & "]." & vbCrLf & MsgErroEmail, Rst1("Controle"), 0, False, True, True, 0)
                  End If
                Catch ex As Exception
                  Rst4.Add("", Nothing, Recordset.TP.Decimal_0)
                  Rst4.Add("EmailEnviado", 2, Recordset.TP.Inteiro_1)
                  Rst4.Add("EmailHistorico", Microsoft.VisualBasic.Left("Automático - Erro no envio de e-mail. Erro: " & ex.Message & vbCrLf & Rst1("EmailHistorico"), 4000), Recordset.TP.Texto_2)
                  fCommander.AtribuirDataOperador(Rst4)
                  db.Execute("UPDATE GERAL.DBO.MovimentoNFE " & Rst4.Update(False) & " WHERE MovimentoNFE.Controle = " & Rst1("Controle"))
                  Call fNFE.Imprime("Não foi possível enviar e-mail para [" & SmtpEmailPara & "]. Erro: " & ex.Message, Rst1("Controle"), 0, False, True, True, 0)
                End Try
              Else
                ' With no recipient, EmailEnviado becomes 2 and the history is read fresh from the
                ' table before the note is prepended.
                Call RstEmail.Open("SELECT EmailHistorico FROM MovimentoNFe WHERE Controle = " & Rst1("Controle"), db)
                Rst4.Add("", Nothing, Recordset.TP.Decimal_0)
                Rst4.Add("EmailEnviado", 2, Recordset.TP.Inteiro_1)
                Rst4.Add("EmailHistorico", Microsoft.VisualBasic.Left("Automático - Não foi encontrado e-mail para cliente." & vbCrLf & fCommander.ValNull(RstEmail("EmailHistorico"), ""), 4000), Recordset.TP.Texto_2)
                fCommander.AtribuirDataOperador(Rst4)
                db.Execute("UPDATE GERAL.DBO.MovimentoNFE " & Rst4.Update(False) & " WHERE MovimentoNFE.Controle = " & Rst1("Controle"))
              End If

              If SmtpEmailTransportadora <> "" Then
                ' Environment 2 also redirects the carrier copy to the account's own address.
                If byteEnvioNFE = 2 Then
                  SmtpEmailTransportadora = SmtpCopiaPara
                End If
                ' The history is read again, so the customer send's entry stays beneath the carrier's.
                Call RstEmail.Open("SELECT EmailHistorico FROM MovimentoNFe WHERE Controle = " & Rst1("Controle"), db)
                Try
                  ' The carrier gets the same subject, body and attachments; its result goes to
                  ' EmailEnviadoTransportadora, leaving EmailEnviado as the customer step set it.
                  If EnviarEmailDranolixMailKit(Smtp, SmtpPorta, SmtpUser, SmtpSenha, SmtpEmailDe, SmtpReplyTo, SmtpNomeDe, SmtpAssunto, SmtpHTMLPersonalizado, SmtpEmailTransportadora, ValNull(RstEmailConta("CC"), ""), EmailSempreMeEnviarCopia, True, SmtpTLS, SmtpSSL, SmtpAnexo, MsgErroEmail) Then
                    Rst4.Add("", Nothing, Recordset.TP.Decimal_0)
                    Rst4.Add("EmailEnviadoTransportadora", 1, Recordset.TP.Inteiro_1)
                    If Trim(RstEmail("EmailHistorico")) = "" Then
                      Rst4.Add("EmailHistorico", Microsoft.VisualBasic.Left("Automático - Data/Hora Envio: " & FormatDateTime(Now, DateFormat.GeneralDate) & " Email: " & SmtpEmailTransportadora, 4000), Recordset.TP.Texto_2)
                    Else
                      Rst4.Add("EmailHistorico", Microsoft.VisualBasic.Left("Automático - Data/Hora Envio: " & FormatDateTime(Now, DateFormat.GeneralDate) & " Email: " & SmtpEmailTransportadora & vbCrLf & RstEmail("EmailHistorico"), 4000), Recordset.TP.Texto_2)
                    End If
                    fCommander.AtribuirDataOperador(Rst4)
                    db.Execute("UPDATE GERAL.DBO.MovimentoNFE " & Rst4.Update(False) & " WHERE MovimentoNFE.Controle = " & Rst1("Controle"))
                  Else
                    Rst4.Add("", Nothing, Recordset.TP.Decimal_0)
                    Rst4.Add("EmailEnviadoTransportadora", 2, Recordset.TP.Inteiro_1)
                    Rst4.Add("EmailHistorico", Microsoft.VisualBasic.Left("Automático - Erro no envio de e-mail. Erro: " & MsgErroEmail & vbCrLf & RstEmail("EmailHistorico"), 4000), Recordset.TP.Texto_2)
                    fCommander.AtribuirDataOperador(Rst4)
                    db.Execute("UPDATE GERAL.DBO.MovimentoNFE " & Rst4.Update(False) & " WHERE MovimentoNFE.Controle = " & Rst1("Controle"))
                    Call fNFE.Imprime("Não foi possível enviar e-mail para [" & SmtpEmailTransportadora & "]." & vbCrLf & MsgErroEmail, Rst1("Controle"), 0, False, True, True, 0)
                  End If
                Catch ex As Exception
                  Rst4.Add("", Nothing, Recordset.TP.Decimal_0)
                  Rst4.Add("EmailEnviadoTransportadora", 2, Recordset.TP.Inteiro_1)
                  Rst4.Add("EmailHistorico", Microsoft.VisualBasic.Left("Automático - Erro no envio de e-mail. Erro: " & ex.Message & vbCrLf & RstEmail("EmailHistorico"), 4000), Recordset.TP.Texto_2)
                  fCommander.AtribuirDataOperador(Rst4)
                  db.Execute("UPDATE GERAL.DBO.MovimentoNFE " & Rst4.Update(False) & " WHERE MovimentoNFE.Controle = " & Rst1("Controle"))
                  Call fNFE.Imprime("Não foi possível enviar e-mail para [" & SmtpEmailTransportadora & "]. Erro: " & ex.Message, Rst1("Controle"), 0, False, True, True, 0)
                End Try
              Else
                ' With no carrier address, which includes carrier sending being off,
                ' EmailEnviadoTransportadora is set to 2 with a note.
                Call RstEmail.Open("SELECT EmailHistorico FROM MovimentoNFe WHERE Controle = " & Rst1("Controle"), db)
                Rst4.Add("", Nothing, Recordset.TP.Decimal_0)
                Rst4.Add("EmailEnviadoTransportadora", 2, Recordset.TP.Inteiro_1)
                Rst4.Add("EmailHistorico", Microsoft.VisualBasic.Left("Automático - Não foi encontrado e-mail para transportadora." & vbCrLf & fCommander.ValNull(RstEmail("EmailHistorico"), ""), 4000), Recordset.TP.Texto_2)
                fCommander.AtribuirDataOperador(Rst4)
                db.Execute("UPDATE GERAL.DBO.MovimentoNFE " & Rst4.Update(False) & " WHERE MovimentoNFE.Controle = " & Rst1("Controle"))
              End If
            End If
          End If
        End If

        ' Each note is handled on its own, so a failure on one note leaves the rest of the batch
        ' running, apart from the account-not-found exit above.
        Rst1.MoveNext()
      Loop

    End If

  End Sub

End Class
