' Writes pipe-separated text records for each store into daily files named after the store code
' and today's date. The files are opened in append mode as UTF-8 without a byte order mark, so
' successive runs on the same day add to one file. Most public exports walk the selected stores in
' code order and call a per-store method. That method opens the shared writer _SW and creates the
' data helpers it needs. It selects rows whose FLEsportato is 0 or, in end-of-day mode, rows dated
' within the last GGRestore days, writes them, marks them exported (transfers only once every
' store is done), then closes the writer and disposes the helpers.
Imports System.IO
Imports System.Text
Imports System.Collections.ObjectModel

Imports Sydadex.DB.SqlServer
Imports Sydadex.Base.Enumerati
Imports Sydadex.Doc
Imports Sydadex.Anag.Articoli

Partial Public Class TPDocPV_Export
    Inherits ExportTracciatiBase
    Implements IDisposable

    ''' <summary>
    ''' Connection parameters handed to every data helper this class creates.
    ''' </summary>
    Private ReadOnly _DBParams As MSSqlServer.DBParams
    ''' <summary>
    ''' Shared output writer: each per-store method opens it in append mode and closes it before
    ''' returning, and every record-writing method here assumes it is open.
    ''' </summary>
    Private _SW As StreamWriter
    ''' <summary>
    ''' Output folder, created in the constructor when it does not exist.
    ''' </summary>
    Private ReadOnly _Path As String

    ''' <summary>
    ''' Store list, open for the object's whole lifetime and used to choose the stores each export
    ''' walks; it is the only resource released in Dispose.
    ''' </summary>
    Private _PuntiVendita As Anag.PuntiVendita

    ''' <summary>
    ''' Lot history helper, set only during purchase, transfer and sales runs; ExportLottoArticolo
    ''' writes nothing while it is Nothing.
    ''' </summary>
    Private _ArticoloStoricoLotti As Anag.Articoli.ArtStoricoLotti
    Private _DocAcqTestate As DocAcqTestate
    Private _DocVendTestate As DocVendTestate
    Private _DocTrasfMerciTestate As DocTrasfMerciTestate
    Private _DocAcqRighe As DocAcqRighe
    Private _DocVendRighe As DocVendRighe
    Private _DocTrasfMerciRighe As DocTrasfMerciRighe
    Private _DocVendRiepiloghiIVA As DocVendRiepiloghiIVA
    Private _ClientiFatt As Anag.ClientiFatt
    Private _Fornitori As Anag.Fornitori
    Private _LogicaGestDoc As LogicaGestDoc
    Private _Scontrini As Scontrini
    Private _ScontriniDettaglio As ScontriniDettaglio
    Private _TendersRegistratoreCassa As Anag.TendersRegCassa
    ''' <summary>
    ''' IDs of transfers written during one ExportDocumentiTrasfMerci call, flagged together after
    ''' all stores are done; the empty initial array has upper bound -1.
    ''' </summary>
    Private _arrIDsDocTrasfMerciTestata() As Int64 = {}
    Private _Inventari As Inventari
    Private _ListeInventario As InventarioListe
    Private _ArticoliListaInventario As InventarioListaArticoli

    Private Sub ExportLottoArticolo(ByVal IDLotto As Int64,
                                    ByVal DocRif_TipoDocRif As ArtStoricoLotti_TipoDoc,
                                    ByVal DocRif_DocCodPV As String,
                                    ByVal DocRif_DocCodPV2 As String,
                                    ByVal DocRif_CodClienteFatt As String,
                                    ByVal DocRif_DocCodForn As String,
                                    ByVal DocRif_CodTipo As String,
                                    ByVal DocRif_DocCodRepartoProd As String,
                                    ByVal DocRif_DocCodMagazzinoProd As String,
                                    ByVal DocRif_DocCodOperatoreProd As String,
                                    ByVal DocRif_Data As DateTime,
                                    ByVal DocRif_Numero As String,
                                    ByVal DocRif_NumRiga As Integer)

        ' -1 marks a document row with no lot, and the Nothing check turns the call into a no-op
        ' outside the runs that open the lot helper.
        If IDLotto = -1 OrElse _ArticoloStoricoLotti Is Nothing Then Exit Sub

        '*** Record
        Dim Record As String = GetRecordLottoArticolo(_ArticoloStoricoLotti.GetItem(IDLotto),
                                              DocRif_TipoDocRif,
                                              DocRif_DocCodPV,
                                              DocRif_DocCodPV2,
                                              DocRif_CodClienteFatt,
                                              DocRif_DocCodForn,
                                              DocRif_CodTipo,
                                              DocRif_DocCodRepartoProd,
                                              DocRif_DocCodMagazzinoProd,
                                              DocRif_DocCodOperatoreProd,
                                              DocRif_Data,
                                              DocRif_Numero,
                                              DocRif_NumRiga)
        ' The lot line is written right after the document row it belongs to and carries that
        ' row's document keys and line number, so the reader can link them.
        _SW.WriteLine(Record)

    End Sub
    ''' <summary>
    ''' Writes one receipt header followed by its detail lines in NumRiga order.
    ''' </summary>
    Private Sub ExportScontrino(ByVal IDScontrino As Int64)
        ' Scontrino
        _SW.WriteLine(GetRecordScontrino(_Scontrini.GetItem(IDScontrino)))

        ' Dettaglio Vendita
        Dim Condizioni As String = "IDScontrino" & " = " & IDScontrino
        For Each RowScontriniDettaglio As DataRow In _ScontriniDettaglio.ItemList(Nothing, Condizioni, "NumRiga", Nothing, Nothing).Rows
            _SW.WriteLine(GetRecordScontrinoDettaglio(RowScontriniDettaglio))
        Next

    End Sub
    ''' <summary>
    ''' Per-store receipt export: receipts with their details first, then the register closings with
    ''' their VAT summaries, all appended to the store's daily file.
    ''' </summary>
    Private Sub ExportScontrini(ByVal PuntoVendita As Anag.PuntiVendita.PuntoVendita, ByVal EOD As Boolean, ByVal GGRestore As Integer)

        _SW = New StreamWriter(Path.Combine(_Path,
                                            String.Format("TPDocPV_{0}_{1:yyyyMMdd}.txt",
                                                          PuntoVendita.Codice,
                                                          Now.Date)),
                                           True,
                                           New UTF8Encoding(False))

        ' These three helpers live only for the receipt loop and are disposed right after it,
        ' before the closings are read.
        _Scontrini = New Scontrini(_DBParams)
        _ScontriniDettaglio = New ScontriniDettaglio(_DBParams)
        _TendersRegistratoreCassa = New Anag.TendersRegCassa(_DBParams)
        Dim Where As String
        If EOD Then
            ' Negated in place so AddDays goes backwards; the closings query below reuses the
            ' negated value, so a GGRestore of 3 selects rows from three days before today onward
            ' in both queries.
            GGRestore = GGRestore * -1
            ' End-of-day mode selects by start time whatever the FLEsportato value, so receipts
            ' already exported inside the window are written again.
            Where = "IDPV" & " = " & PuntoVendita.ID & " AND " &
                    "Inizio" & " >= '" & Now.Date.AddDays(GGRestore).ToString("yyyyMMdd") & "'"
        Else
            Where = "IDPV" & " = " & PuntoVendita.ID & " AND " &
                    "FLEsportato" & " = 0"
        End If
        ' Sorting by store, register and start time keeps each register's receipts together and in
        ' time order.
        Dim OrderBy As String = String.Join(",", New String() {"CodPV",
                                                               "CodRegCassa",
                                                               "Inizio"})
        Dim IDScontrino As Int64
        For Each IDScontrino In _Scontrini.GetItemIDs(Where, OrderBy)
            ExportScontrino(IDScontrino)
            ' Flagged right after its lines are written, so a receipt is marked only once its
            ' records have reached the writer.
            _Scontrini.SetExportFlag(IDScontrino)
        Next
        _TendersRegistratoreCassa.Dispose() : _TendersRegistratoreCassa = Nothing
        _ScontriniDettaglio.Dispose() : _ScontriniDettaglio = Nothing
        _Scontrini.Dispose() : _Scontrini = Nothing

        ' In caso di Tipo Record Export "X" ( EOD ) viene impostato anche il flag FLEsportato della relativa chiusura di cassa ( RegsCassaEOD )
        If EOD Then
            ' Closings filter on Data, while the receipts above used Inizio.
            Where = "IDPV" & " = " & PuntoVendita.ID & " AND " &
                    "Data" & " >= '" & Now.Date.AddDays(GGRestore).ToString("yyyyMMdd") & "'"
        Else
            Where = "IDPV" & " = " & PuntoVendita.ID & " AND " &
                    "FLEsportato" & " = 0"
        End If

        ' The Using blocks release both helpers even when a write fails.
        Using RegCassaEOD As New Anag.RegsCassaEOD(_DBParams)

            Using RegCassaRiepiloghiIVA As New Anag.RegCassaRiepiloghiIVA(_DBParams)

                ' Creazione dei Record di Apertura Casse
                For Each RowApertureCasse As DataRow In RegCassaEOD.ItemList(Nothing, Where, "Data", Nothing, Nothing).Rows
                    Dim IDRegCassaEOD As Int64 = CLng(RowApertureCasse("IDRegCassaEOD"))
                    ' Each closing record comes before its VAT summary lines, which are sorted by
                    ' rate.
                    _SW.WriteLine(GetRecordChiusuraSerale(RowApertureCasse))
                    RegCassaEOD.SetExportFlag(IDRegCassaEOD)

                    ' Creazione dei Record dei Riepiloghi IVA delle Casse
                    Where = "IDRegCassaEOD" & " = " & IDRegCassaEOD
                    For Each RowRiepiloghiIVA As DataRow In RegCassaRiepiloghiIVA.ItemList(Nothing, Where, "Aliquota", Nothing, Nothing).Rows
                        _SW.WriteLine(GetRecordRiepilogoIVACasse(RowRiepiloghiIVA))
                        RegCassaRiepiloghiIVA.SetExportFlag(CLng(RowApertureCasse("IDRegCassaEOD")))
                    Next

                Next

            End Using

        End Using

        ' Closing flushes everything written for this store; the next run reopens the same file in
        ' append mode.
        _SW.Close()
        _SW.Dispose() : _SW = Nothing

    End Sub
    ''' <summary>
    ''' Walks stores with FLMagEsterno = 0 in code order; unlike the document exports, it does not
    ''' add stores with FLDeposito = 1.
    ''' </summary>
    Public Sub ExportScontrini(ByVal EOD As Boolean, ByVal GGRestore As Integer)
        For Each IDPV As Integer In _PuntiVendita.GetItemIDs("FLMagEsterno" & " = 0",
                                                             "Codice",
                                                             0)
            ExportScontrini(_PuntiVendita.GetItem(IDPV), EOD, GGRestore)
        Next
    End Sub

    ''' <summary>
    ''' Writes every article in state DaVerificare, each followed by its register codes and then its
    ''' suppliers, with ExportTPVariazioni building the records for this store.
    ''' </summary>
    Private Sub ExportArticoliDaVerificare(ByVal PuntoVendita As Anag.PuntiVendita.PuntoVendita)

        Using VarArt As New VarArt(_DBParams)

            Dim DS As DataSet = VarArt.GetDSVarArt(Articolo_CodStato.DaVerificare,
                                                   True)

            Dim EPV As New ExportTPVariazioni(_DBParams)
            EPV.PuntoVendita = PuntoVendita

            Dim DT As DataTable = DS.Tables("Articolo")

            For RowIndex As Integer = 0 To DT.Rows.Count - 1

                ' Articolo
                _SW.WriteLine(EPV.GetRecordArticolo(DT.Rows(RowIndex)))

                With DT.Rows(RowIndex)

                    ' Codici Cassa Associati
                    For Each Record As String In EPV.GetRecordCodiciCassa(.GetChildRows("Articoli_CodiciCassa"))
                        _SW.WriteLine(Record)
                    Next

                    ' Fornitori
                    For Each Record As String In EPV.GetRecordArticoliFornitori(.GetChildRows("Articoli_ArticoliFornitori"))
                        _SW.WriteLine(Record)
                    Next

                End With

            Next

        End Using

    End Sub
    ''' <summary>
    ''' Writes a supplier record of type 20; it relies on _Fornitori and _SW, which are set only
    ''' during a per-store purchase run, and -1 means the document has no supplier, so nothing is
    ''' written.
    ''' </summary>
    Public Sub ExportFornitore(ByVal IDFornitore As Int32)

        If IDFornitore = -1 Then Exit Sub

        Dim RecordFornitore As New StringBuilder(400)

        With _Fornitori.GetItem(IDFornitore)

            RecordFornitore.Clear()
            ' Every field, the last one included, is followed by a pipe, so the line ends with a
            ' trailing separator.
            RecordFornitore.Append("20|")
            RecordFornitore.Append(.Codice & "|")
            ' Pipes in free-text fields become spaces so they cannot shift the following fields;
            ' code, postal code, tax code and VAT number are appended unchanged.
            RecordFornitore.Append(.Descrizione.Replace("|", Space(1)) & "|")
            RecordFornitore.Append(.RagioneSociale.Replace("|", Space(1)) & "|")
            RecordFornitore.Append(.Indirizzo.Replace("|", Space(1)) & "|")
            RecordFornitore.Append(.CAP & "|")
            RecordFornitore.Append(.Citta.Replace("|", Space(1)) & "|")
            RecordFornitore.Append(.CodiceFiscale & "|")
            RecordFornitore.Append(.PartitaIVA & "|")
            RecordFornitore.Append(.Telefono1.Replace("|", Space(1)) & "|")
            RecordFornitore.Append(.Telefono2.Replace("|", Space(1)) & "|")
            RecordFornitore.Append(.IndirizzoMail.Replace("|", Space(1)) & "|")

            ' Five contact blocks follow, each with the same six fields in the same order.
            RecordFornitore.Append(.Referente1_Nominativo.Replace("|", Space(1)) & "|")
            RecordFornitore.Append(.Referente1_Titolo.Replace("|", Space(1)) & "|")
            RecordFornitore.Append(.Referente1_NumTelUff.Replace("|", Space(1)) & "|")
            RecordFornitore.Append(.Referente1_NumTelCell.Replace("|", Space(1)) & "|")
            RecordFornitore.Append(.Referente1_NumTelFax.Replace("|", Space(1)) & "|")
            RecordFornitore.Append(.Referente1_IndEMail.Replace("|", Space(1)) & "|")

            RecordFornitore.Append(.Referente2_Nominativo.Replace("|", Space(1)) & "|")
            RecordFornitore.Append(.Referente2_Titolo.Replace("|", Space(1)) & "|")
            RecordFornitore.Append(.Referente2_NumTelUff.Replace("|", Space(1)) & "|")
            RecordFornitore.Append(.Referente2_NumTelCell.Replace("|", Space(1)) & "|")
            RecordFornitore.Append(.Referente2_NumTelFax.Replace("|", Space(1)) & "|")
            RecordFornitore.Append(.Referente2_IndEMail.Replace("|", Space(1)) & "|")

            RecordFornitore.Append(.Referente3_Nominativo.Replace("|", Space(1)) & "|")
            RecordFornitore.Append(.Referente3_Titolo.Replace("|", Space(1)) & "|")
            RecordFornitore.Append(.Referente3_NumTelUff.Replace("|", Space(1)) & "|")
            RecordFornitore.Append(.Referente3_NumTelCell.Replace("|", Space(1)) & "|")
            RecordFornitore.Append(.Referente3_NumTelFax.Replace("|", Space(1)) & "|")
            RecordFornitore.Append(.Referente3_IndEMail.Replace("|", Space(1)) & "|")

            RecordFornitore.Append(.Referente4_Nominativo.Replace("|", Space(1)) & "|")
            RecordFornitore.Append(.Referente4_Titolo.Replace("|", Space(1)) & "|")
            RecordFornitore.Append(.Referente4_NumTelUff.Replace("|", Space(1)) & "|")
            RecordFornitore.Append(.Referente4_NumTelCell.Replace("|", Space(1)) & "|")
            RecordFornitore.Append(.Referente4_NumTelFax.Replace("|", Space(1)) & "|")
            RecordFornitore.Append(.Referente4_IndEMail.Replace("|", Space(1)) & "|")

            RecordFornitore.Append(.Referente5_Nominativo.Replace("|", Space(1)) & "|")
            RecordFornitore.Append(.Referente5_Titolo.Replace("|", Space(1)) & "|")
            RecordFornitore.Append(.Referente5_NumTelUff.Replace("|", Space(1)) & "|")
            RecordFornitore.Append(.Referente5_NumTelCell.Replace("|", Space(1)) & "|")
            RecordFornitore.Append(.Referente5_NumTelFax.Replace("|", Space(1)) & "|")
            RecordFornitore.Append(.Referente5_IndEMail.Replace("|", Space(1)) & "|")

        End With

        Me._SW.WriteLine(RecordFornitore.ToString)

    End Sub
    ''' <summary>
    ''' Writes one purchase document: in head-office mode the supplier record first, then the
    ''' header, then each row followed by its lot line.
    ''' </summary>
    Private Sub ExportDocAcq(ByVal IDDocAcqTestata As Int64, ByVal SedePV As Boolean)

        ' The header is fetched once and feeds both the header record and, through the With block,
        ' every lot line.
        Dim Testata As DocAcqTestate.DocAcqTestata = _DocAcqTestate.GetItem(IDDocAcqTestata)

        With Testata

            ' Fornitore
            If SedePV Then ExportFornitore(.IDFornitore)

            ' Testata
            _SW.WriteLine(GetRecordDocAcqTestata(Testata))

            ' Righe
            Dim Condizioni As String = String.Format("{0} = {1}", "IDDocAcqTestata", IDDocAcqTestata)
            ' Rows come in NumRiga order; each lot line takes the header's store, supplier, type,
            ' date and number, with -1 in the three production fields a purchase lacks and empty
            ' second-store and customer fields.
            For Each RowDocAcqRiga As DataRow In _DocAcqRighe.ItemList(Nothing, Condizioni, "NumRiga", Nothing, Nothing).Rows
                _SW.WriteLine(GetRecordDocAcqRiga(RowDocAcqRiga))

                ' Lotto
                ExportLottoArticolo(CLng(RowDocAcqRiga("IDLotto")),
                                    ArtStoricoLotti_TipoDoc.Acquisto,
                                    .CodPV,
                                    String.Empty,
                                    String.Empty,
                                    .CodForn,
                                    .CodTipo.ToString("D"),
                                    "-1",
                                    "-1",
                                    "-1",
                                    .Data,
                                    .Numero.ToString,
                                    CInt(RowDocAcqRiga("NumRiga")))

            Next

        End With

    End Sub
    ''' <summary>
    ''' Per-store purchase export: opens the store or head-office file, writes the articles to
    ''' check, then every selected purchase document, flagging each one after it is written.
    ''' </summary>
    Private Sub ExportDocAcq(ByVal PuntoVendita As Anag.PuntiVendita.PuntoVendita, ByVal EOD As Boolean, ByVal SedePV As Boolean, ByVal GGRestore As Integer)

        ' Helpers read by ExportDocAcq, ExportFornitore and ExportLottoArticolo while this run
        ' lasts; all four are disposed at the end.
        _ArticoloStoricoLotti = New Anag.Articoli.ArtStoricoLotti(_DBParams)
        _DocAcqTestate = New DocAcqTestate(_DBParams)
        _DocAcqRighe = New DocAcqRighe(_DBParams)
        _Fornitori = New Anag.Fornitori(_DBParams)

        Dim Where As String
        Dim OrderBy As String
        Dim FileName As String

        ' Head-office mode writes to a TPDocSede file, keeping its records apart from the store's
        ' own daily file.
        If SedePV = False Then
            FileName = String.Format("TPDocPV_{0}_{1:yyyyMMdd}.txt",
                                     PuntoVendita.Codice,
                                     Now.Date)
        Else
            FileName = String.Format("TPDocSede_{0}_{1:yyyyMMdd}.txt",
                                     PuntoVendita.Codice,
                                     Now.Date)
        End If

        _SW = New StreamWriter(Path.Combine(_Path, FileName),
                               True,
                               New UTF8Encoding(False))

        ' Articoli da verificare
        ExportArticoliDaVerificare(PuntoVendita)

        ' Only these seven types are exported, compared by their numeric values, which
        ' ToString("D") produces for the IN list.
        Dim ArrTipi As String() = New String() {DocAcqTestata_Tipo.Ordine.ToString("D"),
                                                DocAcqTestata_Tipo.BollaDiReso.ToString("D"),
                                                DocAcqTestata_Tipo.FatturaReso.ToString("D"),
                                                DocAcqTestata_Tipo.OrdineDeposito.ToString("D"),
                                                DocAcqTestata_Tipo.ConsegnaDeposito.ToString("D"),
                                                DocAcqTestata_Tipo.Controllo.ToString("D"),
                                                DocAcqTestata_Tipo.CoCoFo.ToString("D")}
        ' Both modes skip cancelled documents; end-of-day mode uses -GGRestore directly rather
        ' than negating the parameter, and re-sends documents already flagged inside the window.
        If EOD Then
            Where = String.Format("{0} = {1} AND {2} IN ({3}) AND {4} <> {5:D} AND ",
                                  "IDPV",
                                  PuntoVendita.ID,
                                  "CodTipo",
                                  String.Join(",", ArrTipi),
                                  "CodStato",
                                  DocAcqTestata_Stato.Cancellato) &
                    String.Format("{0} >= '{1:yyyyMMdd}' ",
                                  "Data",
                                  Now.Date.AddDays(-GGRestore))
        Else
            Where = String.Format("{0} = {1} AND {2} IN ({3}) AND {4} <> {5:D} AND ",
                                  "IDPV",
                                  PuntoVendita.ID,
                                  "CodTipo",
                                  String.Join(",", ArrTipi),
                                  "CodStato",
                                  DocAcqTestata_Stato.Cancellato) &
                    String.Format("{0} = 0",
                                  "FLEsportato")
        End If

        OrderBy = String.Format("{0}, {1}, {2}, {3}",
                                "CodPV",
                                "Data",
                                "CodTipo",
                                "Numero")

        ' IDs are fetched up front, so the flags set inside the loop do not change the set being
        ' walked.
        Dim IDsDocAcqTestata As Int64() = _DocAcqTestate.GetItemIDs(Where, OrderBy)

        For Each IDDocAcqTestata As Int64 In IDsDocAcqTestata

            ExportDocAcq(IDDocAcqTestata, SedePV)

            ' Set Esportato
            _DocAcqTestate.SetExportFlag(IDDocAcqTestata)

        Next

        _SW.Close()
        _SW.Dispose() : _SW = Nothing

        _Fornitori.Dispose() : _Fornitori = Nothing
        _ArticoloStoricoLotti.Dispose() : _ArticoloStoricoLotti = Nothing
        _DocAcqRighe.Dispose() : _DocAcqRighe = Nothing
        _DocAcqTestate.Dispose() : _DocAcqTestate = Nothing

    End Sub
    ''' <summary>
    ''' Selects stores with FLMagEsterno = 0 or FLDeposito = 1 and, in head-office mode, only those
    ''' whose till model is Deposito_Sede_CASIP_Azienda.
    ''' </summary>
    Public Sub ExportDocAcq(ByVal EOD As Boolean, ByVal SedePV As Boolean, ByVal GGRestore As Integer)

        ' Condizioni
        Dim Where As String = String.Format("({0} = 0 OR {1} = 1)",
                                            "FLMagEsterno",
                                            "FLDeposito")
        ' The OR part is already parenthesised, so the appended AND applies to both alternatives.
        If SedePV Then Where = String.Format("{0} AND {1} = {2:D}",
                                             Where,
                                             "CodModelloCasse",
                                             PuntoVendita_CodModelloCasse.Deposito_Sede_CASIP_Azienda)

        For Each IDPV As Integer In _PuntiVendita.GetItemIDs(Where,
                                                             "Codice",
                                                             0)
            ExportDocAcq(_PuntiVendita.GetItem(IDPV), EOD, SedePV, GGRestore)
        Next

    End Sub

    ''' <summary>
    ''' Writes a transfer header of type 98 and its rows of type 99 in NumRiga order, each row
    ''' followed by a lot line that carries both source and destination store codes.
    ''' </summary>
    Private Sub ExportDocumentoTrasfMerci(ByVal IDDocTrasfMerciTestata As Int64)

        With _DocTrasfMerciTestate.GetItem(IDDocTrasfMerciTestata)

            ' Testata
            _SW.WriteLine(String.Join("|", New String() {"98",
                                                         .CodPVSorg,
                                                         .CodPVDest,
                                                         .CodStato.ToString("D"),
                                                         .Numero.ToString,
                                                         .Suffisso,
                                                         .Data.ToString("yyyyMMdd"),
                                                         Math.Truncate(.Imponibile * 100).ToString(),
                                                         Math.Truncate(.Imposta * 100).ToString(),
                                                         IIf(.IsDocRif, "1", "0").ToString,
                                                         .NumColli.ToString("##0"),
                                                         .Nota.Replace("|", Space(1)).Trim}))

            ' Righe
            Dim Condizioni As String = "IDDocTrasfMerciTestata" & " = " & IDDocTrasfMerciTestata
            Dim DT As DataTable = _DocTrasfMerciRighe.ItemList(Nothing, Condizioni, "NumRiga", Nothing, Nothing)

            For Each RowDocTrasfMerciTestata As DataRow In DT.Rows

                ' The VAT rate is in hundredths, cost and measure quantity in thousandths, all
                ' truncated, so a Costo of 1.23456 gives 1234; Quantita goes through CInt, which
                ' rounds halves to even, so 2.5 gives 2.
                _SW.WriteLine(String.Join("|", New String() {"99",
                                                             RowDocTrasfMerciTestata("NumRiga").ToString,
                                                             RowDocTrasfMerciTestata("CodTipo").ToString,
                                                             RowDocTrasfMerciTestata("CodArt").ToString,
                                                             RowDocTrasfMerciTestata("Descrizione").ToString.Replace("|", Space(1)),
                                                             Math.Truncate(CDec(RowDocTrasfMerciTestata("AliquotaIVA")) * 100).ToString(), ' Perc.IVA
                                                             Math.Truncate(CDec(RowDocTrasfMerciTestata("Costo")) * 1000).ToString(), ' Costo Unitario
                                                             RowDocTrasfMerciTestata("SiglaUnitaMisura").ToString,
                                                             CInt(RowDocTrasfMerciTestata("Quantita")).ToString,
                                                             Math.Truncate(CDec(RowDocTrasfMerciTestata("QtaMisura")) * 1000).ToString(),
                                                             RowDocTrasfMerciTestata("Nota").ToString.Replace("|", Space(1)).Trim}))

                ' Lotto
                ExportLottoArticolo(CLng(RowDocTrasfMerciTestata("IDLotto")),
                                    ArtStoricoLotti_TipoDoc.TrasferimentoMerc,
                                    .CodPVSorg,
                                    .CodPVDest,
                                    String.Empty,
                                    String.Empty,
                                    "-1",
                                    "-1",
                                    "-1",
                                    "-1",
                                    .Data,
                                    .Numero.ToString,
                                    CInt(RowDocTrasfMerciTestata("NumRiga")))

            Next

        End With

    End Sub
    ''' <summary>
    ''' Per-store transfer export: transfer numbers inside this prefix's block are split between the
    ''' store pass and the head-office pass, and IDs are collected rather than flagged here.
    ''' </summary>
    Private Sub ExportDocumentiTrasfMerci(ByVal PuntoVendita As Anag.PuntiVendita.PuntoVendita, ByVal EOD As Boolean, ByVal SedePV As Boolean, ByVal GGRestore As Integer, ByVal AutoGenNumPrefix As Int16)

        Dim Where As String
        Dim OrderBy As String
        Dim FileName As String

        ' Prefix 5 gives MinNum 50000000 and MaxNum 59999999; the long literal keeps the product
        ' in Int64.
        Dim MinNum As Int64 = AutoGenNumPrefix * 10000000L
        Dim MaxNum As Int64 = MinNum + 9999999

        If SedePV = False Then
            FileName = String.Format("TPDocPV_{0}_{1:yyyyMMdd}.txt",
                                     PuntoVendita.Codice,
                                     Now.Date)
        Else
            FileName = String.Format("TPDocSede_{0}_{1:yyyyMMdd}.txt",
                                     PuntoVendita.Codice,
                                     Now.Date)
        End If

        _SW = New StreamWriter(Path.Combine(_Path, FileName),
                               True,
                               New UTF8Encoding(False))

        ' Condizioni e Ordinamento

        ' ESPORTAZIONE PUNTO VENDITA

        ' Condizioni
        If EOD Then
            ' Negated in place; the head-office pass below reuses the negated value.
            GGRestore = GGRestore * -1
            Where = String.Format("{0} >= '{1:yyyyMMdd}'",
                                  "Data",
                                  Now.Date.AddDays(GGRestore))
        Else
            Where = String.Format("{0} = 0",
                                  "FLEsportato")
        End If

        ' For the head-office file, the first pass takes transfers addressed to this store whose
        ' number is outside the prefix block. The second pass below takes those inside the block
        ' that this store sent or received. The store file takes only numbers inside the block that
        ' this store sent or received. In every case only transfers in state Inviata are selected.
        If SedePV Then
            Where &= String.Format(" AND NOT {0} BETWEEN {1} AND {2} AND {3} = {4} AND ", "Numero", MinNum, MaxNum, "IDPVDest", PuntoVendita.ID) &
                     String.Format("{0} = {1:D}", "CodStato", DocTrasfMerciTestate_Stato.Inviata)
        Else
            Where &= String.Format(" AND {0} BETWEEN {1} AND {2} AND {3} = {4:D} AND ", "Numero", MinNum, MaxNum, "CodStato", DocTrasfMerciTestate_Stato.Inviata) &
                     String.Format("({0} = {1} OR {2} = {3})", "IDPVSorg", PuntoVendita.ID, "IDPVDest", PuntoVendita.ID)
        End If

        ' Ordinamento
        OrderBy = String.Format("{0}, {1}, {2}",
                                "CodPVSorg",
                                "Data",
                                "Numero")

        Dim IDDocTrasfMerciTestata As Int64

        ' A transfer between two stores of the same run matches once as source and once as
        ' destination, so it is written in both files and its ID is added twice.
        For Each IDDocTrasfMerciTestata In _DocTrasfMerciTestate.GetItemIDs(Where, OrderBy)

            ExportDocumentoTrasfMerci(IDDocTrasfMerciTestata)

            ' Per eventuale RollBack Flag
            ReDim Preserve _arrIDsDocTrasfMerciTestata(_arrIDsDocTrasfMerciTestata.GetUpperBound(0) + 1)
            ' ReDim Preserve grows the array by one each time: from the empty array's upper bound
            ' -1 to a single slot at index 0, then to 1, and so on.
            _arrIDsDocTrasfMerciTestata(_arrIDsDocTrasfMerciTestata.GetUpperBound(0)) = IDDocTrasfMerciTestata

        Next

        ' ESPORTAZIONE SEDE PV
        If SedePV Then

            ' Condizioni
            If EOD Then
                Where = String.Format("{0} >= '{1:yyyyMMdd}'",
                                      "Data",
                                      Now.Date.AddDays(GGRestore))
            Else
                Where = String.Format("{0} = 0",
                                      "FLEsportato")
            End If
            Where &= String.Format(" AND {0} BETWEEN {1} AND {2} AND {3} = {4:D} AND ", "Numero", MinNum, MaxNum, "CodStato", DocTrasfMerciTestate_Stato.Inviata) &
                     String.Format("({0} = {1} OR {2} = {3})", "IDPVSorg", PuntoVendita.ID, "IDPVDest", PuntoVendita.ID)

            ' The second head-office pass uses the same OrderBy as the first, with the in-block
            ' filter the store files use.
            For Each IDDocTrasfMerciTestataSede As Int64 In _DocTrasfMerciTestate.GetItemIDs(Where, OrderBy)

                ExportDocumentoTrasfMerci(IDDocTrasfMerciTestataSede)

                ' Per eventuale RollBack Flag
                ReDim Preserve _arrIDsDocTrasfMerciTestata(_arrIDsDocTrasfMerciTestata.GetUpperBound(0) + 1)
                _arrIDsDocTrasfMerciTestata(_arrIDsDocTrasfMerciTestata.GetUpperBound(0)) = IDDocTrasfMerciTestataSede

            Next

        End If

        _SW.Close()
        _SW.Dispose() : _SW = Nothing

    End Sub
    ''' <summary>
    ''' Opens the transfer helpers once for all stores, runs the per-store export for each, then
    ''' flags every collected transfer in one call before disposing.
    ''' </summary>
    Public Sub ExportDocumentiTrasfMerci(ByVal EOD As Boolean, ByVal SedePV As Boolean, ByVal GGRestore As Integer, ByVal AutoGenNumPrefix As Int16)

        _ArticoloStoricoLotti = New Anag.Articoli.ArtStoricoLotti(_DBParams)
        _DocTrasfMerciTestate = New DocTrasfMerciTestate(_DBParams)
        _DocTrasfMerciRighe = New DocTrasfMerciRighe(_DBParams)

        ' Condizioni
        Dim Where As String = String.Format("({0} = 0 OR {1} = 1)",
                                            "FLMagEsterno",
                                            "FLDeposito")

        ' The OR part is parenthesised before the AND is appended, so the till-model filter
        ' applies to both alternatives.
        If SedePV Then Where &= String.Format(" AND {0} = {1:D}",
                                              "CodModelloCasse",
                                              PuntoVendita_CodModelloCasse.Deposito_Sede_CASIP_Azienda)

        For Each IDPV As Integer In _PuntiVendita.GetItemIDs(Where, "Codice", 0)
            ExportDocumentiTrasfMerci(_PuntiVendita.GetItem(IDPV), EOD, SedePV, GGRestore, AutoGenNumPrefix)
        Next

        ' Flag Esportato
        _DocTrasfMerciTestate.SetExportFlag(_arrIDsDocTrasfMerciTestata)

        _ArticoloStoricoLotti.Dispose() : _ArticoloStoricoLotti = Nothing
        _DocTrasfMerciRighe.Dispose() : _DocTrasfMerciRighe = Nothing
        _DocTrasfMerciTestate.Dispose() : _DocTrasfMerciTestate = Nothing

    End Sub

    ''' <summary>
    ''' Writes the invoice customer record placed before each sales document; nothing is written
    ''' while _ClientiFatt is Nothing.
    ''' </summary>
    Private Sub ExportClientiFatt(ByVal IDClienteFatt As Integer)

        If _ClientiFatt IsNot Nothing Then
            _SW.WriteLine(GetRecordClientiFatt(_ClientiFatt.GetItem(IDClienteFatt)))
        End If

    End Sub
    ''' <summary>
    ''' Writes one sales document: customer, header, rows with their lot lines, then the VAT
    ''' summaries sorted by rate.
    ''' </summary>
    Private Sub ExportDocVend(ByVal IDDocVendTestata As Int64)

        Dim Testata As DocVendTestate.DocVendTestata = _DocVendTestate.GetItem(IDDocVendTestata, Lingua.Italiano)

        With Testata

            ' Cliente
            ExportClientiFatt(.IDClienteFatt)

            ' Testata
            _SW.WriteLine(GetRecordDocVendTestata(Testata))

            Dim Condizioni As String = "IDDocVendTestata" & " = " & IDDocVendTestata

            ' Righe
            Dim DTRighe As DataTable = _DocVendRighe.ItemList(Nothing, Condizioni, "NumRiga", Nothing, Nothing)

            ' For invoices, payment notes, pre-invoices and receipts the row table is recomputed
            ' with the header's surcharges, discounts and transport costs before the rows are
            ' written; Ddt and Controllo rows are written as stored.
            If .CodTipo = DocVendTestata_Tipo.FattureDiVendita OrElse
               .CodTipo = DocVendTestata_Tipo.NoteDiPagamento OrElse
               .CodTipo = DocVendTestata_Tipo.PreFatture OrElse
               .CodTipo = DocVendTestata_Tipo.Scontrini Then
                ' Calcolo totali
                _LogicaGestDoc.DocVend_ComputeTotali(DTRighe, .SubTotCostoAggPerc, .SubTotCostoAggVal, .SubTotScontoPerc, .SubTotScontoVal, .SpeseTrasportoPerc, .SpeseTrasportoVal, .SpeseTrasportoIVA, True)
            End If

            For RowIndex As Integer = 0 To DTRighe.Rows.Count - 1
                ' The lot fields come from the row itself (CodPV, CodClienteFatt, CodTipo, Data,
                ' Numero), passed as the row's object values and converted implicitly.
                With DTRighe.Rows(RowIndex)
                    _SW.WriteLine(GetRecordDocVendRiga(DTRighe.Rows(RowIndex)))

                    ' Lotto
                    ExportLottoArticolo(CLng(.Item("IDLotto")),
                                        ArtStoricoLotti_TipoDoc.VenditaCliente,
                                        .Item("CodPV"),
                                        String.Empty,
                                        .Item("CodClienteFatt"),
                                        String.Empty,
                                        .Item("CodTipo"),
                                        "-1",
                                        "-1",
                                        "-1",
                                        .Item("Data"),
                                        .Item("Numero").ToString,
                                        CInt(.Item("NumRiga")))

                End With
            Next

            ' Riepiloghi IVA
            For Each RowRiepilogoIVA As DataRow In _DocVendRiepiloghiIVA.ItemList(Nothing, Condizioni, "Aliquota").Rows
                _SW.WriteLine(GetRecordDocVendRiepilogoIVA(RowRiepilogoIVA))
            Next

        End With

    End Sub
    ''' <summary>
    ''' Per-store sales export in two passes into the store's daily file, flagging each document
    ''' right after it is written.
    ''' </summary>
    Private Sub ExportDocVend(ByVal PuntoVendita As Anag.PuntiVendita.PuntoVendita, ByVal EOD As Boolean, ByVal GGRestore As Integer)

        _ArticoloStoricoLotti = New Anag.Articoli.ArtStoricoLotti(_DBParams)
        _DocVendTestate = New DocVendTestate(_DBParams)
        _DocVendRighe = New DocVendRighe(_DBParams)
        _DocVendRiepiloghiIVA = New DocVendRiepiloghiIVA(_DBParams)
        _ClientiFatt = New Anag.ClientiFatt(_DBParams)
        _LogicaGestDoc = New LogicaGestDoc(_DBParams)

        _SW = New StreamWriter(Path.Combine(_Path, String.Format("TPDocPV_{0}_{1:yyyyMMdd}.txt",
                                                                 PuntoVendita.Codice, Date.Now.Date)), True, New UTF8Encoding(False))
        Dim Condizioni As String
        Dim Orderby As String = String.Format("{0}, {1}, {2}, {3}",
                                              "CodPV",
                                              "Data",
                                              "CodTipo",
                                              "Numero")

        '###############
        '### Fatture ###
        Dim TipiDoc As String() = New String() {DocVendTestata_Tipo.FattureDiVendita.ToString("D"),
                                                DocVendTestata_Tipo.NoteDiPagamento.ToString("D"),
                                                DocVendTestata_Tipo.Scontrini.ToString("D"),
                                                DocVendTestata_Tipo.Ddt.ToString("D")}
        ' The first pass takes invoices, payment notes, receipts and Ddt; IDDocVendTestata > 0
        ' leaves out rows with a non-positive ID.
        If EOD Then
            ' Negated in place; the second pass below reuses the negated value.
            GGRestore = GGRestore * -1
            Condizioni = String.Format("{0} > 0 AND {1} = {2} AND {3} IN ({4}) And ",
                                       "IDDocVendTestata",
                                       "IDPV",
                                       PuntoVendita.ID,
                                       "CodTipo",
                                       String.Join(",", TipiDoc)) &
                         String.Format("{0} >= '{1:yyyyMMdd}'",
                                       "Data",
                                       Date.Now.Date.AddDays(GGRestore))
        Else
            Condizioni = String.Format("{0} > 0 And {1} = {2} And {3} IN ({4}) And ",
                                       "IDDocVendTestata",
                                       "IDPV",
                                       PuntoVendita.ID,
                                       "CodTipo",
                                       String.Join(",", TipiDoc)) &
                         String.Format("{0} = 0",
                                       "FLEsportato")
        End If

        For Each IDDocVendTestata As Int64 In _DocVendTestate.GetItemIDs(Condizioni, Orderby)
            ExportDocVend(IDDocVendTestata)
            ' Esportato
            _DocVendTestate.SetFlagEsportato(IDDocVendTestata)
        Next

        '#################################
        '### Fatture passate solo PDFA ###
        TipiDoc = New String() {DocVendTestata_Tipo.PreFatture.ToString("D"),
                                DocVendTestata_Tipo.Controllo.ToString("D")}
        ' The second pass takes pre-invoices and Controllo documents only when their
        ' electronic-invoice transmission state is RecapitataInvioSDI or Report.
        Dim Where_CodStatoTrasm As String() = New String() {FatturaPA_StatoTrasm.RecapitataInvioSDI.ToString("D"),
                                                                FatturaPA_StatoTrasm.Report.ToString("D")}
        If EOD Then
            Condizioni = String.Format("{0} > 0 AND {1} = {2} AND {3} IN ({4}) AND ",
                                       "IDDocVendTestata",
                                       "IDPV",
                                       PuntoVendita.ID,
                                       "CodTipo",
                                       String.Join(",", TipiDoc)) &
                         String.Format("{0} IN ({1}) AND {2} >= '{3:yyyyMMdd}'",
                                       "FatturaPA_CodStatoTrasm",
                                       String.Join(",", Where_CodStatoTrasm),
                                       "Data",
                                       Date.Now.Date.AddDays(GGRestore))
        Else
            Condizioni = String.Format("{0} > 0 AND {1} = {2} AND {3} IN ({4}) AND ",
                                       "IDDocVendTestata",
                                       "IDPV",
                                       PuntoVendita.ID,
                                       "CodTipo",
                                       String.Join(",", TipiDoc)) &
                         String.Format("{0} IN ({1}) AND {2} = 0",
                                       "FatturaPA_CodStatoTrasm",
                                       String.Join(",", Where_CodStatoTrasm),
                                       "FLEsportato")
        End If

        For Each IDDocVendTestata As Int64 In _DocVendTestate.GetItemIDs(Condizioni, Orderby)
            ExportDocVend(IDDocVendTestata)
            ' Esportato
            _DocVendTestate.SetFlagEsportato(IDDocVendTestata)
        Next

        _SW.Close()
        _SW.Dispose() : _SW = Nothing

        _ArticoloStoricoLotti.Dispose() : _ArticoloStoricoLotti = Nothing
        _ClientiFatt.Dispose() : _ClientiFatt = Nothing
        _DocVendRiepiloghiIVA.Dispose() : _DocVendRiepiloghiIVA = Nothing
        _DocVendRighe.Dispose() : _DocVendRighe = Nothing
        _DocVendTestate.Dispose() : _DocVendTestate = Nothing

        _LogicaGestDoc.Dispose() : _LogicaGestDoc = Nothing

    End Sub
    ''' <summary>
    ''' Runs the sales export for every store with FLMagEsterno = 0 or FLDeposito = 1, in code
    ''' order; sales have no head-office mode.
    ''' </summary>
    Public Sub ExportDocVend(ByVal EOD As Boolean, ByVal GGRestore As Integer)

        ' Condizioni
        Dim IDsPuntoVendita As Collection(Of Integer) = _PuntiVendita.GetItemIDs(String.Format("{0} = 0 OR {1} = 1",
                                                                                               "FLMagEsterno",
                                                                                               "FLDeposito"),
                                                                                 "Codice",
                                                                                 0)

        For Each IDPuntoVendita As Integer In IDsPuntoVendita
            ExportDocVend(_PuntiVendita.GetItem(IDPuntoVendita), EOD, GGRestore)
        Next

    End Sub

    ''' <summary>
    ''' Writes an inventory header, then each of its lists sorted by Codice, each list followed by
    ''' its articles in NumRiga order.
    ''' </summary>
    Private Sub ExportInventario(ByVal IDInventario As Int64)

        With _Inventari

            Me._SW.WriteLine(GetRecordInventario(.GetItem(IDInventario)))

            With _ListeInventario

                For Each RowListaInventario As DataRow In .ItemList(Nothing, "IDInventario" & " = " & IDInventario, "Codice", Nothing, Nothing).Rows
                    Me._SW.WriteLine(GetRecordListaInventario(RowListaInventario))

                    With _ArticoliListaInventario
                        ' The inner filter uses the current list's IDListaInv, so the articles
                        ' stay under the list they belong to.
                        For Each RowArtListaInventario As DataRow In .ItemList(Nothing, "IDListaInv" & " = " & RowListaInventario("IDListaInv"), "NumRiga", Nothing, Nothing).Rows
                            Me._SW.WriteLine(GetRecordArtListaInventario(RowArtListaInventario))
                        Next
                    End With

                Next

            End With

        End With

    End Sub
    ''' <summary>
    ''' Per-store inventory export: only closed inventories not yet exported, ordered by store code
    ''' and date, each flagged after it is written; this export has no end-of-day window.
    ''' </summary>
    Private Sub ExportInventari(ByVal PuntoVendita As Anag.PuntiVendita.PuntoVendita)

        _SW = New StreamWriter(Path.Combine(_Path, String.Format("TPDocPV_{0}_{1:yyyyMMdd}.txt",
                                                                 PuntoVendita.Codice,
                                                                 Date.Now.Date)),
                                            True,
                                            New UTF8Encoding(False))

        _Inventari = New Inventari(_DBParams)
        _ListeInventario = New InventarioListe(_DBParams)
        _ArticoliListaInventario = New InventarioListaArticoli(_DBParams)

        Dim Where As String = $"IDPV = {PuntoVendita.ID} AND " &
                              $"CodStato = {CInt(Inventario_Stato.Chiuso)} AND " &
                              $"FLEsportato = 0"

        Dim OrderBy As String = $"CodPV, Data"

        For Each IDInventario As Int64 In _Inventari.GetItemIDs(Where, OrderBy)

            ExportInventario(IDInventario)

            ' Set Esportato
            _Inventari.SetExportFlag(IDInventario)

        Next

        _ArticoliListaInventario.Dispose() : _ArticoliListaInventario = Nothing
        _ListeInventario.Dispose() : _ListeInventario = Nothing
        _Inventari.Dispose() : _Inventari = Nothing

        _SW.Close()
        _SW.Dispose() : _SW = Nothing

    End Sub
    ''' <summary>
    ''' Runs the inventory export for each store with FLMagEsterno = 0 or FLDeposito = 1.
    ''' </summary>
    Public Sub ExportInventari()

        ' Condizioni
        Dim Where As String = $"{"FLMagEsterno"} = 0 OR {"FLDeposito"} = 1"

        For Each IDPuntoVendita As Integer In _PuntiVendita.GetItemIDs(Where, "Codice", 0)

            ExportInventari(_PuntiVendita.GetItem(IDPuntoVendita))

        Next

    End Sub

    ''' <summary>
    ''' Exports expiry dates for the single store returned by GetItemID called with no arguments; -1
    ''' means there is none and nothing is written.
    ''' </summary>
    Public Sub ExportDateScadenzaArt()

        Dim IDPV As Int32 = _PuntiVendita.GetItemID()

        If IDPV = -1 Then Exit Sub

        Using ArtDateScadenza As New Anag.Articoli.ArtDateScadenza(_DBParams)

            _SW = New StreamWriter(Path.Combine(_Path, String.Format("TPDocPV_{0}_{1:yyyyMMdd}.txt",
                                                                     _PuntiVendita.GetItemCode(IDPV),
                                                                     Date.Now.Date)),
                                                True,
                                                New UTF8Encoding(False))

            Dim Where As String = $"IDPV = {IDPV} AND " &
                                  $"FLEsportato = 0"

            Dim OrderBy As String = $"CodArt, Data"

            ' Only dates not yet exported are taken, grouped by article code and sorted by date.
            For Each IDDataScadenza As Long In ArtDateScadenza.GetItemIDs(Where, OrderBy)

                Dim DateScadenza As Anag.Articoli.ArtDateScadenza.ArtDataScadenza

                DateScadenza.ID = IDDataScadenza
                DateScadenza = ArtDateScadenza.GetItem(DateScadenza.ID)

                Me._SW.WriteLine(GetRecordArtDataScadenza(DateScadenza))

                ' Entries marked cancelled are written first and then removed, so the cancellation
                ' reaches the file before the row disappears; the others are flagged.
                If DateScadenza.Cancellato Then
                    ArtDateScadenza.DelItem(DateScadenza)
                Else
                    ' Set Esportato
                    ArtDateScadenza.SetExportFlag(DateScadenza.ID)
                End If

            Next

            _SW.Close()
            _SW.Dispose() : _SW = Nothing

        End Using

    End Sub

#Region " Costruttore/Distruttore "
    ''' <summary>
    ''' Creates the output folder if needed and opens the store list used by every export; the other
    ''' helpers are created run by run.
    ''' </summary>
    Public Sub New(ByVal DBParams As MSSqlServer.DBParams, ByVal Path As String)
        MyBase.New()

        Me._Path = Path
        Me._DBParams = DBParams

        If Not Directory.Exists(_Path) Then Directory.CreateDirectory(_Path)

        _PuntiVendita = New Anag.PuntiVendita(_DBParams)

    End Sub

#Region "Gestione distruttore"
    ' Rilevamento chiamate ridondanti

    Private disposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only the store list is released here; the per-run helpers and _SW are closed by the runs
        ' that open them.
        If Not disposedValue Then
            If disposing Then
                If _PuntiVendita IsNot Nothing Then _PuntiVendita.Dispose() : _PuntiVendita = Nothing
            End If
        End If
        ' Set after the first call so later calls do nothing.
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura nel metodo 'Dispose(disposing As Boolean)'.
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

End Class
