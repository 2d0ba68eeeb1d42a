''' <summary>DranolixMailFramework.EnviarEmailFrameWork2 through System.Net.Mail to an SMTP server on this machine.</summary>
Public Class DranolixMailFrameworkTests

    <Fact>
    Public Sub EnviarEmailFrameWork2SendsOrGivesTheError()
        ' A fresh folder under the temp path, named with a GUID, keeps the attachment files of
        ' repeated runs apart.
        Dim pasta = IO.Path.Combine(IO.Path.GetTempPath(), "fw2" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(pasta)
        Dim boleto = IO.Path.Combine(pasta, "Boleto0000001.pdf"), nota = IO.Path.Combine(pasta, "Nota.xml"), carta = IO.Path.Combine(pasta, "Carta.pdf")
        IO.File.WriteAllText(boleto, "%PDF-1.4")
        IO.File.WriteAllText(nota, "<nfeProc/>")
        IO.File.WriteAllText(carta, "%PDF-1.4 carta")
        Dim erro As String = "antes", porta As Integer
        Using smtp As New SmtpCaptura
            ' The port is kept after the Using block ends, so the second send can aim at the same
            ' port once nothing listens there.
            porta = smtp.Porta
            ' Recipient lists take ";" and a trailing separator; attachments are separated by CRLF or "|".
            Assert.True(DranolixMailFramework.EnviarEmailFrameWork2("127.0.0.1", porta, "", "", "loja@exemplo.com.br", "vendas@exemplo.com.br", "Loja Centro", "Assunto do teste",
                                                                     "<b>Corpo</b>", "a@cliente.com.br; b@cliente.com.br;", "c@cliente.com.br", "d@cliente.com.br", True, False, False, boleto & vbCrLf & nota & "|" & carta, erro))
            Assert.Equal("", erro)
            Dim msg = Assert.Single(smtp.Mensagens)
            Assert.Equal({"a@cliente.com.br", "b@cliente.com.br", "c@cliente.com.br", "d@cliente.com.br"}, smtp.Destinatarios.ToArray())
            Assert.Equal({"a@cliente.com.br", "b@cliente.com.br"}, msg.To.Mailboxes.Select(Function(m) m.Address).ToArray())
            Assert.Equal("c@cliente.com.br", msg.Cc.Mailboxes.Single().Address)
            Dim de = msg.From.Mailboxes.Single()
            Assert.Equal("vendas@exemplo.com.br", de.Address)
            Assert.Equal("Loja Centro", de.Name)
            Assert.Equal("Assunto do teste", msg.Subject)
            Assert.Equal("<b>Corpo</b>", msg.HtmlBody.TrimEnd())
            ' The attachments arrive in the order given: each path, whether split by CRLF or by
            ' "|", becomes one part named by its file name.
            Assert.Equal({"Boleto0000001.pdf", "Nota.xml", "Carta.pdf"}, msg.Attachments.OfType(Of MimeKit.MimePart)().Select(Function(p) p.FileName).ToArray())
        End Using

        ' Nothing listens there any more.
        Assert.False(DranolixMailFramework.EnviarEmailFrameWork2("127.0.0.1", porta, "", "", "loja@exemplo.com.br", "vendas@exemplo.com.br", "Loja Centro", "Assunto",
                                                                  "Corpo", "a@cliente.com.br", "", "", True, False, False, "", erro))
        ' On failure the function returns False and fills erro with text that starts with this
        ' prefix.
        Assert.StartsWith("Erro ao enviar email EnviarEmailFrameWork2 - ", erro)
    End Sub

End Class
