' Imports the daily semicolon-delimited text flows sent by the Ce.Di. supplier for each store:
' promotions, cost price lists, re-invoicing suppliers, supplier article codes and
' packaging/purchase data. Elrilin drives the run. It loads hierarchies, cash departments and
' warehouses once, then handles each store whose FLDeposito flag is 0 and each flow date for that
' store, resetting the working tables and calling the per-flow importers in a fixed order. Each
' importer looks for one file named by kind, store code and date, and returns quietly if the file
' is absent. It reads the file line by line, looks up each record by its key and either adds or
' updates it, then archives the file with SevenZipCompress. State shared between the methods is
' _PuntoVendita, _intIDFornCeDi, the data-access objects and _dtArtInOfferta, which the offers
' import fills and the price-list import reads.
Imports System.IO
Imports System.Collections.ObjectModel
Imports Sydadex.Base.Enumerati
Imports Sydadex.Shared.Log
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports Sydadex.Anag.Fornitori
Imports Sydadex.Anag.Articoli
Imports Sydadex.Anag.Articoli.ArtFornPrezziListino
Imports Sydadex.Anag.Articoli.ArticoliForn
Imports Sydadex.Anag.Articoli.ArticoliFornPV
Imports Sydadex.Anag.PuntiVendita
Imports Sydadex.Offerte.OfferteTestata
Imports Sydadex.Offerte.OfferteDettaglio
Imports Sydadex.Anag
Imports Sydadex.Offerte
Imports Sydadex.Fidelity

Partial Public Class ImportFlussiCeDi


#Region "Variabili private globali per contenere oggetti e proprietà classe contenitore"

#End Region

#Region "CampiDefaultElriLin"
#End Region

#Region "Tipi di record flusso ELRILIN"


#End Region

#Region "Record flusso OFFERTE"
#End Region

#Region "Record ELRILIN FORNRIFAT"
#End Region

#Region "Record ELRILIN COD_USO_FORN"
#End Region

#Region "Record ELRILIN ARTIMBA2"
#End Region

#Region "Variabili private di appoggio"

#End Region

#Region "Metodi private"

#Region "Offerte"
   ''' <summary>
   ''' Importa le promozioni per il PV
   ''' </summary>
   ''' <param name="DataFlusso"></param>
   Private Sub Elrilin_Offerte(ByVal DataFlusso As String)

      ' The pattern has no wildcards, so it can only match the one file for this store code and
      ' date, such as OFFERTA_<store code>_<date>.txt; only element 0 is ever read.
      Dim FlussiOfferta As String() = Directory.GetFiles(_PathFileFlussi, String.Format("OFFERTA_{0}_{1}.txt", _PuntoVendita.Codice, DataFlusso), SearchOption.TopDirectoryOnly)

      ' A missing file is not an error: the offers step is simply skipped for this store and date.
      If FlussiOfferta Is Nothing OrElse FlussiOfferta.Length = 0 Then
         Exit Sub
      End If

      WriteLog(LevelType.Application, LoggerType.ImportDati, "Inizio importazione flusso OFFERTA", Nothing, Nothing)

      Dim recoFlussoOfferta As String
      Dim sRecord As String() 'separo i campi del record stesso

      Dim rec_testataOfferta As Sydadex.Offerte.OfferteTestata.OffertaTestata = Nothing
      Dim rec_dettaglioOfferta As Sydadex.Offerte.OfferteDettaglio.OffertaDettaglio = Nothing

      Dim currDataIni As DateTime
      Dim currDataFin As DateTime

      Dim dRow As DataRow

      ' Decimal fields are parsed with the Italian culture, so a comma is the decimal separator
      ' and "1,50" becomes 1.5.
      Dim cultureIT As New Globalization.CultureInfo("it-IT")
      WriteLog(LevelType.Debug, LoggerType.ImportDati, String.Concat("Importazione flusso: ", FlussiOfferta(0)), Nothing, Nothing)

      'cancello le offerte future
      Elrilin_DelOfferteFuture(DataFlusso)

      ' The ID of the fidelity card category with code "90" is looked up once per file; record
      ' types 32, 52 and 4 attach it to their offer header.
      Dim intCatTessOfferte As Integer
      Using cls_CategorieTessFid As New CategorieTessFid(_DBParams)
         intCatTessOfferte = cls_CategorieTessFid.GetItemID("90")
      End Using

      ' Passing True lets a byte order mark pick the encoding; each line of the file is one
      ' record, and there is no header line to skip.
      Using Reader As New StreamReader(FlussiOfferta(0), True)
         Do
            recoFlussoOfferta = Reader.ReadLine()

            If recoFlussoOfferta Is Nothing Then Exit Do

            WriteLog(LevelType.Debug, LoggerType.ImportDati, String.Concat("Record: ", recoFlussoOfferta), Nothing, Nothing)
            ' Fields are addressed by position: 0 offer code, 1 and 2 period, 3 article code, 4
            ' offer type, 6 mix code, and 9 to 14 prices and quantities. Split keeps empty fields,
            ' so a blank field still holds its position, but a line with too few fields throws and
            ' ends the whole import.
            sRecord = recoFlussoOfferta.Split(";"c)

            'carico il record neutro per tipizzare
            With rec_testataOfferta
               ' The same header object is reused for every line, so SetDefault clears whatever
               ' the previous line left in it.
               .SetDefault()

               ' Padding to eight characters makes "123" and "00000123" the same offer, so the
               ' lookup matches stored codes whatever leading zeros the flow sends.
               .Codice = CStr(sRecord(0)).PadLeft(8, "0"c)
               ' GetItemID returns -1 when no header has this code; that -1 selects the insert
               ' branch here and again when the header is saved.
               .ID = _OfferteTestata.GetItemID(.Codice)
               If .ID <> -1 Then
                  rec_testataOfferta = _OfferteTestata.GetItem(.ID)
               End If

               ' Lines whose existing offer header is not Attiva are skipped entirely, and no detail is
               ' written for them.
               If .ID <> -1 AndAlso .CodStato <> OffertaTestata_Stato.Attiva Then
                  Continue Do
               End If

               ' Both dates must be exactly eight digits in yyyyMMdd order; anything else throws
               ' FormatException, and since there is no Try the rest of the file is not imported
               ' or archived.
               currDataIni = DateTime.ParseExact(CStr(sRecord(1)), "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
               currDataFin = DateTime.ParseExact(CStr(sRecord(2)), "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)

               .Descrizione = "Offerta Ce.Di."

               If .ID = -1 Then
                  ' A new header takes its period from this line, is activated only for the
                  ' current store, uses that store's price cluster, and gets -1 for category,
                  ' offer type and promo.
                  .DataInizio = currDataIni
                  .DataFine = currDataFin

                  .IDPVAttivazione.Add(_PuntoVendita.ID)

                  .IDClusterPrezzi = _PuntoVendita.IDClusterPrezzi
                  .CodStato = OffertaTestata_Stato.Attiva
                  .IDCategoriaTessFid = -1
                  .IDTipoOfferta = -1
                  .IDPromo = -1
               Else
                  'gestione date
                  If DateTime.Compare(currDataIni, .DataInizio) < 0 Then
                     ' On an existing header the period can only widen: an earlier start or a
                     ' later end from this line replaces the stored value, while a narrower range
                     ' leaves it as it is.
                     .DataInizio = currDataIni
                  End If

                  If DateTime.Compare(currDataFin, .DataFine) > 0 Then
                     .DataFine = currDataFin
                  End If

                  'gestione punti vendita attivazione
                  If .IDPVAttivazione Is Nothing OrElse .IDPVAttivazione.Count = 0 OrElse .IDPVAttivazione.IndexOf(_PuntoVendita.ID) = -1 Then
                     ' The IndexOf test keeps the store ID from being added twice when several
                     ' lines belong to the same offer or a later run sends the offer again.
                     .IDPVAttivazione.Add(_PuntoVendita.ID)
                  End If

                  If .CodStato = OffertaTestata_Stato.Trasmessa Then
                     ' Only a header in the Trasmessa state changes state here, becoming
                     ' AttivaModificata; any other state stays as loaded.
                     .CodStato = OffertaTestata_Stato.AttivaModificata
                  End If

               End If

               'la chiave dovrebbe essere qui, altrimenti per l'effetto bbomber in dettaglio viene sbroccata
               If .ID = -1 Then
                  ' The header is saved before the detail is built, because the detail takes its
                  ' IDOffertaTestata from the header's ID.
                  _OfferteTestata.AddItem(rec_testataOfferta)
               Else
                  _OfferteTestata.UpdItem(rec_testataOfferta)
               End If

            End With   'Fine controllo per testata offerta

            'carico i dati del dettaglio
            With rec_dettaglioOfferta
               .SetDefault()

               .IDOffertaTestata = rec_testataOfferta.ID
               .CodTipoEntitaAnag = OffertaDettaglio_CodTipoEntitaAnag.Articolo

               ' The article is found through the Ce.Di. supplier's own article code in field 3,
               ' which GetItemIDArt maps to the internal article ID.
               .IDEntitaAnag = _ArticoliForn.GetItemIDArt(_intIDFornCeDi, CStr(sRecord(3)).Trim)

               'controllo che l'articolo non esiste
               'sulla tabella temporanea e aggiornao anche quella
               If _dtArtInOfferta.Rows.Find(.IDEntitaAnag) Is Nothing Then
                  ' Only the first line for an article in this file records its period; Rows.Find
                  ' searches the table's primary key, so later lines for the same article, even
                  ' with other dates, leave the stored row alone. Elrilin_Listini later reads
                  ' these periods.
                  dRow = _dtArtInOfferta.NewRow
                  dRow("IDArt") = .IDEntitaAnag
                  dRow("Inizio") = currDataIni
                  dRow("Fine") = currDataFin
                  _dtArtInOfferta.Rows.Add(dRow)
               End If

               ' A detail is keyed by header, entity type and article, so a repeated line for the
               ' same offer and article updates one detail instead of adding a second.
               .ID = _OfferteDettaglio.GetItemID(.IDOffertaTestata, .CodTipoEntitaAnag, .IDEntitaAnag)
               If .ID <> -1 Then
                  rec_dettaglioOfferta = _OfferteDettaglio.GetItem(.ID)
               End If

               .CodStato = OffertaDettaglio_CodStato.Attivo

               ' The detail's dates always come from this line, unlike the header's, which only
               ' widen.
               .DataInizio = currDataIni
               .DataFine = currDataFin

               If Not String.IsNullOrEmpty(CStr(sRecord(6)).Trim) Then
                  ' A blank mix code keeps the value from SetDefault or from the loaded detail; a
                  ' non-numeric one throws.
                  .CodiceMIX = Integer.Parse(CStr(sRecord(6)).Trim)
               End If

               If CStr(sRecord(9)).Trim.StartsWith(",") Then
                  ' A value such as ",50" becomes "0,50" before parsing; fields 9 and 10 get this
                  ' treatment, but fields 11 and 12 do not.
                  sRecord(9) = String.Concat("0", CStr(sRecord(9)).Trim)
               End If

               If CStr(sRecord(10)).Trim.StartsWith(",") Then
                  sRecord(10) = String.Concat("0", CStr(sRecord(10)).Trim)
               End If

               'controlli sui vari casi
               Select Case CStr(sRecord(4)).Trim
                  ' Type 0 is a percentage discount that triggers from one piece, with the reward
                  ' taken from field 10; for example ",5" is turned into "0,5" and stored as 0.5.
                  Case "0"
                     .CodTipo = OffertaDettaglio_Tipo.ScontoPerc
                     .ValAtt = 1
                     .ValAttStep = 1
                     .ValRicompensa = Decimal.Parse(CStr(sRecord(10)).Trim, Globalization.NumberStyles.Any, cultureIT)

                  Case "5", "1"
                     'sconto fisso con attivazione e ricompensa in articoli
                     .CodTipo = OffertaDettaglio_Tipo.ScontoVal
                     If String.IsNullOrEmpty(CStr(sRecord(9)).Trim) Then
                        .PrezzoVend = Nothing
                     Else
                        .PrezzoVend = Decimal.Parse(CStr(sRecord(9)).Trim, Globalization.NumberStyles.Any, cultureIT)
                     End If
                     ' Activation and step both come from field 14, and the reward is field 14
                     ' minus field 11. For example, 3 and 2 give ValAtt 3, ValAttStep 3 and
                     ' ValRicompensa 1. Both fields must be whole numbers or Integer.Parse throws.
                     .ValAtt = Integer.Parse(CStr(sRecord(14)).Trim)
                     .ValAttStep = Integer.Parse(CStr(sRecord(14)).Trim)
                     .ValRicompensa = Integer.Parse(CStr(sRecord(14)).Trim) - Integer.Parse(CStr(sRecord(11)).Trim)

                  Case "42", "2"
                     'Sconto fisso con ricompensa in valore
                     .CodTipo = OffertaDettaglio_Tipo.ScontoValVal
                     If String.IsNullOrEmpty(CStr(sRecord(9)).Trim) Then
                        .PrezzoVend = Nothing
                     Else
                        .PrezzoVend = Decimal.Parse(CStr(sRecord(9)).Trim, Globalization.NumberStyles.Any, cultureIT)
                     End If
                     ' Activation comes from field 14 with a step of 1, and the reward is the
                     ' decimal in field 11; for example "1,50" gives 1.5.
                     .ValAtt = Integer.Parse(CStr(sRecord(14)).Trim)
                     .ValAttStep = 1
                     .ValRicompensa = Decimal.Parse(CStr(sRecord(11)).Trim, Globalization.NumberStyles.Any, cultureIT)

                  Case "32", "52"
                     'Bonus card reward
                     .CodTipo = OffertaDettaglio_Tipo.ScontoValVal
                     If String.IsNullOrEmpty(CStr(sRecord(9)).Trim) Then
                        .PrezzoVend = Nothing
                     Else
                        .PrezzoVend = Decimal.Parse(CStr(sRecord(9)).Trim, Globalization.NumberStyles.Any, cultureIT)
                     End If
                     .ValAtt = Integer.Parse(CStr(sRecord(14)).Trim)
                     .ValAttStep = 1
                     .ValRicompensa = Decimal.Parse(CStr(sRecord(11)).Trim, Globalization.NumberStyles.Any, cultureIT)

                     ' Types 32 and 52 compute values as types 42 and 2 do. They also link the
                     ' header to category "90" and save it again, because the header was already
                     ' written before the detail was processed.
                     rec_testataOfferta.IDCategoriaTessFid = intCatTessOfferte
                     _OfferteTestata.UpdItem(rec_testataOfferta)

                  Case "3"
                     'promo stesso articolo
                     .CodTipo = OffertaDettaglio_Tipo.ScontoValDopoValAtt
                     If String.IsNullOrEmpty(CStr(sRecord(9)).Trim) Then
                        .PrezzoVend = Nothing
                     Else
                        .PrezzoVend = Decimal.Parse(CStr(sRecord(9)).Trim, Globalization.NumberStyles.Any, cultureIT)
                     End If
                     .ValAtt = Integer.Parse(CStr(sRecord(14)).Trim)
                     .ValAttStep = 1
                     ' The reward here is parsed as an integer, so field 11 must not contain a
                     ' decimal comma.
                     .ValRicompensa = Integer.Parse(CStr(sRecord(11)).Trim)

                  Case "4"
                     'sconto vedo vinco
                     .CodTipo = OffertaDettaglio_Tipo.ScontoValDopoValAtt
                     .ValAtt = 1
                     .ValAttStep = 1
                     If String.IsNullOrEmpty(CStr(sRecord(9)).Trim) Then
                        .PrezzoVend = Nothing
                     Else
                        .PrezzoVend = Decimal.Parse(CStr(sRecord(9)).Trim, Globalization.NumberStyles.Any, cultureIT)
                     End If
                     ' The reward is the sale price minus the price in field 12. For example,
                     ' "2,00" and "1,50" give 0.50.
                     .ValRicompensa = Decimal.Subtract(.PrezzoVend, Decimal.Parse(CStr(sRecord(12)).Trim, Globalization.NumberStyles.Any, cultureIT))

                     ' Type 4 puts the header in fidelity category "90" and saves it again; type
                     ' 34 below computes the same way but leaves the category untouched.
                     rec_testataOfferta.IDCategoriaTessFid = intCatTessOfferte
                     _OfferteTestata.UpdItem(rec_testataOfferta)

                  Case "34"
                     'sconto fiedl
                     .CodTipo = OffertaDettaglio_Tipo.ScontoValDopoValAtt
                     .ValAtt = 1
                     .ValAttStep = 1
                     If String.IsNullOrEmpty(CStr(sRecord(9)).Trim) Then
                        .PrezzoVend = Nothing
                     Else
                        .PrezzoVend = Decimal.Parse(CStr(sRecord(9)).Trim, Globalization.NumberStyles.Any, cultureIT)
                     End If

                     ' Identical computation to type 4: sale price from field 9 minus field 12.
                     .ValRicompensa = Decimal.Subtract(.PrezzoVend, Decimal.Parse(CStr(sRecord(12)).Trim, Globalization.NumberStyles.Any, cultureIT))

               End Select

               ' The detail is saved even when field 4 matched no case; it then keeps the type and
               ' values it already had.
               If .ID = -1 Then
                  _OfferteDettaglio.AddItem(rec_dettaglioOfferta)
               Else
                  _OfferteDettaglio.UpdItem(rec_dettaglioOfferta)
               End If

            End With

         Loop
      End Using

      ' The file is archived only after every line has been processed; an exception earlier leaves
      ' it in the flow folder.
      Dim sevenZip As New [Shared].SevenZipCompress
      sevenZip.BackupFile(FlussiOfferta(0), True)

      WriteLog(LevelType.Application, LoggerType.ImportDati, "Fine importazione flusso OFFERTA", Nothing, Nothing)

   End Sub
#End Region

#Region "Listini"
   ''' <summary>
   ''' Imports the PREZZI_COSTO file for the current store and date. Each line writes a cost price
   ''' for the Ce.Di. article in field 0 and the store's price cluster. When the list and promo
   ''' prices differ and the article is in an offer loaded from this date's OFFERTA file, the line
   ''' also writes an extra row for a period derived from that offer. Elrilin_Offerte must therefore
   ''' have run first.
   ''' </summary>
   Private Sub Elrilin_Listini(ByVal DataFlusso As String)

      Dim FlussiListini As String() = Directory.GetFiles(_PathFileFlussi, String.Format("PREZZI_COSTO_{0}_{1}.txt", _PuntoVendita.Codice, DataFlusso), SearchOption.TopDirectoryOnly)

      If FlussiListini Is Nothing OrElse FlussiListini.Length = 0 Then
         Exit Sub
      End If

      WriteLog(LevelType.Application, LoggerType.ImportDati, "Inizio importazione flusso PREZZI_COSTO", Nothing, Nothing)

      Dim recoFlussoListini As String
      Dim sRecord As String() 'separo i campi del record stesso

      Dim recoListino As New ArtFornPrezzoListino
      Dim recoListinoVecchio As New ArtFornPrezzoListino
      Dim prezzo As Decimal
      Dim prezzoPromo As Decimal

      Dim cultureIT As New Globalization.CultureInfo("it-IT")
      WriteLog(LevelType.Debug, LoggerType.ImportDati, String.Concat("Importazione flusso: ", FlussiListini(0)), Nothing, Nothing)

      'Cancello i listini futuri
      Elrilin_DelListiniFuturi(DataFlusso)

      Using Reader As New StreamReader(FlussiListini(0), True)
         Do
            recoFlussoListini = Reader.ReadLine()

            If recoFlussoListini Is Nothing Then Exit Do

            WriteLog(LevelType.Debug, LoggerType.ImportDati, String.Concat("Record: ", recoFlussoListini), Nothing, Nothing)
            sRecord = recoFlussoListini.Split(";"c)

            'carico le informazioni principali per identificare il listino
            With recoListino
               .SetDefault()

               ' GetItemID resolves the Ce.Di. article code to the supplier-article ID, which is
               ' part of the price-list key together with cluster, type and the two dates.
               .IDArtForn = _ArticoliForn.GetItemID(_intIDFornCeDi, CStr(sRecord(0)).Trim)
               .IDClusterPrezzi = _PuntoVendita.IDClusterPrezzi
               ' The dates use Italian month abbreviations and two-digit years. With the culture's
               ' default two-digit-year window, year 99 parses into the 1900s, which is why the
               ' open-ended end date arrives as the 1999 value tested below.
               .DataInizioValidita = DateTime.ParseExact(CStr(sRecord(1)).Trim, "dd-MMM-yy", cultureIT)
               .DataFineValidita = DateTime.ParseExact(CStr(sRecord(2)).Trim, "dd-MMM-yy", cultureIT)

               ' Field 3 is the list price and field 4 the promo price; both use the comma as
               ' decimal separator, and a blank value throws.
               prezzo = Decimal.Parse(CStr(sRecord(3)).Trim, Globalization.NumberStyles.Any, cultureIT)
               prezzoPromo = Decimal.Parse(CStr(sRecord(4)).Trim, Globalization.NumberStyles.Any, cultureIT)

               If .DataFineValidita = #12/31/1999# Then
                  'Hanno gestito la data di fine listino a 31/12/9999 contento che negli anni questa scomparirà dalla memoria
                  'lasciandola la chiave primaria cerco di sovrascriverla all'infinito ed il campo DataFineValidita è un SmallDateTime
                  .Tipo = ArtFornPrezzoListino_Tipo.Normale
                  .DataFineValidita = #1/1/1900#
               Else
                  'se il prezzo di listino e quello di promo non sono uguali allora dalla data di inizio promo termina il listino
                  'cerco il prezzo precedente
                  .Tipo = ArtFornPrezzoListino_Tipo.Promo
                  ' The extra row is written only when the two prices differ and the article has a
                  ' row in _dtArtInOfferta, so an article absent from this date's offer file gets
                  ' just the main row.
                  If prezzo <> prezzoPromo Then
                     Dim dRow As DataRow = _dtArtInOfferta.Rows.Find(_ArticoliForn.GetItemIDArt(_intIDFornCeDi, CStr(sRecord(0)).Trim))

                     If Not dRow Is Nothing Then
                        'carico il listino normale
                        recoListinoVecchio = recoListino
                        With recoListinoVecchio
                           ' The extra row's period comes from the offer's dates, shifted. For an
                           ' offer from day 10 to day 20, the row runs from day 8 to day 19.
                           .DataInizioValidita = CDate(dRow("Inizio")).AddDays(-2) ' -2 perchè il listino normale non va in conflitto con nessuno
                           .DataFineValidita = CDate(dRow("Fine")).AddDays(-1)
                           ' A row with the same article, cluster, type and both dates is updated;
                           ' otherwise a new one is added, so re-importing the same file does not
                           ' duplicate rows.
                           .ID = _ArtFornPrezziListino.GetItemID(.IDArtForn, .IDClusterPrezzi, .Tipo, .DataInizioValidita, .DataFineValidita)
                           If .ID <> -1 Then
                              recoListinoVecchio = _ArtFornPrezziListino.GetItem(.ID)
                           End If
                           ' The extra row stores the promo price from field 4.
                           .Prezzo = prezzoPromo

                           If .ID = -1 Then
                              _ArtFornPrezziListino.AddItem(recoListinoVecchio)
                           Else
                              _ArtFornPrezziListino.UpdItem(recoListinoVecchio)
                           End If
                        End With
                     End If   'chiudo l'if che controlla se esiste l'articolo
                  End If   'chiudo l'if che controlla se i prezzi sono diversi

               End If

               'dal punto precedente ci son tornato qui dopo aver salvato la promo
               'carico le informazioni principali per identificare il listino
               .ID = _ArtFornPrezziListino.GetItemID(.IDArtForn, .IDClusterPrezzi, .Tipo, .DataInizioValidita, .DataFineValidita)

               ' The main row is looked up with the key as it stands after the branch above,
               ' including the 1900 end date for open-ended lists, so each run overwrites the same
               ' row.
               If .ID <> -1 Then
                  recoListino = _ArtFornPrezziListino.GetItem(.ID)
               End If

               ' The main row always gets the list price from field 3.
               .Prezzo = prezzo

               If .ID = -1 Then
                  _ArtFornPrezziListino.AddItem(recoListino)
               Else
                  _ArtFornPrezziListino.UpdItem(recoListino)
               End If

            End With
         Loop
      End Using

      Dim sevenZip As New [Shared].SevenZipCompress
      sevenZip.BackupFile(FlussiListini(0), True)

      WriteLog(LevelType.Application, LoggerType.ImportDati, "Fine importazione flusso PREZZI_COSTO", Nothing, Nothing)
   End Sub

#End Region

#Region "Fornitori rifatturazione"
   ''' <summary>
   ''' Imports the FORNITORI file: each line adds or updates the supplier whose code, padded to
   ''' eight characters, is in field 1. Fields 2 to 8 overwrite its name, address, postcode, city
   ''' and two phone numbers.
   ''' </summary>
   Private Sub Elrilin_FornRifat(ByVal DataFlusso As String)
      Dim FlussiForn As String() = Directory.GetFiles(_PathFileFlussi, String.Format("FORNITORI_{0}_{1}.txt", _PuntoVendita.Codice, DataFlusso), SearchOption.TopDirectoryOnly)

      If FlussiForn Is Nothing OrElse FlussiForn.Length = 0 Then
         Exit Sub
      End If

      WriteLog(LevelType.Application, LoggerType.ImportDati, "Inizio importazione flusso FORNITORI", Nothing, Nothing)

      Dim recoFlussoForn As String
      Dim sRecord As String() 'separo i campi del record stesso

      Dim recoNeutro As New Fornitore

      WriteLog(LevelType.Debug, LoggerType.ImportDati, String.Concat("Importazione flusso: ", FlussiForn(0)), Nothing, Nothing)

      Using Reader As New StreamReader(FlussiForn(0), True)
         Do
            recoFlussoForn = Reader.ReadLine()

            If recoFlussoForn Is Nothing Then Exit Do

            WriteLog(LevelType.Debug, LoggerType.ImportDati, String.Concat("Record: ", recoFlussoForn), Nothing, Nothing)
            sRecord = recoFlussoForn.Split(";"c)

            'carico il record neutro per tipizzare
            With recoNeutro
               .SetDefault()

               .Codice = CStr(sRecord(1)).Trim.PadLeft(8, "0"c)
               ' A padded code lets flow codes with or without leading zeros find the same
               ' supplier; -1 means a new supplier is added.
               .ID = _Fornitori.GetItemID(.Codice, False)
               If .ID <> -1 Then
                  recoNeutro = _Fornitori.GetItem(.ID)
               End If

               .Descrizione = CStr(sRecord(2)).Trim
               ' Field 2 fills both the description and the company name.
               .RagioneSociale = CStr(sRecord(2)).Trim
               .Indirizzo = CStr(sRecord(3)).Trim
               .CAP = CStr(sRecord(4)).Trim
               ' City and province are joined as "city (province)"; for example "ROMA" and "RM"
               ' give "ROMA (RM)".
               .Citta = String.Concat(CStr(sRecord(5)).Trim, Space(1), "(", CStr(sRecord(6)).Trim, ")")
               .Telefono1 = CStr(sRecord(7)).Trim
               .Telefono2 = CStr(sRecord(8)).Trim

               If .ID = -1 Then
                  _Fornitori.AddItem(recoNeutro)
               Else
                  _Fornitori.UpdItem(recoNeutro)
               End If
            End With
         Loop
      End Using

      Dim sevenZip As New [Shared].SevenZipCompress
      sevenZip.BackupFile(FlussiForn(0), True)

      WriteLog(LevelType.Application, LoggerType.ImportDati, "Fine importazione flusso FORNITORI", Nothing, Nothing)
   End Sub
#End Region

#Region "Articoli fornitori (COD_USO_FORN)"
   ''' <summary>
   ''' Imports the COD_USO_FORN file. Each line links one supplier's own article code to an internal
   ''' article, which is identified by the Ce.Di. article code.
   ''' </summary>
   Private Sub Elrilin_ArtFornRifatt(ByVal DataFlusso As String)
      Dim FlussiCodUsoForn As String() = Directory.GetFiles(_PathFileFlussi, String.Format("COD_USO_FORN_{0}_{1}.txt", _PuntoVendita.Codice, DataFlusso), SearchOption.TopDirectoryOnly)

      If FlussiCodUsoForn Is Nothing OrElse FlussiCodUsoForn.Length = 0 Then
         Exit Sub
      End If

      WriteLog(LevelType.Application, LoggerType.ImportDati, "Inizio importazione flusso COD_USO_FORN", Nothing, Nothing)

      Dim recoFlussoArtFornRifat As String
      Dim sRecord As String() 'separo i campi del record stesso

      Dim recoNeutro As New Sydadex.Anag.Articoli.ArticoliForn.ArticoloForn

      WriteLog(LevelType.Debug, LoggerType.ImportDati, String.Concat("Importazione flusso: ", FlussiCodUsoForn(0)), Nothing, Nothing)

      Using Reader As New StreamReader(FlussiCodUsoForn(0), True)
         Do
            recoFlussoArtFornRifat = Reader.ReadLine()

            If recoFlussoArtFornRifat Is Nothing Then Exit Do

            WriteLog(LevelType.Debug, LoggerType.ImportDati, String.Concat("Record: ", recoFlussoArtFornRifat), Nothing, Nothing)
            sRecord = recoFlussoArtFornRifat.Split(";"c)

            'carico il record neutro per tipizzare
            With recoNeutro
               .SetDefault()

               ' Suppliers are found by their padded code in field 1; in Elrilin this runs after
               ' Elrilin_FornRifat, so suppliers from the same date's FORNITORI file already
               ' exist.
               .IDFornitore = _Fornitori.GetItemID(CStr(sRecord(1)).Trim.PadLeft(8, "0"c), True)
               .CodArtForn = CStr(sRecord(2)).Trim
               ' The key is supplier plus supplier article code (field 2); -1 adds a new link,
               ' otherwise the existing one is loaded.
               .ID = _ArticoliForn.GetItemID(.IDFornitore, .CodArtForn)
               If .ID <> -1 Then
                  recoNeutro = _ArticoliForn.GetItem(.ID)
               End If

               ' The article link is always overwritten with the article found for the Ce.Di. code
               ' in field 3.
               .IDArt = _ArticoliForn.GetItemIDArt(_intIDFornCeDi, CStr(sRecord(3)).Trim)

               If .ID = -1 Then
                  _ArticoliForn.AddItem(recoNeutro)
               Else
                  _ArticoliForn.UpdItem(recoNeutro)
               End If
            End With
         Loop
      End Using

      Dim sevenZip As New [Shared].SevenZipCompress
      sevenZip.BackupFile(FlussiCodUsoForn(0), True)

      WriteLog(LevelType.Application, LoggerType.ImportDati, "Fine importazione flusso COD_USO_FORN", Nothing, Nothing)
   End Sub
#End Region

#Region "Articoli InfoAcquisto (ART_IMBA2)"
   ''' <summary>
   ''' Imports the ART_IMBA file. For each Ce.Di. article it updates pieces per carton and pallet
   ''' layout, then the store-level row with its deposit. When field 4 is "0300", it also writes the
   ''' same packaging for the supplier in field 5 and makes that supplier's article orderable for
   ''' the store.
   ''' </summary>
   Private Sub Elrilin_InfoAcquisto(ByVal DataFlusso As String)
      Dim FlussiArtImba As String() = Directory.GetFiles(_PathFileFlussi, String.Format("ART_IMBA_{0}_{1}.txt", _PuntoVendita.Codice, DataFlusso), SearchOption.TopDirectoryOnly)

      If FlussiArtImba Is Nothing OrElse FlussiArtImba.Length = 0 Then
         Exit Sub
      End If

      WriteLog(LevelType.Application, LoggerType.ImportDati, "Inizio importazione flusso ART_IMBA", Nothing, Nothing)

      Dim recoFlussoArtImba As String
      Dim sRecord As String() 'separo i campi del record stesso

      Dim recoArt As New Sydadex.Anag.Articoli.ArticoliForn.ArticoloForn
      Dim recoArtFornPV As New Sydadex.Anag.Articoli.ArticoliFornPV.ArticoloFornPV

      Dim IDArtForn As Integer

      ' The Ce.Di. supplier's deposits (ID and code) are loaded once per file, so each line maps
      ' field 4 to a deposit without querying the database.
      Dim dtMagForn As DataTable = _FornDepositi.ItemList(New String() {"IDDepositoForn", "Codice"}, _
                                                 String.Format("{0} = {1}", "IDFornitore", _intIDFornCeDi), _
                                                     "Codice", Nothing, Nothing)
      ' The deposit code is inserted into the filter without quotes.
      Dim strRowFilter As String = String.Concat("Codice", " = {0}")
      Dim dRows() As DataRow

      WriteLog(LevelType.Debug, LoggerType.ImportDati, String.Concat("Importazione flusso: ", FlussiArtImba(0)), Nothing, Nothing)

      Using Reader As New StreamReader(FlussiArtImba(0), True)
         Do
            recoFlussoArtImba = Reader.ReadLine()

            If recoFlussoArtImba Is Nothing Then Exit Do

            WriteLog(LevelType.Debug, LoggerType.ImportDati, String.Concat("Record: ", recoFlussoArtImba), Nothing, Nothing)
            sRecord = recoFlussoArtImba.Split(";"c)

            'carico il record neutro per tipizzare
            With recoArt
               .SetDefault()

               Dim siglaForn As String = CStr(sRecord(4)).Trim

               'occhio: se il campo 4 non è 0300 è il magazzino forn
               IDArtForn = _ArticoliForn.GetItemIDArt(_intIDFornCeDi, CStr(sRecord(1)).Trim)
               .IDFornitore = _intIDFornCeDi
               .IDArt = IDArtForn
               ' GetLastItemID with -1 picks the Ce.Di. supplier's row for this article; the row
               ' is then updated, with no insert branch on this path.
               .ID = _ArticoliForn.GetLastItemID(-1, .IDFornitore, .IDArt)
               recoArt = _ArticoliForn.GetItem(.ID)

               ' A non-numeric piece count in field 3 throws; the three pallet fields fall back to
               ' 0 when they do not parse as Short.
               .PezziCartone = CInt(CStr(sRecord(3)).Trim)
               If Short.TryParse(CStr(sRecord(8)).Trim, .PalletNumImballiStrato) = False Then
                  .PalletNumImballiStrato = 0
               End If
               If Short.TryParse(CStr(sRecord(9)).Trim, .PalletNumImballi) = False Then
                  .PalletNumImballi = 0
               End If
               If Short.TryParse(CStr(sRecord(10)).Trim, .PalletNumStrati) = False Then
                  .PalletNumStrati = 0
               End If

               _ArticoliForn.UpdItem(recoArt)

               With recoArtFornPV
                  .SetDefault()
                  .IDArtForn = recoArt.ID
                  .IDPV = _PuntoVendita.ID
                  ' The store-level row for this supplier-article and store is loaded before its
                  ' deposit and orderability are set.
                  recoArtFornPV = _ArticoliFornPV.GetItem(.IDArtForn, .IDPV)

                  If siglaForn.Equals("0300") Then
                     ' With field 4 equal to "0300", the Ce.Di. row for this store gets no
                     ' deposit, the 1900 date and Ordinabile False, so the Ce.Di. supplier is not
                     ' orderable here.
                     .IDDepositoForn = -1
                     .DataNPO = #1/1/1900#
                     .Ordinabile = False
                  Else
                     ' Otherwise the first deposit whose code matches field 4 is used; with no
                     ' match the deposit stays as loaded.
                     dRows = dtMagForn.Select(String.Format(strRowFilter, CStr(sRecord(4)).Trim))
                     If dRows.Length > 0 Then
                        .IDDepositoForn = CInt(dRows(0)("IDDepositoForn"))
                     End If
                  End If
                  _ArticoliFornPV.UpdItem(recoArtFornPV)
               End With

               'aggiorno per l'articolo magazzino che ho inserito poco fa
               If siglaForn.Equals("0300") Then
                  ' On the "0300" path the same packaging values go to the supplier named in field
                  ' 5, padded to eight characters. The row is added if missing, and that supplier
                  ' is then set as orderable for the current store.
                  .IDFornitore = _Fornitori.GetItemID(CStr(sRecord(5)).Trim.PadLeft(8, "0"c), True)
                  .IDArt = IDArtForn
                  .ID = _ArticoliForn.GetLastItemID(-1, .IDFornitore, .IDArt)
                  If .ID <> -1 Then
                     recoArt = _ArticoliForn.GetItem(.ID)
                  End If
                  .PezziCartone = CInt(CStr(sRecord(3)).Trim)
                  If Short.TryParse(CStr(sRecord(8)).Trim, .PalletNumImballiStrato) = False Then
                     .PalletNumImballiStrato = 0
                  End If
                  If Short.TryParse(CStr(sRecord(9)).Trim, .PalletNumImballi) = False Then
                     .PalletNumImballi = 0
                  End If
                  If Short.TryParse(CStr(sRecord(10)).Trim, .PalletNumStrati) = False Then
                     .PalletNumStrati = 0
                  End If
                  If .ID = -1 Then
                     _ArticoliForn.AddItem(recoArt)
                  Else
                     _ArticoliForn.UpdItem(recoArt)
                  End If
                  _ArticoliFornPV.SetInfoOrdinabilità(.ID, _PuntoVendita.ID, True, #1/1/1900#)
               End If

            End With
         Loop
      End Using

      Dim sevenZip As New [Shared].SevenZipCompress
      sevenZip.BackupFile(FlussiArtImba(0), True)

      WriteLog(LevelType.Application, LoggerType.ImportDati, "Fine importazione flusso ART_IMBA", Nothing, Nothing)
   End Sub
#End Region

#End Region

   ''' <summary>
   ''' Entry point for the Ce.Di. import: every store with FLDeposito equal to 0, for every flow
   ''' date, each flow in dependency order.
   ''' </summary>
   Private Sub Elrilin()

      WriteLog(LevelType.Application, LoggerType.ImportDati, "Inizio importazione flussi Ce.Di. ElriLin", Nothing, Nothing)

      'vado a cercare tutt i punti vendita
      Dim strWhere As String = String.Concat("FLDeposito", " = 0 AND ", "FLDeposito", " = 0")
      ' Store IDs are processed in order of store code.
      Dim pv As Collection(Of Integer) = _PuntiVendita.GetItemIDs(strWhere, "Codice", 0)

      ' Hierarchy, cash departments and warehouses do not depend on the store, so they run once
      ' before the store loop.
      Elrilin_AlberoMerceologico()
      Elrilin_RepartiCassa()
      Elrilin_Magazzini()
      For Each p As Integer In pv
         ' Setting _PuntoVendita here is what every per-flow importer reads for file names, store
         ' ID and price cluster.
         _PuntoVendita = _PuntiVendita.GetItem(p)

         ' Each date returned is processed in the order given, running the full chain of flows for
         ' that date.
         Dim FlussiDataFlusso As String() = Elrilin_GetDateFlusso()

         For Each DataFlusso As String In FlussiDataFlusso

            ' Both working tables are reset for each date, so _dtArtInOfferta holds only the
            ' offers from the current date's file.
            Elrilin_InitTableInfoBilancia()
            Elrilin_InitTableArtInOferta()

            WriteLog(LevelType.Application, LoggerType.ImportDati, "Inizio importazione data flusso: " & DataFlusso, Nothing, Nothing)

            Elrilin_Articoli(DataFlusso)
            Elrilin_CodiciCassa(DataFlusso)
            Elrilin_PrezziVendita(DataFlusso)
            ' Offers must run before price lists, because Elrilin_Listini reads the article and
            ' period rows that Elrilin_Offerte puts into _dtArtInOfferta.
            Elrilin_Offerte(DataFlusso)
            Elrilin_Listini(DataFlusso)
            ' Suppliers are imported before supplier article codes and purchase data, because
            ' those two steps resolve suppliers by code.
            Elrilin_FornRifat(DataFlusso)
            Elrilin_ArtFornRifatt(DataFlusso)
            Elrilin_InfoAcquisto(DataFlusso)

            WriteLog(LevelType.Application, LoggerType.ImportDati, "Fine importazione data flusso: " & DataFlusso, Nothing, Nothing)
         Next
      Next

      WriteLog(LevelType.Application, LoggerType.ImportDati, "Fine importazione flussi Ce.Di. ElriLin", Nothing, Nothing)

   End Sub

End Class
