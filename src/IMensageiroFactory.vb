''' <summary>
''' Declares the messaging contract for email and WhatsApp: creating, opening and exiting email,
''' WhatsApp and central objects per operator, sending email with explicit host settings, and
''' sending WhatsApp text and files to number arrays or to one forcli value, either plainly,
''' waiting, or with a callback address and control value. EnviarWhatsappPorForcli alone takes an
''' array of messages. Send methods return a String. Previews, scheduling and the create, open and
''' exit members return Object, except OpenHtmlEditor, which returns a String. Connecting and number
''' checks return Boolean.
''' </summary>
Public Interface IMensageiroFactory
    Function AgendarMensagem(ByVal origem As String, ByVal descricao As String, ByVal mensagem As String, ByVal arquivos() As String, ByVal topico As Integer, ByVal data As String, ByVal forcli As Integer) As Object
    Function ConectarWhatsapp() As Boolean
    Function CreateCentral(ByVal operador As Short) As Object
    Function CreateEmail(ByVal operador As Short) As Object
    Function CreateWhatsapp(ByVal operador As Short) As Object
    Function EnviarEmailBasico(ByVal host As String, ByVal port As Integer, ByVal username As String, ByVal password As String, ByVal texto As String, ByVal assunto As String, ByVal Email As String, ByVal EmailDestino As String, ByVal de As String, ByVal para As String, ByVal copias As String, ByVal copiasOcultas As String, ByVal anexos As String, ByVal confirmacao As Boolean, ByVal html As Boolean, ByVal validarCert As Boolean) As String
    Function EnviarWhatsappBasico(ByVal mensagem As String, ByVal numeros() As String, ByVal arquivos() As String) As String
    Function EnviarWhatsappBasicoAguardar(ByVal mensagem As String, ByVal numeros() As String, ByVal arquivos() As String) As String
    Function EnviarWhatsappPorForcliAguardar(ByVal mensagem As String, ByVal forcli As Integer, ByVal arquivos() As String) As String
    Function EnviarWhatsappPorForcliCallback(ByVal mensagem As String, ByVal forcli As Integer, ByVal arquivos() As String, ByVal callbackFunctionAdress As Integer, ByVal controle As Integer) As String
    Function EnviarWhatsappPorForcli(ByVal mensagem() As String, ByVal forcli As Integer, ByVal arquivos() As String) As String
    Function EnviarWhatsappPreviewArquivos(ByVal mensagem As String, ByVal numeros() As String, ByVal arquivos() As String) As Object
    Function EnviarWhatsappPreview(ByVal mensagem As String, ByVal numeros() As String) As Object
    Function ExitCentral() As Object
    Function OpenCentral() As Object
    Function OpenEmail() As Object
    Function OpenHtmlEditor() As String
    Function OpenWhatsapp() As Object
    Function OpenWhatsappConfig() As Object
    Function ValidarNumeroWhatsapp(ByVal numero As String) As Boolean
End Interface
