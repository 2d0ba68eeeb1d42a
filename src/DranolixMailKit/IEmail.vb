' Declares a COM-visible contract for sending one email through a given host and port with
' credentials, sender display names, recipients, body format and TLS or SSL flags, reporting the
' outcome as a Boolean.
Imports System.Runtime.InteropServices

Namespace DranolixMailKit
    ''' <summary>
    ''' The fixed Guid keeps the interface identity stable for COM clients bound to it, so changing
    ''' it breaks existing registrations.
    ''' </summary>
    <Guid("AD0BF2DF-A87F-4F0E-B97F-1982A5ADF4D7"), ComVisible(True)> _
    Public Interface IEmail

        Function Enviar(ByVal hostAddress As String, ByVal hostPort As String, _
                        ByVal userName As String, ByVal userPass As String, _
                        ByVal userEmail As String, ByVal userEmailDisplay As String, ByVal userNameDisplay As String, ByVal subject As String, _
                        ByVal body As String,
                        ByVal [to] As String, ByVal cc As String, ByVal bcc As String, _
                        ByVal html As Boolean, ByVal TLS As Boolean, ByVal SSL As Boolean, ByVal attachments_separated_by_pipe_or_newline As String) As Boolean

    End Interface

End Namespace
