-- Live database schema (T-SQL). One schema serves the central database and every till's.

CREATE TABLE [Caixa] (
    [Data Operação] DATETIME, [Valor Líquido] MONEY, [Tipo Pagamento] VARCHAR(50), [Nº Cupom] INT, [Operador] VARCHAR(50),
    [Valor Total] MONEY, [Número Pessoas] INT, [Período] VARCHAR(20), [Mesa] INT, [Sangria] MONEY, [Loja] INT, [Ticket] MONEY,
    [Cartão] MONEY, [Nº Caixa] INT, [Data Caixa] DATETIME, [Repique] MONEY, [Crédito Pendura] MONEY, [Setor] VARCHAR(50),
    [Valor Maior] MONEY, [Live] BIT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [Caixa Local] (
    [Data Operação] DATETIME, [Valor Líquido] MONEY, [Tipo Pagamento] VARCHAR(50), [Nº Cupom] INT, [Operador] VARCHAR(50),
    [Valor Total] MONEY, [Número Pessoas] INT, [Período] VARCHAR(20), [Mesa] INT, [Sangria] MONEY, [Loja] INT, [Ticket] MONEY,
    [Cartão] MONEY, [Nº Caixa] INT, [Data Caixa] DATETIME, [Repique] MONEY, [Crédito Pendura] MONEY, [Setor] VARCHAR(50),
    [Valor Maior] MONEY, [Live] BIT NOT NULL DEFAULT 0
)
GO
CREATE TABLE [Produto] (
    [Código Produto] INT, [Nome Produto] VARCHAR(100), [Data Operação] DATETIME, [Operador] VARCHAR(50), [Quantidade] FLOAT,
    [Unidade] VARCHAR(10), [Grupo] VARCHAR(50), [Subgrupo] VARCHAR(50), [Preço] MONEY, [Nº Cupom] INT, [Período] VARCHAR(20),
    [Loja] INT, [Garçom] VARCHAR(50), [Nº Caixa] INT, [Contador Inteiros] INT, [Hora] DATETIME, [Data Caixa] DATETIME,
    [Nº Terminal] INT, [Setor] VARCHAR(50), [Preço Compra] MONEY, [Dividido por] INT, [Data/Hora Venda] DATETIME,
    [Operador Venda] VARCHAR(50), [Data Venda] DATETIME, [1/3] BIT
)
GO
CREATE TABLE [Produto Local] (
    [Código Produto] INT, [Nome Produto] VARCHAR(100), [Data Operação] DATETIME, [Operador] VARCHAR(50), [Quantidade] FLOAT,
    [Unidade] VARCHAR(10), [Grupo] VARCHAR(50), [Subgrupo] VARCHAR(50), [Preço] MONEY, [Nº Cupom] INT, [Período] VARCHAR(20),
    [Loja] INT, [Garçom] VARCHAR(50), [Nº Caixa] INT, [Contador Inteiros] INT, [Hora] DATETIME, [Data Caixa] DATETIME,
    [Nº Terminal] INT, [Setor] VARCHAR(50), [Preço Compra] MONEY, [Dividido por] INT, [Data/Hora Venda] DATETIME,
    [Operador Venda] VARCHAR(50), [Data Venda] DATETIME, [1/3] BIT
)
GO
CREATE TABLE [Comissões] (
    [Código Vendedor] INT, [Data/Hora Vencimento] DATETIME, [Nº Cupom] INT, [Valor] MONEY, [Operador] VARCHAR(50),
    [Período] VARCHAR(20), [Repique] MONEY, [Entrega] BIT, [Balcão] BIT, [Loja] INT, [Nº Caixa] INT, [Data Caixa] DATETIME
)
GO
CREATE TABLE [Comissões Local] (
    [Código Vendedor] INT, [Data/Hora Vencimento] DATETIME, [Nº Cupom] INT, [Valor] MONEY, [Operador] VARCHAR(50),
    [Período] VARCHAR(20), [Repique] MONEY, [Entrega] BIT, [Balcão] BIT, [Loja] INT, [Nº Caixa] INT, [Data Caixa] DATETIME
)
GO
CREATE TABLE [Descontos] (
    [Data Operação] DATETIME, [Valor Desconto] MONEY, [Nº Cupom] INT, [Operador] VARCHAR(50), [Valor Total] MONEY,
    [Número Pessoas] INT, [Período] VARCHAR(20), [Mesa] INT, [Loja] INT, [Data Caixa] DATETIME, [Nº Caixa] INT,
    [Motivo] VARCHAR(100), [Setor] VARCHAR(50)
)
GO
CREATE TABLE [Descontos Local] (
    [Data Operação] DATETIME, [Valor Desconto] MONEY, [Nº Cupom] INT, [Operador] VARCHAR(50), [Valor Total] MONEY,
    [Número Pessoas] INT, [Período] VARCHAR(20), [Mesa] INT, [Loja] INT, [Data Caixa] DATETIME, [Nº Caixa] INT,
    [Motivo] VARCHAR(100), [Setor] VARCHAR(50)
)
GO
CREATE TABLE [Conta Corrente Assinada] (
    [Data Operação] DATETIME, [Data Caixa] DATETIME, [Entrada] MONEY, [Saida] MONEY, [Saldo] MONEY, [Nº Cupom] INT,
    [Nº Caixa] INT, [Loja] INT, [Período] VARCHAR(20), [Nº Caixa Unificado] INT, [Data Movimento] DATETIME
)
GO
CREATE TABLE [Contra Vales Emitidos] (
    [Data/Hora] DATETIME, [Operador] VARCHAR(50), [Valor] MONEY, [Período] VARCHAR(20), [Data Caixa] DATETIME, [Loja] INT,
    [Nº Cupom] INT, [Nº Caixa] INT
)
GO
CREATE TABLE [Contra Vales Emitidos Local] (
    [Data/Hora] DATETIME, [Operador] VARCHAR(50), [Valor] MONEY, [Período] VARCHAR(20), [Data Caixa] DATETIME, [Loja] INT,
    [Nº Cupom] INT, [Nº Caixa] INT
)
GO
CREATE TABLE [Movimentação] (
    [Quantidade] FLOAT, [Preço] MONEY, [Encerrado] BIT, [Mesa] INT, [Nº Cupom Balcão] INT, [Nº Cupom Entrega] INT
)
GO
-- The transfer queue read by Live.
CREATE TABLE [Live] (
    [Nº Cupom] INT, [Nome Computador] VARCHAR(50), [Cancelado] BIT, [Reenvio] BIT, [Data Caixa] DATETIME, [Nº Caixa] INT,
    [Nº Loja] INT, [Nº Terminal] INT
)
GO
-- Live's own row has [Nome] 'Live'; every other row is a till.
CREATE TABLE [Status] (
    [Nome] VARCHAR(50), [Executando] BIT, [Data/Hora] DATETIME
)
GO
CREATE PROCEDURE Table_Live_Select AS
    SELECT [Nº Cupom], [Nome Computador], [Cancelado], [Reenvio], [Data Caixa], [Nº Caixa], [Nº Loja], [Nº Terminal] FROM [Live]
GO
