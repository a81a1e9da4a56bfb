-- The connector's own database objects, which its code uses but does not create.
-- Run once on the ERP's database (SQL Server); batches are separated by GO.

-- Working table of the account statement: velvovo_extracto fills it for one user and customer
-- range, SbsHlpDb.ClienteExtratoHistorico reads and then deletes those rows.
CREATE TABLE [dbo].[velvovo_EXTHIS] (
    [UTIL]      [nvarchar](30) NOT NULL,
    [TERCEIRO]  [nvarchar](15) NOT NULL,
    [CARTEIRA]  [int] NOT NULL,
    [DATA]      [datetime] NULL,
    [HORA]      [nvarchar](8) NULL,
    [TPDOC]     [nvarchar](10) NOT NULL,
    [SERIE]     [int] NOT NULL,
    [NUMERO]    [int] NOT NULL,
    [VNUM]      [nvarchar](30) NULL,
    [VALORMB]   [float] NOT NULL,
    [DESCMB]    [float] NOT NULL,
    [DEBCRE]    [int] NOT NULL
)
GO

-- Account statement of third parties of one type (2 = customers) whose codes are between
-- @TerceiroInicial and @TerceiroFinal, from their documents in PENDENTE: per portfolio, one
-- opening-balance row (TPDOC 'ANT', no date, series and number 0) with what the documents
-- before @DataInicial leave, then one row per document dated from @DataInicial to @DataFinal.
-- Dates come as 'MM/dd/yyyy'. DEBCRE is 1 for a debit, 2 for a credit.
CREATE PROCEDURE [dbo].[velvovo_extracto]
    @TipoTerceiro int,
    @Utilizador nvarchar(30),
    @DataInicial nvarchar(10),
    @DataFinal nvarchar(10),
    @TerceiroInicial nvarchar(15),
    @TerceiroFinal nvarchar(15)
AS
BEGIN
    INSERT INTO velvovo_EXTHIS (UTIL, TERCEIRO, CARTEIRA, DATA, HORA, TPDOC, SERIE, NUMERO, VNUM, VALORMB, DESCMB, DEBCRE)
    SELECT @Utilizador, PE.TERCEIRO, PE.TPCNT, NULL, '', 'ANT', 0, 0, '',
           ABS(SUM(CASE WHEN PE.DEBCRED = 1 THEN PE.VLDOCESC ELSE -PE.VLDOCESC END)), 0,
           CASE WHEN SUM(CASE WHEN PE.DEBCRED = 1 THEN PE.VLDOCESC ELSE -PE.VLDOCESC END) >= 0 THEN 1 ELSE 2 END
    FROM PENDENTE AS PE
    WHERE PE.TPTERC = @TipoTerceiro AND PE.TERCEIRO >= @TerceiroInicial AND PE.TERCEIRO <= @TerceiroFinal
          AND PE.DATADOC < CONVERT(datetime, @DataInicial, 101)
    GROUP BY PE.TERCEIRO, PE.TPCNT;

    INSERT INTO velvovo_EXTHIS (UTIL, TERCEIRO, CARTEIRA, DATA, HORA, TPDOC, SERIE, NUMERO, VNUM, VALORMB, DESCMB, DEBCRE)
    SELECT @Utilizador, PE.TERCEIRO, PE.TPCNT, PE.DATADOC, '', PE.TPDOC, PE.SERIE, PE.NNUMDOC, PE.VNUM, PE.VLDOCESC, 0, PE.DEBCRED
    FROM PENDENTE AS PE
    WHERE PE.TPTERC = @TipoTerceiro AND PE.TERCEIRO >= @TerceiroInicial AND PE.TERCEIRO <= @TerceiroFinal
          AND PE.DATADOC >= CONVERT(datetime, @DataInicial, 101) AND PE.DATADOC <= CONVERT(datetime, @DataFinal, 101);
END
GO

-- What is to be manufactured of each order line (ESTADO 1 to do, 2 started, 3 done).
CREATE TABLE [dbo].[U_VELVOVO_DOCGCLIN] (
    [TPDOCUM]     [nvarchar](10) NOT NULL,
    [SERIE]       [nvarchar](10) NOT NULL,
    [NNUMDOC]     [int] NOT NULL,
    [ANO]         [int] NOT NULL,
    [NUMLINHA]    [int] NOT NULL,
    [QTAFABRICAR] [float] NOT NULL,
    [QTFABRICADA] [float] NOT NULL,
    [FABRICAR]    [smallint] NOT NULL,
    [ESTADO]      [int] NOT NULL,
    CONSTRAINT [PK_U_VELVOVO_DOCGCLIN] PRIMARY KEY CLUSTERED ([TPDOCUM], [SERIE], [NNUMDOC], [ANO], [NUMLINHA])
)
GO

-- Selling prices and discount plans read by ArtigoPvpParaClienteGet.
CREATE TABLE [dbo].[ItemSellingPrices] (
    [ItemID]      [nvarchar](25) NOT NULL,
    [SizeID]      [int] NOT NULL,
    [PriceLineID] [int] NOT NULL,
    [UnitPrice]   [float] NOT NULL,
    CONSTRAINT [PK_ItemSellingPrices] PRIMARY KEY CLUSTERED ([ItemID], [SizeID], [PriceLineID])
)
GO

CREATE TABLE [dbo].[DiscountDefinition] (
    [DiscountId]  [int] NOT NULL,
    [Discount1]   [float] NOT NULL,
    [Discount2]   [float] NOT NULL,
    [Discount3]   [float] NOT NULL,
    [PriceLineID] [int] NOT NULL,
    CONSTRAINT [PK_DiscountDefinition] PRIMARY KEY CLUSTERED ([DiscountId])
)
GO

CREATE TABLE [dbo].[DiscountEligibleItem] (
    [DiscountID]    [int] NOT NULL,
    [CustomerLevel] [int] NOT NULL,
    [FamilyID]      [int] NOT NULL,
    CONSTRAINT [PK_DiscountEligibleItem] PRIMARY KEY CLUSTERED ([DiscountID], [CustomerLevel], [FamilyID])
)
GO
