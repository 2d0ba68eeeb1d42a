' Stand-in for the maker's Mensageiro component (not to be had here): sends e-mail for real
' through MailKit, with the members the program calls.
Imports MailKit.Net.Smtp
Imports MimeKit

Namespace Interop

    Public Class MensageiroCreator

        ''' <summary>
        ''' Recipient lists are separated by ";" or ","; attachment paths by CRLF or "|", empty
        ''' entries skipped. Returns "OK" or the error's text.
        ''' </summary>
        Public Function EnviarEmailBasico(ByVal host As String, ByVal port As Integer, ByVal username As String, ByVal password As String, ByVal texto As String, ByVal assunto As String, ByVal Email As String, ByVal EmailDestino As String, ByVal de As String, ByVal para As String, ByVal copias As String, ByVal copiasOcultas As String, ByVal anexos As String, ByVal confirmacao As Boolean, ByVal html As Boolean, ByVal validarCert As Boolean) As String
            Try
                Dim msg As New MimeMessage()
                msg.From.Add(New MailboxAddress(para, If(de <> "", de, Email)))
                If de <> "" AndAlso Email <> "" AndAlso de <> Email Then msg.Sender = New MailboxAddress(para, Email)
                Enderecos(msg.To, EmailDestino)
                Enderecos(msg.Cc, copias)
                Enderecos(msg.Bcc, copiasOcultas)
                msg.Subject = assunto
                If confirmacao Then msg.Headers.Add(HeaderId.DispositionNotificationTo, If(de <> "", de, Email))

                Dim corpo As New BodyBuilder()
                If html Then corpo.HtmlBody = texto Else corpo.TextBody = texto
                For Each arquivo As String In Split(Replace(anexos & "", vbCrLf, "|"), "|")
                    arquivo = Trim(arquivo)
                    ' The paths are Windows paths: the name is what follows the last separator.
                    If arquivo <> "" Then corpo.Attachments.Add(Mid(arquivo, InStrRev(Replace(arquivo, "\", "/"), "/") + 1), System.IO.File.ReadAllBytes(arquivo))
                Next
                msg.Body = corpo.ToMessageBody()

                Using smtp As New SmtpClient()
                    If Not validarCert Then smtp.ServerCertificateValidationCallback = Function(s, c, h, e) True
                    smtp.Connect(host, port, MailKit.Security.SecureSocketOptions.Auto)
                    If username <> "" AndAlso smtp.Capabilities.HasFlag(SmtpCapabilities.Authentication) Then smtp.Authenticate(username, password)
                    smtp.Send(msg)
                    smtp.Disconnect(True)
                End Using
                Return "OK"
            Catch ex As Exception
                Return ex.Message
            End Try
        End Function

        Private Sub Enderecos(ByVal lista As InternetAddressList, ByVal enderecos As String)
            For Each endereco As String In Split(Replace(enderecos & "", ";", ","), ",")
                If Trim(endereco) <> "" Then lista.Add(MailboxAddress.Parse(Trim(endereco)))
            Next
        End Sub

    End Class

End Namespace
