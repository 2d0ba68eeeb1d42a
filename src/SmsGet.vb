''' <summary>
''' Top-level TotalVoice JSON reply; PostSMS treats status 200 as success.
''' </summary>
Public Class SmsGet
    Property status As Integer
    Property sucesso As Boolean
    Property motivo As Integer
    Property mensagem As String
    Property dados As SmsDadosGet
End Class
