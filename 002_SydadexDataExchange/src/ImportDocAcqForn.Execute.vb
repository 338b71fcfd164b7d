' Imports the lines of a supplier purchase document into the database, either from a DataTable of
' spreadsheet rows or from a supplier file whose reader is chosen by the supplier's document type.
' The constructor opens the shared registry helpers for articles, cash codes, cluster prices and
' VAT rates, and caches default IDs; both import paths then work through these class fields. The
' spreadsheet path rewrites the header rounding, deletes the existing rows and rebuilds one row
' per checked spreadsheet line, creating missing articles and updating suggested cluster prices.
' The file path stores the supplier and point-of-sale context, runs the matching reader, saves the
' document and then backs up the processed file.
Imports System.Globalization
Imports System.IO
Imports Sydadex.Base
Imports Sydadex.Base.Enumerati
Imports Sydadex.Shared
Imports Sydadex.Anag.Articoli
Imports Sydadex.Anag.Articoli.ArticoliForn
Imports Sydadex.Anag.Articoli.Articoli.Articolo
Imports Sydadex.Anag.Articoli.ArtPrezziVendCluster
Imports Sydadex.Anag.Articoli.ArtPrezziVendCluster.ArtPrezzoVendCluster
Imports Sydadex.Anag.Articoli.ArtCodiciCassa.ArtCodiceCassa
Imports Sydadex.Doc.DocAcqRighe.DocAcqRiga
Imports Sydadex.Doc
Imports DocAcqRiga = Sydadex.Doc.DocAcqRighe.DocAcqRiga
Imports ArtCodiceCassa = Sydadex.Anag.Articoli.ArtCodiciCassa.ArtCodiceCassa
Imports Sydadex.Shared.MathFunctions

Partial Public Class ImportDocAcqForn
  Implements IDisposable

#Region "Variabili private"

#End Region

  ''' <summary>
  ''' Rebuilds every row of purchase document IDDocAcqTestata from the checked lines of ExcelInfo,
  ''' whose columns are named by three-digit codes such as "001" for the supplier article code and
  ''' "020" for the quantity. DecArrotondamento is stored on the header and also used as rounding
  ''' when gross or net cost is derived. UsaPrezzoVendCons decides whether a newer suggested price
  ''' also replaces the selling price.
  ''' </summary>
  Public Sub SaveInfoExcel(ByVal IDPV As Integer, ByVal IDFornitore As Integer, ByVal IDClusterPrezzi As Integer, ByVal IDDocAcqTestata As Long, ByVal DecArrotondamento As Byte, ByVal UsaPrezzoVendCons As Boolean, ByVal ExcelInfo As DataTable)


    Dim strUnita As String
    Dim enumTipoVend As Articolo_TipoVend
    Dim intIDRepartoCassa As Integer
    Dim dcRows() As DataRow
    Dim row As DataRow
    Dim objDocAcqRiga As DocAcqRiga = Nothing
    Dim objArtPrezzoVendCluster As ArtPrezzoVendCluster
    Dim objArtCodiceCassa As ArtCodiceCassa = Nothing
    Dim strSConsigliatoNew As String
    Dim decPrezzoConsigliato As Decimal

    Using _
      objRepartiCassa As New Sydadex.Anag.RepartiCassa(_DBParams),
      objUnitaMisura As New Anag.UnitaMisura(_DBParams),
      objDocAcqTestate As New Sydadex.Doc.DocAcqTestate(_DBParams),
      objDocAcqRighe As New Sydadex.Doc.DocAcqRighe(_DBParams),
      objArtEtichetteCodaStampa As New ArtEtichetteCodaStampa(_DBParams)

      'Aggiorno la Testata
      Dim objDocAcqTestata As DocAcqTestate.DocAcqTestata = objDocAcqTestate.GetItem(IDDocAcqTestata)
      ' The header rounding is saved before any row is rebuilt, so the stored document and the
      ' costs computed below use the same number of decimals.
      objDocAcqTestata.DecArrotondamento = DecArrotondamento
      objDocAcqTestate.UpdItem(objDocAcqTestata)

      ' The context goes into class fields rather than being passed along; Execute fills the same
      ' fields.
      _IDFornitore = IDFornitore
      _IDPV = IDPV
      _IDClusterPrezzi = IDClusterPrezzi

      'Prima distruggo le Righe esistenti
      objDocAcqRighe.ClearAllRows(IDDocAcqTestata)

      ' Only lines whose ChkResponse column is True are imported. If none match, Select returns an
      ' empty array, GetUpperBound gives -1 and the loop does not run, leaving the document with
      ' no rows.
      dcRows = ExcelInfo.Select(String.Format("{0} = True", "ChkResponse"))
      For idxRow As Integer = 0 To dcRows.GetUpperBound(0)
        row = dcRows(idxRow)

        objDocAcqRiga.SetDefault()
        objDocAcqRiga.IDDocAcqTestata = IDDocAcqTestata
        objDocAcqRiga.NumRiga = idxRow + 1
        objDocAcqRiga.CodTipo = DocAcqRiga_Tipo.Articolo
        objDocAcqRiga.CodArtForn = row("001").ToString.Trim
        objDocAcqRiga.CodVendita = row("002").ToString.Trim
        ' An empty "007" means one piece per carton; any other value goes through CInt, which
        ' throws on non-numeric text.
        objDocAcqRiga.PezziCartone = If(String.IsNullOrEmpty(row("007").ToString), 1, CInt(row("007")))

        ' The sales code is passed as a one-element array, or as an empty array when blank.
        ' Afterwards the code reads _Articolo.ID, where -1 marks an article not yet in the
        ' registry.
        Call InitAnagArt(objDocAcqRiga.CodArtForn, If(String.IsNullOrEmpty(objDocAcqRiga.CodVendita), {}, {objDocAcqRiga.CodVendita}), objDocAcqRiga.PezziCartone)

        objDocAcqRiga.AliquotaIVA = CDec(row("008"))
        objDocAcqRiga.Descrizione = row("005").ToString.Trim
        ' Descriptions longer than 100 characters are cut to their first 100.
        If objDocAcqRiga.Descrizione.Length > 100 Then
          objDocAcqRiga.Descrizione = objDocAcqRiga.Descrizione.Substring(0, 100)
        End If
        ' The purchase unit comes from "006", defaulting to PZ. A code unknown to GetItemIDBySigla
        ' (-1) falls back to PZ, and strUnita is reassigned so the PZ test below sees the fallback
        ' too.
        strUnita = If(String.IsNullOrEmpty(row("006").ToString), "PZ", row("006").ToString)
        objDocAcqRiga.IDUnitaMisuraAcq = objUnitaMisura.GetItemIDBySigla(strUnita)
        If objDocAcqRiga.IDUnitaMisuraAcq = -1 Then
          strUnita = "PZ"
          objDocAcqRiga.IDUnitaMisuraAcq = objUnitaMisura.GetItemIDBySigla(strUnita)
        End If

        Dim objUM As Anag.UnitaMisura.UnitaMisura = objUnitaMisura.GetItem(objDocAcqRiga.IDUnitaMisuraAcq)
        ' Counted units keep "020" as the piece count in Quantita. Measured units store one piece
        ' with the amount in QtaMisura, so 3.75 in kilograms gives Quantita 1 and QtaMisura 3.75.
        If strUnita.Equals("PZ") Then
          objDocAcqRiga.Quantita = CInt(row("020"))
          objDocAcqRiga.QtaMisura = 0
        Else
          objDocAcqRiga.Quantita = 1
          objDocAcqRiga.QtaMisura = CDec(row("020"))
        End If

        ' Empty numeric cells become 0 here and in the other cost and discount columns; non-empty
        ' cells go through CDec and throw on invalid text.
        objDocAcqRiga.Costo = If(String.IsNullOrEmpty(row("019").ToString), 0, CDec(row("019")))
        ' The cascade discount is built as text from columns 014 to 018, joined by "+" and written
        ' with the invariant culture so the decimal mark is always a dot: 10, 5.5 and three empty
        ' cells give "10+5.5".
        objDocAcqRiga.ScontoPerc = If(String.IsNullOrEmpty(row("014").ToString), String.Empty, String.Format("{0}", CDec(row("014")).ToString(CultureInfo.InvariantCulture)))
        objDocAcqRiga.ScontoPerc &= If(String.IsNullOrEmpty(row("015").ToString), String.Empty, String.Format("+{0}", CDec(row("015")).ToString(CultureInfo.InvariantCulture)))
        objDocAcqRiga.ScontoPerc &= If(String.IsNullOrEmpty(row("016").ToString), String.Empty, String.Format("+{0}", CDec(row("016")).ToString(CultureInfo.InvariantCulture)))
        objDocAcqRiga.ScontoPerc &= If(String.IsNullOrEmpty(row("017").ToString), String.Empty, String.Format("+{0}", CDec(row("017")).ToString(CultureInfo.InvariantCulture)))
        objDocAcqRiga.ScontoPerc &= If(String.IsNullOrEmpty(row("018").ToString), String.Empty, String.Format("+{0}", CDec(row("018")).ToString(CultureInfo.InvariantCulture)))
        objDocAcqRiga.ScontoVal = If(String.IsNullOrEmpty(row("012").ToString), 0, CDec(row("012")))
        ' The goods discount is kept as the raw cell text, not parsed.
        objDocAcqRiga.ScontoMerce = If(String.IsNullOrEmpty(row("013").ToString), String.Empty, row("013").ToString)
        objDocAcqRiga.CostoAggVal = If(String.IsNullOrEmpty(row("010").ToString), 0, CDec(row("010")))
        objDocAcqRiga.CostoAggPerc = If(String.IsNullOrEmpty(row("011").ToString), 0, CDec(row("011")))
        objDocAcqRiga.CostoNettoSconti = If(String.IsNullOrEmpty(row("009").ToString), 0, CDec(row("009")))

        'Costo Lordo e Netto
        If objDocAcqRiga.Costo = 0 And objDocAcqRiga.CostoNettoSconti <> 0 Then
          ' When only the net cost is given, the gross cost is rebuilt from it using the same
          ' surcharges and discounts. When both or neither are given, both stay as read.
          objDocAcqRiga.Costo = MathFunctions.ImportoLordo(objDocAcqRiga.CostoNettoSconti, objDocAcqRiga.CostoAggVal, objDocAcqRiga.CostoAggPerc, objDocAcqRiga.ScontoVal, objDocAcqRiga.ScontoPerc, objDocAcqRiga.ScontoMerce, DecArrotondamento, TipoFormula.Moltiplicazione)
        ElseIf objDocAcqRiga.Costo <> 0 And objDocAcqRiga.CostoNettoSconti = 0 Then
          ' Conversely, when only the gross cost is given, the net cost is derived from it with
          ' the same inputs and rounding.
          objDocAcqRiga.CostoNettoSconti = MathFunctions.ImportoNetto(objDocAcqRiga.Costo, objDocAcqRiga.CostoAggVal, objDocAcqRiga.CostoAggPerc, objDocAcqRiga.ScontoVal, objDocAcqRiga.ScontoPerc, objDocAcqRiga.ScontoMerce, DecArrotondamento, TipoFormula.Moltiplicazione)
        End If

        'Inserimento Articolo
        If _Articolo.ID = -1 Then 'Anagrafica non presente: Inserimento dato certo
          ' New article: its own unit comes from "004", with the same PZ default and fallback used
          ' for the purchase unit.
          strUnita = If(String.IsNullOrEmpty(row("004").ToString), "PZ", row("004").ToString)
          objDocAcqRiga.IDUnitaMisura = objUnitaMisura.GetItemIDBySigla(strUnita)
          If objDocAcqRiga.IDUnitaMisura = -1 Then
            strUnita = "PZ"
            objDocAcqRiga.IDUnitaMisura = objUnitaMisura.GetItemIDBySigla(strUnita)
          End If
          ' Pack quantity comes from "003", defaulting to 1.
          objDocAcqRiga.QtaConf = If(String.IsNullOrEmpty(row("003").ToString), 1, CDec(row("003")))

          'Tipo Articolo
          If objUM.UMVendPeso Then
            ' Sale type follows the purchase unit flags checked in order weight, volume, length; a
            ' unit with none of them is sold by unit.
            enumTipoVend = Articolo_TipoVend.Peso
          ElseIf objUM.UMVendVol Then
            enumTipoVend = Articolo_TipoVend.Volume
          ElseIf objUM.UMVendLun Then
            enumTipoVend = Articolo_TipoVend.Lunghezza
          Else
            enumTipoVend = Articolo_TipoVend.Unita
          End If

          ' Column "022" holds a cash department code that GetItemID turns into an ID; an empty
          ' cell passes -1.
          intIDRepartoCassa = If(String.IsNullOrEmpty(row("022").ToString), -1, objRepartiCassa.GetItemID(CInt(row("022"))))
          ' The article is created from the row's values and net cost. From here on _Articolo.ID
          ' is the ID used for the cash code and the row.
          Call CreaArticoloNonCensito(objDocAcqRiga.CodArtForn, If(String.IsNullOrEmpty(objDocAcqRiga.CodVendita), {}, {objDocAcqRiga.CodVendita}), objDocAcqRiga.Descrizione, objDocAcqRiga.AliquotaIVA, objDocAcqRiga.CostoNettoSconti, objDocAcqRiga.PezziCartone, objDocAcqRiga.IDUnitaMisura, objDocAcqRiga.QtaConf, enumTipoVend, intIDRepartoCassa)

          ' A cash code is added only when the line has no sales code and the supplier code is not
          ' already a cash code (-1 from GetItemID), so the supplier code becomes the scannable
          ' code.
          If String.IsNullOrEmpty(objDocAcqRiga.CodVendita) AndAlso _ArtCodiciCassa.GetItemID(objDocAcqRiga.CodArtForn) = -1 Then
            'Inserisco il Codice Cassa
            objArtCodiceCassa.SetDefault()
            objArtCodiceCassa.IDArt = _Articolo.ID
            objArtCodiceCassa.Codice = objDocAcqRiga.CodArtForn
            ' Code type is chosen in order: a valid UPC/EAN check first, then any numeric code of
            ' at most six characters is treated as a PLU, and anything else is internal.
            If eBarCode.IsUpcEanOK(objDocAcqRiga.CodArtForn) Then
              objArtCodiceCassa.CodTipo = ArtCodiceCassa_Tipo.UpcEan
            ElseIf IsNumeric(objDocAcqRiga.CodArtForn) AndAlso objDocAcqRiga.CodArtForn.Length <= 6 Then
              objArtCodiceCassa.CodTipo = ArtCodiceCassa_Tipo.Plu
            Else
              objArtCodiceCassa.CodTipo = ArtCodiceCassa_Tipo.Internal
            End If
            objArtCodiceCassa.CodStato = ArtCodiceCassa_Stato.Default
            objArtCodiceCassa.Descrizione = String.Empty
            objArtCodiceCassa.NumPezzi = 1
            objArtCodiceCassa.Prezzo = 0
            objArtCodiceCassa.ScontoVal = 0
            objArtCodiceCassa.DataUltimaVendita = #1/1/1900#

            Call _ArtCodiciCassa.AddItem(objArtCodiceCassa)
          End If
        Else 'Anagrafica Presente: Dati che non devo aggiornare
          ' Existing article: the registry's unit and pack quantity win, and columns 003 and 004
          ' are ignored.
          objDocAcqRiga.IDUnitaMisura = _Articolo.IDUnitaMisuraConf
          objDocAcqRiga.QtaConf = _Articolo.QtaConf
        End If
        ' Both branches leave _Articolo set, so the row always links to the found or newly created
        ' article.
        objDocAcqRiga.IDArt = _Articolo.ID

        ' Every imported row is marked as priced on the price list.
        objDocAcqRiga.CodTipoPrezzo = DocAcqRiga_TipoPrezzo.SuListino

        'Inserimento Riga
        objDocAcqRighe.AddItem(objDocAcqRiga)

        'Aggiornamento del prezzo di vendita CONSIGLIATO Cluster
        'Dovrebbe anche aggiornarlo
        strSConsigliatoNew = row("021").ToString.Trim
        ' The suggested price comes from "021"; an empty cell gives 0, and only a positive value
        ' triggers the cluster update.
        decPrezzoConsigliato = If(String.IsNullOrEmpty(strSConsigliatoNew), 0, CDec(strSConsigliatoNew))
        If decPrezzoConsigliato > 0 Then
          'Aggiorno il cluster se esistente
          objArtPrezzoVendCluster = _ArtPrezziVendCluster.GetItem(_Articolo.ID, IDClusterPrezzi)

          ' The update happens only when the document is not older than the last suggested-price
          ' date and the current VAT-inclusive price differs. With a document of 10 March, a
          ' stored date of 1 March, a current price of 2.50 and a suggestion of 2.99, the record
          ' is updated; with a current price of 2.99 it is skipped.
          If objDocAcqTestata.Data >= objArtPrezzoVendCluster.PrezzoVendConsigliatoData AndAlso
            objArtPrezzoVendCluster.PrezzoVendIvato <> decPrezzoConsigliato Then

            objArtPrezzoVendCluster.PrezzoVendConsigliato = decPrezzoConsigliato
            ' Stamping the document date here makes a later import of an older document fail the
            ' date test and leave this price alone.
            objArtPrezzoVendCluster.PrezzoVendConsigliatoData = objDocAcqTestata.Data
            'Aggiorno anche il prezzo vendita
            If UsaPrezzoVendCons Then
              objArtPrezzoVendCluster.PrezzoVendIvato = decPrezzoConsigliato
              ' The net selling price is derived from the new VAT-inclusive price with the
              ' cluster's VAT rate at two decimals, independent of DecArrotondamento.
              objArtPrezzoVendCluster.PrezzoVend = MathFunctions.MenoIVA(decPrezzoConsigliato, objArtPrezzoVendCluster.AliquotaIVA, 2)

              ' A changed selling price marks the article as modified and queues shelf and product
              ' labels, the latter for the row's quantity.
              _Articoli.SetArtStatus(_Articolo.ID, Articolo_CodStato.Modificato, True)
              objArtEtichetteCodaStampa.SetFlagEtichettaScaffale(_Articolo.ID, 0, False, False, False, False, False, False, False, Nothing, False)
              objArtEtichetteCodaStampa.SetFlagEtichettaProdotto(_Articolo.ID, objDocAcqRiga.Quantita)
            End If

            'Aggiorno TUTTO
            Call _ArtPrezziVendCluster.AddItem(objArtPrezzoVendCluster)
          End If
        End If

      Next
    End Using
  End Sub

  ''' <summary>
  ''' Sets the context fields first, then validates the path. An empty name throws
  ''' ArgumentException, while a missing file returns silently with nothing read, saved or backed
  ''' up.
  ''' </summary>
  Public Sub Execute(FullFileName As String, IDFornitore As Integer, ByVal IDPV As Integer, ByVal IDClusterPrezzi As Integer)
    _IDFornitore = IDFornitore
    _IDPV = IDPV
    _IDClusterPrezzi = IDClusterPrezzi

    If String.IsNullOrEmpty(FullFileName) Then Throw New ArgumentException("Stringa nulla oppure vuota.", NameOf(FullFileName))
    If Not File.Exists(FullFileName) Then Exit Sub

    Using _Anag As New Anag.Fornitori(_DBParams),
          _AnagPV As New Anag.FornPuntiVendita(_DBParams)
      'Carico il Fornitore
      _Fornitore = _Anag.GetItem(_IDFornitore)
      ' Supplier and supplier-per-point-of-sale records are loaded into fields before dispatch, so
      ' the readers run with the supplier's settings in place.
      _FornitorePV = _AnagPV.GetItem(_IDFornitore, _IDPV)

      ' The reader is picked by the supplier's file type. DocNone, or any value not listed, reads
      ' nothing, but SaveDoc and the backup below still run.
      Select Case _Fornitore.CodTipoFileDoc
        Case Fornitore_TipoFileDoc.DocNone 'Nessun tipo particolare
        Case Fornitore_TipoFileDoc.DocSAIS
          Call ReadDocSAIS(FullFileName)
        Case Fornitore_TipoFileDoc.DocPAC
          Call ReadDocPAC(FullFileName)
        Case Fornitore_TipoFileDoc.DocMaiorana
          Call ReadDocMaiorana(FullFileName)
        Case Fornitore_TipoFileDoc.DocGambardella
          Call ReadDocGambardella(FullFileName)
        Case Fornitore_TipoFileDoc.DocPilato
          Call ReadDocCalnemex(FullFileName)
        Case Fornitore_TipoFileDoc.DocSidis
          Call ReadDocSidis(FullFileName)
        Case Fornitore_TipoFileDoc.DocCrai
          Call ReadDocCrai(FullFileName)
        Case Fornitore_TipoFileDoc.DocSDA
          Call ReadDocSDA(FullFileName)
        Case Fornitore_TipoFileDoc.DocGrieco
          Call ReadDocGrieco(FullFileName)
        Case Fornitore_TipoFileDoc.DocIngromarket
          Call ReadDocIngromarket(FullFileName)
        Case Fornitore_TipoFileDoc.DocProdis
          Call ReadDocProdis(FullFileName)
        Case Fornitore_TipoFileDoc.DocViscio
          Call ReadDocViscio(FullFileName)
        Case Fornitore_TipoFileDoc.DocModerna
          Call ReadDocModerna(FullFileName)
        Case Fornitore_TipoFileDoc.DocUnicoopTirreno
          Call ReadDocUnicoopTirreno(FullFileName)
        Case Fornitore_TipoFileDoc.DocOblerex
          Call ReadDocOblerex(FullFileName)
        Case Fornitore_TipoFileDoc.DocMaioranaAffiliati
          Call ReadDocMaioranaAffiliati(FullFileName)
        Case Fornitore_TipoFileDoc.DocDolceCapanna
          Call ReadDocDolceCapanna(FullFileName)
        Case Fornitore_TipoFileDoc.DocDolceCapannaCash
          Call ReadDocDolceCapannaCash(FullFileName)
        Case Fornitore_TipoFileDoc.DocGottardo
          Call ReadDocGottardo(FullFileName)
        Case Fornitore_TipoFileDoc.DocStarHolding
          Call ReadDocStarHolding(FullFileName)
        Case Fornitore_TipoFileDoc.DocPratesi
          Call ReadDocPratesi(FullFileName)
        Case Fornitore_TipoFileDoc.DocDiPalo
          Call ReadDocDiPalo(FullFileName)
        Case Fornitore_TipoFileDoc.DocMagoSolProf
          Call ReadDocMagoSolProf(FullFileName)
        Case Fornitore_TipoFileDoc.DocCaramico
          Call ReadDocCaramico(FullFileName)
        Case Fornitore_TipoFileDoc.DocSidisWinCosmos
          Call ReadDocSidisWinCosmos(FullFileName)
        Case Fornitore_TipoFileDoc.DocMonge
          Call ReadDocMonge(FullFileName)
        Case Fornitore_TipoFileDoc.DocLeDelizie
          Call ReadDocLeDelizie(FullFileName)
        Case Fornitore_TipoFileDoc.DocBava
          Call ReadDocBava(FullFileName)
        Case Fornitore_TipoFileDoc.DocSigmaCampania
          Call ReadDocSigmaCampania(FullFileName)
        Case Fornitore_TipoFileDoc.DocOveralGdo
          Call ReadDocOveralGDO(FullFileName)
        Case Fornitore_TipoFileDoc.DocPetrillo
          Call ReadDocPetrillo(FullFileName)
        Case Fornitore_TipoFileDoc.DocBellu
          Call ReadDocBellu(FullFileName)
        Case Fornitore_TipoFileDoc.DocCasaPiu
          Call ReadDocCasaPiu(FullFileName)
        Case Fornitore_TipoFileDoc.DocVitulano
          Call ReadDocVitulano(FullFileName)
        Case Fornitore_TipoFileDoc.DocBirImport
          Call ReadDocBirImport(FullFileName)
        Case Fornitore_TipoFileDoc.TrattProdDocCliente
          Call ReadTPDocCliente(FullFileName)
        Case Fornitore_TipoFileDoc.DocFatigati
          Call ReadDocFatigati(FullFileName)
        Case Fornitore_TipoFileDoc.DocEsseci
          Call ReadDocEsseci(FullFileName)
        Case Fornitore_TipoFileDoc.DocCesar
          Call ReadDocCesar(FullFileName)
        Case Fornitore_TipoFileDoc.DocGMF
          Call ReadDocGMF(FullFileName)
        Case Fornitore_TipoFileDoc.DocGMFAffiliati
          Call ReadDocGMFAffiliati(FullFileName)
      End Select
    End Using

    ' Saving comes after the supplier helpers are disposed and before the backup, so an exception
    ' in SaveDoc leaves the file where it was.
    Call SaveDoc()

    'Sposto il file da lavorare in BACKUP
    Call New SevenZipCompress().BackupFile(FullFileName, True)
  End Sub

  ''' <summary>
  ''' Opens the registry helpers kept for the object's lifetime and caches the defaults for VAT
  ''' rate, unit of measure, cash department and standard and offer label layouts; helpers needed
  ''' only for a default are disposed at once.
  ''' </summary>
  Public Sub New(ByVal DBParams As DB.SqlServer.MSSqlServer.DBParams)
    _DBParams = DBParams
    _AliquoteIVA = New Anag.AliquoteIVA(_DBParams)
    _decAliquotaDefault = _AliquoteIVA.GetAliquotaDefault
    _Articoli = New Anag.Articoli.Articoli(_DBParams)
    _ArticoliFornitore = New Anag.Articoli.ArticoliForn(_DBParams)
    _ArtCodiciCassa = New Anag.Articoli.ArtCodiciCassa(_DBParams)
    _ArtPrezziVendCluster = New ArtPrezziVendCluster(_DBParams)

    Using objAnag As New Anag.UnitaMisura(_DBParams)
      _intIDUnitaMisuraDefault = objAnag.GetDefaultItemID()
    End Using

    Using objAnag As New Anag.RepartiCassa(_DBParams)
      _intIDRepartoCassaDefault = objAnag.GetDefaultItemID()
    End Using

    Using objAnag As New Anag.LayoutEtichette(_DBParams)
      _intIDLayoutEtichettaStandardDefault = objAnag.GetDefaultItemID(Anag.LayoutEtichette.TipoLayout.Standard)
      _intIDLayoutEtichettaOffertaDefault = objAnag.GetDefaultItemID(Anag.LayoutEtichette.TipoLayout.Offerta)
    End Using

    ' InitDataset runs last, once every default above is cached.
    Call InitDataset()
  End Sub

#Region "IDisposable Support"

  ' IDisposable
  Protected Overridable Sub Dispose(disposing As Boolean)
    ' Releases the five long-lived helpers once; disposedValue makes repeated calls do nothing,
    ' and setting the fields to Nothing guards each release.
    If Not Me.disposedValue Then
      If disposing Then
        If _AliquoteIVA IsNot Nothing Then
          _AliquoteIVA.Dispose()
          _AliquoteIVA = Nothing
        End If

        If _Articoli IsNot Nothing Then
          _Articoli.Dispose()
          _Articoli = Nothing
        End If

        If _ArtCodiciCassa IsNot Nothing Then
          _ArtCodiciCassa.Dispose()
          _ArtCodiciCassa = Nothing
        End If

        If _ArtPrezziVendCluster IsNot Nothing Then
          _ArtPrezziVendCluster.Dispose()
          _ArtPrezziVendCluster = Nothing
        End If

        If _ArticoliFornitore IsNot Nothing Then
          _ArticoliFornitore.Dispose()
          _ArticoliFornitore = Nothing
        End If
      End If
    End If
    ' The flag is set even when called with disposing False, so a later call skips all cleanup.
    Me.disposedValue = True
  End Sub

  ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
    Dispose(True)
    ' Finalization is suppressed because the helpers have already been released by the call above.
    GC.SuppressFinalize(Me)
  End Sub
#End Region

End Class
