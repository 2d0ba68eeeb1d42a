-- Schema of the databases, tables and columns the program's queries name (T-SQL, applied
-- through the SQL Server stand-in, split on GO lines). GERAL is the login's default database,
-- so the unqualified names in the queries live there.
CREATE DATABASE GERAL
GO
CREATE DATABASE CRP0001
GO
CREATE DATABASE DIVERSOS
GO
CREATE DATABASE DOCE
GO
CREATE DATABASE NFE
GO

USE GERAL
GO
-- Named settings (Commander.BuscaEntradaPadrao / GravaEntradaPadrao)
CREATE TABLE EntradaPadrao (
    Entrada varchar(100) NOT NULL PRIMARY KEY,
    Valor varchar(max) NULL
)
GO
-- Report settings; Chave 'TotalVoiceSMS_Token' holds the SMS token
CREATE TABLE ConfigRelatorio (
    Chave varchar(100) NOT NULL PRIMARY KEY,
    Dado varchar(max) NULL
)
GO
CREATE TABLE Terminal (Codigo INT PRIMARY KEY, UltimoControle INT NOT NULL DEFAULT 0)
GO
CREATE PROCEDURE RetornaIDTerminal @IDTerminal INT, @Controle FLOAT OUTPUT AS
BEGIN
    UPDATE Terminal SET UltimoControle = UltimoControle + 1 WHERE Codigo = @IDTerminal
    SELECT @Controle = UltimoControle * 1000 + @IDTerminal FROM Terminal WHERE Codigo = @IDTerminal
END
GO
CREATE TABLE Empresa (
    TipoEmpresaConfiguracao int NOT NULL DEFAULT 0
)
GO
CREATE TABLE Operador (
    Codigo int NOT NULL PRIMARY KEY,
    Nome varchar(50) NULL
)
GO
-- SMTP accounts; SSL and TLS are read back and compared with 1, so they are int, not bit
CREATE TABLE EmailConta (
    Controle int NOT NULL PRIMARY KEY,
    Servidor varchar(100) NOT NULL,
    Porta int NOT NULL,
    SSL int NOT NULL DEFAULT 0,
    TLS int NOT NULL DEFAULT 0,
    Usuario varchar(100) NOT NULL DEFAULT '',
    Senha varchar(100) NOT NULL DEFAULT '',
    Email varchar(100) NOT NULL,
    CC varchar(255) NULL,
    SempreMeEnviarCopia int NOT NULL DEFAULT 0,
    EnviarEmailAutomaticoNFe int NULL,
    Operador int NULL,
    Padrao int NULL
)
GO
-- Customers and suppliers
CREATE TABLE Forcli (
    Codigo int NOT NULL PRIMARY KEY,
    Nome varchar(100) NOT NULL DEFAULT '',
    RazaoSocial varchar(100) NOT NULL DEFAULT '',
    Documento varchar(20) NOT NULL DEFAULT '',
    DataNasc datetime NULL,
    Email varchar(100) NULL,
    EmailNFE varchar(500) NOT NULL DEFAULT ''
)
GO
-- A customer's e-mail addresses; Tipo is 'Financeiro', 'Comercial', 'NF-e' or another text
CREATE TABLE Email (
    Forcli int NOT NULL,
    Email varchar(100) NOT NULL,
    Tipo varchar(20) NULL
)
GO
CREATE TABLE Telefone (
    Codigo int NOT NULL,
    TabelaOrigem varchar(20) NOT NULL,
    Tipo varchar(20) NOT NULL,
    DDD varchar(4) NOT NULL DEFAULT '',
    Fone varchar(20) NOT NULL
)
GO
CREATE TABLE Contato (
    Controle float NOT NULL PRIMARY KEY,
    OrigemTabela varchar(20) NOT NULL,
    OrigemCodigo int NOT NULL,
    Email varchar(100) NULL
)
GO
CREATE TABLE ContatoTipo (
    ContatoControle float NOT NULL,
    Tipo int NOT NULL
)
GO
-- Contact history; rows are inserted through Connection.Execute with a Controle from RetornaIDTerminal
CREATE TABLE ForcliContatos (
    Controle float NOT NULL PRIMARY KEY,
    Forcli int NULL,
    Data datetime NULL,
    DataInclusao datetime NULL,
    Descricao varchar(max) NULL,
    Status int NULL,
    Tipo varchar(20) NULL,
    ControleOrigem float NULL,
    Obs varchar(50) NULL,
    DataAlteracao datetime NULL,
    OperadorAlteracao varchar(50) NULL
)
GO
-- Log of automatic e-mails; the code's INSERTs leave Controle out
CREATE TABLE EmailEnviado (
    Controle int IDENTITY(1,1) PRIMARY KEY,
    TabelaOrigem varchar(50) NULL,
    ChaveOrigem float NULL,
    ChaveOrigemGuid uniqueidentifier NULL,
    Email varchar(100) NULL,
    Texto varchar(max) NULL,
    OrigemEnvio varchar(50) NULL,
    DataEnvio datetime NULL,
    Erro varchar(max) NULL,
    DataAlteracao datetime NULL,
    OperadorAlteracao varchar(50) NULL
)
GO
CREATE TABLE MovtoBanco (
    Codigo int NOT NULL PRIMARY KEY,
    Filial int NOT NULL,
    Forcli int NULL,
    Titulo int NULL,
    Parcela int NULL,
    Parcelas int NOT NULL DEFAULT 0,
    Valor money NOT NULL DEFAULT 0,
    DataVcto datetime NULL,
    DataEmissao datetime NULL,
    Situacao int NULL,
    Imprimir int NULL,
    DebitoEmConta int NULL,
    Carne int NULL,
    Hibrido int NOT NULL DEFAULT 0,
    QRCode varchar(max) NULL
)
GO
CREATE TABLE MovtoBancoTitulos (
    Codigo int NOT NULL,
    ControleParcela float NOT NULL,
    Titulo int NULL
)
GO
CREATE TABLE TipoContasGeral (
    Codigo int NOT NULL PRIMARY KEY,
    ImprimeBoleto int NULL
)
GO
CREATE TABLE CondicoesPgto (
    Codigo int NOT NULL PRIMARY KEY,
    ImpBoleto int NULL
)
GO
CREATE TABLE Transportadora (
    Codigo int NOT NULL PRIMARY KEY,
    Email varchar(100) NULL
)
GO
CREATE TABLE Endereco (
    Codigo int NOT NULL PRIMARY KEY,
    Nome varchar(100) NULL
)
GO
CREATE TABLE Produto (
    Codigo int NOT NULL PRIMARY KEY,
    Grupo int NULL
)
GO
CREATE TABLE ProdutoArquivo (
    Produto int NOT NULL,
    Arquivo varchar(255) NULL,
    NFe int NULL
)
GO
-- Sales and orders
CREATE TABLE Movimento (
    Controle float NOT NULL PRIMARY KEY,
    Filial int NOT NULL,
    Forcli int NULL,
    Nota int NULL,
    Pedido int NULL,
    Natureza int NULL,
    FormaPgto int NULL,
    Transportadora int NULL,
    EndCobranca int NULL,
    DocumentoECF varchar(20) NULL
)
GO
CREATE TABLE MovimentoItem (
    ItemControle float NOT NULL,
    Produto int NOT NULL
)
GO
CREATE TABLE NotaCancelada (
    ControleNFE float NOT NULL,
    Forcli int NULL,
    Filial int NULL
)
GO
-- Electronic invoices; EmailEnviado 5 = waiting, 1 = sent, 2 = failed
CREATE TABLE MovimentoNFe (
    Controle float NOT NULL PRIMARY KEY,
    FilialNFe int NULL,
    Ambiente int NOT NULL,
    ModeloNFE int NOT NULL,
    NotaNFE int NOT NULL,
    SerieNFE int NOT NULL,
    Chave varchar(44) NOT NULL,
    Protocolo varchar(20) NOT NULL DEFAULT '',
    ProtocoloCancelar bigint NOT NULL DEFAULT 0,
    DataNFE datetime NULL,
    Status int NULL,
    DANFE int NULL,
    Servico int NULL,
    NFSeLayout int NULL,
    EmailEnviado int NULL,
    EmailEnviadoTransportadora int NULL,
    EmailHistorico varchar(4000) NOT NULL DEFAULT '',
    DataAlteracao datetime NULL,
    OperadorAlteracao varchar(50) NULL
)
GO
CREATE TABLE MovimentoCCe (
    ChaveEvento varchar(44) NOT NULL
)
GO
CREATE TABLE ManifestoMDFE (
    Controle float NOT NULL PRIMARY KEY,
    Filial int NOT NULL
)
GO
-- Electronic manifests; EmailEnviado 0 = waiting, 1 = sent, 2 = failed
CREATE TABLE MovimentoMDFe (
    Controle float NOT NULL PRIMARY KEY,
    ControleOriginal float NULL,
    FilialMDFE int NULL,
    Ambiente int NOT NULL,
    NumeroMDFE int NULL,
    SerieMDFE int NULL,
    Chave varchar(44) NOT NULL,
    Protocolo varchar(20) NULL,
    ProtocoloCancelar bigint NOT NULL DEFAULT 0,
    DataMDFE datetime NULL,
    Status int NULL,
    DAMDFE int NULL,
    EmailEnviado int NOT NULL DEFAULT 0,
    EmailHistorico varchar(4000) NULL,
    DataAlteracao datetime NULL,
    OperadorAlteracao varchar(50) NULL
)
GO
-- Transport documents (CT-e)
CREATE TABLE ConhecimentoE (
    Controle float NOT NULL PRIMARY KEY,
    Filial int NOT NULL,
    Numero int NULL,
    Tomador int NULL,
    Remetente int NULL,
    Expedidor int NULL,
    Recebedor int NULL,
    Destinatario int NULL,
    TomadorOutros int NULL
)
GO
-- Delivery receipts; Origem is 'CTe', 'NFe', 'NFeInsu', 'NFCe' or 'Pedido'
CREATE TABLE MovimentoComprovanteEntrega (
    Guid uniqueidentifier NOT NULL PRIMARY KEY,
    Filial int NOT NULL,
    Origem varchar(10) NOT NULL,
    ChaveEvento varchar(50) NOT NULL,
    StatusEvento int NULL,
    StatusCancelar int NULL,
    NomeRecebedor varchar(100) NOT NULL DEFAULT '',
    DocRecebedor varchar(20) NOT NULL DEFAULT '',
    DataHoraEntrega datetime NOT NULL,
    tpMotivo int NOT NULL DEFAULT 0,
    xJustMotivo varchar(255) NULL,
    nTentativa int NULL,
    ImagemBase64 varchar(max) NULL
)
GO
-- Files kept on disk (the path is the program's folder plus Arquivo)
CREATE TABLE Arquivo (
    Origem varchar(50) NOT NULL,
    Chave varchar(50) NOT NULL,
    Item int NOT NULL,
    Arquivo varchar(255) NOT NULL
)
GO
CREATE TABLE PDVTerminal (
    pda int NULL
)
GO

USE CRP0001
GO
-- Branches and the mail account each sends through
CREATE TABLE Filial (
    Codigo int NOT NULL PRIMARY KEY,
    Nome varchar(100) NOT NULL DEFAULT '',
    RazaoSocial varchar(100) NOT NULL DEFAULT '',
    Documento varchar(20) NOT NULL DEFAULT '',
    TipoDocumento int NULL,
    ControleEmailConta int NOT NULL DEFAULT 0,
    AssuntoEmail varchar(255) NULL,
    HtmlEmailPersonalizado varchar(max) NULL,
    HtmlEmailPersonalizadoCE varchar(max) NULL
)
GO
-- Addresses copied on a branch's NF-e / MDF-e mail (Modelo 'NFe' or 'MDFe')
CREATE TABLE FilialEmailAutorizado (
    Filial int NOT NULL,
    Modelo varchar(10) NOT NULL,
    Email varchar(100) NULL,
    GrupoProduto varchar(50) NULL
)
GO
CREATE TABLE TipoContas (
    Codigo int NOT NULL PRIMARY KEY,
    Grupo int NULL,
    TipoAcao int NULL,
    ImprimeBoleto int NULL,
    SomaDuplicata int NULL
)
GO
-- Receivable (RecPag 0) and payable titles
CREATE TABLE Titulo (
    Controle float NOT NULL PRIMARY KEY,
    Titulo int NOT NULL,
    Filial int NULL,
    Forcli int NULL,
    RecPag int NULL,
    ControleNota float NULL
)
GO
CREATE TABLE TituloParcelas (
    Controle float NOT NULL PRIMARY KEY,
    ControleTitulo float NOT NULL,
    Tipo int NOT NULL,
    Parcela int NOT NULL,
    Data datetime NOT NULL,
    DataVcto datetime NOT NULL,
    Valor money NOT NULL DEFAULT 0,
    Comentario varchar(max) NOT NULL DEFAULT ''
)
GO

USE DIVERSOS
GO
-- Loyalty programme settings (one row); TempoEnvio* are delays in seconds
CREATE TABLE FidelizacaoConfig (
    EnviarEmailPontos int NOT NULL DEFAULT 0,
    TempoEnvioEmail int NOT NULL DEFAULT 0,
    TextoEmail varchar(max) NOT NULL DEFAULT '',
    TextoEmailCancelamento varchar(max) NOT NULL DEFAULT '',
    EnviarSMSPontos int NOT NULL DEFAULT 0,
    TempoEnvioSMS int NOT NULL DEFAULT 0,
    TextoSMS varchar(max) NULL,
    TextoSMSCancelamento varchar(max) NULL,
    ValidadePontos int NOT NULL DEFAULT 0
)
GO
-- Loyalty points entries; EmailEnviado / SMSEnviado 0 = pending, 1 = sent, 2 = failed
CREATE TABLE FidelizacaoPontos (
    Controle float NOT NULL PRIMARY KEY,
    Forcli int NOT NULL,
    FilialInclusao int NOT NULL,
    Data datetime NOT NULL,
    Historico varchar(100) NOT NULL DEFAULT '',
    Acao int NOT NULL,
    Pontos float NOT NULL,
    ControleResgate float NOT NULL DEFAULT 0,
    DadosEnvio varchar(4000) NOT NULL DEFAULT '',
    EmailEnviado int NOT NULL DEFAULT 0,
    SMSEnviado int NOT NULL DEFAULT 0,
    DataAlteracao datetime NULL,
    OperadorAlteracao varchar(50) NULL
)
GO

USE DOCE
GO
-- Stored PDFs (slips by MovtoBanco.Codigo, NFS-e by MovimentoNFe.Controle), read back as text
CREATE TABLE PDF (
    ControleOrigem float NOT NULL,
    Arquivo varchar(max) NOT NULL DEFAULT ''
)
GO

USE NFE
GO
CREATE TABLE NFE (
    Controle float NOT NULL PRIMARY KEY,
    XMLDistribuicao varchar(max) NULL
)
GO
