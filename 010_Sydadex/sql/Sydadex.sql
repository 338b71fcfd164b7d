-- Sydadex: SQL Server schema of the objects the code names (006 offers and coupons).
-- Codes (CodStato, CodTipo, ...) hold the values of Sydadex.Base.Enumerati; IDPVAttivazione holds
-- store IDs joined by "|". TimeStampCol is the row version the Upd/Del procedures check.

CREATE TABLE Promozione (IDPromo int IDENTITY PRIMARY KEY, Codice nvarchar(20) NOT NULL, Descrizione nvarchar(100) NOT NULL DEFAULT '');
CREATE TABLE TipoOfferta (IDTipoOfferta int IDENTITY PRIMARY KEY, Codice nvarchar(20) NOT NULL, Descrizione nvarchar(100) NOT NULL DEFAULT '');
GO

CREATE TABLE OffertaTestata (
    IDOffertaTestata bigint IDENTITY PRIMARY KEY,
    IDClusterPrezzi int NOT NULL DEFAULT -1,
    IDPVAttivazione nvarchar(max) NOT NULL DEFAULT '',
    Codice nvarchar(50) NOT NULL,
    CodStato smallint NOT NULL DEFAULT 0,
    Descrizione nvarchar(100) NOT NULL,
    IDCategoriaTessFid int NOT NULL DEFAULT -1,
    IDRaccoltaFid int NOT NULL DEFAULT -1,
    DataInizio datetime NOT NULL,
    DataFine datetime NOT NULL,
    CodGGAttivazione smallint NOT NULL DEFAULT 127,
    IDTipoOfferta int NOT NULL DEFAULT -1,
    IDPromo int NOT NULL DEFAULT -1,
    Nota nvarchar(max) NOT NULL DEFAULT '',
    DataStampaAnticipataEtichette datetime NULL,
    TimeStampCol rowversion);
GO
CREATE VIEW viewOffertaTestata AS SELECT * FROM OffertaTestata;
GO

CREATE TABLE OffertaDettaglio (
    IDOffertaDettaglio bigint IDENTITY PRIMARY KEY,
    IDOffertaTestata bigint NOT NULL,
    CodTipo smallint NOT NULL,
    CodStato smallint NOT NULL,
    CodTipoEntitaAnag smallint NOT NULL,
    IDEntitaAnag int NOT NULL,
    Descrizione nvarchar(100) NOT NULL DEFAULT '',
    DataInizio datetime NOT NULL,
    DataFine datetime NOT NULL,
    PrezzoVend decimal(18,4) NOT NULL DEFAULT 0,
    CodTipoValAtt smallint NOT NULL,
    ValAtt decimal(18,4) NOT NULL DEFAULT 0,
    ValAttStep decimal(18,4) NOT NULL DEFAULT 0,
    SogliaAtt decimal(18,4) NOT NULL DEFAULT 0,
    SogliaSubtotale decimal(18,4) NOT NULL DEFAULT 0,
    ValRicompensa decimal(18,4) NOT NULL DEFAULT 0,
    CodOffertaCassa smallint NOT NULL DEFAULT -1,
    CodiceMIX int NOT NULL DEFAULT 0,
    ValAtt2 decimal(18,4) NOT NULL DEFAULT 0, ValRicompensa2 decimal(18,4) NOT NULL DEFAULT 0,
    ValAtt3 decimal(18,4) NOT NULL DEFAULT 0, ValRicompensa3 decimal(18,4) NOT NULL DEFAULT 0,
    ValAtt4 decimal(18,4) NOT NULL DEFAULT 0, ValRicompensa4 decimal(18,4) NOT NULL DEFAULT 0,
    FLCalcolaValOffSuNetto bit NOT NULL DEFAULT 0,
    FLEscludiArtConSconto bit NOT NULL DEFAULT 0,
    FLEscludiRepCassaConSconto bit NOT NULL DEFAULT 0,
    FLEscludiArtNonScontabili bit NOT NULL DEFAULT 0,
    Nota nvarchar(max) NOT NULL DEFAULT '',
    TimeStampCol rowversion);
GO
-- Codice and Descrizione come from the header.
CREATE VIEW viewOffertaDettaglio AS
SELECT d.IDOffertaDettaglio, d.IDOffertaTestata, d.CodTipo, d.CodStato, d.CodTipoEntitaAnag, d.IDEntitaAnag, d.DataInizio, d.DataFine,
       d.PrezzoVend, d.CodTipoValAtt, d.ValAtt, d.ValAttStep, d.SogliaAtt, d.SogliaSubtotale, d.ValRicompensa, d.CodOffertaCassa, d.CodiceMIX,
       d.ValAtt2, d.ValRicompensa2, d.ValAtt3, d.ValRicompensa3, d.ValAtt4, d.ValRicompensa4, d.FLCalcolaValOffSuNetto, d.FLEscludiArtConSconto,
       d.FLEscludiRepCassaConSconto, d.FLEscludiArtNonScontabili, d.Nota, d.TimeStampCol, t.Codice, t.Descrizione
FROM OffertaDettaglio d JOIN OffertaTestata t ON t.IDOffertaTestata = d.IDOffertaTestata;
GO

CREATE TABLE Coupon (
    IDCoupon bigint IDENTITY PRIMARY KEY,
    Codice nvarchar(50) NOT NULL,
    CodTipo smallint NOT NULL,
    CodStato smallint NOT NULL,
    Descrizione nvarchar(100) NOT NULL,
    DescrBreve nvarchar(50) NOT NULL,
    IDPVAttivazione nvarchar(max) NOT NULL DEFAULT '',
    Emissione_PrioritaCasse smallint NOT NULL, Emissione_GGValidita smallint NOT NULL, Emissione_MaxScatti smallint NOT NULL,
    Emissione_MaxVal decimal(18,4) NOT NULL, Emissione_NumStampare smallint NOT NULL, Emissione_FLAccorpaScatti bit NOT NULL,
    Emissione_FLSoloPLUScontSubTot bit NOT NULL, Emissione_FLAbilita bit NOT NULL, Emissione_GGSettimana smallint NOT NULL,
    Emissione_DataInizio datetime NOT NULL, Emissione_DataFine datetime NOT NULL, Emissione_OraInizio time NOT NULL, Emissione_OraFine time NOT NULL,
    Emissione_NumArtScontrino smallint NOT NULL, Emissione_FLEscludiArtConSconto bit NOT NULL, Emissione_FLEscludiRepCassaConSconto bit NOT NULL,
    Redenzione_MaxScatti smallint NOT NULL, Redenzione_MaxVal decimal(18,4) NOT NULL, Redenzione_MinVal decimal(18,4) NOT NULL,
    Redenzione_FLSoloPLUScontSubTot bit NOT NULL, Redenzione_FLAbilita bit NOT NULL, Redenzione_GGSettimana smallint NOT NULL,
    Redenzione_DataInizio datetime NOT NULL, Redenzione_DataFine datetime NOT NULL, Redenzione_OraInizio time NOT NULL, Redenzione_OraFine time NOT NULL,
    Redenzione_CodTipo smallint NOT NULL, Redenzione_CodRifContabCassa smallint NOT NULL, Redenzione_FLEscludiArtConSconto bit NOT NULL,
    Redenzione_FLEscludiRepCassaConSconto bit NOT NULL,
    Beneficio_CodTipoImportoCalcolo smallint NOT NULL, Beneficio_CodTipoCalcolo smallint NOT NULL,
    Nota nvarchar(max) NOT NULL DEFAULT '',
    TimeStampCol rowversion);
GO
CREATE VIEW viewCoupon AS SELECT * FROM Coupon;
GO

CREATE TABLE Coupon_Articoli (IDCoupon bigint NOT NULL, CodTipo smallint NOT NULL, IDArt int NOT NULL, NumRiga int NOT NULL,
    SogliaQta decimal(18,4) NOT NULL, SogliaVal decimal(18,4) NOT NULL, FLObbligatorio bit NOT NULL, TimeStampCol rowversion,
    PRIMARY KEY (IDCoupon, CodTipo, IDArt));
CREATE TABLE Coupon_CatTessFid (IDCoupon bigint NOT NULL, IDCategoriaTessFid int NOT NULL, FLObbligatorio bit NOT NULL,
    TimeStampCol rowversion, PRIMARY KEY (IDCoupon, IDCategoriaTessFid));
CREATE TABLE Coupon_MsgScontrino (IDCoupon bigint NOT NULL, NumRiga smallint NOT NULL, Testo nvarchar(100) NOT NULL,
    CodStile smallint NOT NULL, CodAllinea smallint NOT NULL, TimeStampCol rowversion, PRIMARY KEY (IDCoupon, NumRiga));
CREATE TABLE Coupon_RepCassa (IDCoupon bigint NOT NULL, CodTipo smallint NOT NULL, IDRepartoCassa int NOT NULL, NumRiga int NOT NULL,
    SogliaQta decimal(18,4) NOT NULL, SogliaVal decimal(18,4) NOT NULL, FLObbligatorio bit NOT NULL, TimeStampCol rowversion,
    PRIMARY KEY (IDCoupon, CodTipo, IDRepartoCassa));
CREATE TABLE Coupon_SoglieSpesa (IDCoupon bigint NOT NULL, CodTipo smallint NOT NULL, NumRiga smallint NOT NULL,
    Valore decimal(18,4) NOT NULL, FLObbligatorio bit NOT NULL, TimeStampCol rowversion, PRIMARY KEY (IDCoupon, CodTipo, NumRiga));
CREATE TABLE Coupon_BeneficioVal (IDCoupon bigint NOT NULL, NumRiga smallint NOT NULL, Valore decimal(18,4) NOT NULL,
    TimeStampCol rowversion, PRIMARY KEY (IDCoupon, NumRiga));
GO
CREATE VIEW viewCoupon_Articoli AS SELECT * FROM Coupon_Articoli;
GO
CREATE VIEW viewCoupon_CatTessFid AS SELECT * FROM Coupon_CatTessFid;
GO
CREATE VIEW viewCoupon_MsgScontrino AS SELECT * FROM Coupon_MsgScontrino;
GO
CREATE VIEW viewCoupon_RepCassa AS SELECT * FROM Coupon_RepCassa;
GO
CREATE VIEW viewCoupon_SoglieSpesa AS SELECT * FROM Coupon_SoglieSpesa;
GO
CREATE VIEW viewCoupon_BeneficioVal AS SELECT * FROM Coupon_BeneficioVal;
GO

-- Procedures: Ins returns the new ID and row version, Upd changes the row only if its row version
-- is still @OriginalTimeStampCol and returns the new one, Del deletes only the row version given.

CREATE PROCEDURE uspInsOffertaTestata @IDClusterPrezzi int, @IDPVAttivazione nvarchar(max), @Codice nvarchar(50), @CodStato smallint,
    @Descrizione nvarchar(100), @IDCategoriaTessFid int, @IDRaccoltaFid int, @DataInizio datetime, @DataFine datetime, @CodGGAttivazione smallint,
    @IDTipoOfferta int, @IDPromo int, @Nota nvarchar(max), @TimeStampCol binary(8) OUTPUT, @IDOffertaTestata bigint OUTPUT
AS
INSERT INTO OffertaTestata (IDClusterPrezzi, IDPVAttivazione, Codice, CodStato, Descrizione, IDCategoriaTessFid, IDRaccoltaFid, DataInizio, DataFine,
    CodGGAttivazione, IDTipoOfferta, IDPromo, Nota)
VALUES (@IDClusterPrezzi, @IDPVAttivazione, @Codice, @CodStato, @Descrizione, @IDCategoriaTessFid, @IDRaccoltaFid, @DataInizio, @DataFine,
    @CodGGAttivazione, @IDTipoOfferta, @IDPromo, @Nota);
SET @IDOffertaTestata = SCOPE_IDENTITY();
SELECT @TimeStampCol = TimeStampCol FROM OffertaTestata WHERE IDOffertaTestata = @IDOffertaTestata;
GO
CREATE PROCEDURE uspUpdOffertaTestata @IDOffertaTestata bigint, @IDClusterPrezzi int, @IDPVAttivazione nvarchar(max), @Codice nvarchar(50),
    @CodStato smallint, @Descrizione nvarchar(100), @IDCategoriaTessFid int, @IDRaccoltaFid int, @DataInizio datetime, @DataFine datetime,
    @CodGGAttivazione smallint, @IDTipoOfferta int, @IDPromo int, @Nota nvarchar(max), @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
UPDATE OffertaTestata SET IDClusterPrezzi = @IDClusterPrezzi, IDPVAttivazione = @IDPVAttivazione, Codice = @Codice, CodStato = @CodStato,
    Descrizione = @Descrizione, IDCategoriaTessFid = @IDCategoriaTessFid, IDRaccoltaFid = @IDRaccoltaFid, DataInizio = @DataInizio,
    DataFine = @DataFine, CodGGAttivazione = @CodGGAttivazione, IDTipoOfferta = @IDTipoOfferta, IDPromo = @IDPromo, Nota = @Nota
WHERE IDOffertaTestata = @IDOffertaTestata AND TimeStampCol = @OriginalTimeStampCol;
IF @@ROWCOUNT = 0 RAISERROR('OffertaTestata %I64d: row changed or deleted', 16, 1, @IDOffertaTestata);
SELECT @TimeStampCol = TimeStampCol FROM OffertaTestata WHERE IDOffertaTestata = @IDOffertaTestata;
GO
CREATE PROCEDURE uspDelOffertaTestata @IDOffertaTestata bigint, @TimeStampCol binary(8)
AS
DELETE FROM OffertaTestata WHERE IDOffertaTestata = @IDOffertaTestata AND TimeStampCol = @TimeStampCol;
IF @@ROWCOUNT = 0 RAISERROR('OffertaTestata %I64d: row changed or deleted', 16, 1, @IDOffertaTestata);
GO

CREATE PROCEDURE uspInsOffertaDettaglio @IDOffertaTestata bigint, @CodTipo smallint, @CodStato smallint, @CodTipoEntitaAnag smallint,
    @IDEntitaAnag int, @Descrizione nvarchar(100), @DataInizio datetime, @DataFine datetime, @PrezzoVend decimal(18,4), @CodTipoValAtt smallint,
    @ValAtt decimal(18,4), @ValAttStep decimal(18,4), @SogliaAtt decimal(18,4), @SogliaSubtotale decimal(18,4), @ValRicompensa decimal(18,4),
    @CodiceMIX int, @ValAtt2 decimal(18,4), @ValRicompensa2 decimal(18,4), @ValAtt3 decimal(18,4), @ValRicompensa3 decimal(18,4),
    @ValAtt4 decimal(18,4), @ValRicompensa4 decimal(18,4), @FLCalcolaValOffSuNetto bit, @FLEscludiArtConSconto bit,
    @FLEscludiRepCassaConSconto bit, @FLEscludiArtNonScontabili bit, @Nota nvarchar(max), @TimeStampCol binary(8) OUTPUT,
    @IDOffertaDettaglio bigint OUTPUT
AS
INSERT INTO OffertaDettaglio (IDOffertaTestata, CodTipo, CodStato, CodTipoEntitaAnag, IDEntitaAnag, Descrizione, DataInizio, DataFine, PrezzoVend,
    CodTipoValAtt, ValAtt, ValAttStep, SogliaAtt, SogliaSubtotale, ValRicompensa, CodiceMIX, ValAtt2, ValRicompensa2, ValAtt3, ValRicompensa3,
    ValAtt4, ValRicompensa4, FLCalcolaValOffSuNetto, FLEscludiArtConSconto, FLEscludiRepCassaConSconto, FLEscludiArtNonScontabili, Nota)
VALUES (@IDOffertaTestata, @CodTipo, @CodStato, @CodTipoEntitaAnag, @IDEntitaAnag, @Descrizione, @DataInizio, @DataFine, @PrezzoVend,
    @CodTipoValAtt, @ValAtt, @ValAttStep, @SogliaAtt, @SogliaSubtotale, @ValRicompensa, @CodiceMIX, @ValAtt2, @ValRicompensa2, @ValAtt3,
    @ValRicompensa3, @ValAtt4, @ValRicompensa4, @FLCalcolaValOffSuNetto, @FLEscludiArtConSconto, @FLEscludiRepCassaConSconto,
    @FLEscludiArtNonScontabili, @Nota);
SET @IDOffertaDettaglio = SCOPE_IDENTITY();
SELECT @TimeStampCol = TimeStampCol FROM OffertaDettaglio WHERE IDOffertaDettaglio = @IDOffertaDettaglio;
GO
CREATE PROCEDURE uspUpdOffertaDettaglio @IDOffertaDettaglio bigint, @IDOffertaTestata bigint, @CodTipo smallint, @CodStato smallint,
    @CodTipoEntitaAnag smallint, @IDEntitaAnag int, @Descrizione nvarchar(100), @DataInizio datetime, @DataFine datetime, @PrezzoVend decimal(18,4),
    @CodTipoValAtt smallint, @ValAtt decimal(18,4), @ValAttStep decimal(18,4), @SogliaAtt decimal(18,4), @SogliaSubtotale decimal(18,4),
    @ValRicompensa decimal(18,4), @CodiceMIX int, @ValAtt2 decimal(18,4), @ValRicompensa2 decimal(18,4), @ValAtt3 decimal(18,4),
    @ValRicompensa3 decimal(18,4), @ValAtt4 decimal(18,4), @ValRicompensa4 decimal(18,4), @FLCalcolaValOffSuNetto bit,
    @FLEscludiArtConSconto bit, @FLEscludiRepCassaConSconto bit, @FLEscludiArtNonScontabili bit, @Nota nvarchar(max),
    @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
UPDATE OffertaDettaglio SET IDOffertaTestata = @IDOffertaTestata, CodTipo = @CodTipo, CodStato = @CodStato, CodTipoEntitaAnag = @CodTipoEntitaAnag,
    IDEntitaAnag = @IDEntitaAnag, Descrizione = @Descrizione, DataInizio = @DataInizio, DataFine = @DataFine, PrezzoVend = @PrezzoVend,
    CodTipoValAtt = @CodTipoValAtt, ValAtt = @ValAtt, ValAttStep = @ValAttStep, SogliaAtt = @SogliaAtt, SogliaSubtotale = @SogliaSubtotale,
    ValRicompensa = @ValRicompensa, CodiceMIX = @CodiceMIX, ValAtt2 = @ValAtt2, ValRicompensa2 = @ValRicompensa2, ValAtt3 = @ValAtt3,
    ValRicompensa3 = @ValRicompensa3, ValAtt4 = @ValAtt4, ValRicompensa4 = @ValRicompensa4, FLCalcolaValOffSuNetto = @FLCalcolaValOffSuNetto,
    FLEscludiArtConSconto = @FLEscludiArtConSconto, FLEscludiRepCassaConSconto = @FLEscludiRepCassaConSconto,
    FLEscludiArtNonScontabili = @FLEscludiArtNonScontabili, Nota = @Nota
WHERE IDOffertaDettaglio = @IDOffertaDettaglio AND TimeStampCol = @OriginalTimeStampCol;
IF @@ROWCOUNT = 0 RAISERROR('OffertaDettaglio %I64d: row changed or deleted', 16, 1, @IDOffertaDettaglio);
SELECT @TimeStampCol = TimeStampCol FROM OffertaDettaglio WHERE IDOffertaDettaglio = @IDOffertaDettaglio;
GO
CREATE PROCEDURE uspDelOffertaDettaglio @IDOffertaDettaglio bigint, @TimeStampCol binary(8)
AS
DELETE FROM OffertaDettaglio WHERE IDOffertaDettaglio = @IDOffertaDettaglio AND TimeStampCol = @TimeStampCol;
IF @@ROWCOUNT = 0 RAISERROR('OffertaDettaglio %I64d: row changed or deleted', 16, 1, @IDOffertaDettaglio);
GO
-- Back to OffertaDettaglio_CodStato.Elaborato (0) once the line has been sent.
CREATE PROCEDURE uspResetCodStatoOffertaDettaglio @IDOffertaDettaglio bigint
AS
UPDATE OffertaDettaglio SET CodStato = 0 WHERE IDOffertaDettaglio = @IDOffertaDettaglio;
GO

CREATE PROCEDURE uspInsCoupon @Codice nvarchar(50), @CodTipo smallint, @CodStato smallint, @Descrizione nvarchar(100), @DescrBreve nvarchar(50),
    @IDPVAttivazione nvarchar(max), @Emissione_PrioritaCasse smallint, @Emissione_GGValidita smallint, @Emissione_MaxScatti smallint,
    @Emissione_MaxVal decimal(18,4), @Emissione_NumStampare smallint, @Emissione_FLAccorpaScatti bit, @Emissione_FLSoloPLUScontSubTot bit,
    @Emissione_FLAbilita bit, @Emissione_GGSettimana smallint, @Emissione_DataInizio datetime, @Emissione_DataFine datetime,
    @Emissione_OraInizio time, @Emissione_OraFine time, @Emissione_NumArtScontrino smallint, @Emissione_FLEscludiArtConSconto bit,
    @Emissione_FLEscludiRepCassaConSconto bit, @Redenzione_MaxScatti smallint, @Redenzione_MaxVal decimal(18,4), @Redenzione_MinVal decimal(18,4),
    @Redenzione_FLSoloPLUScontSubTot bit, @Redenzione_FLAbilita bit, @Redenzione_GGSettimana smallint, @Redenzione_DataInizio datetime,
    @Redenzione_DataFine datetime, @Redenzione_OraInizio time, @Redenzione_OraFine time, @Redenzione_CodTipo smallint,
    @Redenzione_CodRifContabCassa smallint, @Redenzione_FLEscludiArtConSconto bit, @Redenzione_FLEscludiRepCassaConSconto bit,
    @Beneficio_CodTipoImportoCalcolo smallint, @Beneficio_CodTipoCalcolo smallint, @Nota nvarchar(max), @TimeStampCol binary(8) OUTPUT,
    @IDCoupon bigint OUTPUT
AS
INSERT INTO Coupon (Codice, CodTipo, CodStato, Descrizione, DescrBreve, IDPVAttivazione, Emissione_PrioritaCasse, Emissione_GGValidita,
    Emissione_MaxScatti, Emissione_MaxVal, Emissione_NumStampare, Emissione_FLAccorpaScatti, Emissione_FLSoloPLUScontSubTot, Emissione_FLAbilita,
    Emissione_GGSettimana, Emissione_DataInizio, Emissione_DataFine, Emissione_OraInizio, Emissione_OraFine, Emissione_NumArtScontrino,
    Emissione_FLEscludiArtConSconto, Emissione_FLEscludiRepCassaConSconto, Redenzione_MaxScatti, Redenzione_MaxVal, Redenzione_MinVal,
    Redenzione_FLSoloPLUScontSubTot, Redenzione_FLAbilita, Redenzione_GGSettimana, Redenzione_DataInizio, Redenzione_DataFine,
    Redenzione_OraInizio, Redenzione_OraFine, Redenzione_CodTipo, Redenzione_CodRifContabCassa, Redenzione_FLEscludiArtConSconto,
    Redenzione_FLEscludiRepCassaConSconto, Beneficio_CodTipoImportoCalcolo, Beneficio_CodTipoCalcolo, Nota)
VALUES (@Codice, @CodTipo, @CodStato, @Descrizione, @DescrBreve, @IDPVAttivazione, @Emissione_PrioritaCasse, @Emissione_GGValidita,
    @Emissione_MaxScatti, @Emissione_MaxVal, @Emissione_NumStampare, @Emissione_FLAccorpaScatti, @Emissione_FLSoloPLUScontSubTot,
    @Emissione_FLAbilita, @Emissione_GGSettimana, @Emissione_DataInizio, @Emissione_DataFine, @Emissione_OraInizio, @Emissione_OraFine,
    @Emissione_NumArtScontrino, @Emissione_FLEscludiArtConSconto, @Emissione_FLEscludiRepCassaConSconto, @Redenzione_MaxScatti,
    @Redenzione_MaxVal, @Redenzione_MinVal, @Redenzione_FLSoloPLUScontSubTot, @Redenzione_FLAbilita, @Redenzione_GGSettimana,
    @Redenzione_DataInizio, @Redenzione_DataFine, @Redenzione_OraInizio, @Redenzione_OraFine, @Redenzione_CodTipo,
    @Redenzione_CodRifContabCassa, @Redenzione_FLEscludiArtConSconto, @Redenzione_FLEscludiRepCassaConSconto,
    @Beneficio_CodTipoImportoCalcolo, @Beneficio_CodTipoCalcolo, @Nota);
SET @IDCoupon = SCOPE_IDENTITY();
SELECT @TimeStampCol = TimeStampCol FROM Coupon WHERE IDCoupon = @IDCoupon;
GO
CREATE PROCEDURE uspUpdCoupon @IDCoupon bigint, @Codice nvarchar(50), @CodTipo smallint, @CodStato smallint, @Descrizione nvarchar(100),
    @DescrBreve nvarchar(50), @IDPVAttivazione nvarchar(max), @Emissione_PrioritaCasse smallint, @Emissione_GGValidita smallint,
    @Emissione_MaxScatti smallint, @Emissione_MaxVal decimal(18,4), @Emissione_NumStampare smallint, @Emissione_FLAccorpaScatti bit,
    @Emissione_FLSoloPLUScontSubTot bit, @Emissione_FLAbilita bit, @Emissione_GGSettimana smallint, @Emissione_DataInizio datetime,
    @Emissione_DataFine datetime, @Emissione_OraInizio time, @Emissione_OraFine time, @Emissione_NumArtScontrino smallint,
    @Emissione_FLEscludiArtConSconto bit, @Emissione_FLEscludiRepCassaConSconto bit, @Redenzione_MaxScatti smallint,
    @Redenzione_MaxVal decimal(18,4), @Redenzione_MinVal decimal(18,4), @Redenzione_FLSoloPLUScontSubTot bit, @Redenzione_FLAbilita bit,
    @Redenzione_GGSettimana smallint, @Redenzione_DataInizio datetime, @Redenzione_DataFine datetime, @Redenzione_OraInizio time,
    @Redenzione_OraFine time, @Redenzione_CodTipo smallint, @Redenzione_CodRifContabCassa smallint, @Redenzione_FLEscludiArtConSconto bit,
    @Redenzione_FLEscludiRepCassaConSconto bit, @Beneficio_CodTipoImportoCalcolo smallint, @Beneficio_CodTipoCalcolo smallint,
    @Nota nvarchar(max), @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
UPDATE Coupon SET Codice = @Codice, CodTipo = @CodTipo, CodStato = @CodStato, Descrizione = @Descrizione, DescrBreve = @DescrBreve,
    IDPVAttivazione = @IDPVAttivazione, Emissione_PrioritaCasse = @Emissione_PrioritaCasse, Emissione_GGValidita = @Emissione_GGValidita,
    Emissione_MaxScatti = @Emissione_MaxScatti, Emissione_MaxVal = @Emissione_MaxVal, Emissione_NumStampare = @Emissione_NumStampare,
    Emissione_FLAccorpaScatti = @Emissione_FLAccorpaScatti, Emissione_FLSoloPLUScontSubTot = @Emissione_FLSoloPLUScontSubTot,
    Emissione_FLAbilita = @Emissione_FLAbilita, Emissione_GGSettimana = @Emissione_GGSettimana, Emissione_DataInizio = @Emissione_DataInizio,
    Emissione_DataFine = @Emissione_DataFine, Emissione_OraInizio = @Emissione_OraInizio, Emissione_OraFine = @Emissione_OraFine,
    Emissione_NumArtScontrino = @Emissione_NumArtScontrino, Emissione_FLEscludiArtConSconto = @Emissione_FLEscludiArtConSconto,
    Emissione_FLEscludiRepCassaConSconto = @Emissione_FLEscludiRepCassaConSconto, Redenzione_MaxScatti = @Redenzione_MaxScatti,
    Redenzione_MaxVal = @Redenzione_MaxVal, Redenzione_MinVal = @Redenzione_MinVal, Redenzione_FLSoloPLUScontSubTot = @Redenzione_FLSoloPLUScontSubTot,
    Redenzione_FLAbilita = @Redenzione_FLAbilita, Redenzione_GGSettimana = @Redenzione_GGSettimana, Redenzione_DataInizio = @Redenzione_DataInizio,
    Redenzione_DataFine = @Redenzione_DataFine, Redenzione_OraInizio = @Redenzione_OraInizio, Redenzione_OraFine = @Redenzione_OraFine,
    Redenzione_CodTipo = @Redenzione_CodTipo, Redenzione_CodRifContabCassa = @Redenzione_CodRifContabCassa,
    Redenzione_FLEscludiArtConSconto = @Redenzione_FLEscludiArtConSconto, Redenzione_FLEscludiRepCassaConSconto = @Redenzione_FLEscludiRepCassaConSconto,
    Beneficio_CodTipoImportoCalcolo = @Beneficio_CodTipoImportoCalcolo, Beneficio_CodTipoCalcolo = @Beneficio_CodTipoCalcolo, Nota = @Nota
WHERE IDCoupon = @IDCoupon AND TimeStampCol = @OriginalTimeStampCol;
IF @@ROWCOUNT = 0 RAISERROR('Coupon %I64d: row changed or deleted', 16, 1, @IDCoupon);
SELECT @TimeStampCol = TimeStampCol FROM Coupon WHERE IDCoupon = @IDCoupon;
GO
CREATE PROCEDURE uspDelCoupon @IDCoupon bigint, @TimeStampCol binary(8)
AS
DELETE FROM Coupon WHERE IDCoupon = @IDCoupon AND TimeStampCol = @TimeStampCol;
IF @@ROWCOUNT = 0 RAISERROR('Coupon %I64d: row changed or deleted', 16, 1, @IDCoupon);
GO

CREATE PROCEDURE uspInsCouponArt @IDCoupon bigint, @CodTipo smallint, @IDArt int, @NumRiga int, @SogliaQta decimal(18,4), @SogliaVal decimal(18,4),
    @FLObbligatorio bit, @TimeStampCol binary(8) OUTPUT
AS
INSERT INTO Coupon_Articoli (IDCoupon, CodTipo, IDArt, NumRiga, SogliaQta, SogliaVal, FLObbligatorio)
VALUES (@IDCoupon, @CodTipo, @IDArt, @NumRiga, @SogliaQta, @SogliaVal, @FLObbligatorio);
SELECT @TimeStampCol = TimeStampCol FROM Coupon_Articoli WHERE IDCoupon = @IDCoupon AND CodTipo = @CodTipo AND IDArt = @IDArt;
GO
CREATE PROCEDURE uspInsCouponCatTessFid @IDCoupon bigint, @IDCategoriaTessFid int, @FLObbligatorio bit, @TimeStampCol binary(8) OUTPUT
AS
INSERT INTO Coupon_CatTessFid (IDCoupon, IDCategoriaTessFid, FLObbligatorio) VALUES (@IDCoupon, @IDCategoriaTessFid, @FLObbligatorio);
SELECT @TimeStampCol = TimeStampCol FROM Coupon_CatTessFid WHERE IDCoupon = @IDCoupon AND IDCategoriaTessFid = @IDCategoriaTessFid;
GO
CREATE PROCEDURE uspInsCouponMsgScontrino @IDCoupon bigint, @NumRiga smallint, @Testo nvarchar(100), @CodStile smallint, @CodAllinea smallint,
    @TimeStampCol binary(8) OUTPUT
AS
INSERT INTO Coupon_MsgScontrino (IDCoupon, NumRiga, Testo, CodStile, CodAllinea) VALUES (@IDCoupon, @NumRiga, @Testo, @CodStile, @CodAllinea);
SELECT @TimeStampCol = TimeStampCol FROM Coupon_MsgScontrino WHERE IDCoupon = @IDCoupon AND NumRiga = @NumRiga;
GO
CREATE PROCEDURE uspUpdCouponMsgScontrino @IDCoupon bigint, @NumRiga smallint, @Testo nvarchar(100), @CodStile smallint, @CodAllinea smallint,
    @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
UPDATE Coupon_MsgScontrino SET Testo = @Testo, CodStile = @CodStile, CodAllinea = @CodAllinea
WHERE IDCoupon = @IDCoupon AND NumRiga = @NumRiga AND TimeStampCol = @OriginalTimeStampCol;
IF @@ROWCOUNT = 0 RAISERROR('Coupon_MsgScontrino %I64d/%d: row changed or deleted', 16, 1, @IDCoupon, @NumRiga);
SELECT @TimeStampCol = TimeStampCol FROM Coupon_MsgScontrino WHERE IDCoupon = @IDCoupon AND NumRiga = @NumRiga;
GO
CREATE PROCEDURE uspInsCouponRepCassa @IDCoupon bigint, @CodTipo smallint, @IDRepartoCassa int, @NumRiga int, @SogliaQta decimal(18,4),
    @SogliaVal decimal(18,4), @FLObbligatorio bit, @TimeStampCol binary(8) OUTPUT
AS
INSERT INTO Coupon_RepCassa (IDCoupon, CodTipo, IDRepartoCassa, NumRiga, SogliaQta, SogliaVal, FLObbligatorio)
VALUES (@IDCoupon, @CodTipo, @IDRepartoCassa, @NumRiga, @SogliaQta, @SogliaVal, @FLObbligatorio);
SELECT @TimeStampCol = TimeStampCol FROM Coupon_RepCassa WHERE IDCoupon = @IDCoupon AND CodTipo = @CodTipo AND IDRepartoCassa = @IDRepartoCassa;
GO
CREATE PROCEDURE uspInsCouponSogliaSpesa @IDCoupon bigint, @CodTipo smallint, @NumRiga smallint, @Valore decimal(18,4), @FLObbligatorio bit,
    @TimeStampCol binary(8) OUTPUT
AS
INSERT INTO Coupon_SoglieSpesa (IDCoupon, CodTipo, NumRiga, Valore, FLObbligatorio) VALUES (@IDCoupon, @CodTipo, @NumRiga, @Valore, @FLObbligatorio);
SELECT @TimeStampCol = TimeStampCol FROM Coupon_SoglieSpesa WHERE IDCoupon = @IDCoupon AND CodTipo = @CodTipo AND NumRiga = @NumRiga;
GO
CREATE PROCEDURE uspUpdCouponSogliaSpesa @IDCoupon bigint, @CodTipo smallint, @NumRiga smallint, @Valore decimal(18,4), @FLObbligatorio bit,
    @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
UPDATE Coupon_SoglieSpesa SET Valore = @Valore, FLObbligatorio = @FLObbligatorio
WHERE IDCoupon = @IDCoupon AND CodTipo = @CodTipo AND NumRiga = @NumRiga AND TimeStampCol = @OriginalTimeStampCol;
IF @@ROWCOUNT = 0 RAISERROR('Coupon_SoglieSpesa %I64d/%d: row changed or deleted', 16, 1, @IDCoupon, @NumRiga);
SELECT @TimeStampCol = TimeStampCol FROM Coupon_SoglieSpesa WHERE IDCoupon = @IDCoupon AND CodTipo = @CodTipo AND NumRiga = @NumRiga;
GO
CREATE PROCEDURE uspInsCouponBeneficioVal @IDCoupon bigint, @NumRiga smallint, @Valore decimal(18,4), @TimeStampCol binary(8) OUTPUT
AS
INSERT INTO Coupon_BeneficioVal (IDCoupon, NumRiga, Valore) VALUES (@IDCoupon, @NumRiga, @Valore);
SELECT @TimeStampCol = TimeStampCol FROM Coupon_BeneficioVal WHERE IDCoupon = @IDCoupon AND NumRiga = @NumRiga;
GO
CREATE PROCEDURE uspUpdCouponBeneficioVal @IDCoupon bigint, @NumRiga smallint, @Valore decimal(18,4), @OriginalTimeStampCol binary(8),
    @TimeStampCol binary(8) OUTPUT
AS
UPDATE Coupon_BeneficioVal SET Valore = @Valore WHERE IDCoupon = @IDCoupon AND NumRiga = @NumRiga AND TimeStampCol = @OriginalTimeStampCol;
IF @@ROWCOUNT = 0 RAISERROR('Coupon_BeneficioVal %I64d/%d: row changed or deleted', 16, 1, @IDCoupon, @NumRiga);
SELECT @TimeStampCol = TimeStampCol FROM Coupon_BeneficioVal WHERE IDCoupon = @IDCoupon AND NumRiga = @NumRiga;
GO
