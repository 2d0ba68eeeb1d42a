''' <summary>
''' Data shape of the "dados" object in the TotalVoice SMS JSON reply, filled by
''' DataContractJsonSerializer.
''' </summary>
Public Class SmsDadosGet
    Property id As Integer
    Property numero_destino As String
    Property data_criacao As String
    Property mensagem As String
    Property preco As Double
    Property status_envio As String
    Property data_status As String
    Property respostas As Object()
End Class
