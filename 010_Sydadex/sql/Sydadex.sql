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
       d.FLEscludiRepCassaConSconto, d.FLEscludiArtNonScontabili, d.Nota, d.TimeStampCol, t.Codice, t.Descrizione,
       CASE WHEN d.CodTipoEntitaAnag = 1 THEN d.IDEntitaAnag ELSE -1 END AS IDArt -- 1: Articolo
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

-- Sydadex.Settings: configuration values per section (TipoConf) and key (Cod), enabled areas, flow log.
CREATE TABLE Configurazioni (TipoConf smallint NOT NULL, Cod int NOT NULL, Valore nvarchar(max) NULL, ValoreBin varbinary(max) NULL,
    PRIMARY KEY (TipoConf, Cod));
CREATE TABLE Gestioni (CodGestione int PRIMARY KEY, CodAbilitazione bit NOT NULL DEFAULT 0);
CREATE TABLE LogFlussi (ID bigint IDENTITY PRIMARY KEY, IDPV int NOT NULL DEFAULT -1, CodTipo smallint NOT NULL, Data datetime NOT NULL,
    DataFlusso datetime NOT NULL);
GO

-- Sydadex.Fidelity: point collections, card categories and circuits, card holders, cards, balances per card and
-- collection, card movements (FLExport = 1 once sent to the tills). Holder names are stored with
-- ENCRYPTBYPASSPHRASE under the pass phrase the fidelity export is given.
CREATE TABLE RaccoltaFid (IDRaccoltaFid int IDENTITY PRIMARY KEY, Codice nvarchar(20) NOT NULL UNIQUE, Descrizione nvarchar(100) NOT NULL DEFAULT '',
    DataInizio datetime NOT NULL, DataFine datetime NOT NULL, DataFineRitiroPremi datetime NOT NULL);
CREATE TABLE CategoriaTessFid (IDCategoriaTessFid int IDENTITY PRIMARY KEY, Codice nvarchar(20) NOT NULL UNIQUE, Descrizione nvarchar(100) NOT NULL DEFAULT '');
CREATE TABLE CircuitoTessFid (IDCircuitoTessFid int IDENTITY PRIMARY KEY, Codice nvarchar(20) NOT NULL UNIQUE, Descrizione nvarchar(100) NOT NULL DEFAULT '');
CREATE TABLE ClienteFid (IDClienteFid int IDENTITY PRIMARY KEY, Codice nvarchar(20) NOT NULL UNIQUE, Nome varbinary(256) NULL, Cognome varbinary(256) NULL);
CREATE TABLE TesseraFid (IDTessFid int IDENTITY PRIMARY KEY, Codice nvarchar(20) NOT NULL UNIQUE, IDClienteFid int NOT NULL DEFAULT -1,
    IDCategoriaTessFid int NOT NULL, IDCircuitoTessFid int NOT NULL DEFAULT -1, IDPV int NOT NULL DEFAULT -1, CodStato smallint NOT NULL,
    DataScadenza datetime NOT NULL);
CREATE TABLE AccumulatoreFid (IDTessFid int NOT NULL, IDRaccoltaFid int NOT NULL, SaldoTotale int NOT NULL DEFAULT 0, DataUltimaSpesa datetime NOT NULL,
    PRIMARY KEY (IDTessFid, IDRaccoltaFid));
CREATE TABLE TessFidMov (IDTessFidMov bigint IDENTITY PRIMARY KEY, IDTessFid int NOT NULL, IDRaccoltaFid int NOT NULL DEFAULT -1,
    IDPV int NOT NULL DEFAULT -1, Data datetime NOT NULL, Punti int NOT NULL DEFAULT 0, FLExport bit NOT NULL DEFAULT 0);
GO
-- Offer headers with the codes of their collection and card category (the till exports write them).
CREATE VIEW viewOffertaTestata AS
SELECT t.*, rf.Codice AS CodRaccoltaFid, ctf.Codice AS CodCategoriaTessFid
FROM OffertaTestata t LEFT JOIN RaccoltaFid rf ON rf.IDRaccoltaFid = t.IDRaccoltaFid
     LEFT JOIN CategoriaTessFid ctf ON ctf.IDCategoriaTessFid = t.IDCategoriaTessFid;
GO

-- Sydadex.Contabilita: payment schemes of invoiced customers (with their instalments and the due dates of each
-- sales document) and of suppliers (FLDefault: scheme of suppliers without one; FLNoteCredito: scheme of credit notes).
CREATE TABLE PagamentoBase (CodTipo smallint PRIMARY KEY, Descrizione nvarchar(50) NOT NULL);
CREATE TABLE ClienteFattSchemaPag (IDSchemaPagClienteFatt int IDENTITY PRIMARY KEY, Codice nvarchar(50) NOT NULL UNIQUE,
    Descrizione nvarchar(100) NOT NULL DEFAULT '', CodTipoPagamento smallint NOT NULL DEFAULT 0, DescrBanca nvarchar(100) NOT NULL DEFAULT '',
    BancaABI nvarchar(5) NOT NULL DEFAULT '', BancaCAB nvarchar(5) NOT NULL DEFAULT '', BancaConto nvarchar(23) NOT NULL DEFAULT '');
CREATE TABLE ClienteFattSchemaPagRata (IDSchemaPagClienteFattRata int IDENTITY PRIMARY KEY, IDSchemaPagClienteFatt int NOT NULL,
    Giorni smallint NOT NULL, FineMese bit NOT NULL DEFAULT 0, Percentuale decimal(9,4) NOT NULL);
CREATE TABLE ClienteFattScadenzaPag (IDClienteFattScadenzaPag bigint IDENTITY PRIMARY KEY, IDDoc bigint NOT NULL,
    IDSchemaPagClienteFattRata int NOT NULL, Data datetime NOT NULL, Importo decimal(18,4) NOT NULL);
CREATE TABLE FornSchemaPag (IDSchemaPagForn int IDENTITY PRIMARY KEY, Codice nvarchar(50) NOT NULL UNIQUE, Descrizione nvarchar(100) NOT NULL DEFAULT '',
    FLDefault bit NOT NULL DEFAULT 0, FLNoteCredito bit NOT NULL DEFAULT 0);
GO
CREATE VIEW viewClienteFattSchemaPag AS
SELECT S.*, ISNULL(P.Descrizione, '') AS DescrTipoPagamento FROM ClienteFattSchemaPag S LEFT JOIN PagamentoBase P ON P.CodTipo = S.CodTipoPagamento;
GO

-- Sydadex.Anag (010_Sydadex/src/Anag, not Articoli): one table per data class, columns named as the item
-- fields; the data classes read "view" + table and write the table with parameterised SQL. ID -1 = none;
-- FLDefault/FLTabacchi/FLCeDi mark the default, tobacco and Ce.Di. rows; FLEsportato marks exported rows.
CREATE TABLE Categoria (IDCategoria int IDENTITY PRIMARY KEY, Codice nvarchar(50) NOT NULL DEFAULT '', Descrizione nvarchar(100) NOT NULL DEFAULT '', Nota nvarchar(max) NOT NULL DEFAULT '', FLTabacchi bit NOT NULL DEFAULT 0);
GO
CREATE VIEW viewCategoria AS SELECT * FROM Categoria;
GO
CREATE TABLE Classe (IDClasse int IDENTITY PRIMARY KEY, IDCategoria int NOT NULL DEFAULT -1, IDRepartoCassa int NOT NULL DEFAULT -1, Codice nvarchar(50) NOT NULL DEFAULT '', Descrizione nvarchar(100) NOT NULL DEFAULT '', Nota nvarchar(max) NOT NULL DEFAULT '');
GO
CREATE VIEW viewClasse AS SELECT c.*, k.Codice AS CodCategoria FROM Classe c LEFT JOIN Categoria k ON k.IDCategoria = c.IDCategoria;
GO
CREATE TABLE SottoClasse (IDSottoClasse int IDENTITY PRIMARY KEY, IDClasse int NOT NULL DEFAULT -1, Codice nvarchar(50) NOT NULL DEFAULT '', Descrizione nvarchar(100) NOT NULL DEFAULT '', Nota nvarchar(max) NOT NULL DEFAULT '');
GO
CREATE VIEW viewSottoClasse AS SELECT s.*, c.Codice AS CodClasse, k.Codice AS CodCategoria FROM SottoClasse s LEFT JOIN Classe c ON c.IDClasse = s.IDClasse LEFT JOIN Categoria k ON k.IDCategoria = c.IDCategoria;
GO
CREATE TABLE Composizione (IDComposizione int IDENTITY PRIMARY KEY, Codice nvarchar(50) NOT NULL DEFAULT '', Descrizione nvarchar(100) NOT NULL DEFAULT '');
GO
CREATE VIEW viewComposizione AS SELECT * FROM Composizione;
GO
CREATE TABLE GruppoArticoli (IDGruppoArt int IDENTITY PRIMARY KEY, Codice nvarchar(50) NOT NULL DEFAULT '', Descrizione nvarchar(100) NOT NULL DEFAULT '');
GO
CREATE VIEW viewGruppoArticoli AS SELECT * FROM GruppoArticoli;
GO
CREATE TABLE Provenienza (IDProvenienza int IDENTITY PRIMARY KEY, Codice nvarchar(50) NOT NULL DEFAULT '', Descrizione nvarchar(100) NOT NULL DEFAULT '');
GO
CREATE VIEW viewProvenienza AS SELECT * FROM Provenienza;
GO
CREATE TABLE Produttore (IDProduttore int IDENTITY PRIMARY KEY, Codice nvarchar(50) NOT NULL DEFAULT '', Descrizione nvarchar(100) NOT NULL DEFAULT '', Indirizzo nvarchar(100) NOT NULL DEFAULT '', Citta nvarchar(100) NOT NULL DEFAULT '', CAP nvarchar(50) NOT NULL DEFAULT '', Referente1_Nominativo nvarchar(100) NOT NULL DEFAULT '', Referente1_Titolo nvarchar(100) NOT NULL DEFAULT '', Referente1_NumTelUff nvarchar(100) NOT NULL DEFAULT '', Referente1_NumTelCell nvarchar(100) NOT NULL DEFAULT '', Referente1_NumTelFax nvarchar(100) NOT NULL DEFAULT '', Referente1_IndEMail nvarchar(100) NOT NULL DEFAULT '', Referente2_Nominativo nvarchar(100) NOT NULL DEFAULT '', Referente2_Titolo nvarchar(100) NOT NULL DEFAULT '', Referente2_NumTelUff nvarchar(100) NOT NULL DEFAULT '', Referente2_NumTelCell nvarchar(100) NOT NULL DEFAULT '', Referente2_NumTelFax nvarchar(100) NOT NULL DEFAULT '', Referente2_IndEMail nvarchar(100) NOT NULL DEFAULT '', Referente3_Nominativo nvarchar(100) NOT NULL DEFAULT '', Referente3_Titolo nvarchar(100) NOT NULL DEFAULT '', Referente3_NumTelUff nvarchar(100) NOT NULL DEFAULT '', Referente3_NumTelCell nvarchar(100) NOT NULL DEFAULT '', Referente3_NumTelFax nvarchar(100) NOT NULL DEFAULT '', Referente3_IndEMail nvarchar(100) NOT NULL DEFAULT '', Referente4_Nominativo nvarchar(100) NOT NULL DEFAULT '', Referente4_Titolo nvarchar(100) NOT NULL DEFAULT '', Referente4_NumTelUff nvarchar(100) NOT NULL DEFAULT '', Referente4_NumTelCell nvarchar(100) NOT NULL DEFAULT '', Referente4_NumTelFax nvarchar(100) NOT NULL DEFAULT '', Referente4_IndEMail nvarchar(100) NOT NULL DEFAULT '', Referente5_Nominativo nvarchar(100) NOT NULL DEFAULT '', Referente5_Titolo nvarchar(100) NOT NULL DEFAULT '', Referente5_NumTelUff nvarchar(100) NOT NULL DEFAULT '', Referente5_NumTelCell nvarchar(100) NOT NULL DEFAULT '', Referente5_NumTelFax nvarchar(100) NOT NULL DEFAULT '', Referente5_IndEMail nvarchar(100) NOT NULL DEFAULT '');
GO
CREATE VIEW viewProduttore AS SELECT * FROM Produttore;
GO
CREATE TABLE RepartoCassa (IDRepartoCassa int IDENTITY PRIMARY KEY, Codice int NOT NULL DEFAULT 0, Descrizione nvarchar(100) NOT NULL DEFAULT '', AliquotaIVA decimal(18,4) NOT NULL DEFAULT 0, PercMargine decimal(18,4) NOT NULL DEFAULT 0, IDBancoBilancia int NOT NULL DEFAULT -1, FLDefault bit NOT NULL DEFAULT 0, FLTabacchi bit NOT NULL DEFAULT 0);
GO
CREATE VIEW viewRepartoCassa AS SELECT * FROM RepartoCassa;
GO
CREATE TABLE UnitaMisura (IDUnitaMisura int IDENTITY PRIMARY KEY, Codice nvarchar(50) NOT NULL DEFAULT '', Sigla nvarchar(50) NOT NULL DEFAULT '', Descrizione nvarchar(100) NOT NULL DEFAULT '', Imballo bit NOT NULL DEFAULT 0, UMVendPeso bit NOT NULL DEFAULT 0, UMVendVol bit NOT NULL DEFAULT 0, UMVendLun bit NOT NULL DEFAULT 0, FLDefault bit NOT NULL DEFAULT 0);
GO
CREATE VIEW viewUnitaMisura AS SELECT * FROM UnitaMisura;
GO
CREATE TABLE AliquotaIVA (IDAliquotaIVA int IDENTITY PRIMARY KEY, Codice nvarchar(50) NOT NULL DEFAULT '', Descrizione nvarchar(100) NOT NULL DEFAULT '', Aliquota decimal(18,4) NOT NULL DEFAULT 0, FatturaPA_Natura smallint NOT NULL DEFAULT 0, FatturaPA_RifNormativo nvarchar(100) NOT NULL DEFAULT '', FLDefault bit NOT NULL DEFAULT 0);
GO
CREATE VIEW viewAliquotaIVA AS SELECT * FROM AliquotaIVA;
GO
CREATE TABLE BancoBilancia (IDBancoBilancia int IDENTITY PRIMARY KEY, Codice tinyint NOT NULL DEFAULT 0, Descrizione nvarchar(100) NOT NULL DEFAULT '');
GO
CREATE VIEW viewBancoBilancia AS SELECT * FROM BancoBilancia;
GO
CREATE TABLE OperatoreRegCassa (IDOperatoreRegCassa int IDENTITY PRIMARY KEY, IDPV int NOT NULL DEFAULT -1, Codice nvarchar(50) NOT NULL DEFAULT '', Descrizione nvarchar(100) NOT NULL DEFAULT '');
GO
CREATE VIEW viewOperatoreRegCassa AS SELECT * FROM OperatoreRegCassa;
GO
CREATE TABLE RegistratoreCassa (IDRegCassa int IDENTITY PRIMARY KEY, IDPV int NOT NULL DEFAULT -1, Codice nvarchar(50) NOT NULL DEFAULT '', Descrizione nvarchar(100) NOT NULL DEFAULT '');
GO
CREATE VIEW viewRegistratoreCassa AS SELECT * FROM RegistratoreCassa;
GO
-- Payment flags of the tenders, read per receipt row by ExportContabilita through viewScontrinoDettaglio.
CREATE TABLE TenderRegCassa (IDTenderRegCassa int IDENTITY PRIMARY KEY, IDPV int NOT NULL DEFAULT -1, Codice nvarchar(50) NOT NULL DEFAULT '', Descrizione nvarchar(100) NOT NULL DEFAULT '', FLElettronico bit NOT NULL DEFAULT 0, FLBuonoPasto bit NOT NULL DEFAULT 0, FLBuonoPastoElettronico bit NOT NULL DEFAULT 0, FLBuonoSconto bit NOT NULL DEFAULT 0);
GO
CREATE VIEW viewTenderRegCassa AS SELECT * FROM TenderRegCassa;
GO
CREATE TABLE RepartoStatPV (IDRepStatPV int IDENTITY PRIMARY KEY, IDPV int NOT NULL DEFAULT -1, Codice nvarchar(50) NOT NULL DEFAULT '', Descrizione nvarchar(100) NOT NULL DEFAULT '');
GO
CREATE VIEW viewRepartoStatPV AS SELECT * FROM RepartoStatPV;
GO
CREATE TABLE RegistratoreCassa_EOD (IDRegCassaEOD bigint IDENTITY PRIMARY KEY, IDRegCassa int NOT NULL DEFAULT -1, NumChiusura int NOT NULL DEFAULT 0, Data datetime NULL, Corrispettivo decimal(18,4) NOT NULL DEFAULT 0, Progressivo decimal(18,4) NOT NULL DEFAULT 0, ValAnnulli decimal(18,4) NOT NULL DEFAULT 0, ValResi decimal(18,4) NOT NULL DEFAULT 0, ValSconti decimal(18,4) NOT NULL DEFAULT 0, ValTransAbortite decimal(18,4) NOT NULL DEFAULT 0, NumTransAbortite smallint NOT NULL DEFAULT 0, CodStatoTrasm smallint NOT NULL DEFAULT 0, IDTrasm bigint NOT NULL DEFAULT -1, NumScontrini int NOT NULL DEFAULT 0, PuntiFidErogati int NOT NULL DEFAULT 0, PuntiFidSpesi int NOT NULL DEFAULT 0, FLEsportato bit NOT NULL DEFAULT 0);
GO
CREATE VIEW viewRegistratoreCassa_EOD AS SELECT e.*, r.Codice AS CodRegCassa, r.IDPV FROM RegistratoreCassa_EOD e JOIN RegistratoreCassa r ON r.IDRegCassa = e.IDRegCassa;
GO
CREATE TABLE RegistratoreCassa_RiepilogoIVA (IDRegCassaRiepilogoIVA bigint IDENTITY PRIMARY KEY, IDRegCassaEOD bigint NOT NULL DEFAULT -1, Aliquota decimal(18,4) NOT NULL DEFAULT 0, Imponibile decimal(18,4) NOT NULL DEFAULT 0, Imposta decimal(18,4) NOT NULL DEFAULT 0, Totale decimal(18,4) NOT NULL DEFAULT 0, FLEsportato bit NOT NULL DEFAULT 0);
GO
CREATE VIEW viewRegistratoreCassa_RiepilogoIVA AS SELECT * FROM RegistratoreCassa_RiepilogoIVA;
GO
CREATE TABLE ClusterPrezzi (IDClusterPrezzi int IDENTITY PRIMARY KEY, Codice nvarchar(50) NOT NULL DEFAULT '', Descrizione nvarchar(100) NOT NULL DEFAULT '', FLDefault bit NOT NULL DEFAULT 0);
GO
CREATE VIEW viewClusterPrezzi AS SELECT * FROM ClusterPrezzi;
GO
-- A store with no e-invoice transmission counter of its own holds -1 (FatturaPA_Export then uses the shared one).
CREATE TABLE PuntoVendita (IDPV int IDENTITY PRIMARY KEY, IDClusterPrezzi int NOT NULL DEFAULT -1, Codice nvarchar(100) NOT NULL DEFAULT '', Descrizione nvarchar(100) NOT NULL DEFAULT '', RagioneSociale nvarchar(100) NOT NULL DEFAULT '', Indirizzo nvarchar(100) NOT NULL DEFAULT '', Citta nvarchar(100) NOT NULL DEFAULT '', CAP nvarchar(100) NOT NULL DEFAULT '', Provincia nvarchar(100) NOT NULL DEFAULT '', PartitaIVA nvarchar(100) NOT NULL DEFAULT '', CodiceFiscale nvarchar(100) NOT NULL DEFAULT '', IndirizzoEMail nvarchar(100) NOT NULL DEFAULT '', IndirizzoSede nvarchar(100) NOT NULL DEFAULT '', CittaSede nvarchar(100) NOT NULL DEFAULT '', CAPSede nvarchar(100) NOT NULL DEFAULT '', ProvinciaSede nvarchar(100) NOT NULL DEFAULT '', SiglaNazioneSede nvarchar(100) NOT NULL DEFAULT '', FatturaPA_SiglaNazione nvarchar(100) NOT NULL DEFAULT '', CittaRegistroImprese nvarchar(100) NOT NULL DEFAULT '', NumRegistrazioneCCIAA nvarchar(100) NOT NULL DEFAULT '', DocVendSuffissoDDT nvarchar(100) NOT NULL DEFAULT '', DocVendSuffissoFattAcc nvarchar(100) NOT NULL DEFAULT '', DataAttivazione datetime NULL, DataDisattivazione datetime NULL, UltimaDataImportDocVend datetime NULL, CapitaleSociale decimal(18,4) NOT NULL DEFAULT 0, FLDeposito bit NOT NULL DEFAULT 0, FLMagEsterno bit NOT NULL DEFAULT 0, CorrispettiviVentilazioneIVA bit NOT NULL DEFAULT 0, FatturaPA_FLAbilitaExport bit NOT NULL DEFAULT 0, CodModelloCasse smallint NOT NULL DEFAULT 0, CodModelloBilance smallint NOT NULL DEFAULT 0, CodModelloEtichette smallint NOT NULL DEFAULT 0, FatturaPA_RegimeFiscale smallint NOT NULL DEFAULT 0, TPVariazioniCodVersione smallint NOT NULL DEFAULT 0, FatturaPA_ProgressivoInvio int NOT NULL DEFAULT -1);
GO
CREATE VIEW viewPuntoVendita AS SELECT * FROM PuntoVendita;
GO
CREATE TABLE Nazione (IDNazione int IDENTITY PRIMARY KEY, Sigla nvarchar(50) NOT NULL DEFAULT '', Descrizione nvarchar(100) NOT NULL DEFAULT '');
GO
CREATE VIEW viewNazione AS SELECT * FROM Nazione;
GO
CREATE TABLE ClienteFatt (IDClienteFatt int IDENTITY PRIMARY KEY, IDClusterPrezzi int NOT NULL DEFAULT -1, IDNazione int NOT NULL DEFAULT -1, FatturaPA_IDNazione int NOT NULL DEFAULT -1, DocVendExport_IDArtTipoCodAlt int NOT NULL DEFAULT -1, CodPrezzo smallint NOT NULL DEFAULT 0, FatturaPA_CodTipo smallint NOT NULL DEFAULT 0, FatturaPA_EsigibilitaIVA smallint NOT NULL DEFAULT 0, DocVendExport_CodTipo smallint NOT NULL DEFAULT 0, Codice nvarchar(100) NOT NULL DEFAULT '', RagioneSociale nvarchar(100) NOT NULL DEFAULT '', Cognome nvarchar(100) NOT NULL DEFAULT '', Indirizzo nvarchar(100) NOT NULL DEFAULT '', Citta nvarchar(100) NOT NULL DEFAULT '', Provincia nvarchar(100) NOT NULL DEFAULT '', CAP nvarchar(100) NOT NULL DEFAULT '', PartitaIVA nvarchar(100) NOT NULL DEFAULT '', CodiceFiscale nvarchar(100) NOT NULL DEFAULT '', Telefono nvarchar(100) NOT NULL DEFAULT '', IndirizzoEMail nvarchar(100) NOT NULL DEFAULT '', FatturaPA_Codice nvarchar(100) NOT NULL DEFAULT '', FatturaPA_IndirizzoPEC nvarchar(100) NOT NULL DEFAULT '', DocVendExport_Path nvarchar(100) NOT NULL DEFAULT '', Nota nvarchar(max) NOT NULL DEFAULT '', FLEsportato bit NOT NULL DEFAULT 0);
GO
CREATE VIEW viewClienteFatt AS SELECT c.*, ISNULL(n.Sigla, '') AS SiglaNazione, ISNULL(f.Sigla, '') AS FatturaPA_SiglaNazione FROM ClienteFatt c LEFT JOIN Nazione n ON n.IDNazione = c.IDNazione LEFT JOIN Nazione f ON f.IDNazione = c.FatturaPA_IDNazione;
GO
CREATE TABLE ClienteFatt_Destinazione (IDClienteFattDest int IDENTITY PRIMARY KEY, IDClienteFatt int NOT NULL DEFAULT -1, Codice nvarchar(50) NOT NULL DEFAULT '', Indirizzo nvarchar(100) NOT NULL DEFAULT '', Citta nvarchar(100) NOT NULL DEFAULT '', CAP nvarchar(50) NOT NULL DEFAULT '', SiglaProv nvarchar(50) NOT NULL DEFAULT '');
GO
CREATE VIEW viewClienteFatt_Destinazione AS SELECT * FROM ClienteFatt_Destinazione;
GO
CREATE TABLE Fornitore (IDFornitore int IDENTITY PRIMARY KEY, Codice nvarchar(100) NOT NULL DEFAULT '', Descrizione nvarchar(100) NOT NULL DEFAULT '', RagioneSociale nvarchar(100) NOT NULL DEFAULT '', Indirizzo nvarchar(100) NOT NULL DEFAULT '', Citta nvarchar(100) NOT NULL DEFAULT '', CAP nvarchar(100) NOT NULL DEFAULT '', CodiceFiscale nvarchar(100) NOT NULL DEFAULT '', PartitaIVA nvarchar(100) NOT NULL DEFAULT '', Telefono1 nvarchar(100) NOT NULL DEFAULT '', Telefono2 nvarchar(100) NOT NULL DEFAULT '', IndirizzoMail nvarchar(100) NOT NULL DEFAULT '', PathFileAnag nvarchar(100) NOT NULL DEFAULT '', FileAnag nvarchar(100) NOT NULL DEFAULT '', Nota nvarchar(max) NOT NULL DEFAULT '', Referente1_Nominativo nvarchar(100) NOT NULL DEFAULT '', Referente1_Titolo nvarchar(100) NOT NULL DEFAULT '', Referente1_NumTelUff nvarchar(100) NOT NULL DEFAULT '', Referente1_NumTelCell nvarchar(100) NOT NULL DEFAULT '', Referente1_NumTelFax nvarchar(100) NOT NULL DEFAULT '', Referente1_IndEMail nvarchar(100) NOT NULL DEFAULT '', Referente2_Nominativo nvarchar(100) NOT NULL DEFAULT '', Referente2_Titolo nvarchar(100) NOT NULL DEFAULT '', Referente2_NumTelUff nvarchar(100) NOT NULL DEFAULT '', Referente2_NumTelCell nvarchar(100) NOT NULL DEFAULT '', Referente2_NumTelFax nvarchar(100) NOT NULL DEFAULT '', Referente2_IndEMail nvarchar(100) NOT NULL DEFAULT '', Referente3_Nominativo nvarchar(100) NOT NULL DEFAULT '', Referente3_Titolo nvarchar(100) NOT NULL DEFAULT '', Referente3_NumTelUff nvarchar(100) NOT NULL DEFAULT '', Referente3_NumTelCell nvarchar(100) NOT NULL DEFAULT '', Referente3_NumTelFax nvarchar(100) NOT NULL DEFAULT '', Referente3_IndEMail nvarchar(100) NOT NULL DEFAULT '', Referente4_Nominativo nvarchar(100) NOT NULL DEFAULT '', Referente4_Titolo nvarchar(100) NOT NULL DEFAULT '', Referente4_NumTelUff nvarchar(100) NOT NULL DEFAULT '', Referente4_NumTelCell nvarchar(100) NOT NULL DEFAULT '', Referente4_NumTelFax nvarchar(100) NOT NULL DEFAULT '', Referente4_IndEMail nvarchar(100) NOT NULL DEFAULT '', Referente5_Nominativo nvarchar(100) NOT NULL DEFAULT '', Referente5_Titolo nvarchar(100) NOT NULL DEFAULT '', Referente5_NumTelUff nvarchar(100) NOT NULL DEFAULT '', Referente5_NumTelCell nvarchar(100) NOT NULL DEFAULT '', Referente5_NumTelFax nvarchar(100) NOT NULL DEFAULT '', Referente5_IndEMail nvarchar(100) NOT NULL DEFAULT '', CodTipoFileAnag smallint NOT NULL DEFAULT 0, CodTipoFileDoc smallint NOT NULL DEFAULT 0, FLCeDi bit NOT NULL DEFAULT 0, FLTabacchi bit NOT NULL DEFAULT 0, IDSchemaPagForn int NOT NULL DEFAULT -1);
GO
CREATE VIEW viewFornitore AS SELECT * FROM Fornitore;
GO
CREATE TABLE Fornitore_Deposito (IDDepositoForn int IDENTITY PRIMARY KEY, IDFornitore int NOT NULL DEFAULT -1, Codice nvarchar(50) NOT NULL DEFAULT '', Descrizione nvarchar(100) NOT NULL DEFAULT '');
GO
CREATE VIEW viewFornitore_Deposito AS SELECT * FROM Fornitore_Deposito;
GO
CREATE TABLE Fornitore_PuntoVendita (IDFornPV int IDENTITY PRIMARY KEY, IDFornitore int NOT NULL DEFAULT -1, IDPV int NOT NULL DEFAULT -1, CodIDMercato nvarchar(50) NOT NULL DEFAULT '', DocAcqCostoAggPerc decimal(18,4) NOT NULL DEFAULT 0, DocAcqCostoAggVal decimal(18,4) NOT NULL DEFAULT 0, DocAcqScontoPerc decimal(18,4) NOT NULL DEFAULT 0, DocAcqScontoVal decimal(18,4) NOT NULL DEFAULT 0, DocAcqSpeseTrasportoPerc decimal(18,4) NOT NULL DEFAULT 0, DocAcqSpeseTrasportoVal decimal(18,4) NOT NULL DEFAULT 0);
GO
CREATE VIEW viewFornitore_PuntoVendita AS SELECT * FROM Fornitore_PuntoVendita;
GO
CREATE TABLE HoReCa_CentroPreparazione (IDHoReCaCentroPrep int IDENTITY PRIMARY KEY, IDPV int NOT NULL DEFAULT -1, Codice nvarchar(50) NOT NULL DEFAULT '', Descrizione nvarchar(100) NOT NULL DEFAULT '');
GO
CREATE VIEW viewHoReCa_CentroPreparazione AS SELECT * FROM HoReCa_CentroPreparazione;
GO
CREATE TABLE HoReCa_Reparto (IDHoReCaReparto int IDENTITY PRIMARY KEY, IDPV int NOT NULL DEFAULT -1, IDRepartoCassa int NOT NULL DEFAULT -1, IDAliquotaIVAVendita int NOT NULL DEFAULT -1, IDAliquotaIVAMescita int NOT NULL DEFAULT -1, TastoColoreSfondo int NOT NULL DEFAULT 0, TastoColoreCarattere int NOT NULL DEFAULT 0, Codice nvarchar(50) NOT NULL DEFAULT '', Descrizione nvarchar(100) NOT NULL DEFAULT '', TastoFontName nvarchar(100) NOT NULL DEFAULT '', Lotterie bit NOT NULL DEFAULT 0, Banco bit NOT NULL DEFAULT 0, Tavoli bit NOT NULL DEFAULT 0, ProfiloTerm1 bit NOT NULL DEFAULT 0, ProfiloTerm2 bit NOT NULL DEFAULT 0, ProfiloTerm3 bit NOT NULL DEFAULT 0, TastoFontFLPredefinito bit NOT NULL DEFAULT 0, TastoFontFLGrassetto bit NOT NULL DEFAULT 0, TastoFontSize tinyint NOT NULL DEFAULT 0, TastoCodDimensione smallint NOT NULL DEFAULT 0);
GO
CREATE VIEW viewHoReCa_Reparto AS SELECT * FROM HoReCa_Reparto;
GO
CREATE TABLE Etichetta_Layout (IDLayoutEtichetta int IDENTITY PRIMARY KEY, Tipo smallint NOT NULL DEFAULT 0, Codice nvarchar(50) NOT NULL DEFAULT '', Descrizione nvarchar(100) NOT NULL DEFAULT '', FileLayout nvarchar(100) NOT NULL DEFAULT '', [Default] bit NOT NULL DEFAULT 0);
GO
CREATE VIEW viewEtichetta_Layout AS SELECT * FROM Etichetta_Layout;
GO
CREATE TABLE ImpExcelTestata (IDImpExcelTestata int IDENTITY PRIMARY KEY, CodTipo smallint NOT NULL DEFAULT 0, IDClusterPrezzi int NOT NULL DEFAULT -1, OffSetRighe int NOT NULL DEFAULT 0, AliquotaIVA decimal(18,4) NOT NULL DEFAULT 0, FullFileName nvarchar(100) NOT NULL DEFAULT '', NomeFoglio nvarchar(100) NOT NULL DEFAULT '', CodForn nvarchar(100) NOT NULL DEFAULT '', CodRepCassa nvarchar(100) NOT NULL DEFAULT '', CodCategoria nvarchar(100) NOT NULL DEFAULT '', CodClasse nvarchar(100) NOT NULL DEFAULT '', SiglaUMAcq nvarchar(100) NOT NULL DEFAULT '', UsaPrimoFoglio bit NOT NULL DEFAULT 0, RigaTestata bit NOT NULL DEFAULT 0, SelFile bit NOT NULL DEFAULT 0, ChiediDateValidita bit NOT NULL DEFAULT 0, AzzeraOrdinabilita bit NOT NULL DEFAULT 0, UsaDescrArtForn bit NOT NULL DEFAULT 0, UsaUnitaMisuraConf bit NOT NULL DEFAULT 0, UsaUnitaMisuraAcq bit NOT NULL DEFAULT 0, UsaAlberoMerceologico bit NOT NULL DEFAULT 0, SpostaCodiciCassa bit NOT NULL DEFAULT 0, SpostaCodiciArtForn bit NOT NULL DEFAULT 0, ImportaDescArtForn bit NOT NULL DEFAULT 0, UsaPrezzoVendConsigliato bit NOT NULL DEFAULT 0);
GO
CREATE VIEW viewImpExcelTestata AS SELECT * FROM ImpExcelTestata;
GO
CREATE TABLE ImpExcelAnagInfo (IDImpExcelAnagInfo int IDENTITY PRIMARY KEY, CodTipo smallint NOT NULL DEFAULT 0, Codice nvarchar(50) NOT NULL DEFAULT '', Descrizione nvarchar(100) NOT NULL DEFAULT '', FLObbligatoria bit NOT NULL DEFAULT 0, FLNumerico bit NOT NULL DEFAULT 0, FLNumericoPositivo bit NOT NULL DEFAULT 0, Enumerato nvarchar(100) NOT NULL DEFAULT '');
GO
CREATE VIEW viewImpExcelAnagInfo AS SELECT * FROM ImpExcelAnagInfo;
GO
CREATE TABLE ImpExcelMapColonne (IDImpExcelMapColonne int IDENTITY PRIMARY KEY, IDImpExcelTestata int NOT NULL DEFAULT -1, CodInfoAnag nvarchar(50) NOT NULL DEFAULT '', Codice nvarchar(50) NOT NULL DEFAULT '');
GO
CREATE VIEW viewImpExcelMapColonne AS SELECT * FROM ImpExcelMapColonne;
GO
CREATE TABLE DestinazioneMerce (IDDestinazioneMerce int IDENTITY PRIMARY KEY, Codice nvarchar(50) NOT NULL DEFAULT '', Descrizione nvarchar(100) NOT NULL DEFAULT '');
GO
CREATE VIEW viewDestinazioneMerce AS SELECT * FROM DestinazioneMerce;
GO
-- Payment types (Sydadex.Base.Enumerati.PagamentiBase_Tipo) and the text the EDI invoice export writes for them.
INSERT INTO PagamentoBase (CodTipo, Descrizione) VALUES (1, 'RIMESSA DIRETTA'), (2, 'RI.BA.'), (3, 'BONIFICO'), (4, 'ASSEGNO'), (5, 'CARTA DI CREDITO');
GO

-- Sydadex.Doc: documents, receipts, inventories, received e-invoices, cash-drawer transactions.
-- The data classes read the views and write the tables with parameterised SQL; views add the codes
-- of the registry rows (PV, supplier, customer, register...). TimeStampCol is only a row version.
-- Sydadex.Doc: columns the export records (ExportTracciatiBase) read from the document views, never NULL.
CREATE TABLE Scontrino (
    IDScontrino bigint IDENTITY PRIMARY KEY, IDPV int NOT NULL, IDRegCassa int NOT NULL DEFAULT -1,
    IDOperatoreRegCassa int NOT NULL DEFAULT -1, CodTipo smallint NOT NULL, CodStato smallint NOT NULL,
    NumTransazione int NOT NULL DEFAULT 0, NumFiscale int NOT NULL DEFAULT 0, Inizio datetime NOT NULL, Fine datetime NOT NULL,
    NumPezzi int NOT NULL DEFAULT 0, Totale decimal(18,4) NOT NULL DEFAULT 0, Resto decimal(18,4) NOT NULL DEFAULT 0,
    CodTessera nvarchar(50) NULL, CodClienteFatt nvarchar(50) NULL, Elaborato bit NOT NULL DEFAULT 0,
    FLEsportato bit NOT NULL DEFAULT 0, FLEsportatoContabilita bit NOT NULL DEFAULT 0, TimeStampCol rowversion);
CREATE TABLE ScontrinoDettaglio (
    IDScontrino bigint NOT NULL, NumRiga int NOT NULL, CodTipo smallint NOT NULL, CodStato smallint NOT NULL,
    CodTipoInput smallint NOT NULL DEFAULT 0, CodTipoPrezzo smallint NOT NULL DEFAULT 0, CodTipoOfferta smallint NOT NULL DEFAULT 0,
    Codice nvarchar(50) NULL, Descrizione nvarchar(100) NULL, Quantita int NOT NULL DEFAULT 0, Importo decimal(18,4) NOT NULL DEFAULT 0,
    AliquotaIVA decimal(18,4) NOT NULL DEFAULT 0, Peso decimal(18,4) NOT NULL DEFAULT 0, IDRepartoCassa int NOT NULL DEFAULT -1,
    IDRepStatPV int NOT NULL DEFAULT -1, IDRaccoltaFid int NOT NULL DEFAULT -1, Punti int NOT NULL DEFAULT 0,
    IsOffertaFid bit NOT NULL DEFAULT 0, FLFidelityImported bit NOT NULL DEFAULT 0, InfoDC nvarchar(max) NULL,
    TimeStampCol rowversion, PRIMARY KEY (IDScontrino, NumRiga));
GO
CREATE VIEW viewScontrino AS
SELECT S.*, P.Codice AS CodPV, R.Codice AS CodRegCassa, O.Codice AS CodOperatoreRegCassa
FROM Scontrino S LEFT JOIN PuntoVendita P ON P.IDPV = S.IDPV LEFT JOIN RegistratoreCassa R ON R.IDRegCassa = S.IDRegCassa
LEFT JOIN OperatoreRegCassa O ON O.IDOperatoreRegCassa = S.IDOperatoreRegCassa;
GO
-- Tender rows hold the IDTenderRegCassa in Codice; the FLTender.../TenderFL... columns are that tender's flags.
CREATE VIEW viewScontrinoDettaglio AS
SELECT D.*, ISNULL(RC.Codice, 0) AS CodRepartoCassa, RC.Descrizione AS DescrRepartoCassa, RF.Codice AS CodRaccoltaFidelity,
    ISNULL(T.Codice, '') AS CodTender, ISNULL(T.FLElettronico, 0) AS FLTenderElettronico, ISNULL(T.FLBuonoPasto, 0) AS FLTenderBuonoPasto,
    ISNULL(T.FLBuonoPastoElettronico, 0) AS FLTenderBuonoPastoElettronico, ISNULL(T.FLBuonoSconto, 0) AS TenderFLBuonoSconto
FROM ScontrinoDettaglio D LEFT JOIN RepartoCassa RC ON RC.IDRepartoCassa = D.IDRepartoCassa
LEFT JOIN RaccoltaFid RF ON RF.IDRaccoltaFid = D.IDRaccoltaFid
LEFT JOIN TenderRegCassa T ON T.IDTenderRegCassa = TRY_CAST(D.Codice AS int) AND D.CodTipo = 6;
GO

CREATE TABLE DocAcqTestata (
    IDDocAcqTestata bigint IDENTITY PRIMARY KEY, IDPV int NOT NULL, IDFornitore int NOT NULL, IDFornitoreCeDi int NOT NULL DEFAULT -1,
    CodTipo smallint NOT NULL, CodStato smallint NOT NULL, Numero nvarchar(50) NOT NULL, Data datetime NOT NULL, DataMov datetime NOT NULL,
    DataTrasmissione datetime NULL, Imponibile decimal(18,4) NOT NULL DEFAULT 0, Imposta decimal(18,4) NOT NULL DEFAULT 0,
    SubTotCostoAggPerc decimal(18,4) NOT NULL DEFAULT 0, SubTotCostoAggVal decimal(18,4) NOT NULL DEFAULT 0,
    SubTotScontoPerc decimal(18,4) NOT NULL DEFAULT 0, SubTotScontoVal decimal(18,4) NOT NULL DEFAULT 0,
    SpeseTrasportoPerc decimal(18,4) NOT NULL DEFAULT 0, SpeseTrasportoVal decimal(18,4) NOT NULL DEFAULT 0,
    SpeseTrasportoIVA decimal(18,4) NOT NULL DEFAULT 0, DecArrotondamento tinyint NOT NULL DEFAULT 2, FLIsDocRif bit NOT NULL DEFAULT 0,
    FLMultiForn bit NOT NULL DEFAULT 0, CodIDMercato nvarchar(50) NULL, Nota nvarchar(max) NULL, FLEsportato bit NOT NULL DEFAULT 0,
    TimeStampCol rowversion);
CREATE TABLE DocAcqRiga (
    IDDocAcqTestata bigint NOT NULL, NumRiga int NOT NULL, CodTipo smallint NOT NULL, IDArt int NOT NULL DEFAULT -1,
    CodArt nvarchar(50) NULL, CodArtForn nvarchar(50) NULL, CodArtFornCeDi nvarchar(50) NULL, CodVendita nvarchar(50) NULL,
    CodLetturaTerm nvarchar(50) NULL, Descrizione nvarchar(100) NULL, DescrArtForn nvarchar(100) NULL,
    IDFornitore int NOT NULL DEFAULT -1, IDDeposito int NOT NULL DEFAULT -1,
    IDUnitaMisura int NOT NULL DEFAULT -1, IDUnitaMisuraAcq int NOT NULL DEFAULT -1, IDCategoria int NOT NULL DEFAULT -1,
    IDClasse int NOT NULL DEFAULT -1, IDSottoClasse int NOT NULL DEFAULT -1, IDRepartoCassa int NOT NULL DEFAULT -1,
    IDProduttore int NOT NULL DEFAULT -1, IDLotto bigint NOT NULL DEFAULT -1, CodStatoArt smallint NOT NULL DEFAULT 0,
    CodTipoListino smallint NOT NULL DEFAULT 0, CodOmaggio smallint NOT NULL DEFAULT 0, Quantita int NOT NULL DEFAULT 0,
    QtaMisura decimal(18,4) NOT NULL DEFAULT 0, QtaConf decimal(18,4) NOT NULL DEFAULT 0, PezziCartone int NOT NULL DEFAULT 1,
    Costo decimal(18,4) NOT NULL DEFAULT 0, CostoNettoSconti decimal(18,4) NOT NULL DEFAULT 0, CostoAggVal decimal(18,4) NOT NULL DEFAULT 0,
    CostoAggPerc decimal(18,4) NOT NULL DEFAULT 0, ScontoVal decimal(18,4) NOT NULL DEFAULT 0, ScontoPerc nvarchar(50) NULL,
    ScontoMerce nvarchar(50) NULL, AliquotaIVA decimal(18,4) NOT NULL DEFAULT 0, IDDocAcqTestataRif bigint NOT NULL DEFAULT -1,
    NumRigaRif int NOT NULL DEFAULT 0, FLOrdinabile bit NOT NULL DEFAULT 1, FLOrdDeposito bit NOT NULL DEFAULT 0,
    FLEsportato bit NOT NULL DEFAULT 0, InfoExport nvarchar(max) NULL, Nota nvarchar(max) NULL, TimeStampCol rowversion,
    PRIMARY KEY (IDDocAcqTestata, NumRiga));
GO
CREATE VIEW viewDocAcqTestata AS
SELECT T.*, P.Codice AS CodPV, F.Codice AS CodForn, FC.Codice AS CodFornCeDi
FROM DocAcqTestata T LEFT JOIN PuntoVendita P ON P.IDPV = T.IDPV LEFT JOIN Fornitore F ON F.IDFornitore = T.IDFornitore
LEFT JOIN Fornitore FC ON FC.IDFornitore = T.IDFornitoreCeDi;
GO
CREATE VIEW viewDocAcqRiga AS
SELECT R.*, ISNULL(U.Sigla, '') AS SiglaUnitaMisura, ISNULL(UA.Sigla, '') AS SiglaUnitaMisuraAcq, ISNULL(F.Codice, '') AS DocAcqRifCodForn,
    ISNULL(D.CodTipo, 0) AS DocAcqRifCodTipo, ISNULL(D.Numero, '') AS DocAcqRifNumero, ISNULL(D.Data, '19000101') AS DocAcqRifData
FROM DocAcqRiga R LEFT JOIN UnitaMisura U ON U.IDUnitaMisura = R.IDUnitaMisura LEFT JOIN UnitaMisura UA ON UA.IDUnitaMisura = R.IDUnitaMisuraAcq
LEFT JOIN DocAcqTestata D ON D.IDDocAcqTestata = R.IDDocAcqTestataRif LEFT JOIN Fornitore F ON F.IDFornitore = D.IDFornitore;
GO

CREATE TABLE DocVendTestata (
    IDDocVendTestata bigint IDENTITY PRIMARY KEY, IDPV int NOT NULL, CodTipo smallint NOT NULL, CodStato smallint NOT NULL DEFAULT 0,
    Numero bigint NOT NULL, Suffisso nvarchar(10) NOT NULL DEFAULT '', Data datetime NOT NULL, DataMov datetime NULL,
    IDClienteFatt int NOT NULL DEFAULT -1, IDClienteFattDest int NOT NULL DEFAULT -1, IDSchemaPagClienteFatt int NOT NULL DEFAULT -1,
    IDVettore int NOT NULL DEFAULT -1, IDPVRitiro int NOT NULL DEFAULT -1,
    Cliente_Nominativo nvarchar(100) NULL, Cliente_Cognome nvarchar(100) NULL, Cliente_Indirizzo nvarchar(100) NULL,
    Cliente_Citta nvarchar(100) NULL, Cliente_Provincia nvarchar(10) NULL, Cliente_CAP nvarchar(10) NULL, Cliente_IDNazione int NOT NULL DEFAULT -1,
    Cliente_PartitaIVA nvarchar(30) NULL, Cliente_CodiceFiscale nvarchar(30) NULL, Cliente_IndirizzoEMail nvarchar(100) NULL,
    Cliente_Telefono nvarchar(50) NULL, Cliente_FatturaPA_CodTipo smallint NOT NULL DEFAULT 0, Cliente_FatturaPA_IDNazione int NOT NULL DEFAULT -1,
    Cliente_FatturaPA_Codice nvarchar(20) NULL, Cliente_FatturaPA_CodEsigibilitaIVA smallint NOT NULL DEFAULT 0,
    Cliente_FatturaPA_IndirizzoPEC nvarchar(100) NULL, ClienteDest_Nominativo nvarchar(100) NULL, ClienteDest_Indirizzo nvarchar(100) NULL,
    ClienteDest_Citta nvarchar(100) NULL, ClienteDest_Provincia nvarchar(10) NULL, ClienteDest_CAP nvarchar(10) NULL,
    ClienteDest_IndirizzoEMail nvarchar(100) NULL, ClienteDest_Telefono nvarchar(50) NULL,
    CodAspettoBeni smallint NOT NULL DEFAULT 0, CodTipoPorto smallint NOT NULL DEFAULT 0, CodTipoTrasporto smallint NOT NULL DEFAULT 0,
    CausaleTrasporto nvarchar(100) NULL, DataTrasporto datetime NULL, DataConsegna datetime NULL, NumColli int NOT NULL DEFAULT 0,
    Peso decimal(18,4) NOT NULL DEFAULT 0, Imponibile decimal(18,4) NOT NULL DEFAULT 0, Imposta decimal(18,4) NOT NULL DEFAULT 0,
    Acconto decimal(18,4) NOT NULL DEFAULT 0, SubTotCostoAggPerc decimal(18,4) NOT NULL DEFAULT 0, SubTotCostoAggVal decimal(18,4) NOT NULL DEFAULT 0,
    SubTotScontoPerc decimal(18,4) NOT NULL DEFAULT 0, SubTotScontoVal decimal(18,4) NOT NULL DEFAULT 0,
    SpeseTrasportoPerc decimal(18,4) NOT NULL DEFAULT 0, SpeseTrasportoVal decimal(18,4) NOT NULL DEFAULT 0,
    SpeseTrasportoIVA decimal(18,4) NOT NULL DEFAULT 0, CodPagato smallint NOT NULL DEFAULT 0, FLIsDocRif bit NOT NULL DEFAULT 0,
    FLIsDocEComm bit NOT NULL DEFAULT 0, ECommIDOrdine bigint NOT NULL DEFAULT -1, ECommIDCarrello nvarchar(50) NULL,
    ECommTrackingCode nvarchar(100) NULL, ECommEsportato bit NOT NULL DEFAULT 0,
    FatturaPA_CodStatoTrasm smallint NOT NULL DEFAULT 0, FatturaPA_ProgressivoInvio nvarchar(10) NULL,
    FatturaPA_ProgressivoPortale nvarchar(50) NULL, FatturaPA_IdentificativoSDI nvarchar(50) NULL, FatturaPA_NoteTrasm nvarchar(max) NULL,
    FatturaPA_FLInfoEsportate bit NOT NULL DEFAULT 0, FatturaPA_Causale nvarchar(max) NULL, FLEsportato bit NOT NULL DEFAULT 0,
    FLExpClienteFatt bit NOT NULL DEFAULT 0, Nota nvarchar(max) NULL, TimeStampCol rowversion,
    -- Invoices whose FatturaPA info is to be sent to their store (ExportInfoFatturePACentralizzazione, record 82); cleared once sent.
    FLEsportaInfoFatturaPA bit NOT NULL DEFAULT 0);
CREATE TABLE DocRifatTestata (
    IDDocRifatTestata bigint IDENTITY PRIMARY KEY, IDPV int NOT NULL, CodTipo smallint NOT NULL, Numero bigint NOT NULL,
    Suffisso nvarchar(10) NOT NULL DEFAULT '', Data datetime NOT NULL, IDFornitore int NOT NULL DEFAULT -1,
    Imponibile decimal(18,4) NOT NULL DEFAULT 0, Imposta decimal(18,4) NOT NULL DEFAULT 0,
    FatturaPA_CodStatoTrasm smallint NOT NULL DEFAULT 0, FatturaPA_ProgressivoInvio nvarchar(10) NULL,
    FatturaPA_ProgressivoPortale nvarchar(50) NULL, FatturaPA_IdentificativoSDI nvarchar(50) NULL, FatturaPA_NoteTrasm nvarchar(max) NULL,
    Nota nvarchar(max) NULL, TimeStampCol rowversion);
GO
-- Sales documents, then the re-invoices with negative ID (their supplier as the customer).
CREATE VIEW viewDocVendTestata AS
SELECT T.IDDocVendTestata, T.IDPV, T.CodTipo, T.CodStato, T.Numero, T.Suffisso, T.Data, T.DataMov, T.IDClienteFatt, T.IDClienteFattDest,
    T.IDSchemaPagClienteFatt, T.IDVettore, T.IDPVRitiro, T.Cliente_Nominativo, T.Cliente_Cognome, T.Cliente_Indirizzo, T.Cliente_Citta,
    T.Cliente_Provincia, T.Cliente_CAP, T.Cliente_IDNazione, T.Cliente_PartitaIVA, T.Cliente_CodiceFiscale, T.Cliente_IndirizzoEMail,
    T.Cliente_Telefono, T.Cliente_FatturaPA_CodTipo, T.Cliente_FatturaPA_IDNazione, T.Cliente_FatturaPA_Codice,
    T.Cliente_FatturaPA_CodEsigibilitaIVA, T.Cliente_FatturaPA_IndirizzoPEC, T.ClienteDest_Nominativo, T.ClienteDest_Indirizzo,
    T.ClienteDest_Citta, T.ClienteDest_Provincia, T.ClienteDest_CAP, T.ClienteDest_IndirizzoEMail, T.ClienteDest_Telefono,
    T.CodAspettoBeni, T.CodTipoPorto, T.CodTipoTrasporto, T.CausaleTrasporto, T.DataTrasporto, T.DataConsegna, T.NumColli, T.Peso,
    T.Imponibile, T.Imposta, T.Acconto, T.SubTotCostoAggPerc, T.SubTotCostoAggVal, T.SubTotScontoPerc, T.SubTotScontoVal,
    T.SpeseTrasportoPerc, T.SpeseTrasportoVal, T.SpeseTrasportoIVA, T.CodPagato, T.FLIsDocRif, T.FLIsDocEComm, T.ECommIDOrdine,
    T.ECommIDCarrello, T.ECommTrackingCode, T.ECommEsportato, T.FatturaPA_CodStatoTrasm, T.FatturaPA_ProgressivoInvio,
    T.FatturaPA_ProgressivoPortale, T.FatturaPA_IdentificativoSDI, T.FatturaPA_NoteTrasm, T.FatturaPA_FLInfoEsportate, T.FLEsportato,
    T.FLExpClienteFatt, T.Nota, T.TimeStampCol, P.Codice AS CodPV, C.Codice AS CodClienteFatt, '' AS CodClienteFattModPag, '' AS CodVettore,
    PR.Codice AS CodPVRitiro, N.Sigla AS Cliente_SiglaNazione, NPA.Sigla AS Cliente_FatturaPA_SiglaNazione,
    CAST(0 AS bit) AS Cliente_FLPrezziNettoIVA, T.FatturaPA_Causale, '' AS DescrForn, T.Imponibile + T.Imposta AS Totale, T.FLEsportaInfoFatturaPA,
    T.SubTotCostoAggVal - T.SubTotScontoVal AS ValCostiScontiSubTot,
    (SELECT TOP 1 FatturaPA_Natura FROM AliquotaIVA WHERE Aliquota = T.SpeseTrasportoIVA ORDER BY IDAliquotaIVA) AS SpeseTrasportoCodNaturaIVA
FROM DocVendTestata T LEFT JOIN PuntoVendita P ON P.IDPV = T.IDPV LEFT JOIN ClienteFatt C ON C.IDClienteFatt = T.IDClienteFatt
LEFT JOIN PuntoVendita PR ON PR.IDPV = T.IDPVRitiro LEFT JOIN Nazione N ON N.IDNazione = T.Cliente_IDNazione
LEFT JOIN Nazione NPA ON NPA.IDNazione = T.Cliente_FatturaPA_IDNazione
UNION ALL
SELECT -R.IDDocRifatTestata, R.IDPV, R.CodTipo, 0, R.Numero, R.Suffisso, R.Data, R.Data, -1, -1, -1, -1, -1,
    F.RagioneSociale, '', F.Indirizzo, F.Citta, '', F.CAP, -1, F.PartitaIVA, F.CodiceFiscale, '', '', 0, -1, '', 0, '',
    '', '', '', '', '', '', '', 0, 0, 0, '', NULL, NULL, 0, 0, R.Imponibile, R.Imposta, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, -1, '', '', 0,
    R.FatturaPA_CodStatoTrasm, R.FatturaPA_ProgressivoInvio, R.FatturaPA_ProgressivoPortale, R.FatturaPA_IdentificativoSDI,
    R.FatturaPA_NoteTrasm, 0, 0, 0, R.Nota, R.TimeStampCol, P.Codice, F.Codice, '', '', '', 'IT', 'IT', CAST(0 AS bit), R.Nota, F.Descrizione,
    R.Imponibile + R.Imposta, 0, 0, NULL
FROM DocRifatTestata R LEFT JOIN PuntoVendita P ON P.IDPV = R.IDPV LEFT JOIN Fornitore F ON F.IDFornitore = R.IDFornitore;
GO
CREATE VIEW viewDocRifatTestata AS SELECT * FROM DocRifatTestata;
GO

CREATE TABLE Articolo_StoricoLotti (IDArtStoricoLotto bigint IDENTITY PRIMARY KEY, Codice nvarchar(50) NOT NULL, IDArt int NOT NULL,
    CodTipo smallint NULL, Data datetime NULL, DataScadenza datetime NULL, CodTipoDoc smallint NULL, IDDoc bigint NULL);
CREATE TABLE DocVendRiga (
    IDDocVendTestata bigint NOT NULL, NumRiga int NOT NULL, CodTipo smallint NOT NULL, IDArt int NOT NULL DEFAULT -1,
    CodArt nvarchar(50) NULL, Descrizione nvarchar(200) NULL, IDUnitaMisura int NOT NULL DEFAULT -1, Quantita int NOT NULL DEFAULT 0,
    QtaMisura decimal(18,4) NOT NULL DEFAULT 0, PezziImballo int NOT NULL DEFAULT 0, Prezzo decimal(18,4) NOT NULL DEFAULT 0,
    PrezzoNetto decimal(18,4) NOT NULL DEFAULT 0, CostoAggPerc decimal(18,4) NOT NULL DEFAULT 0, CostoAggVal decimal(18,4) NOT NULL DEFAULT 0,
    ScontoPerc nvarchar(50) NULL, ScontoVal decimal(18,4) NOT NULL DEFAULT 0, AliquotaIVA decimal(18,4) NOT NULL DEFAULT 0,
    CodAliquotaIVA nvarchar(20) NULL, Imponibile decimal(18,4) NOT NULL DEFAULT 0, Imposta decimal(18,4) NOT NULL DEFAULT 0,
    ValVentilazione decimal(18,4) NOT NULL DEFAULT 0, CodOmaggio smallint NOT NULL DEFAULT 0, CodTipoVendArt smallint NOT NULL DEFAULT 0,
    IDScontrino bigint NOT NULL DEFAULT -1, IDDocVendTestataRif bigint NOT NULL DEFAULT -1, NumRigaRif int NOT NULL DEFAULT 0,
    IDLotto bigint NOT NULL DEFAULT -1, Nota nvarchar(max) NULL, TimeStampCol rowversion, ArtCompostoNumRigaRif int NOT NULL DEFAULT -1,
    PRIMARY KEY (IDDocVendTestata, NumRiga));
CREATE TABLE DocRifatRiga (
    IDDocRifatTestata bigint NOT NULL, NumRiga int NOT NULL, CodTipo smallint NOT NULL, IDArt int NOT NULL DEFAULT -1,
    CodArt nvarchar(50) NULL, Descrizione nvarchar(200) NULL, IDUnitaMisura int NOT NULL DEFAULT -1, Quantita int NOT NULL DEFAULT 0,
    QtaMisura decimal(18,4) NOT NULL DEFAULT 0, PezziImballo int NOT NULL DEFAULT 0, Prezzo decimal(18,4) NOT NULL DEFAULT 0,
    PrezzoNetto decimal(18,4) NOT NULL DEFAULT 0, ScontoPerc nvarchar(50) NULL, ScontoVal decimal(18,4) NOT NULL DEFAULT 0,
    AliquotaIVA decimal(18,4) NOT NULL DEFAULT 0, Imponibile decimal(18,4) NOT NULL DEFAULT 0, Imposta decimal(18,4) NOT NULL DEFAULT 0,
    CodOmaggio smallint NOT NULL DEFAULT 0, Nota nvarchar(max) NULL, PRIMARY KEY (IDDocRifatTestata, NumRiga));
CREATE TABLE DocVendRiepilogoIVA (IDDocVendTestata bigint NOT NULL, IDAliquotaIVA int NOT NULL, Imponibile decimal(18,4) NOT NULL DEFAULT 0,
    Imposta decimal(18,4) NOT NULL DEFAULT 0, PRIMARY KEY (IDDocVendTestata, IDAliquotaIVA));
CREATE TABLE DocRifatRiepilogoIVA (IDDocRifatTestata bigint NOT NULL, IDAliquotaIVA int NOT NULL, Imponibile decimal(18,4) NOT NULL DEFAULT 0,
    Imposta decimal(18,4) NOT NULL DEFAULT 0, PRIMARY KEY (IDDocRifatTestata, IDAliquotaIVA));
-- Customer account movements of sales rows added with a movement type (DocVendRighe.AddItem).
CREATE TABLE ClienteFattEstrattoConto (IDMovimento bigint IDENTITY PRIMARY KEY, IDClienteFatt int NOT NULL, Data datetime NOT NULL,
    CodTipoMovimento smallint NOT NULL, Importo decimal(18,4) NOT NULL, IDDocVendTestata bigint NOT NULL, NumRiga int NOT NULL);
GO
-- Rows with their VAT, unit, receipt and referenced document (DocRif...: the DDT the row comes from and its destination).
-- LogicaGestDoc's goods total reads Totale and ArtCompostoRigaRifCodTipo: the CodTipo of the row ArtCompostoNumRigaRif, the
-- composite article a row belongs to (0: none; re-invoices hold no composite articles).
CREATE VIEW viewDocVendRiga AS
SELECT R.*, R.Imponibile + R.Imposta AS Totale,
    ISNULL((SELECT C.CodTipo FROM DocVendRiga C WHERE C.IDDocVendTestata = R.IDDocVendTestata AND C.NumRiga = R.ArtCompostoNumRigaRif), 0) AS ArtCompostoRigaRifCodTipo, A.Descrizione AS DescrAliquotaIVA, A.FatturaPA_Natura AS FatturaPA_CodNatura,
    ISNULL(U.Sigla, '') AS SiglaUnitaMisura, ISNULL(U.Imballo, 0) AS UnitaMisuraFLImballo,
    ISNULL(S.CodTipo, 0) AS ScontrinoCodTipo, ISNULL(S.Inizio, '19000101') AS ScontrinoInizio, ISNULL(S.NumFiscale, 0) AS ScontrinoNumFiscale,
    ISNULL(S.NumTransazione, 0) AS ScontrinoNumTransazione, ISNULL(RG.Codice, '') AS ScontrinoCodRegCassa,
    ISNULL(D.CodTipo, 0) AS DocRifCodTipo, ISNULL(D.Numero, 0) AS DocRifNumero, ISNULL(D.Data, '19000101') AS DocRifData,
    ISNULL(D.IDClienteFattDest, -1) AS DocRifIDClienteFattDest, '' AS DocRifClienteFattInfoExport,
    D.ClienteDest_Nominativo AS DocRifClienteFattDestNominativo, D.ClienteDest_Indirizzo AS DocRifClienteFattDestIndirizzo,
    D.ClienteDest_Citta AS DocRifClienteFattDestCitta, D.ClienteDest_Provincia AS DocRifClienteFattDestProv,
    D.ClienteDest_CAP AS DocRifClienteFattDestCAP, 'IT' AS DocRifClienteFattDestSiglaNazione, '' AS DocRifClienteFattDestInfoExport,
    ISNULL(L.Codice, '') AS Lotto, ISNULL(L.Data, '19000101') AS DataLotto, ISNULL(L.DataScadenza, '19000101') AS DataScadenzaLotto
FROM DocVendRiga R
LEFT JOIN AliquotaIVA A ON A.IDAliquotaIVA = (SELECT TOP 1 IDAliquotaIVA FROM AliquotaIVA WHERE Aliquota = R.AliquotaIVA ORDER BY IDAliquotaIVA)
LEFT JOIN UnitaMisura U ON U.IDUnitaMisura = R.IDUnitaMisura LEFT JOIN Scontrino S ON S.IDScontrino = R.IDScontrino
LEFT JOIN RegistratoreCassa RG ON RG.IDRegCassa = S.IDRegCassa LEFT JOIN DocVendTestata D ON D.IDDocVendTestata = R.IDDocVendTestataRif
LEFT JOIN Articolo_StoricoLotti L ON L.IDArtStoricoLotto = R.IDLotto;
GO
CREATE VIEW viewDocRifatRiga AS
SELECT R.*, R.Imponibile + R.Imposta AS Totale, CAST(0 AS smallint) AS ArtCompostoRigaRifCodTipo, A.FatturaPA_Natura AS FatturaPA_CodNatura,
    U.Sigla AS SiglaUnitaMisura, ISNULL(U.Imballo, 0) AS UnitaMisuraFLImballo
FROM DocRifatRiga R
LEFT JOIN AliquotaIVA A ON A.IDAliquotaIVA = (SELECT TOP 1 IDAliquotaIVA FROM AliquotaIVA WHERE Aliquota = R.AliquotaIVA ORDER BY IDAliquotaIVA)
LEFT JOIN UnitaMisura U ON U.IDUnitaMisura = R.IDUnitaMisura;
GO
CREATE VIEW viewDocVendRiepilogoIVA AS
SELECT R.*, A.Codice AS CodAliquota, A.Aliquota, A.Descrizione AS DescrAliquotaIVA, A.FatturaPA_Natura AS FatturaPA_CodNatura, A.FatturaPA_RifNormativo
FROM DocVendRiepilogoIVA R JOIN AliquotaIVA A ON A.IDAliquotaIVA = R.IDAliquotaIVA;
GO
CREATE VIEW viewDocRifatRiepilogoIVA AS
SELECT R.*, A.Aliquota, A.Descrizione AS DescrAliquotaIVA, A.FatturaPA_Natura AS FatturaPA_CodNatura, A.FatturaPA_RifNormativo
FROM DocRifatRiepilogoIVA R JOIN AliquotaIVA A ON A.IDAliquotaIVA = R.IDAliquotaIVA;
GO

CREATE TABLE DocTrasfMerciTestata (
    IDDocTrasfMerciTestata bigint IDENTITY PRIMARY KEY, IDPVSorg int NOT NULL, IDPVDest int NOT NULL, CodStato smallint NOT NULL,
    Numero int NOT NULL, Suffisso nvarchar(10) NOT NULL DEFAULT '', Data datetime NOT NULL, Imponibile decimal(18,4) NOT NULL DEFAULT 0,
    Imposta decimal(18,4) NOT NULL DEFAULT 0, NumColli int NOT NULL DEFAULT 0, FLIsDocRif bit NOT NULL DEFAULT 0, Nota nvarchar(max) NULL,
    FLEsportato bit NOT NULL DEFAULT 0, TimeStampCol rowversion);
CREATE TABLE DocTrasfMerciRiga (
    IDDocTrasfMerciTestata bigint NOT NULL, NumRiga int NOT NULL, CodTipo smallint NOT NULL, IDArt int NOT NULL DEFAULT -1,
    CodArt nvarchar(50) NULL, Descrizione nvarchar(100) NULL, IDUnitaMisura int NOT NULL DEFAULT -1, Quantita int NOT NULL DEFAULT 0,
    QtaMisura decimal(18,4) NOT NULL DEFAULT 0, Costo decimal(18,4) NOT NULL DEFAULT 0, AliquotaIVA decimal(18,4) NOT NULL DEFAULT 0,
    IDLotto bigint NOT NULL DEFAULT -1, IDDocVendTestataRif bigint NOT NULL DEFAULT -1, NumRigaRif int NOT NULL DEFAULT 0,
    Nota nvarchar(max) NULL, TimeStampCol rowversion, PRIMARY KEY (IDDocTrasfMerciTestata, NumRiga));
GO
CREATE VIEW viewDocTrasfMerciTestata AS
SELECT T.*, PS.Codice AS CodPVSorg, PD.Codice AS CodPVDest
FROM DocTrasfMerciTestata T LEFT JOIN PuntoVendita PS ON PS.IDPV = T.IDPVSorg LEFT JOIN PuntoVendita PD ON PD.IDPV = T.IDPVDest;
GO
-- Sydadex.Doc: unit and article codes the TPDocPV export records read from the row views.
CREATE VIEW viewDocTrasfMerciRiga AS
SELECT R.*, ISNULL(U.Sigla, '') AS SiglaUnitaMisura FROM DocTrasfMerciRiga R LEFT JOIN UnitaMisura U ON U.IDUnitaMisura = R.IDUnitaMisura;
GO

CREATE TABLE Inventario (IDInventario bigint IDENTITY PRIMARY KEY, IDPV int NOT NULL, CodTipo smallint NOT NULL, CodStato smallint NOT NULL,
    Numero int NOT NULL, Data datetime NOT NULL, DataAtt datetime NOT NULL, Nota nvarchar(max) NULL, FLEsportato bit NOT NULL DEFAULT 0);
CREATE TABLE InventarioLista (IDListaInv bigint IDENTITY PRIMARY KEY, IDInventario bigint NOT NULL, Codice nvarchar(50) NOT NULL,
    Descrizione nvarchar(100) NULL, Nota nvarchar(max) NULL);
CREATE TABLE InventarioListaArticolo (IDListaInv bigint NOT NULL, NumRiga int NOT NULL, IDArt int NOT NULL DEFAULT -1,
    CodCassa nvarchar(50) NULL, CodLetturaTerm nvarchar(50) NULL, Descrizione nvarchar(100) NULL, IDUnitaMisuraConf int NOT NULL DEFAULT -1,
    QtaConf decimal(18,4) NOT NULL DEFAULT 0, Quantita decimal(18,4) NOT NULL DEFAULT 0, AliquotaIVA decimal(18,4) NOT NULL DEFAULT 0,
    Nota nvarchar(max) NULL, PRIMARY KEY (IDListaInv, NumRiga));
GO
CREATE VIEW viewInventario AS SELECT I.*, P.Codice AS CodPV FROM Inventario I LEFT JOIN PuntoVendita P ON P.IDPV = I.IDPV;
GO
CREATE VIEW viewInventarioLista AS SELECT * FROM InventarioLista;
GO

CREATE TABLE FatturaPA (IDFatturaPA bigint IDENTITY PRIMARY KEY, CodTipo smallint NOT NULL, Numero nvarchar(50) NOT NULL, Data datetime NOT NULL,
    IDPV int NOT NULL DEFAULT -1, IDFornitore int NOT NULL DEFAULT -1, IDSchemaPagForn int NOT NULL DEFAULT -1, ProgressivoInvio nvarchar(10) NULL,
    Trasmittente_IDPaese int NOT NULL DEFAULT -1, Trasmittente_IDCodice nvarchar(30) NULL, Trasmittente_Telefono nvarchar(50) NULL,
    Trasmittente_EMail nvarchar(100) NULL, Destinatario_Codice nvarchar(10) NULL, Destinatario_IndirizzoPEC nvarchar(100) NULL,
    Cedente_IDPaese int NOT NULL DEFAULT -1, Cedente_IDCodice nvarchar(30) NULL, Cedente_CodiceFiscale nvarchar(30) NULL,
    Cedente_Denominazione nvarchar(100) NULL, Cedente_Nome nvarchar(60) NULL, Cedente_Cognome nvarchar(60) NULL, Cedente_Titolo nvarchar(20) NULL,
    Cedente_SedeIndirizzo nvarchar(100) NULL, Cedente_SedeCAP nvarchar(10) NULL, Cedente_SedeComune nvarchar(60) NULL,
    Cedente_SedeProvincia nvarchar(10) NULL, Cedente_SedeIDNazione int NOT NULL DEFAULT -1,
    Committente_IDPaese int NOT NULL DEFAULT -1, Committente_IDCodice nvarchar(30) NULL, Committente_CodiceFiscale nvarchar(30) NULL,
    Committente_Denominazione nvarchar(100) NULL, Committente_Nome nvarchar(60) NULL, Committente_Cognome nvarchar(60) NULL,
    Committente_Titolo nvarchar(20) NULL, Committente_SedeIndirizzo nvarchar(100) NULL, Committente_SedeCAP nvarchar(10) NULL,
    Committente_SedeComune nvarchar(60) NULL, Committente_SedeProvincia nvarchar(10) NULL, Committente_SedeIDNazione int NOT NULL DEFAULT -1,
    Divisa nvarchar(3) NULL, Causale nvarchar(max) NULL, FLArt73 bit NOT NULL DEFAULT 0, ScontoPerc nvarchar(50) NULL,
    ScontoVal decimal(18,4) NOT NULL DEFAULT 0, MaggiorazionePerc decimal(18,4) NOT NULL DEFAULT 0, MaggiorazioneVal decimal(18,4) NOT NULL DEFAULT 0,
    ImportoTotale decimal(18,4) NOT NULL DEFAULT 0, Arrotondamento decimal(18,4) NOT NULL DEFAULT 0,
    ImponibileTotale decimal(18,4) NOT NULL DEFAULT 0, ImpostaTotale decimal(18,4) NOT NULL DEFAULT 0);
CREATE TABLE FatturaPA_Riga (IDFatturaPA bigint NOT NULL, NumRiga int NOT NULL, Descrizione nvarchar(1000) NULL, CodiceArt nvarchar(50) NULL,
    CodiceEAN nvarchar(50) NULL, Quantita decimal(18,4) NOT NULL DEFAULT 0, UnitaMisura nvarchar(10) NULL, DataInizioPeriodo datetime NULL,
    DataFinePeriodo datetime NULL, PrezzoUnitario decimal(18,6) NOT NULL DEFAULT 0, ScontoPerc nvarchar(50) NULL,
    ScontoVal decimal(18,4) NOT NULL DEFAULT 0, MaggiorazionePerc decimal(18,4) NOT NULL DEFAULT 0, MaggiorazioneVal decimal(18,4) NOT NULL DEFAULT 0,
    PrezzoTotale decimal(18,4) NOT NULL DEFAULT 0, AliquotaIVA decimal(18,4) NOT NULL DEFAULT 0, PRIMARY KEY (IDFatturaPA, NumRiga));
CREATE TABLE FatturaPA_InfoPagamento (IDFatturaPA bigint NOT NULL, NumRiga int NOT NULL, CodCondizione smallint NOT NULL DEFAULT 0,
    CodModalita smallint NOT NULL DEFAULT 0, Beneficiario nvarchar(200) NULL, DataRifTermini datetime NULL, GGTermini int NOT NULL DEFAULT 0,
    DataScadenza datetime NULL, Importo decimal(18,4) NOT NULL DEFAULT 0, IBAN nvarchar(34) NULL, ABI nvarchar(5) NULL, CAB nvarchar(5) NULL,
    ScontoPagAnticipato decimal(18,4) NOT NULL DEFAULT 0, DataLimitePagAnticipato datetime NULL, PenalitaPagRitardato decimal(18,4) NOT NULL DEFAULT 0,
    DataDecorrenzaPenale datetime NULL, Codice nvarchar(60) NULL, PRIMARY KEY (IDFatturaPA, NumRiga));
GO
CREATE VIEW viewFatturaPA AS SELECT * FROM FatturaPA;
GO
CREATE VIEW viewFatturaPA_Riga AS SELECT * FROM FatturaPA_Riga;
GO
CREATE VIEW viewFatturaPA_InfoPagamento AS SELECT * FROM FatturaPA_InfoPagamento;
GO

-- Cash-drawer transactions (007): a header per transaction, a detail row per denomination list (Tipo).
CREATE TABLE EDrawerTrans (IDEDrawerTrans bigint IDENTITY PRIMARY KEY, CodTipo smallint NOT NULL, CodPV nvarchar(20) NOT NULL,
    CodCassetto int NOT NULL, Codice int NOT NULL, Inizio datetime NOT NULL, Fine datetime NOT NULL,
    ValRichiesti decimal(18,4) NOT NULL DEFAULT 0, ValInseriti decimal(18,4) NOT NULL DEFAULT 0, ValErogati decimal(18,4) NOT NULL DEFAULT 0,
    ValNonErogati decimal(18,4) NOT NULL DEFAULT 0);
CREATE TABLE EDrawerTransDetail (IDEDrawerTrans bigint NOT NULL, Tipo smallint NOT NULL,
    Qta00001 int NOT NULL DEFAULT 0, Qta00002 int NOT NULL DEFAULT 0, Qta00005 int NOT NULL DEFAULT 0, Qta00010 int NOT NULL DEFAULT 0,
    Qta00020 int NOT NULL DEFAULT 0, Qta00050 int NOT NULL DEFAULT 0, Qta00100 int NOT NULL DEFAULT 0, Qta00200 int NOT NULL DEFAULT 0,
    Qta00500 int NOT NULL DEFAULT 0, Qta01000 int NOT NULL DEFAULT 0, Qta02000 int NOT NULL DEFAULT 0, Qta05000 int NOT NULL DEFAULT 0,
    Qta10000 int NOT NULL DEFAULT 0, Qta20000 int NOT NULL DEFAULT 0, Qta50000 int NOT NULL DEFAULT 0,
    ValTotale decimal(18,4) NOT NULL DEFAULT 0, PRIMARY KEY (IDEDrawerTrans, Tipo));
GO

-- Sydadex.Anag.Articoli: articles and their details (010_Sydadex/src/Anag/Articoli). Each table has an
-- identity key; the data classes write the table columns and read the view ("view" + table name),
-- which adds the article's code (CodArt), state (CodStatoArt) and other looked-up columns.
-- A date 1900-01-01 means "none".
CREATE TABLE Articolo (IDArt int IDENTITY PRIMARY KEY, Codice nvarchar(50) NOT NULL, Descrizione nvarchar(100) NULL,
    DescrBreve nvarchar(50) NULL, CodStato smallint NOT NULL DEFAULT 0, CodTipoVendArt smallint NOT NULL DEFAULT 0,
    IDUnitaMisuraConf int NULL, QtaConf decimal(18,4) NULL, IDUnitaMisuraAcq int NULL, PezziImballo int NULL, IDAliquotaIVA int NULL,
    IDRepartoCassa int NULL, IDCategoria int NULL, IDClasse int NULL, IDSottoClasse int NULL, IDGruppoArt int NULL, IDProduttore int NULL,
    IDProvenienza int NULL, IDComposizione int NULL, IDLayoutEtichettaStandard int NULL, IDLayoutEtichettaOfferta int NULL,
    IDLayoutEtichettaProdotto int NULL, NumEtichetteStandard int NULL, NumEtichetteOfferta int NULL, DescrEtichettaRiga1 nvarchar(50) NULL,
    DescrEtichettaRiga2 nvarchar(50) NULL, CodPosizionamento smallint NULL, CodStagionalita smallint NULL, PathImmagine nvarchar(260) NULL,
    Nota nvarchar(max) NULL, FLTabacchi bit NULL, TabacchiCodArt nvarchar(20) NULL, TabacchiCodArtForn nvarchar(20) NULL, TabacchiRadiato bit NULL,
    TabacchiInfoConf nvarchar(50) NULL, TabacchiPezziUnita decimal(18,4) NULL, TabacchiPesoUnita decimal(18,4) NULL, TabacchiPrezzoKG decimal(18,4) NULL,
    TabacchiRiordino decimal(18,4) NULL, HoReCaCodTipoArt smallint NULL, HoReCaCodiceVariante smallint NULL, HoReCaCodTipoVariante smallint NULL,
    HoReCaVarianteIncremento decimal(18,4) NULL, HoReCaVarianteDecremento decimal(18,4) NULL, HoReCaHoReCaPreferiti bit NULL,
    OpzioniVendita_CodImpostaPrezzo nchar(1) NULL, OpzioniVendita_CodImpostaQuantita nchar(1) NULL, OpzioniVendita_Scontabile bit NULL,
    OpzioniVendita_ScontiSubtotale bit NULL, OpzioniVendita_ResoConsentito bit NULL, OpzioniVendita_FinalizzaScontrino bit NULL,
    OpzioniVendita_ObbligoCodiceAccessorio bit NULL, OpzioniVendita_EseguiScript nvarchar(260) NULL, EComm_FLAttivo bit NULL,
    EComm_Descrizione nvarchar(100) NULL, EComm_DescrEstesa nvarchar(max) NULL, EComm_QtaSaleWarning decimal(18,4) NULL,
    EComm_QtaSaleRemove decimal(18,4) NULL, EComm_DataUltimoUpdMov datetime NULL, QtaGiacenza decimal(18,4) NOT NULL DEFAULT 0, QtaImpegnata decimal(18,4) NOT NULL DEFAULT 0,
    QtaMisuraGiacenza decimal(18,4) NOT NULL DEFAULT 0,
    IDLayoutEtichetta AS IDLayoutEtichettaStandard); -- IDLayoutEtichetta: the shelf-label layout VarArt filters on
CREATE TABLE Articolo_CodiciCassa (IDArtCodCassa int IDENTITY PRIMARY KEY, IDArt int NOT NULL, Codice nvarchar(50) NOT NULL UNIQUE,
    CodTipo smallint NULL, CodStato smallint NULL, Descrizione nvarchar(100) NULL, NumPezzi int NULL, Prezzo decimal(18,4) NULL,
    ScontoVal decimal(18,4) NULL, ScontoPerc decimal(18,4) NULL, CostoPunti int NULL, DataUltimaVendita datetime NULL,
    IDCategoriaTessFid int NULL, IDRaccoltaFid int NULL, IDLayoutEtichettaStandard int NULL, IDLayoutEtichettaOfferta int NULL,
    CodOffertaCassa smallint NOT NULL DEFAULT -1);
CREATE TABLE Articolo_CodiciBilancia (IDArtCodBilancia int IDENTITY PRIMARY KEY, IDArt int NOT NULL, IDArtCodCassa int NULL,
    IDBancoBilancia int NOT NULL, Codice nvarchar(20) NOT NULL, CodStato smallint NULL, CodTipo smallint NULL, Descrizione nvarchar(100) NULL,
    CodTasto smallint NULL, CodLayout smallint NULL, Prezzo decimal(18,4) NULL, ScontoVal decimal(18,4) NULL, Tara decimal(18,4) NULL,
    GGConservazione smallint NULL, Etichetta1 nvarchar(100) NULL, Etichetta2 nvarchar(100) NULL, Etichetta3 nvarchar(100) NULL,
    Etichetta4 nvarchar(100) NULL, Etichetta5 nvarchar(100) NULL, Etichetta6 nvarchar(100) NULL, Etichetta7 nvarchar(100) NULL,
    Etichetta8 nvarchar(100) NULL, Etichetta9 nvarchar(100) NULL, Etichetta10 nvarchar(100) NULL, FLTracciabilita bit NULL,
    Varieta nvarchar(50) NULL, Origine nvarchar(50) NULL, Categoria nvarchar(50) NULL, Calibro nvarchar(50) NULL, UNIQUE (Codice, IDBancoBilancia));
CREATE TABLE Articolo_PrezzoVendCluster (IDArtPrezzoVendCluster bigint IDENTITY PRIMARY KEY, IDArt int NOT NULL, IDClusterPrezzi int NOT NULL,
    PrezzoAcq decimal(18,4) NULL, PrezzoVend decimal(18,4) NULL, PrezzoVendIvato decimal(18,4) NULL, PrezzoVend2 decimal(18,4) NULL,
    PrezzoVendIvato2 decimal(18,4) NULL, PrezzoVend3 decimal(18,4) NULL, PrezzoVendIvato3 decimal(18,4) NULL, PrezzoVend4 decimal(18,4) NULL,
    PrezzoVendIvato4 decimal(18,4) NULL, PrezzoVend5 decimal(18,4) NULL, PrezzoVendIvato5 decimal(18,4) NULL, PrezzoVendConsigliato decimal(18,4) NULL,
    PrezzoVendConsigliatoData datetime NULL, PrezzoVendConsigliatoCodApplicazione smallint NULL, CodStatoAssortimento smallint NULL,
    UNIQUE (IDArt, IDClusterPrezzi));
CREATE TABLE Articolo_StoricoPrezziVend (IDArtStoricoPrezzoVend bigint IDENTITY PRIMARY KEY, IDArt int NOT NULL, IDClusterPrezzi int NULL,
    Data datetime NULL, CodCausale smallint NULL, PrezzoVendIvato decimal(18,4) NULL, PrezzoVendIvato2 decimal(18,4) NULL,
    PrezzoVendIvato3 decimal(18,4) NULL, PrezzoVendIvato4 decimal(18,4) NULL, PrezzoVendIvato5 decimal(18,4) NULL);
CREATE TABLE Articolo_EtichetteCodaStampa (IDArt int PRIMARY KEY, NumEtichetteScaffale int NOT NULL DEFAULT 0,
    NumEtichetteProdotto int NOT NULL DEFAULT 0, FLScaffale bit NOT NULL DEFAULT 0, FLNuovoArticolo bit NOT NULL DEFAULT 0,
    FLNuovoCodice bit NOT NULL DEFAULT 0, FLDescrizioneVariata bit NOT NULL DEFAULT 0, FLUMVariata bit NOT NULL DEFAULT 0,
    FLPrezzoRibassato bit NOT NULL DEFAULT 0, FLPrezzoAumentato bit NOT NULL DEFAULT 0, FLManuale bit NOT NULL DEFAULT 0,
    FLStatoAssortimentoVariato bit NOT NULL DEFAULT 0, Nota nvarchar(100) NULL, DataIns datetime NULL);
CREATE TABLE Fornitore_Articoli (IDArtForn bigint IDENTITY PRIMARY KEY, IDArt int NOT NULL, IDFornitore int NOT NULL,
    CodArtForn nvarchar(50) NOT NULL, Descrizione nvarchar(100) NULL, PezziCartone int NULL, PalletNumImballi int NULL,
    PalletNumImballiStrato int NULL, PalletNumStrati int NULL, NumRigaListino int NULL, FLAttivo bit NULL, Nota nvarchar(max) NULL);
CREATE TABLE Fornitore_PuntoVendita_Articoli (IDArtFornPV bigint IDENTITY PRIMARY KEY, IDArtForn bigint NOT NULL, IDPV int NOT NULL,
    IDDepositoForn int NULL, FLOrdinabile bit NULL, DataNPO datetime NULL, UNIQUE (IDArtForn, IDPV));
CREATE TABLE Fornitore_Articoli_PrezziListino (IDArtFornPrezzoListino bigint IDENTITY PRIMARY KEY, IDArtForn bigint NOT NULL,
    IDClusterPrezzi int NOT NULL, CodTipo smallint NULL, DataInizioValidita datetime NULL, DataFineValidita datetime NULL, Prezzo decimal(18,4) NULL,
    CostoAggVal decimal(18,4) NULL, CostoAggPerc decimal(18,4) NULL, ScontoVal decimal(18,4) NULL, ScontoPerc nvarchar(50) NULL, Nota nvarchar(max) NULL);
CREATE TABLE Articolo_DistintaBaseVend (IDArtDiBaVend bigint IDENTITY PRIMARY KEY, IDArt int NOT NULL, NumRiga int NULL,
    IDArtComponente int NULL, IDUnitaMisura int NULL, Quantita decimal(18,4) NULL);
CREATE TABLE Articolo_PuntoVendita_HoReCa (IDArtPVHoReCa bigint IDENTITY PRIMARY KEY, IDPV int NOT NULL, IDArt int NOT NULL, FLAttivo bit NULL,
    FLAbilitaGestGiacenze bit NULL, FLTastoColoriPersonalizzati bit NULL, TastoColoreSfondo int NULL, TastoColoreCarattere int NULL,
    FLPreferitiBAR bit NULL, FLPreferitiTavoli bit NULL, FLPreferitiPalmari bit NULL, IDHoReCaCentroPrep int NULL, IDHoReCaCentroPrep2 int NULL,
    IDHoReCaReparto int NULL, CodTipoCalcoloPrezzoArtCombinazione smallint NULL, MaxGustiArtCombinazione tinyint NULL, UNIQUE (IDPV, IDArt));
CREATE TABLE Articolo_PuntoVendita_HoReCaArtComposto (IDArtPVHoReCaArtComposto bigint IDENTITY PRIMARY KEY, IDPV int NOT NULL, IDArt int NOT NULL,
    CodSottoMenu tinyint NULL, NumRiga int NULL, CodTipoEntitaAnag smallint NULL, IDEntitaAnag int NULL);
CREATE TABLE Articolo_DateScadenza (IDArtDataScadenza bigint IDENTITY PRIMARY KEY, IDPV int NOT NULL, IDArt int NOT NULL, Data datetime NOT NULL,
    Esaurito bit NULL, DataEsaurito datetime NULL, DataIns datetime NULL, Cancellato bit NOT NULL DEFAULT 0, FLEsportato bit NOT NULL DEFAULT 0);
CREATE TABLE Articolo_ECommImg (IDArtECommImg bigint IDENTITY PRIMARY KEY, IDArt int NOT NULL, PathImmagine nvarchar(260) NULL);
CREATE TABLE Articolo_CodiciAlt (IDArt int NOT NULL, IDArtTipoCodAlt int NOT NULL, Codice nvarchar(50) NOT NULL, PRIMARY KEY (IDArt, IDArtTipoCodAlt));
GO
CREATE VIEW viewArticolo AS
SELECT a.*, iva.Codice AS CodAliquotaIVA, iva.Aliquota AS AliquotaIVA, iva.FatturaPA_Natura AS CodNaturaAliquotaIVA, rc.Codice AS CodRepartoCassa, rc.Descrizione AS DescrRepartoCassa,
       umc.Codice AS CodUnitaMisuraConf, umc.Sigla AS SiglaUnitaMisuraConf, umc.Sigla AS SiglaUnitaMisura, umc.Sigla AS UnitaMisuraConf,
       umc.Sigla AS UnitaMisuraConfRef, CAST(1 AS decimal(18,4)) AS CoefConvUnitaMisuraConfRef, -- the pack unit is its own reference unit
       uma.Codice AS CodUnitaMisuraAcq, uma.Sigla AS SiglaUnitaMisuraAcq, cat.Codice AS CodCategoria, cl.Codice AS CodClasse,
       scl.Codice AS CodSottoClasse, ga.Codice AS CodGruppoArticoli, pr.Codice AS CodProduttore, pv.Codice AS CodProvenienza,
       cmp.Codice AS CodComposizione, ls.Codice AS CodiceLayoutEtichettaStandard, ls.Tipo AS CodTipoLayoutEtichettaStandard,
       lo.Codice AS CodiceLayoutEtichettaOfferta, lp.Codice AS CodiceLayoutEtichettaProdotto,
       (SELECT TOP 1 c.Codice FROM Articolo_CodiciCassa c WHERE c.IDArt = a.IDArt ORDER BY c.IDArtCodCassa DESC) AS UltimoCodiceCassa,
       (SELECT MAX(c.DataUltimaVendita) FROM Articolo_CodiciCassa c WHERE c.IDArt = a.IDArt) AS DataUltimaVenditaCasse
FROM Articolo a LEFT JOIN AliquotaIVA iva ON iva.IDAliquotaIVA = a.IDAliquotaIVA LEFT JOIN RepartoCassa rc ON rc.IDRepartoCassa = a.IDRepartoCassa
     LEFT JOIN UnitaMisura umc ON umc.IDUnitaMisura = a.IDUnitaMisuraConf LEFT JOIN UnitaMisura uma ON uma.IDUnitaMisura = a.IDUnitaMisuraAcq
     LEFT JOIN Categoria cat ON cat.IDCategoria = a.IDCategoria LEFT JOIN Classe cl ON cl.IDClasse = a.IDClasse
     LEFT JOIN SottoClasse scl ON scl.IDSottoClasse = a.IDSottoClasse LEFT JOIN GruppoArticoli ga ON ga.IDGruppoArt = a.IDGruppoArt
     LEFT JOIN Produttore pr ON pr.IDProduttore = a.IDProduttore LEFT JOIN Provenienza pv ON pv.IDProvenienza = a.IDProvenienza
     LEFT JOIN Composizione cmp ON cmp.IDComposizione = a.IDComposizione LEFT JOIN Etichetta_Layout ls ON ls.IDLayoutEtichetta = a.IDLayoutEtichettaStandard
     LEFT JOIN Etichetta_Layout lo ON lo.IDLayoutEtichetta = a.IDLayoutEtichettaOfferta LEFT JOIN Etichetta_Layout lp ON lp.IDLayoutEtichetta = a.IDLayoutEtichettaProdotto;
GO
CREATE VIEW viewArticolo_CodiciCassa AS
SELECT t.*, a.Codice AS CodArt, a.Descrizione AS DescrArt, a.CodStato AS CodStatoArt, iva.Aliquota AS AliquotaIVA, rc.Codice AS CodRepCassa,
       rf.Codice AS CodRaccoltaFid, rf.DataInizio AS RaccoltaFidelity_DataInizio, rf.DataFine AS RaccoltaFidelity_DataFine,
       rf.DataFineRitiroPremi AS RaccoltaFidelity_DataFineRitiroPremi, ctf.Codice AS CodCategoriaTessFid, ls.Codice AS CodiceLayoutEtichettaStandard, lo.Codice AS CodiceLayoutEtichettaOfferta
FROM Articolo_CodiciCassa t JOIN Articolo a ON a.IDArt = t.IDArt LEFT JOIN AliquotaIVA iva ON iva.IDAliquotaIVA = a.IDAliquotaIVA
     LEFT JOIN RepartoCassa rc ON rc.IDRepartoCassa = a.IDRepartoCassa LEFT JOIN RaccoltaFid rf ON rf.IDRaccoltaFid = t.IDRaccoltaFid
     LEFT JOIN CategoriaTessFid ctf ON ctf.IDCategoriaTessFid = t.IDCategoriaTessFid
     LEFT JOIN Etichetta_Layout ls ON ls.IDLayoutEtichetta = t.IDLayoutEtichettaStandard LEFT JOIN Etichetta_Layout lo ON lo.IDLayoutEtichetta = t.IDLayoutEtichettaOfferta;
GO
CREATE VIEW viewArticolo_CodiciBilancia AS
SELECT t.*, a.Codice AS CodArt, a.CodStato AS CodStatoArt, cc.Codice AS ArtCodiceCassa, bb.Codice AS NumBancoBilancia, bb.Descrizione AS DescrBancoBilancia
FROM Articolo_CodiciBilancia t JOIN Articolo a ON a.IDArt = t.IDArt LEFT JOIN Articolo_CodiciCassa cc ON cc.IDArtCodCassa = t.IDArtCodCassa
     LEFT JOIN BancoBilancia bb ON bb.IDBancoBilancia = t.IDBancoBilancia;
GO
CREATE VIEW viewArticolo_PrezzoVendCluster AS
SELECT t.*, a.Codice AS CodArt, a.CodStato AS CodStatoArt, iva.Aliquota AS AliquotaIVA
FROM Articolo_PrezzoVendCluster t LEFT JOIN Articolo a ON a.IDArt = t.IDArt LEFT JOIN AliquotaIVA iva ON iva.IDAliquotaIVA = a.IDAliquotaIVA;
GO
CREATE VIEW viewArticolo_StoricoPrezziVend AS SELECT * FROM Articolo_StoricoPrezziVend;
GO
CREATE VIEW viewFornitore_Articoli AS
SELECT t.*, a.Codice AS CodArt, a.CodStato AS CodStatoArt, f.Codice AS CodForn
FROM Fornitore_Articoli t JOIN Articolo a ON a.IDArt = t.IDArt LEFT JOIN Fornitore f ON f.IDFornitore = t.IDFornitore;
GO
CREATE VIEW viewFornitore_PuntoVendita_Articoli AS
SELECT t.*, fa.IDArt, fa.IDFornitore, fa.CodArtForn, a.Codice AS CodArt, a.CodStato AS CodStatoArt, f.Codice AS CodForn, pv.Codice AS CodPV,
       d.Codice AS CodDepositoForn
FROM Fornitore_PuntoVendita_Articoli t JOIN Fornitore_Articoli fa ON fa.IDArtForn = t.IDArtForn JOIN Articolo a ON a.IDArt = fa.IDArt
     LEFT JOIN Fornitore f ON f.IDFornitore = fa.IDFornitore LEFT JOIN PuntoVendita pv ON pv.IDPV = t.IDPV
     LEFT JOIN Fornitore_Deposito d ON d.IDDepositoForn = t.IDDepositoForn;
GO
CREATE VIEW viewFornitore_Articoli_PrezziListino AS
SELECT t.*, fa.IDArt, fa.IDFornitore, fa.CodArtForn, a.CodStato AS CodStatoArt, f.Codice AS CodForn, cp.Codice AS CodClusterPrezzi
FROM Fornitore_Articoli_PrezziListino t JOIN Fornitore_Articoli fa ON fa.IDArtForn = t.IDArtForn JOIN Articolo a ON a.IDArt = fa.IDArt
     LEFT JOIN Fornitore f ON f.IDFornitore = fa.IDFornitore LEFT JOIN ClusterPrezzi cp ON cp.IDClusterPrezzi = t.IDClusterPrezzi;
GO
CREATE VIEW viewArticolo_DistintaBaseVend AS
SELECT t.*, a.Codice AS CodArt, a.CodStato AS CodStatoArt, c.Codice AS Codice, um.Sigla AS SiglaUM
FROM Articolo_DistintaBaseVend t JOIN Articolo a ON a.IDArt = t.IDArt LEFT JOIN Articolo c ON c.IDArt = t.IDArtComponente
     LEFT JOIN UnitaMisura um ON um.IDUnitaMisura = t.IDUnitaMisura;
GO
CREATE VIEW viewArticolo_PuntoVendita_HoReCa AS
SELECT t.*, a.Codice AS CodArt, a.CodStato AS CodStatoArt, pv.Codice AS CodPV, rc.Codice AS CodRepCassa, cp1.Codice AS HoreCaCodCentroPrep,
       cp2.Codice AS HoreCaCodCentroPrep2, hr.Codice AS HoreCaCodReparto
FROM Articolo_PuntoVendita_HoReCa t JOIN Articolo a ON a.IDArt = t.IDArt LEFT JOIN PuntoVendita pv ON pv.IDPV = t.IDPV
     LEFT JOIN RepartoCassa rc ON rc.IDRepartoCassa = a.IDRepartoCassa LEFT JOIN HoReCa_CentroPreparazione cp1 ON cp1.IDHoReCaCentroPrep = t.IDHoReCaCentroPrep
     LEFT JOIN HoReCa_CentroPreparazione cp2 ON cp2.IDHoReCaCentroPrep = t.IDHoReCaCentroPrep2 LEFT JOIN HoReCa_Reparto hr ON hr.IDHoReCaReparto = t.IDHoReCaReparto;
GO
CREATE VIEW viewArticolo_PuntoVendita_HoReCaArtComposto AS
SELECT t.*, a.Codice AS CodArtPadre, a.CodStato AS CodStatoArt, pv.Codice AS CodPV, c.Codice AS CodArt
FROM Articolo_PuntoVendita_HoReCaArtComposto t JOIN Articolo a ON a.IDArt = t.IDArt LEFT JOIN PuntoVendita pv ON pv.IDPV = t.IDPV
     LEFT JOIN Articolo c ON c.IDArt = t.IDEntitaAnag;
GO
CREATE VIEW viewArticolo_DateScadenza AS
SELECT t.*, a.Codice AS CodArt, pv.Codice AS CodPV FROM Articolo_DateScadenza t JOIN Articolo a ON a.IDArt = t.IDArt LEFT JOIN PuntoVendita pv ON pv.IDPV = t.IDPV;
GO
CREATE VIEW viewArticolo_ECommImg AS SELECT * FROM Articolo_ECommImg;
GO
CREATE VIEW viewArticolo_StoricoLotti AS
-- Doc...: the document that entered the lot, by CodTipoDoc (Enumerati.ArtStoricoLotti_TipoDoc: 1 purchase, 2 transfer, 3 sale)
SELECT l.*, a.Codice AS CodArt, pv.Codice AS DocCodPV, pv2.Codice AS DocCodPV2, f.Codice AS DocCodForn, da.CodTipo AS DocCodTipoDocAcq,
       CAST(NULL AS nvarchar(20)) AS DocCodRepartoProd, CAST(NULL AS nvarchar(20)) AS DocCodMagazzinoProd, CAST(NULL AS nvarchar(20)) AS DocCodOperatoreProd,
       COALESCE(da.Data, dt.Data, dv.Data) AS DocData, COALESCE(da.Numero, CAST(dt.Numero AS nvarchar(20)), CAST(dv.Numero AS nvarchar(20))) AS DocNumero
FROM Articolo_StoricoLotti l JOIN Articolo a ON a.IDArt = l.IDArt
     LEFT JOIN DocAcqTestata da ON l.CodTipoDoc = 1 AND da.IDDocAcqTestata = l.IDDoc
     LEFT JOIN DocTrasfMerciTestata dt ON l.CodTipoDoc = 2 AND dt.IDDocTrasfMerciTestata = l.IDDoc
     LEFT JOIN DocVendTestata dv ON l.CodTipoDoc = 3 AND dv.IDDocVendTestata = l.IDDoc
     LEFT JOIN PuntoVendita pv ON pv.IDPV = COALESCE(da.IDPV, dt.IDPVSorg, dv.IDPV) LEFT JOIN PuntoVendita pv2 ON pv2.IDPV = dt.IDPVDest
     LEFT JOIN Fornitore f ON f.IDFornitore = da.IDFornitore;
GO

-- Sydadex.Doc: unit and article codes the TPDocPV export records read from the row views.
CREATE VIEW viewInventarioListaArticolo AS
SELECT L.*, ISNULL(A.Codice, '') AS CodArt, ISNULL(U.Sigla, '') AS SiglaUnitaMisuraConf
FROM InventarioListaArticolo L LEFT JOIN Articolo A ON A.IDArt = L.IDArt LEFT JOIN UnitaMisura U ON U.IDUnitaMisura = L.IDUnitaMisuraConf;
GO

-- 002 accounting exports, reports, sync queue, centralisation, Il Conto. A receipt's sale rows are
-- ScontrinoDettaglio.CodTipo 1 (Articolo) and 15 (RF); its offer discounts 5 (Sconto) and 16 (DR), on
-- the same Codice; receipts and rows count in state 1 (Emesso). CSV parameters list IDs joined by ",".
CREATE TABLE WSCodaSincAnag (IDCodaSincAnag bigint IDENTITY PRIMARY KEY, CodTipoEntitaAnag tinyint NOT NULL, IDEntitaAnag int NOT NULL,
    IDPV int NOT NULL DEFAULT -1, Data datetime NOT NULL, FLAcquisito bit NOT NULL DEFAULT 0, TimeStampCol rowversion);
CREATE TABLE PuntoVendita_OperazioniCentralizzazione (IDPVOpCentralizzazione bigint IDENTITY PRIMARY KEY, IDPV int NOT NULL,
    CodTipo smallint NOT NULL, Info1 nvarchar(100) NULL, Info2 nvarchar(100) NULL, FLEsportato bit NOT NULL DEFAULT 0,
    DataInserimento datetime NOT NULL DEFAULT GETDATE());
GO
CREATE PROCEDURE uspInsWSCodaSincAnag @CodTipoEntitaAnag tinyint, @IDEntitaAnag int, @IDPV int, @Data datetime, @FLAcquisito bit,
    @TimeStampCol binary(8) OUTPUT, @IDCodaSincAnag bigint OUTPUT
AS
INSERT INTO WSCodaSincAnag (CodTipoEntitaAnag, IDEntitaAnag, IDPV, Data, FLAcquisito) VALUES (@CodTipoEntitaAnag, @IDEntitaAnag, @IDPV, @Data, @FLAcquisito);
SET @IDCodaSincAnag = SCOPE_IDENTITY();
SELECT @TimeStampCol = TimeStampCol FROM WSCodaSincAnag WHERE IDCodaSincAnag = @IDCodaSincAnag;
GO
CREATE VIEW viewScontrinoVenduto AS
SELECT S.IDPV, S.IDScontrino, S.Inizio, CAST(S.Inizio AS date) AS Data, S.NumFiscale, S.FLEsportato, D.NumRiga, D.Codice, D.Descrizione,
    D.Quantita, D.Peso, D.Importo, D.AliquotaIVA, D.IDRepartoCassa, RC.Codice AS CodRepartoCassa, RC.Descrizione AS DescrRepartoCassa,
    A.IDArt, A.Codice AS CodArt, A.Descrizione AS DescrArt, A.IDCategoria, A.IDClasse, A.IDSottoClasse, A.CodTipoVendArt, A.IDUnitaMisuraConf,
    ISNULL((SELECT SUM(O.Importo) FROM ScontrinoDettaglio O WHERE O.IDScontrino = D.IDScontrino AND O.Codice = D.Codice AND O.CodTipo IN (5, 16) AND O.CodStato = 1 AND O.IsOffertaFid = 0), 0) AS ImportoOff,
    ISNULL((SELECT SUM(O.Importo) FROM ScontrinoDettaglio O WHERE O.IDScontrino = D.IDScontrino AND O.Codice = D.Codice AND O.CodTipo IN (5, 16) AND O.CodStato = 1 AND O.IsOffertaFid = 1), 0) AS ImportoOffFid,
    ISNULL((SELECT MAX(O.CodTipoOfferta) FROM ScontrinoDettaglio O WHERE O.IDScontrino = D.IDScontrino AND O.Codice = D.Codice AND O.CodTipo IN (5, 16) AND O.CodStato = 1), 0) AS CodTipoOfferta
FROM Scontrino S JOIN ScontrinoDettaglio D ON D.IDScontrino = S.IDScontrino LEFT JOIN RepartoCassa RC ON RC.IDRepartoCassa = D.IDRepartoCassa
LEFT JOIN Articolo_CodiciCassa AC ON AC.Codice = D.Codice LEFT JOIN Articolo A ON A.IDArt = AC.IDArt
WHERE S.CodStato = 1 AND D.CodStato = 1 AND D.CodTipo IN (1, 15);
GO
-- Daily receipt totals per VAT rate (telematic totals, CalraNo export).
CREATE VIEW ConsolidatoAliquotaIVA AS
SELECT IDPV, Data, AliquotaIVA, SUM(Importo + ImportoOff + ImportoOffFid) AS Totale FROM viewScontrinoVenduto GROUP BY IDPV, Data, AliquotaIVA;
GO
CREATE PROCEDURE uspExportCorrispettiviContabilitaTipo1 @IDPV int AS
SELECT V.IDScontrino, V.NumRiga, V.Inizio, V.NumFiscale, V.Codice, ISNULL(V.CodArt, '') AS CodArt, ISNULL(V.DescrArt, V.Descrizione) AS DescrArt,
    V.Quantita, V.Importo, V.ImportoOff + V.ImportoOffFid AS ImportoSconto, V.CodRepartoCassa, ISNULL(C.Codice, '') AS CodCategoria, V.AliquotaIVA,
    CASE WHEN V.Quantita = 0 THEN V.Importo ELSE V.Importo / V.Quantita END AS PrezzoVendIvato
FROM viewScontrinoVenduto V LEFT JOIN Categoria C ON C.IDCategoria = V.IDCategoria
WHERE V.IDPV = @IDPV AND V.FLEsportato = 0 ORDER BY V.IDScontrino, V.NumRiga;
GO
CREATE PROCEDURE uspExportCorrispettiviContabilitaTipo2 @IDPV int, @Data date AS
SELECT V.Codice, ISNULL(MAX(V.DescrArt), MAX(V.Descrizione)) AS Descrizione, ISNULL(V.CodArt, '') AS CodArt,
    ISNULL((SELECT TOP 1 F.CodArtForn FROM Fornitore_Articoli F JOIN Fornitore FO ON FO.IDFornitore = F.IDFornitore WHERE F.IDArt = V.IDArt AND FO.FLCeDi = 1), '') AS CodArtForn,
    SUM(V.Quantita) AS Quantita, SUM(V.Peso) AS QtaMisura, SUM(V.Importo + V.ImportoOff + V.ImportoOffFid) AS ValVend,
    SUM(V.Importo + V.ImportoOff + V.ImportoOffFid) - SUM((V.Importo + V.ImportoOff + V.ImportoOffFid) * 100 / (100 + V.AliquotaIVA)) AS Imposta,
    CAST(MAX(CASE WHEN V.ImportoOff + V.ImportoOffFid <> 0 THEN 1 ELSE 0 END) AS bit) AS FLInOfferta, MAX(V.CodRepartoCassa) AS CodRepartoCassa,
    ISNULL((SELECT TOP 1 IDAliquotaIVA FROM AliquotaIVA WHERE Aliquota = V.AliquotaIVA ORDER BY IDAliquotaIVA), -1) AS IDAliquotaIVA
FROM viewScontrinoVenduto V WHERE V.IDPV = @IDPV AND V.Data = @Data GROUP BY V.Codice, V.CodArt, V.IDArt, V.AliquotaIVA;
GO
CREATE PROCEDURE uspExportCorrispettiviContabilitaTipo2Bis @IDPV int, @Data date AS
SELECT CodRepartoCassa AS CodRepCassa, COUNT(DISTINCT IDScontrino) AS NumClienti FROM viewScontrinoVenduto
WHERE IDPV = @IDPV AND Data = @Data GROUP BY CodRepartoCassa;
GO
CREATE PROCEDURE uspExportCorrispettiviContabilitaTipo3 @IDPV int, @Data date AS
SELECT ISNULL(V.CodArt, V.Codice) AS CodArt, ISNULL(MAX(V.DescrArt), MAX(V.Descrizione)) AS DescrArt, MAX(V.CodRepartoCassa) AS CodRepartoCassa,
    CONVERT(char(8), V.Data, 112) AS Data, P.Codice AS CodPV, SUM(V.Importo + V.ImportoOff + V.ImportoOffFid) AS ValVend,
    SUM(CASE WHEN V.Peso <> 0 THEN V.Peso ELSE V.Quantita END) AS QtaVend, MAX(V.CodTipoOfferta) AS CodOffertaTestata,
    SUM(V.ImportoOffFid) AS ValVendFid, SUM(V.ImportoOff) AS ValVendOff
FROM viewScontrinoVenduto V JOIN PuntoVendita P ON P.IDPV = V.IDPV WHERE V.IDPV = @IDPV AND V.Data = @Data
GROUP BY ISNULL(V.CodArt, V.Codice), V.Data, P.Codice;
GO
-- Unexported invoices, one row per VAT rate, with the receipt of their first receipt row.
CREATE PROCEDURE uspExportCorrispettiviContabilitaTipo4 AS
SELECT T.IDDocVendTestata, T.CodClienteFatt, T.Cliente_Nominativo, T.Cliente_Indirizzo, T.Cliente_Citta, T.Cliente_Provincia, T.Cliente_CAP,
    T.Cliente_PartitaIVA, T.Cliente_CodiceFiscale, T.Numero, T.Data, ISNULL(S.NumFiscale, 0) AS ScontrinoNumFiscale,
    ISNULL(S.Inizio, T.Data) AS ScontrinoInizio, ISNULL(S.CodRegCassa, '') AS ScontrinoCodRegCassa, A.Aliquota AS AliquotaIVA, R.Imponibile,
    R.Imposta, T.SubTotScontoVal, T.Imponibile AS TotImponibile, T.Imposta AS TotImposta, T.CodPV
FROM viewDocVendTestata T JOIN DocVendRiepilogoIVA R ON R.IDDocVendTestata = T.IDDocVendTestata JOIN AliquotaIVA A ON A.IDAliquotaIVA = R.IDAliquotaIVA
OUTER APPLY (SELECT TOP 1 SC.NumFiscale, SC.Inizio, SC.CodRegCassa FROM DocVendRiga DR JOIN viewScontrino SC ON SC.IDScontrino = DR.IDScontrino
             WHERE DR.IDDocVendTestata = T.IDDocVendTestata ORDER BY DR.NumRiga) S
WHERE T.IDDocVendTestata > 0 AND T.CodTipo = 1 AND T.FLEsportato = 0 ORDER BY T.IDDocVendTestata, A.Aliquota;
GO
CREATE PROCEDURE uspExportCorrispettiviContabilitaTipo5 @IDPV int, @DataInizio date, @DataFine date AS
SELECT C.Data, C.AliquotaIVA, C.Totale AS TotaleLordo,
    (SELECT COUNT(*) FROM Scontrino S WHERE S.IDPV = @IDPV AND S.CodStato = 1 AND CAST(S.Inizio AS date) = C.Data) AS NumScontrini
FROM ConsolidatoAliquotaIVA C WHERE C.IDPV = @IDPV AND C.Data BETWEEN @DataInizio AND @DataFine ORDER BY C.Data, C.AliquotaIVA;
GO
CREATE PROCEDURE uspExportCorrispettiviContabilitaTipo6 @IDPV int, @IDFornitore int, @Data date AS
SELECT V.Codice AS CodArtCassa, ISNULL((SELECT TOP 1 F.CodArtForn FROM Fornitore_Articoli F WHERE F.IDArt = V.IDArt AND F.IDFornitore = @IDFornitore), '') AS CodArtForn,
    MAX(V.CodRepartoCassa) AS CodRepCassa, ISNULL(MAX(V.CodTipoVendArt), 0) AS CodTipoVendArt, SUM(V.Quantita) AS Quantita,
    SUM(CASE WHEN V.ImportoOff + V.ImportoOffFid <> 0 THEN V.Quantita ELSE 0 END) AS QuantitaOff, SUM(V.Peso) AS QtaMisura,
    SUM(CASE WHEN V.ImportoOff + V.ImportoOffFid <> 0 THEN V.Peso ELSE 0 END) AS QtaMisuraOff, SUM(V.Importo + V.ImportoOff + V.ImportoOffFid) AS ValVend,
    SUM(CASE WHEN V.ImportoOff + V.ImportoOffFid <> 0 THEN V.Importo + V.ImportoOff + V.ImportoOffFid ELSE 0 END) AS ValVendOff
FROM viewScontrinoVenduto V WHERE V.IDPV = @IDPV AND V.Data = @Data GROUP BY V.Codice, V.IDArt;
GO
CREATE PROCEDURE uspExportCorrispettiviContabilitaTipo8 @IDPV int, @Data date AS
SELECT IDScontrino, NumRiga, Quantita, Importo, ImportoOff + ImportoOffFid AS ImportoOff, AliquotaIVA, Codice, Descrizione,
    ISNULL(CodRepartoCassa, 0) AS CodRepartoCassa, CAST(CASE WHEN Peso <> 0 THEN 1 ELSE 0 END AS bit) AS FLPeso
FROM viewScontrinoVenduto WHERE IDPV = @IDPV AND Data = @Data;
GO
CREATE PROCEDURE uspExportCorrispettiviContabilitaTipo8bis @IDPV int, @Data date AS
SELECT D.IDScontrino, D.NumRiga, D.CodTipo, D.Importo, ISNULL(D.CodRaccoltaFidelity, '') AS CodRaccoltaFidelity, D.Punti, D.Codice, D.Quantita,
    ISNULL(D.CodRepartoCassa, 0) AS CodRepartoCassa
FROM viewScontrinoDettaglio D JOIN Scontrino S ON S.IDScontrino = D.IDScontrino
WHERE S.IDPV = @IDPV AND S.CodStato = 1 AND CAST(S.Inizio AS date) = @Data AND D.CodStato = 1 AND D.CodTipo IN (16, 17, 18, 19);
GO
CREATE PROCEDURE uspGetDatiVendExportInfoScan @IDPV int, @DataInizio date, @DataFine date AS
SELECT (SELECT COUNT(DISTINCT CAST(Inizio AS date)) FROM Scontrino WHERE IDPV = @IDPV AND CodStato = 1 AND CAST(Inizio AS date) BETWEEN @DataInizio AND @DataFine) AS NumGGApertura,
    V.Codice AS CodCassa, ISNULL(V.CodArt, '') AS CodArt, ISNULL(MAX(V.DescrArt), MAX(V.Descrizione)) AS Descrizione, ISNULL(MAX(U.Sigla), '') AS SiglaUM,
    MAX(V.CodTipoOfferta) AS CodTipoOfferta, SUM(CASE WHEN V.Peso <> 0 THEN V.Peso ELSE V.Quantita END) AS Quantita,
    SUM(V.Importo + V.ImportoOff + V.ImportoOffFid) AS Valore,
    ISNULL(SUM(V.Importo) / NULLIF(SUM(CASE WHEN V.Peso <> 0 THEN V.Peso ELSE V.Quantita END), 0), 0) AS PrezzoVend
FROM viewScontrinoVenduto V LEFT JOIN UnitaMisura U ON U.IDUnitaMisura = V.IDUnitaMisuraConf
WHERE V.IDPV = @IDPV AND V.Data BETWEEN @DataInizio AND @DataFine GROUP BY V.Codice, V.CodArt ORDER BY V.Codice;
GO
CREATE PROCEDURE uspGetDatiVendExportNielsen @IDPV int, @DataInizio date, @DataFine date AS
SELECT Codice, Data, SUM(CASE WHEN Peso <> 0 THEN Peso ELSE Quantita END) AS QtaVend, SUM(Importo + ImportoOff + ImportoOffFid) AS ValVend,
    SUM(CASE WHEN ImportoOff + ImportoOffFid <> 0 THEN CASE WHEN Peso <> 0 THEN Peso ELSE Quantita END ELSE 0 END) AS QtaVendOff,
    SUM(CASE WHEN ImportoOff + ImportoOffFid <> 0 THEN Importo + ImportoOff + ImportoOffFid ELSE 0 END) AS ValVendOff
FROM viewScontrinoVenduto WHERE IDPV = @IDPV AND Data BETWEEN @DataInizio AND @DataFine GROUP BY Codice, Data ORDER BY Data, Codice;
GO
-- Registry of the codes sold in the period; the primary supplier is the article's first supplier row.
CREATE PROCEDURE uspGetDatiAnagExportNielsen @IDPV int, @DataInizio date, @DataFine date AS
SELECT AC.Codice, ISNULL(RC.Codice, 0) AS CodRepCassa, ISNULL(RC.Descrizione, '') AS DescrRepCassa, ISNULL(C.Codice, '') AS CodCategoria,
    ISNULL(C.Descrizione, '') AS DescrCategoria, ISNULL(CL.Codice, '') AS CodClasse, ISNULL(CL.Descrizione, '') AS DescrClasse,
    ISNULL(SC.Codice, '') AS CodSottoClasse, ISNULL(SC.Descrizione, '') AS DescrSottoClasse,
    ISNULL((SELECT TOP 1 FO.Descrizione FROM Fornitore_Articoli F JOIN Fornitore FO ON FO.IDFornitore = F.IDFornitore WHERE F.IDArt = A.IDArt ORDER BY F.IDArtForn), '') AS DescrFornPrimario,
    ISNULL(A.DescrBreve, '') AS DescrBreve, ISNULL(CAST(A.QtaConf AS nvarchar(20)) + ' ' + U.Sigla, '') AS Confezione, ISNULL(A.Descrizione, '') AS Descrizione
FROM Articolo_CodiciCassa AC JOIN Articolo A ON A.IDArt = AC.IDArt LEFT JOIN RepartoCassa RC ON RC.IDRepartoCassa = A.IDRepartoCassa
LEFT JOIN Categoria C ON C.IDCategoria = A.IDCategoria LEFT JOIN Classe CL ON CL.IDClasse = A.IDClasse LEFT JOIN SottoClasse SC ON SC.IDSottoClasse = A.IDSottoClasse
LEFT JOIN UnitaMisura U ON U.IDUnitaMisura = A.IDUnitaMisuraConf
WHERE AC.Codice IN (SELECT Codice FROM viewScontrinoVenduto WHERE IDPV = @IDPV AND Data BETWEEN @DataInizio AND @DataFine) ORDER BY AC.Codice;
GO
-- Margin: sales net of VAT against the store cluster's purchase price (PrezzoAcq).
CREATE PROCEDURE uspGetDatiExportVenditeArtMargine @IDPV int, @IDFornitore int, @IDRepartiCassa nvarchar(max), @DataInizio date, @DataFine date AS
SELECT CodRepartoCassa, DescrFornitore, CodArtForn, Descrizione, QuantitaVend, ValVend, Costo, PrezzoVend, ValNetto - Costo AS ValoreMargine,
    ISNULL((ValNetto - Costo) * 100 / NULLIF(ValNetto, 0), 0) AS PercMargine, QuantitaVendOff, ValVendOff, CostoOff, ValNettoOff - CostoOff AS ValoreMargineOff,
    ISNULL((ValNettoOff - CostoOff) * 100 / NULLIF(ValNettoOff, 0), 0) AS PercMargineOff
FROM (SELECT MAX(V.CodRepartoCassa) AS CodRepartoCassa, MAX(FO.Descrizione) AS DescrFornitore, F.CodArtForn,
        ISNULL(MAX(V.DescrArt), MAX(V.Descrizione)) AS Descrizione, MAX(P.PrezzoVendIvato) AS PrezzoVend, SUM(Q.Qta) AS QuantitaVend, SUM(Q.Val) AS ValVend,
        SUM(Q.Netto) AS ValNetto, SUM(Q.Qta * ISNULL(P.PrezzoAcq, 0)) AS Costo, SUM(Q.FLOff * Q.Qta) AS QuantitaVendOff, SUM(Q.FLOff * Q.Val) AS ValVendOff,
        SUM(Q.FLOff * Q.Netto) AS ValNettoOff, SUM(Q.FLOff * Q.Qta * ISNULL(P.PrezzoAcq, 0)) AS CostoOff
    FROM viewScontrinoVenduto V
    CROSS APPLY (SELECT CASE WHEN V.Peso <> 0 THEN V.Peso ELSE V.Quantita END AS Qta, V.Importo + V.ImportoOff + V.ImportoOffFid AS Val,
        (V.Importo + V.ImportoOff + V.ImportoOffFid) * 100 / (100 + V.AliquotaIVA) AS Netto, CASE WHEN V.ImportoOff + V.ImportoOffFid <> 0 THEN 1 ELSE 0 END AS FLOff) Q
    JOIN Fornitore_Articoli F ON F.IDArt = V.IDArt AND F.IDFornitore = @IDFornitore JOIN Fornitore FO ON FO.IDFornitore = F.IDFornitore
    JOIN PuntoVendita PV ON PV.IDPV = V.IDPV LEFT JOIN Articolo_PrezzoVendCluster P ON P.IDArt = V.IDArt AND P.IDClusterPrezzi = PV.IDClusterPrezzi
    WHERE V.IDPV = @IDPV AND V.Data BETWEEN @DataInizio AND @DataFine
        AND (@IDRepartiCassa = '' OR ',' + @IDRepartiCassa + ',' LIKE '%,' + CAST(V.IDRepartoCassa AS nvarchar(20)) + ',%')
    GROUP BY V.IDArt, F.CodArtForn) M
ORDER BY CodRepartoCassa, Descrizione;
GO
-- Stock (Articolo.QtaGiacenza) valued at the last purchase cost of the store up to the date (CodTipoValorizzazione 1).
CREATE PROCEDURE uspRptValorizzazioneMagazzinoUltimoCosto @IDPuntiVendita int, @IDRepartiCassa nvarchar(max), @DataValorizzazione date,
    @CodTipoValorizzazione smallint
AS
SELECT PV.Descrizione AS DescrPV, A.Codice AS CodArt, A.Descrizione AS DescrArt, A.QtaGiacenza, A.QtaMisuraGiacenza, ISNULL(U.Costo, 0) AS UltimoPrezzoAcq,
    ISNULL(P.PrezzoVendIvato, 0) AS PrezzoVendIvato,
    ISNULL((SELECT TOP 1 FO.Descrizione FROM Fornitore_Articoli F JOIN Fornitore FO ON FO.IDFornitore = F.IDFornitore WHERE F.IDArt = A.IDArt ORDER BY F.IDArtForn), '') AS DescrForn,
    ISNULL(RC.Descrizione, '') AS DescrRepartoCassa, A.QtaGiacenza * ISNULL(U.Costo, 0) AS ValGiacenzaUltimoPrezzoAcq,
    A.QtaGiacenza * ISNULL(P.PrezzoVendIvato, 0) AS ValGiacenzaPrezzoVend
FROM Articolo A JOIN PuntoVendita PV ON PV.IDPV = @IDPuntiVendita LEFT JOIN RepartoCassa RC ON RC.IDRepartoCassa = A.IDRepartoCassa
LEFT JOIN Articolo_PrezzoVendCluster P ON P.IDArt = A.IDArt AND P.IDClusterPrezzi = PV.IDClusterPrezzi
OUTER APPLY (SELECT TOP 1 R.CostoNettoSconti AS Costo FROM DocAcqRiga R JOIN DocAcqTestata T ON T.IDDocAcqTestata = R.IDDocAcqTestata
             WHERE R.IDArt = A.IDArt AND T.IDPV = @IDPuntiVendita AND T.Data <= @DataValorizzazione ORDER BY T.Data DESC) U
WHERE A.QtaGiacenza <> 0 AND (@IDRepartiCassa = '' OR ',' + @IDRepartiCassa + ',' LIKE '%,' + CAST(A.IDRepartoCassa AS nvarchar(20)) + ',%')
ORDER BY RC.Descrizione, A.Descrizione;
GO
-- Il Conto: the receipt's first subtotal discount (CodTipo 998) becomes one discount row (5) per article row, in proportion to
-- the row amount, rounded to cents with the gap on the last row (as ImportDC.ComputeReceiptDiscount); called once per discount.
CREATE PROCEDURE uspVentilazioneScontiSubTotale @IDScontrino bigint AS
DECLARE @NumRiga int, @Sconto decimal(18,4), @Tot decimal(18,4), @Max int;
SELECT TOP 1 @NumRiga = NumRiga, @Sconto = Importo FROM ScontrinoDettaglio WHERE IDScontrino = @IDScontrino AND CodTipo = 998 ORDER BY NumRiga;
SELECT @Tot = SUM(CASE WHEN CodTipo = 1 THEN Importo END), @Max = MAX(NumRiga) FROM ScontrinoDettaglio WHERE IDScontrino = @IDScontrino;
IF @NumRiga IS NULL OR ISNULL(@Tot, 0) = 0 RETURN;
INSERT INTO ScontrinoDettaglio (IDScontrino, NumRiga, CodTipo, CodStato, CodTipoInput, CodTipoPrezzo, CodTipoOfferta, Codice, Descrizione, Quantita,
    Importo, AliquotaIVA, IDRepartoCassa)
SELECT D.IDScontrino, @Max + ROW_NUMBER() OVER (ORDER BY D.NumRiga), 5, S.CodStato, S.CodTipoInput, S.CodTipoPrezzo, S.CodTipoOfferta, D.Codice,
    S.Descrizione, 1, ROUND(@Sconto * D.Importo / @Tot, 2), D.AliquotaIVA, D.IDRepartoCassa
FROM ScontrinoDettaglio D JOIN ScontrinoDettaglio S ON S.IDScontrino = D.IDScontrino AND S.NumRiga = @NumRiga
WHERE D.IDScontrino = @IDScontrino AND D.CodTipo = 1 AND D.NumRiga < @Max + 1;
UPDATE ScontrinoDettaglio SET Importo = Importo + @Sconto - (SELECT SUM(Importo) FROM ScontrinoDettaglio WHERE IDScontrino = @IDScontrino AND NumRiga > @Max)
WHERE IDScontrino = @IDScontrino AND NumRiga = (SELECT MAX(NumRiga) FROM ScontrinoDettaglio WHERE IDScontrino = @IDScontrino);
DELETE FROM ScontrinoDettaglio WHERE IDScontrino = @IDScontrino AND NumRiga = @NumRiga;
GO

-- Receipt imports (002 ImportDatacollect, ImportVendBilance). MemorizzaScontrini saves the lines
-- DA_ELABORARE (3); consolidating gives them their receipt's state and marks the receipt Elaborato.
CREATE PROCEDURE uspConsolidaScontrini AS
UPDATE D SET CodStato = S.CodStato FROM ScontrinoDettaglio D JOIN Scontrino S ON S.IDScontrino = D.IDScontrino WHERE D.CodStato = 3;
UPDATE Scontrino SET Elaborato = 1 WHERE Elaborato = 0;
GO
-- Point movements of the cards from the valid receipt lines not imported yet. The pass phrase is
-- the one the fidelity data is encrypted with; the card codes are plain.
CREATE PROCEDURE uspFillTessFidMovFromDatacollect @PassPhrase nvarchar(128) AS
INSERT INTO TessFidMov (IDTessFid, IDRaccoltaFid, IDPV, Data, Punti)
SELECT T.IDTessFid, D.IDRaccoltaFid, S.IDPV, S.Inizio, SUM(D.Punti)
FROM ScontrinoDettaglio D JOIN Scontrino S ON S.IDScontrino = D.IDScontrino JOIN TesseraFid T ON T.Codice = S.CodTessera
WHERE D.FLFidelityImported = 0 AND D.Punti <> 0 AND D.CodStato = 1 AND S.CodStato = 1
GROUP BY T.IDTessFid, D.IDRaccoltaFid, S.IDPV, S.Inizio;
UPDATE D SET FLFidelityImported = 1 FROM ScontrinoDettaglio D JOIN Scontrino S ON S.IDScontrino = D.IDScontrino
JOIN TesseraFid T ON T.Codice = S.CodTessera WHERE D.FLFidelityImported = 0 AND D.Punti <> 0 AND D.CodStato = 1 AND S.CodStato = 1;
GO
CREATE TABLE VendPluBilancia (IDVendPluBilancia bigint IDENTITY PRIMARY KEY, IDPV int NOT NULL, Data datetime NOT NULL,
    IDBancoBilancia int NOT NULL DEFAULT -1, CodPLU nvarchar(50) NOT NULL DEFAULT '', IDArt int NOT NULL DEFAULT -1,
    Quantita decimal(18,4) NOT NULL DEFAULT 0, NumPezzi int NOT NULL DEFAULT 0, Importo decimal(18,4) NOT NULL DEFAULT 0,
    CodiceCassa nvarchar(50) NOT NULL DEFAULT '', CodTipoArt smallint NOT NULL DEFAULT 0);
GO
CREATE PROCEDURE uspInsVendPluBilancia @IDPV int, @Data datetime, @IDBancoBilancia int, @CodPLU nvarchar(50), @IDArt int,
    @Quantita decimal(18,4), @NumPezzi int, @Importo decimal(18,4), @CodiceCassa nvarchar(50), @CodTipoArt smallint AS
INSERT INTO VendPluBilancia (IDPV, Data, IDBancoBilancia, CodPLU, IDArt, Quantita, NumPezzi, Importo, CodiceCassa, CodTipoArt)
VALUES (@IDPV, @Data, @IDBancoBilancia, @CodPLU, @IDArt, @Quantita, @NumPezzi, @Importo, @CodiceCassa, @CodTipoArt);
GO
