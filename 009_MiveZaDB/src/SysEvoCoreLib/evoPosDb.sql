-- evoPosDb.db, run at every open. The first tables are shared with 002's SysEVOSQLite.vb (names as it writes them);
-- the extra columns of Articoli and Reparti hold the fields of plu/reparto that it has no column for.
-- Tables from Iva on are named only through MiveZaDB.API: their columns are the record fields (arrays as ';' lists, dates as text).
-- The fidelity balances (cli_dati) are not here: they live in ListaCli.dat (see dbInterface.cs).
CREATE TABLE IF NOT EXISTS Articoli (Codice TEXT PRIMARY KEY, Descrizione TEXT, CodiceReparto TEXT, Tipo TEXT, Stato INTEGER,
 FlagPrezzoObbl INTEGER, FlagValiditaObbl INTEGER, FlagQuantObbl INTEGER, FlagStringaObbl INTEGER, FlagReso INTEGER, FlagScontabSubtot INTEGER,
 FlagScontabile INTEGER, FlagEan2 INTEGER, FlagPrezzoMod INTEGER, FlagSingleItem INTEGER, FlagItemizer2 INTEGER, FlagBapPostPlu INTEGER,
 FlagMinAmtSet INTEGER, FlagMaxAmtSet INTEGER, FlagMultipack INTEGER, AliquotaIva REAL, ValoreMinimo REAL, ValoreMassimo REAL,
 NumeroDecimali INTEGER, NumeroMoltiplicazioni INTEGER, MaxMoltiplicazioni INTEGER, ArticoloPremio INTEGER DEFAULT 0,
 PezziPaniere1 REAL, PezziPaniere2 REAL, PezziPaniere3 REAL, PezziPaniere4 REAL, PezziPaniere5 REAL,
 PezziPaniere6 REAL, PezziPaniere7 REAL, PezziPaniere8 REAL, PezziPaniere9 REAL, PezziPaniere10 REAL,
 CodiceVuoto TEXT, NumOfferte TEXT, OfferteAmt TEXT, RegaloBollini INTEGER);
CREATE TABLE IF NOT EXISTS PrezziDiVendita (CodiceArticolo TEXT, NumeroPrezzo INTEGER, Valore REAL, Note TEXT, PrezzoDiDefault INTEGER,
 PRIMARY KEY (CodiceArticolo, NumeroPrezzo));
CREATE TABLE IF NOT EXISTS CodiceEAN (EAN TEXT PRIMARY KEY, CodiceArticolo TEXT, Descrizione TEXT, FlagEAN2 INTEGER,
 NumeroMoltiplicazioni INTEGER, MaxMoltiplicazioni INTEGER, FlagPrezzoObbl INTEGER, FlagMultiPack INTEGER);
CREATE TABLE IF NOT EXISTS LinkArticoliLegacyPromo (IDLinkArticoliLegacyPromo INTEGER PRIMARY KEY, CodiceArticolo TEXT, CodiceOfferta INTEGER);
CREATE TABLE IF NOT EXISTS LinkCollection_Articoli (idLegame INTEGER PRIMARY KEY, CodiceCollection INTEGER, CodiceArticolo TEXT, Bollini INTEGER);
CREATE TABLE IF NOT EXISTS LegacyPromo (CodiceOfferta INTEGER PRIMARY KEY, Descrizione TEXT, ValoreMinimo REAL, ValoreMassimo REAL,
 SogliaSubTrans REAL, SogliaAttivazione REAL, DataInizio TEXT, DataFine TEXT, GiorniAllaSettimana TEXT, Attivo INTEGER, Casualita INTEGER,
 CodiceEffetto INTEGER, NumeroVolte INTEGER, LivelloOfferta INTEGER, ScattoRitardato INTEGER, Cumulo INTEGER,
 SogliaPluAmt1 REAL, SogliaPluAmt2 REAL, SogliaPluAmt3 REAL, SogliaPluAmt4 REAL, SogliaPluNum1 REAL, SogliaPluNum2 REAL, SogliaPluNum3 REAL, SogliaPluNum4 REAL,
 PluBollCoup TEXT, ValoreEffetto1 REAL, ValoreEffetto2 REAL, ValoreEffetto3 REAL, ValoreEffetto4 REAL, LivelloPriorita INTEGER DEFAULT 0);
CREATE TABLE IF NOT EXISTS Reparti (Codice TEXT PRIMARY KEY, Descrizione TEXT, CodiceGruppo TEXT, OffNumero INTEGER, OffAmmontare INTEGER);
CREATE TABLE IF NOT EXISTS Clienti (Codice TEXT PRIMARY KEY, CognomeRagSoc TEXT, Nome TEXT, Indirizzo TEXT, NumeroCivico TEXT, CAP TEXT, Localita TEXT,
 Provincia TEXT, PartitaIVA TEXT, CodiceFiscale TEXT, Attivo INTEGER, NumContoCorrente TEXT, NegozioPerRitiro TEXT, Alias TEXT);
CREATE TABLE IF NOT EXISTS TessereFidelity (CodiiceTessera TEXT PRIMARY KEY, CodiceCliente TEXT, DataScadenza TEXT, CognomeRagSoc TEXT, Nome TEXT, Attivo INTEGER);
CREATE TABLE IF NOT EXISTS ClusterFidelity (ClusterFidelity INTEGER PRIMARY KEY, Descrizione TEXT);
CREATE TABLE IF NOT EXISTS LinkClientiCluster (IDLinkClientiCluster INTEGER PRIMARY KEY, CodiceCliente TEXT, ClusterFidelity INTEGER);
CREATE TABLE IF NOT EXISTS CollectionFidelity (CodicePromo INTEGER PRIMARY KEY, Descrizione TEXT, DataInizio TEXT, DataFine TEXT, DataFineRitiro TEXT);
CREATE TABLE IF NOT EXISTS Iva (vsNumIva INTEGER PRIMARY KEY, DescrizioneIva TEXT, adIva TEXT);
CREATE TABLE IF NOT EXISTS Tender (CodiceTender TEXT PRIMARY KEY, DescrizioneTender TEXT, FormatoDisplay TEXT, vdConv REAL, vdPreset REAL, vdResto REAL,
 vdTenderLalo REAL, vdHalo REAL, vsClasse INTEGER, fcValidita INTEGER, acFlag TEXT, vTmShortDataInizio TEXT, vTmShortDataFine TEXT, vBitCampiGiorni INTEGER);
CREATE TABLE IF NOT EXISTS Modificatori (CodiceModificatore TEXT PRIMARY KEY, DescrizioneTender TEXT, vdHLMod TEXT, vdPreset REAL, vdPresetPerc REAL,
 vIva REAL, vsTipo INTEGER, vcStatoMod INTEGER, vcVolte INTEGER, vcSuper INTEGER, vcScontab INTEGER, vcSelet INTEGER, vcVidimaMod INTEGER,
 vcRecur INTEGER, vcAzzer INTEGER, vTmShortDataInizio TEXT, vTmShortDataFine TEXT, vBitCampiGiorni INTEGER);
CREATE TABLE IF NOT EXISTS Operatori (CodiceOperatore TEXT PRIMARY KEY, DescrizioneOperatore TEXT, PwdOperatore TEXT, vdPrelievi TEXT, vdVersam TEXT,
 vdResiFisc TEXT, vsNumCass INTEGER, vsAbiTender INTEGER, vcStato INTEGER, vcAttiv INTEGER, vcOraData INTEGER, vcSusRec INTEGER,
 vcChangeTender INTEGER, vcDirVendita INTEGER, vcDirModNeg INTEGER, vcDirModPos INTEGER, vcDirTender INTEGER, vcDirFido INTEGER,
 vcDeduzione INTEGER, vcDirOpzioni INTEGER, vcAccDBase INTEGER, vcOpenCass INTEGER, vcSupLim INTEGER, vcModImpara INTEGER, vcAnnPlu INTEGER,
 vcCorrPlu INTEGER, vcAnnTran INTEGER, vcDedAmm INTEGER, vcStampa INTEGER, vcConf INTEGER, vcPMode INTEGER, vcIndiceTender INTEGER);
CREATE TABLE IF NOT EXISTS Commessi (CodiceCommesso TEXT PRIMARY KEY, DescrizioneCommesso TEXT, fcTipoAttivaz INTEGER);
CREATE TABLE IF NOT EXISTS Coupon (CodiceCoupon TEXT PRIMARY KEY, DescrizioneCoupon TEXT, CodicePlu TEXT, vdPreset REAL, vdIva REAL, DataScadenza TEXT);
CREATE TABLE IF NOT EXISTS Vuoti (CodiceVuoto TEXT PRIMARY KEY, DescrizioneVuoto TEXT, vdPreset REAL);
CREATE TABLE IF NOT EXISTS Gruppi (Codice TEXT PRIMARY KEY, Descrizione TEXT, Categoria TEXT);
CREATE TABLE IF NOT EXISTS Categorie (Codice TEXT PRIMARY KEY, Descrizione TEXT);
