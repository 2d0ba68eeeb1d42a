' Sends loyalty-point SMS messages through the TotalVoice HTTP API and writes each outcome back to
' the database. Processa wraps IniciaProcesso, which reads every Filial row and calls
' EnviaSMSPontosFidelizacao once per branch. That method selects due, unsent point entries, builds
' each text from a template, posts it through PostSMS and stores a status and history line in
' FidelizacaoPontos. PostSMS decodes the reply with JsonDeserialize into SmsGet. The fRodando flag
' is shared state that stops overlapping runs, and the four birthday and redemption templates are
' loaded once, in the constructor.
Option Compare Text
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Runtime.Serialization.Json
Imports System.IO
Imports System.Text
Imports System.Net.Sockets
Imports System.Security.Cryptography

Public Class TotalVoiceSMS
    Public Enum ProcessandoEvento
        PontosFidelizacao = 0
    End Enum
    Private fProcessandoEvento As ProcessandoEvento
    Private db As Connection
    Private fCommander As Commander
    ''' <summary>
    ''' Set while a run is in progress so that a second call during it does nothing; Processa clears
    ''' it again if the run throws.
    ''' </summary>
    Private fRodando As Boolean
    Private fTextoDiaAniversario As String
    Private fTextoMesAniversario As String
    Private fTextoPosAniversario As String
    Private fTextoResgateCliente As String
    ''' <summary>
    ''' The templates are read once here, so a changed setting only takes effect in a new instance.
    ''' </summary>
    Sub New(byDB As Connection, byCommander As Commander)
        db = byDB
        fCommander = byCommander

        fTextoDiaAniversario = fCommander.ValNull(fCommander.BuscaEntradaPadrao("FidelizacaoEmailDiaAniversário", db), "")
        fTextoMesAniversario = fCommander.ValNull(fCommander.BuscaEntradaPadrao("FidelizacaoEmailMêsAniversário", db), "")
        fTextoPosAniversario = fCommander.ValNull(fCommander.BuscaEntradaPadrao("FidelizacaoEmailPósAniversário", db), "")
        fTextoResgateCliente = fCommander.ValNull(fCommander.BuscaEntradaPadrao("FidelizacaoEmailResgateCliente", db), "")
    End Sub
    ''' <summary>
    ''' Entry point for callers: any exception is logged to the daily file, and fRodando is reset so
    ''' the next call can run again.
    ''' </summary>
    Public Sub Processa()
        Try
            IniciaProcesso()
        Catch ex As Exception
            Imprime("Erro no TotalVoice - CentralDranolix: " & ex.Message)
            fRodando = False
        End Try
    End Sub
    Public Sub IniciaProcesso()
        Dim rst As New Recordset
        Dim sql As String = ""

        ' This sets the protocol for the whole process and must happen before any request is
        ' posted.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        If Not fRodando Then
            fRodando = True

            'ENVIA SMS DOS PONTOS DE FIDELIZAÇÃO
            sql = "SELECT Filial.Codigo, Filial.Nome, ISNULL((SELECT Dado FROM GERAL..ConfigRelatorio WHERE Chave = 'TotalVoiceSMS_Token'), '') AS Token"
            sql &= " FROM CRP0001.dbo.Filial AS Filial"
            sql &= " ORDER BY Filial.Codigo"
            rst.Open(sql, db, True, 0, 10, 0, "")
            Do Until rst.EOF
                ' Each branch is processed in Codigo order and gets its own name for the
                ' {NomeEmpresa} placeholder.
                EnviaSMSPontosFidelizacao(rst("Codigo"), rst("Nome"), rst("Token"))
                rst.MoveNext()
            Loop
            If rst.State = 1 Then rst.Close()

            fRodando = False
        End If
    End Sub
    Public Sub EnviaSMSPontosFidelizacao(byCodigoFilial As Integer, byNomeFilial As String, byToken As String)
        Dim rstSMS As New Recordset
        Dim rstPontoAtualiza As New Recordset
        Dim sql As String
        Dim byMensagemErro As String = ""

        ' Only the first configuration row is read. If there is no row, or EnviarSMSPontos is not
        ' 1, the branch sends nothing.
        rstSMS.Open("SELECT EnviarSMSPontos, TempoEnvioSMS, TextoSMS, TextoSMSCancelamento, ValidadePontos FROM DIVERSOS..FidelizacaoConfig", db, True, 0, 10, 0, "")
        If Not rstSMS.EOF AndAlso rstSMS("EnviarSMSPontos") = 1 Then
            'COLETA OS CLIENTES QUE RECEBERAO O SMS
            Dim rst = New CentralDranolix.Net.Recordset

            sql = "SELECT FidelizacaoPontos.Controle, FidelizacaoPontos.Historico, FidelizacaoPontos.Pontos, FidelizacaoPontos.DadosEnvio, FidelizacaoPontos.Acao, (Telefone.DDD + Telefone.Fone) AS Fone, Forcli.Nome,"
            ' Saldo sums Pontos * Acao over unredeemed entries no older than ValidadePontos days.
            ' For example, with Acao values 1 and -1, entries of 100 and 30 give 100 - 30 = 70.
            sql &= " (SELECT SUM(SomaPontos.Pontos * SomaPontos.Acao) FROM DIVERSOS..FidelizacaoPontos AS SomaPontos WHERE SomaPontos.Forcli = Forcli.Codigo AND SomaPontos.ControleResgate = 0 AND DATEDIFF(d, SomaPontos.Data, getdate()) <= " & rstSMS("ValidadePontos") & ") AS Saldo"
            sql &= " FROM DIVERSOS..FidelizacaoPontos AS FidelizacaoPontos"
            sql &= " INNER JOIN GERAL..Telefone AS Telefone ON Telefone.Codigo = FidelizacaoPontos.Forcli AND TabelaOrigem = 'Forcli' AND Tipo = 'CELULAR'"
            sql &= " INNER JOIN GERAL..Forcli ON FidelizacaoPontos.Forcli = Forcli.Codigo"
            sql &= " WHERE FidelizacaoPontos.SMSEnviado = 0"
            sql &= " AND FidelizacaoPontos.FilialInclusao = " & byCodigoFilial
            ' The entry must be older than TempoEnvioSMS seconds. With 3600, an entry made at
            ' 10:00 becomes eligible after 11:00.
            sql &= " AND DATEDIFF(s, FidelizacaoPontos.Data, getdate()) > " & rstSMS("TempoEnvioSMS")
            ' Style 102 compares only the date part, so entries that became due on an earlier day
            ' are never selected afterwards.
            sql &= " AND CONVERT(nvarchar(10), DATEADD(s, " & rstSMS("TempoEnvioSMS") & ", FidelizacaoPontos.Data), 102) = CONVERT(nvarchar(10), getdate(), 102)"
            rst.Open(sql, db, True, 0, 10, 0, "")
            Do Until rst.EOF
                ' A missing token ends the whole method at the first row. Entries keep SMSEnviado
                ' = 0, so a later run can pick them up once a token exists.
                If fCommander.ValNull(byToken, "") <> "" Then
                    'ENVIA SMS
                    Dim bySMS As String
                    ' Option Compare Text makes these Historico matches case-insensitive. Any
                    ' other history picks the normal or cancellation text by whether Acao is 1.
                    Select Case rst("Historico")
                        Case "Mensagem no Dia do Aniversário"
                            bySMS = fCommander.ValNull(fTextoDiaAniversario, "")
                        Case "Mensagem no Mês do Aniversário"
                            bySMS = fCommander.ValNull(fTextoMesAniversario, "")
                        Case "Mensagem Pós Aniversário"
                            bySMS = fCommander.ValNull(fTextoPosAniversario, "")
                        Case "Resgate Cliente"
                            bySMS = fCommander.ValNull(fTextoResgateCliente, "")
                        Case Else
                            If rst("Acao") = 1 Then
                                bySMS = fCommander.ValNull(rstSMS("TextoSMS"), "")
                            Else
                                bySMS = fCommander.ValNull(rstSMS("TextoSMSCancelamento"), "")
                            End If
                    End Select
                    ' Only the first word of the customer name is used. An empty name still yields
                    ' one empty element, so index 0 exists.
                    Dim nomeCompleto() As String = Split(fCommander.ValNull(rst("Nome"), ""), " ")
                    bySMS = Replace(bySMS, "{NomeEmpresa}", byNomeFilial, , , CompareMethod.Text)
                    bySMS = Replace(bySMS, "{NomeCliente}", nomeCompleto(0), , , CompareMethod.Text)
                    ' Placeholders are replaced case-insensitively. Under comma grouping, 1234.5
                    ' points would read 1,234.5.
                    bySMS = Replace(bySMS, "{PONTOS}", Format(fCommander.ValNull(rst("Pontos"), "0"), "###,###,##0.##"), , , CompareMethod.Text)
                    bySMS = Replace(bySMS, "{SALDO}", Format(fCommander.ValNull(rst("Saldo"), "0"), "###,###,##0.##"), , , CompareMethod.Text)
                    ' Uppercasing comes after substitution, so the name and numbers are uppercased
                    ' as well.
                    bySMS = bySMS.ToUpper()

                    If PostSMS(byToken, fCommander.SoNumeros(rst("Fone"), ""), bySMS, byMensagemErro) Then
                        '-------------
                        'ATUALIZA PONTOS DE FIDELIZAÇÃO PARA SMS ENVIADO
                        '-------------
                        rstPontoAtualiza.Add("", Nothing, Recordset.TP.Decimal_0)
                        ' The new line is placed before any earlier history, newest first. Left
                        ' keeps only the first 4000 characters, so the oldest text is dropped.
                        If Trim(CStr(rst("DadosEnvio"))) = "" Then
                            rstPontoAtualiza.Add("DadosEnvio", Left("Data/Hora Envio SMS: " & FormatDateTime(Now, DateFormat.GeneralDate) & " | Status: Sucesso | Fone: " & rst("Fone"), 4000), Recordset.TP.Texto_2)
                        Else
                            rstPontoAtualiza.Add("DadosEnvio", Left("Data/Hora Envio SMS: " & FormatDateTime(Now, DateFormat.GeneralDate) & " | Status: Sucesso | Fone: " & rst("Fone") & vbCrLf & rst("DadosEnvio"), 4000), Recordset.TP.Texto_2)
                        End If
                        ' SMSEnviado 1 marks success. Because the selection requires 0, the entry
                        ' is not sent again.
                        rstPontoAtualiza.Add("SMSEnviado", 1, Recordset.TP.Inteiro_1)
                        ' Only the success path calls AtribuirDataOperador before the update.
                        fCommander.AtribuirDataOperador(rstPontoAtualiza)
                        ' The row is matched by its Controle key, using the SET text produced by
                        ' rstPontoAtualiza.
                        db.Execute("UPDATE DIVERSOS..FidelizacaoPontos " & rstPontoAtualiza.Update(False) & "WHERE Controle = " & rst("Controle"))
                    Else
                        'NÃO FOI POSSÍVEL ENVIAR SMS
                        rstPontoAtualiza.Add("", Nothing, Recordset.TP.Decimal_0)
                        If Trim(CStr(rst("DadosEnvio"))) = "" Then
                            rstPontoAtualiza.Add("DadosEnvio", Left("Data/Hora Envio SMS: " & FormatDateTime(Now, DateFormat.GeneralDate) & " | Status: Erro (" & byMensagemErro & ") | Fone: " & rst("Fone"), 4000), Recordset.TP.Texto_2)
                        Else
                            rstPontoAtualiza.Add("DadosEnvio", Left("Data/Hora Envio SMS: " & FormatDateTime(Now, DateFormat.GeneralDate) & " | Status: Erro (" & byMensagemErro & ") | Fone: " & rst("Fone") & vbCrLf & rst("DadosEnvio"), 4000), Recordset.TP.Texto_2)
                        End If
                        ' SMSEnviado 2 marks a failed send, which also takes the entry out of
                        ' later selections.
                        rstPontoAtualiza.Add("SMSEnviado", 2, Recordset.TP.Inteiro_1)
                        db.Execute("UPDATE DIVERSOS..FidelizacaoPontos " & rstPontoAtualiza.Update(False) & "WHERE Controle = " & rst("Controle"))
                    End If
                Else
                    fCommander.GravarLog("Não foi possivel enviar SMS Automático (Token não informado).", False, "", "")
                    Exit Sub
                End If

                rst.MoveNext()
            Loop
        End If
    End Sub
    ''' <summary>
    ''' Returns True only when the decoded reply has status 200. Any exception leaves its message in
    ''' byMensagemErro and returns False.
    ''' </summary>
    Private Function PostSMS(byToken As String, byNumeroDestino As String, byMensagem As String, Optional ByRef byMensagemErro As String = "") As Boolean
        ' The endpoint comes from the TotalVoiceSMS_Url setting, with the built-in address passed
        ' to ValNull as the fallback.
        Dim siteUrl As String = fCommander.ValNull(fCommander.BuscaEntradaPadrao("TotalVoiceSMS_Url", db), "https://api.totalvoice.com.br/sms")
        Dim client As New WebClient()
        Dim param As New Collections.Specialized.NameValueCollection()

        Try
            client.Headers("Accept") = "application/json"
            client.Headers.Add("Access-Token", byToken)
            param.Add("numero_destino", byNumeroDestino)
            param.Add("mensagem", byMensagem)
            ' The Boolean is converted to the form value "True".
            param.Add("multi_sms", True)

            ' UploadValues sends a form-encoded POST. An HTTP error status raises an exception,
            ' which lands in the Catch block below.
            Dim responseArray As Byte() = client.UploadValues(siteUrl, "POST", param)
            Dim Json As String = New UTF8Encoding().GetString(responseArray)

            Dim sms = JsonDeserialize(Of SmsGet)(Json)
            ' A reply that parses but has any other status returns False without setting an error
            ' message.
            If sms.status = 200 Then
                Return True
            End If
        Catch ex As Exception
            byMensagemErro = ex.Message
        End Try

        Return False
    End Function
    ''' <summary>
    ''' Appends a time-stamped line to a per-day file under Caminho\log. Any I/O error is swallowed
    ''' after the file number is closed.
    ''' </summary>
    Public Sub Imprime(ByRef byMSG As String)
        Dim Numfile As Integer

        Numfile = FreeFile()
        Try
            ' Closing first makes sure the number is free. Closing a number that is not open does
            ' nothing.
            FileClose(Numfile)
            FileOpen(Numfile, fCommander.Caminho & "\log\TotalVoice " & Format(Today, "yyyy-MM-dd") & ".txt", OpenMode.Append, OpenAccess.ReadWrite, OpenShare.Shared)
            PrintLine(Numfile, "(" & TimeOfDay & ") " & byMSG)
            FileClose(Numfile)
        Catch ex As Exception
            FileClose(Numfile)
        End Try
    End Sub
    ''' <summary>
    ''' Serializes with DataContractJsonSerializer, then rewrites each escaped date of the form
    ''' \/Date(ms+offset)\/ as local "yyyy-MM-dd HH:mm:ss" text.
    ''' </summary>
    Public Shared Function JsonSerializer(Of T)(obj As T) As String
        Dim serializer As New DataContractJsonSerializer(GetType(T))
        Dim ms As New MemoryStream()
        serializer.WriteObject(ms, obj)
        Dim jsonString = Encoding.UTF8.GetString(ms.ToArray())
        ms.Close()
        Dim p = "\\/Date\((\d+)\+\d+\)\\/"
        Dim matchEvaluator As New MatchEvaluator(AddressOf ConvertJsonDateToDateString)
        Dim reg As New Regex(p)
        jsonString = reg.Replace(jsonString, matchEvaluator)
        Return jsonString
    End Function
    ''' <summary>
    ''' The reverse of JsonSerializer: every "yyyy-MM-dd HH:mm:ss" match anywhere in the text is
    ''' turned into the Date form before parsing, including matches inside message text.
    ''' </summary>
    Public Function JsonDeserialize(Of T)(jsonString As String) As T
        Dim p = "\d{4}-\d{2}-\d{2}\s\d{2}:\d{2}:\d{2}"
        Dim matchEvaluator As New MatchEvaluator(AddressOf ConvertDateStringToJsonDate)
        Dim reg As New Regex(p)
        jsonString = reg.Replace(jsonString, matchEvaluator)
        Dim ser = New DataContractJsonSerializer(GetType(T))
        Dim ms = New MemoryStream(Encoding.UTF8.GetBytes(jsonString))
        Return CType(ser.ReadObject(ms), T)
    End Function
    Private Shared Function ConvertJsonDateToDateString(m As Match) As String
        Dim result As String = String.Empty
        Dim dt = New DateTime(1970, 1, 1)
        ' Group 1 holds milliseconds since 1970-01-01. The base date has unspecified kind, so
        ' ToLocalTime treats it as UTC; for example, 0 gives midnight UTC shown in local time.
        dt = dt.AddMilliseconds(Long.Parse(m.Groups(1).Value))
        dt = dt.ToLocalTime()
        result = dt.ToString("yyyy-MM-dd HH:mm:ss")
        Return result
    End Function
    Private Shared Function ConvertDateStringToJsonDate(m As Match) As String
        Dim result As String = String.Empty
        Dim dt = DateTime.Parse(m.Groups(0).Value)
        ' The parsed time is treated as local and moved to UTC. In a UTC-3 zone, "1970-01-01
        ' 03:00:00" becomes 06:00 UTC, which is 21600000 ms.
        dt = dt.ToUniversalTime()
        Dim ts = dt - DateTime.Parse("1970-01-01")
        ' A fixed +0800 suffix is written whatever the local offset is.
        result = String.Format("\/Date({0}+0800)\/", ts.TotalMilliseconds)
        Return result
    End Function
End Class
