' Sends e-mail in two ways. One hands the message to the MensageiroCreator component and logs
' failures through Commander; the other builds and sends it with System.Net.Mail. Both return True
' on success and put error text in the ByRef byMensagemErro. Registry reads report the installed
' .NET Framework version. FrameWork_45_Instalado checks the first two dotted parts of
' RetornaFrameWork, which asks Get45or451FromRegistry first and falls back to the last NDP subkey.
Option Compare Text

Imports Microsoft.Win32

Public Class DranolixMailFramework

    ''' <summary>
    ''' Arguments go by position in the component's own order, for example body before subject. A
    ''' non-numeric port makes CInt throw inside the Try, and that failure is reported like any
    ''' other.
    ''' </summary>
    Public Shared Function EnviarEmailDranolixMailKit(ByVal byHostAddress As String, ByVal byHostPort As String, ByVal byUserName As String, ByVal byUserPass As String, ByVal byUserEmail As String, ByVal byUserEmailDisplay As String, ByVal byUserNameDisplay As String, ByVal bySubject As String, ByVal byBody As String, ByVal byTo As String, ByVal byCC As String, ByVal byBcc As String, ByVal byHtml As Boolean, ByVal byTLS As Boolean, ByVal bySSL As Boolean, ByVal byAttachments_separated_by_pipe_or_newline As String, Optional ByRef byMensagemErro As String = "") As Boolean

        Dim nCommander As New Commander()
        Dim m As New Mensageiro.Interop.MensageiroCreator
        EnviarEmailDranolixMailKit = False
        byMensagemErro = ""
        Try

            Dim retorno As String = m.EnviarEmailBasico(byHostAddress, CInt(byHostPort), byUserName, byUserPass, byBody, bySubject, byUserEmail, byTo, byUserEmailDisplay, byUserNameDisplay, byCC, byBcc, byAttachments_separated_by_pipe_or_newline, False, byHtml, True)

            ' Any reply other than "OK" becomes the exception message, so byMensagemErro reads
            ' "Erro ao enviar email (Mensageiro) - " followed by that reply.
            If retorno <> "OK" Then
                Throw New InvalidOperationException(retorno)
            Else
                EnviarEmailDranolixMailKit = True
            End If


        Catch ex As Exception
            EnviarEmailDranolixMailKit = False
            byMensagemErro = "Erro ao enviar email (Mensageiro) - " & ex.Message
            nCommander.GravarLog(byMensagemErro & " - " & ex.StackTrace, True, "", "")
        End Try
        nCommander = Nothing
    End Function

    ''' <summary>
    ''' "4.5.1" gives True, while "4.0" and "3.5.1" give False. A single-part version fails on
    ''' oValor(1), which the Try turns into False. A non-numeric first part throws to the caller,
    ''' because that conversion is outside the Try.
    ''' </summary>
    Public Shared Function FrameWork_45_Instalado() As Boolean
        Dim oRetorno As Boolean = False

        Dim oValor() As String = RetornaFrameWork().Split("."c)
        If Convert.ToUInt32(oValor(0)) = 4 Then
            Try
                Dim valor2 As UInteger = Convert.ToUInt32(oValor(1))
                If valor2 >= 5 Then
                    oRetorno = True
                End If
            Catch ex As Exception

            End Try
        End If
        Return oRetorno
    End Function

    ' .Net MinorVersion 4
    Public Shared Function RetornaFrameWork() As String
        ' The fallback takes the last name GetSubKeyNames returns under NDP and drops its first
        ' character. It parses the rest as a number and appends the SP value: "v3.5" with SP 1
        ' gives "3.5.1", and "v4" with SP 0 gives "4.0".
        Dim nFramework As String = Get45or451FromRegistry()

        If nFramework = "" Then
            Using Key = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP")

                Dim parametros() As String = Key.GetSubKeyNames()

                Dim name As String = parametros(parametros.Length - 1)
                name = name.Remove(0, 1)
                Dim FrameworkVersion As Double = Convert.ToDouble(name, Globalization.CultureInfo.InvariantCulture)
                Using SPKey = Key.OpenSubKey(parametros(parametros.Length - 1))
                    Dim SP As Int32 = Convert.ToInt32(SPKey.GetValue("SP", 0))
                    Return FrameworkVersion.ToString(Globalization.CultureInfo.InvariantCulture) & "." & SP.ToString()
                End Using
            End Using
        Else
            Return nFramework

        End If

    End Function
    ''' <summary>
    ''' OpenRemoteBaseKey with an empty machine name opens the local registry. Each subkey whose
    ''' name converts to a positive number can set retorno, and later matches overwrite earlier
    ''' ones, so the last one wins. A non-numeric subkey name throws from Convert.ToInt32.
    ''' </summary>
    Public Shared Function Get45or451FromRegistry() As String
        Dim retorno As String = ""
        Using baseKey As RegistryKey = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, ""), ndpKey As RegistryKey = baseKey.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Client\")
            If ndpKey IsNot Nothing Then
                Dim k As String
                For Each k In ndpKey.GetSubKeyNames()
                    If Convert.ToInt32(k) > 0 Then
                        Dim subKey As RegistryKey = ndpKey.OpenSubKey(k)
                        Dim versao As String = CStr(subKey.GetValue("Version", ""))
                        versao = versao.Trim

                        ' A non-empty Version on the subkey takes precedence; otherwise a CLIENT
                        ' child with a positive Release supplies the Version.
                        If versao <> "" Then
                            retorno = versao
                        Else
                            For Each StringSubKey As String In subKey.GetSubKeyNames()
                                If StringSubKey.Equals("CLIENT", StringComparison.InvariantCultureIgnoreCase) Then
                                    Dim specificSubKey As RegistryKey = subKey.OpenSubKey(StringSubKey)
                                    Dim Release2 As Integer = 0
                                    Try
                                        ' A missing Release returns "", whose conversion to
                                        ' Integer throws, so the Catch turns it into 0 and that
                                        ' child is skipped.
                                        Release2 = specificSubKey.GetValue("Release", "")
                                    Catch ex As Exception
                                        Release2 = 0
                                    End Try
                                    If Release2 > 0 Then
                                        retorno = specificSubKey.GetValue("Version", "")
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
            End If
        End Using
        Return retorno
    End Function

    ''' <summary>
    ''' Builds a MailMessage and sends it with SmtpClient, setting the process-wide SecurityProtocol
    ''' to TLS 1.2 for the send and restoring it afterwards, whether or not sending succeeded. Other
    ''' connections in the process made during that time also see TLS 1.2.
    ''' </summary>
    Public Shared Function EnviarEmailFrameWork2(ByVal byHostAddress As String, ByVal byHostPort As String, ByVal byUserName As String, ByVal byUserPass As String, ByVal byUserEmail As String, ByVal byUserEmailDisplay As String, ByVal byUserNameDisplay As String, ByVal bySubject As String, ByVal byBody As String, ByVal byTo As String, ByVal byCC As String, ByVal byBcc As String, ByVal byHtml As Boolean, ByVal byTLS As Boolean, ByVal bySSL As Boolean, ByVal byAttachments_separated_by_pipe_or_newline As String, Optional ByRef byMensagemErro As String = "") As Boolean
        EnviarEmailFrameWork2 = False
        byMensagemErro = ""
        'SERVIDOR SMTP
        Dim SMTP_Protocol As System.Net.SecurityProtocolType
        Dim AttachmentsObjs As System.Net.Mail.Attachment
        Dim MailInstance As New System.Net.Mail.MailMessage()
        Dim SMTP As New System.Net.Mail.SmtpClient(byHostAddress)
        Try
            ' Credenciais de usuario e senha
            SMTP.UseDefaultCredentials = False
            SMTP.Credentials = New System.Net.NetworkCredential(byUserName, byUserPass)

            SMTP_Protocol = System.Net.ServicePointManager.SecurityProtocol
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

            'Tipo de criptografia
            SMTP.EnableSsl = bySSL

            ' The port string is converted to Integer here, and a non-numeric value throws inside
            ' the Try.
            SMTP.Port = byHostPort
            If byTLS Then SMTP.TargetName = "STARTTLS/" & byHostAddress
            SMTP.DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.Network

            MailInstance.IsBodyHtml = byHtml   'TRUE= EM HTML

            'MONTAGEM DO EMAIL
            MailInstance.Subject = bySubject 'Assunto
            MailInstance.Body = byBody 'Mensagem

            'Tratamento de anexos
            Dim AttachmentsList() As String = Split(Replace(byAttachments_separated_by_pipe_or_newline, "|", vbCrLf), vbCrLf)
            For i As Integer = 0 To UBound(AttachmentsList)
                If Trim$(AttachmentsList(i)) <> "" Then
                    AttachmentsObjs = New System.Net.Mail.Attachment(AttachmentsList(i))
                    MailInstance.Attachments.Add(AttachmentsObjs)
                End If

            Next

            MailInstance.From = New System.Net.Mail.MailAddress(byUserEmailDisplay, byUserNameDisplay) 'Email remetente

            MailInstance.Priority = System.Net.Mail.MailPriority.High 'Prioridade do email
            'FORMATA OS EMAILS DE DESTINO
            byTo = Replace(Trim(byTo), ";", ",")
            If Len(byTo) > 0 Then
                If Right(byTo, 1) = "," Then byTo = Left(byTo, Len(byTo) - 1)
            End If
            byCC = Replace(Trim(byCC), ";", ",")
            If Len(byCC) > 0 Then
                If Right(byCC, 1) = "," Then byCC = Left(byCC, Len(byCC) - 1)
            End If
            byBcc = Replace(Trim(byBcc), ";", ",")
            If Len(byBcc) > 0 Then
                If Right(byBcc, 1) = "," Then byBcc = Left(byBcc, Len(byBcc) - 1)
            End If

            'DESTINO
            If byTo <> "" Then MailInstance.To.Add(byTo)
            If byCC <> "" Then MailInstance.CC.Add(byCC)
            If byBcc <> "" Then MailInstance.Bcc.Add(byBcc)

            'MONTAGEM FINAL
            SMTP.Send(MailInstance)

            ' True is set only after Send returns without an exception.
            EnviarEmailFrameWork2 = True
        Catch ex As Exception
            EnviarEmailFrameWork2 = False
            byMensagemErro = "Erro ao enviar email EnviarEmailFrameWork2 - " & ex.Message
        End Try
        System.Net.ServicePointManager.SecurityProtocol = SMTP_Protocol
        'LIBERA A MEMÓRIA
        If byAttachments_separated_by_pipe_or_newline <> "" AndAlso AttachmentsObjs IsNot Nothing Then AttachmentsObjs.Dispose()
        ' The message and the client are disposed whether or not sending succeeded.
        MailInstance.Dispose()
        SMTP.Dispose()

    End Function


End Class
