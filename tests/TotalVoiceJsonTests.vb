''' <summary>
''' Checks the JSON helpers of TotalVoiceSMS. The serializer writes a local date as "yyyy-MM-dd
''' HH:mm:ss" text but leaves a UTC date in the serializer's /Date( form. The deserializer reads an
''' API reply into SmsGet and turns its date text into that /Date( form.
''' </summary>
Public Class TotalVoiceJsonTests

    <Fact>
    Public Sub SerializerWritesLocalDatesAsText()
        Assert.Equal("""2020-01-02 03:04:05""", TotalVoiceSMS.JsonSerializer(New Date(2020, 1, 2, 3, 4, 5, DateTimeKind.Local)))
        ' A UTC date carries no offset, so it is left in the serializer's own form.
        Assert.Contains("Date(", TotalVoiceSMS.JsonSerializer(New Date(2020, 1, 2, 3, 4, 5, DateTimeKind.Utc)))
    End Sub

    <Fact>
    Public Sub DeserializeReadsTheReplyAndRewritesDates()
        ' Creates the object without running its constructor, which takes a connection and a
        ' Commander; only the JSON method is needed here.
        Dim sms As TotalVoiceSMS = Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(TotalVoiceSMS))
        Dim resposta = sms.JsonDeserialize(Of SmsGet)("{""status"":200,""sucesso"":true,""motivo"":0,""mensagem"":""dados retornados com sucesso"",""dados"":{""id"":5,""numero_destino"":""51999990000"",""data_criacao"":""2020-01-02 03:04:05"",""mensagem"":""OLA"",""preco"":0.09}}")
        Assert.Equal(200, resposta.status)
        Assert.Equal("51999990000", resposta.dados.numero_destino)
        ' The milliseconds come from reading the date as local time, while the expected suffix is
        ' the literal "+0800" whatever the machine's zone.
        Dim ms = New DateTimeOffset(New Date(2020, 1, 2, 3, 4, 5, DateTimeKind.Local)).ToUnixTimeMilliseconds()
        Assert.Equal("/Date(" & ms & "+0800)/", resposta.dados.data_criacao)
    End Sub

End Class
