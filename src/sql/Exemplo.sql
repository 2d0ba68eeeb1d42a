-- Sample data for the example start (T-SQL, loaded after Schema.sql): one branch whose mail
-- account is the SMTP server on 127.0.0.1:2525 without SSL/TLS, one customer with an e-mail
-- address and a mobile phone, and one loyalty points entry of a minute ago, so that a pass
-- sends one e-mail and one SMS.
INSERT INTO GERAL..EmailConta (Controle, Servidor, Porta, SSL, TLS, Usuario, Senha, Email, SempreMeEnviarCopia, EnviarEmailAutomaticoNFe, Padrao) VALUES (1, '127.0.0.1', 2525, 0, 0, '', '', 'loja@exemplo.com.br', 0, 0, 1)
GO
INSERT INTO CRP0001..Filial (Codigo, Nome, RazaoSocial, Documento, TipoDocumento, ControleEmailConta) VALUES (1, 'Loja Exemplo', 'Loja Exemplo Ltda', '12.345.678/0001-90', 1, 1)
GO
INSERT INTO GERAL..Empresa (TipoEmpresaConfiguracao) VALUES (1)
GO
INSERT INTO GERAL..Terminal (Codigo, UltimoControle) VALUES (1, 0)
GO
INSERT INTO GERAL..Forcli (Codigo, Nome, RazaoSocial, Documento, Email) VALUES (1, 'Maria da Silva', 'Maria da Silva', '123.456.789-09', 'maria@exemplo.com.br')
GO
INSERT INTO GERAL..Email (Forcli, Email, Tipo) VALUES (1, 'maria@exemplo.com.br', 'Comercial')
GO
INSERT INTO GERAL..Telefone (Codigo, TabelaOrigem, Tipo, DDD, Fone) VALUES (1, 'Forcli', 'CELULAR', '51', '999990000')
GO
INSERT INTO DIVERSOS..FidelizacaoConfig (EnviarEmailPontos, TempoEnvioEmail, TextoEmail, TextoEmailCancelamento, EnviarSMSPontos, TempoEnvioSMS, TextoSMS, TextoSMSCancelamento, ValidadePontos) VALUES (1, 0, 'Ola {NomeCliente}, voce ganhou {PONTOS} pontos na {NomeEmpresa}.', 'Ola {NomeCliente}, foram estornados {PONTOS} pontos na {NomeEmpresa}.', 1, 0, '{NomeEmpresa}: {NomeCliente}, voce ganhou {PONTOS} pontos. Saldo: {SALDO}.', '{NomeEmpresa}: {NomeCliente}, foram estornados {PONTOS} pontos. Saldo: {SALDO}.', 365)
GO
INSERT INTO DIVERSOS..FidelizacaoPontos (Controle, Forcli, FilialInclusao, Data, Historico, Acao, Pontos, ControleResgate, DadosEnvio, EmailEnviado, SMSEnviado) VALUES (1001, 1, 1, DATEADD(mi, -1, GETDATE()), 'Pontuacao de venda', 1, 10, 0, '', 0, 0)
GO
INSERT INTO GERAL..ConfigRelatorio (Chave, Dado) VALUES ('TotalVoiceSMS_Token', 'token-exemplo')
GO
INSERT INTO GERAL..EntradaPadrao (Entrada, Valor) VALUES ('TotalVoiceSMS_Url', 'http://127.0.0.1:8085/sms')
GO
