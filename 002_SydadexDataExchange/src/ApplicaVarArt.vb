' Pushes pending article, offer and coupon changes to the register, scale and shelf-label systems
' configured for each point of sale, then records the outcome for each item. Data is loaded into
' the VarArt, VarOff and VarCoupon datasets by the Fill methods, set by the caller through the
' properties, or extended one article at a time with AddItem. The public Execute builds two empty
' outcome tables and runs the private Execute once per selected store. For each store, the private
' Execute picks an exporter by the store's model codes and then folds the statuses found in the
' datasets into the outcome tables. Only when every store succeeds does
' ConsolidateApplyChangesResults copy those outcomes back into the three master datasets, which
' are then handed to the VarArt object to reset statuses and purge applied deletions.
Imports Sydadex.Anag.Articoli
Imports Sydadex.Base
Imports Sydadex.Settings
Imports Sydadex.[Shared]

Public Class ApplicaVarArt
    Implements IDisposable

#Region " Properties "

    ''' <summary>
    ''' Article changes dataset, with at least the tables Articolo, Articolo_CodiciCassa,
    ''' Articolo_CodiciBilancia and Articolo_PrezzoVendCluster. A caller may set it in place of
    ''' FillDSVarArt. After a fully successful Execute its rows carry the consolidated statuses.
    ''' </summary>
    Private _VarArt As DataSet
    Public Property VarArt() As DataSet
        Get
            Return _VarArt
        End Get
        Set(ByVal value As DataSet)
            _VarArt = value
        End Set
    End Property

    ''' <summary>
    ''' Offers dataset: OffertaTestata headers and OffertaDettaglio details, joined by the
    ''' TestateOff_DettaglioOff relation. Execute reloads it, together with VarArt, if either of the
    ''' two is Nothing.
    ''' </summary>
    Private _VarOff As DataSet
    Public Property VarOff() As DataSet
        Get
            Return _VarOff
        End Get
        Set(ByVal value As DataSet)
            _VarOff = value
        End Set
    End Property

    ''' <summary>
    ''' Coupons dataset with a Coupon table. Execute loads it only when it is Nothing, independently
    ''' of VarArt and VarOff.
    ''' </summary>
    Private _VarCoupon As DataSet
    Public Property VarCoupon() As DataSet
        Get
            Return _VarCoupon
        End Get
        Set(ByVal value As DataSet)
            _VarCoupon = value
        End Set
    End Property

    ''' <summary>
    ''' When it is non-empty, only these store IDs are processed, added as "IDPV IN (...)" on top of
    ''' the fixed store filter. Nothing or an empty collection means every store that passes the
    ''' fixed filter.
    ''' </summary>
    Private _SelIDsPV As ObjectModel.Collection(Of Integer)
    Public Property SelIDsPV() As ObjectModel.Collection(Of Integer)
        Get
            Return _SelIDsPV
        End Get
        Set(ByVal value As ObjectModel.Collection(Of Integer))
            _SelIDsPV = value
        End Set
    End Property

#End Region

#Region " Fields "

    ''' <summary>
    ''' The caller supplies this, and every registry object created here reuses it. Dispose leaves
    ''' it alone.
    ''' </summary>
    Private ReadOnly _DBParams As DB.SqlServer.MSSqlServer.DBParams
    Private _Config As Configurazioni
    Private _VariazioniArt As VarArt

    ''' <summary>
    ''' Folder "Bat" beside the entry assembly, which holds the batch files run after each export.
    ''' </summary>
    Private ReadOnly _strBatPath As String
    ''' <summary>
    ''' The "agg" subfolder of general setting 1. The register writers export into it, and the scale
    ''' writers build the same path themselves.
    ''' </summary>
    Private ReadOnly _strAggPath As String
    ''' <summary>
    ''' Store IDs to process. FillDSVarArt sets them, or Execute sets them lazily.
    ''' </summary>
    Private _IDsPV As ObjectModel.Collection(Of Integer)
    ''' <summary>
    ''' True only when exactly one store passes the filter. This lets the private Execute skip
    ''' copying the datasets and lets FillDSVarArt choose its load option.
    ''' </summary>
    Private _blnOnlyOnePV As Boolean = False
    ''' <summary>
    ''' Unit-of-measure lookup, loaded by the first AddItem and reused by later calls.
    ''' </summary>
    Private _dtUnitaMisura As DataTable = Nothing
    ''' <summary>
    ''' Outcome tally for articles, register codes and scale codes across all stores of one Execute
    ''' run.
    ''' </summary>
    Private _dtVarArtAppLogs As DataTable
    ''' <summary>
    ''' Outcome tally for offer headers, offer details and coupons across all stores of one Execute
    ''' run.
    ''' </summary>
    Private _dtAppOffLogs As DataTable

#End Region

#Region " Apply Logs "

    ''' <summary>
    ''' The values run Art = 1, CodArtCassa = 2, CodArtBil = 3. OffertaTestata is then set to 3
    ''' again, followed by OffertaDettaglio = 4 and Coupons = 5. Because CodArtBil and
    ''' OffertaTestata are both 3, the offer methods tag headers with CodArtBil in the offer table,
    ''' while the article methods use it for scale codes in the other table.
    ''' </summary>
    Private Enum LogRowType As Short
        Art = 1
        CodArtCassa
        CodArtBil
        OffertaTestata = 3
        OffertaDettaglio
        Coupons
    End Enum

    ''' <summary>
    ''' Recreates both tables on every Execute, so outcomes from an earlier run never mix in. Key
    ''' columns cannot hold Null, so unused key parts are filled with -1 or String.Empty: an article
    ''' row is (1, IDArt, "", -1) and an offer header row is (3, IDOfferta, -1, -1).
    ''' </summary>
    Private Sub InitApplyLogs()

        'Variazioni Articoli\CodiciCassa\Bancsheck
        _dtVarArtAppLogs = New DataTable()
        With _dtVarArtAppLogs
            .BeginInit()
            .Columns.Add(New DataColumn("CodTipo", GetType(Short)))
            .Columns.Add(New DataColumn("IDArt", GetType(Integer)))
            .Columns.Add(New DataColumn("Codice", GetType(String)))
            .Columns.Add(New DataColumn("IDBancoBil", GetType(Integer)))
            .Columns.Add(New DataColumn("CodStato", GetType(Short)))
            ' The composite key lets Rows.Find return the row already written for an item by an
            ' earlier store, so each item keeps one row however many stores report it.
            .PrimaryKey = {.Columns.Item("CodTipo"), .Columns.Item("IDArt"), .Columns.Item("Codice"), .Columns.Item("IDBancoBil")}
            .EndInit()
        End With

        'Offerte
        _dtAppOffLogs = New DataTable()
        With _dtAppOffLogs
            .BeginInit()
            .Columns.Add(New DataColumn("CodTipo", GetType(Short)))
            .Columns.Add(New DataColumn("IDOfferta", GetType(Long)))
            .Columns.Add(New DataColumn("CodTipoEntitaAnag", GetType(Short)))
            .Columns.Add(New DataColumn("IDEntitaAnag", GetType(Integer)))
            .Columns.Add(New DataColumn("CodStato", GetType(Short)))
            .PrimaryKey = {.Columns.Item("CodTipo"), .Columns.Item("IDOfferta"), .Columns.Item("CodTipoEntitaAnag"), .Columns.Item("IDEntitaAnag")}
            .EndInit()
        End With

    End Sub

    ''' <summary>
    ''' Folds the statuses found in one store's offer dataset into _dtAppOffLogs. On the first
    ''' sighting, a header keeps Attiva or DaAnnullare and any other status is logged as Errore.
    ''' Later stores can only move the row to Errore. Example: store 1 reports Attiva and a row with
    ''' Attiva is added; store 2 reports Errore and the row becomes Errore; store 3 reports Attiva
    ''' and the row stays Errore.
    ''' </summary>
    Private Sub FillApplyLogOfferteCassa(ByVal OfferteCassa As DataSet)

        With _dtAppOffLogs

            Dim oID As Long
            Dim oStato As Enumerati.OffertaTestata_Stato

            Dim oCodTipoEntitaAnag As Enumerati.OffertaDettaglio_CodTipoEntitaAnag
            Dim oIDEntitaAnag As Integer
            Dim oStatoDettOff As Enumerati.OffertaDettaglio_CodStato

            Dim OffertaRow As DataRow
            Dim logRow As DataRow

            .BeginLoadData()

            Dim dtOfferte As DataTable = OfferteCassa.Tables("OffertaTestata")
            ' Headers are read from OffertaTestata and their details through the
            ' TestateOff_DettaglioOff relation, so the dataset must carry that relation.
            For Each OffertaRow In dtOfferte.Rows

                oID = CLng(OffertaRow("IDOffertaTestata"))
                oStato = CShort(OffertaRow("CodStato"))

                ' Headers use the tag with value 3 and -1 for both detail key parts.
                ' ConsolidateApplyChangesResults selects them back with the same tag.
                logRow = .Rows.Find({LogRowType.CodArtBil.ToString("D"), oID, -1, -1})
                If logRow Is Nothing Then
                    If oStato = Enumerati.OffertaTestata_Stato.Attiva OrElse
                        oStato = Enumerati.OffertaTestata_Stato.DaAnnullare Then
                        .Rows.Add(LogRowType.CodArtBil.ToString("D"), oID, -1, -1, oStato.ToString("D"))
                    Else
                        .Rows.Add(LogRowType.CodArtBil.ToString("D"), oID, -1, -1, Enumerati.OffertaTestata_Stato.Errore.ToString("D"))
                    End If
                Else
                    ' The check on the logged value skips rows that are already Errore, since
                    ' nothing can move them back.
                    If oStato <> Enumerati.OffertaTestata_Stato.Attiva AndAlso
                        oStato <> Enumerati.OffertaTestata_Stato.DaAnnullare AndAlso
                        CShort(logRow("CodStato")) <> Enumerati.OffertaTestata_Stato.Errore Then
                        logRow("CodStato") = Enumerati.OffertaTestata_Stato.Errore.ToString("D")
                    End If
                End If

                ' Details are keyed by offer, entity type and entity ID. Here the accepted
                ' statuses are Eliminata and DaEliminare. Any other status is logged as Errore on
                ' the first sighting, or turns an existing row into Errore.
                For Each DettOffRow As DataRow In OffertaRow.GetChildRows("TestateOff_DettaglioOff")

                    oCodTipoEntitaAnag = CShort(DettOffRow("CodTipoEntitaAnag"))
                    oIDEntitaAnag = CInt(DettOffRow("IDEntitaAnag"))
                    oStatoDettOff = CShort(DettOffRow("CodStato"))

                    logRow = .Rows.Find({LogRowType.OffertaDettaglio.ToString("D"), oID, oCodTipoEntitaAnag.ToString("D"), oIDEntitaAnag})
                    If logRow Is Nothing Then
                        If oStatoDettOff = Enumerati.OffertaDettaglio_CodStato.Eliminata OrElse
                            oStatoDettOff = Enumerati.OffertaDettaglio_CodStato.DaEliminare Then
                            .Rows.Add(LogRowType.OffertaDettaglio.ToString("D"), oID, oCodTipoEntitaAnag.ToString("D"), oIDEntitaAnag, oStatoDettOff.ToString("D"))
                        Else
                            .Rows.Add(LogRowType.OffertaDettaglio.ToString("D"), oID, oCodTipoEntitaAnag.ToString("D"), oIDEntitaAnag, Enumerati.OffertaDettaglio_CodStato.Errore.ToString("D"))
                        End If
                    Else
                        If oStatoDettOff <> Enumerati.OffertaDettaglio_CodStato.Eliminata AndAlso
                            oStatoDettOff <> Enumerati.OffertaDettaglio_CodStato.DaEliminare AndAlso
                            CShort(logRow("CodStato")) <> Enumerati.OffertaDettaglio_CodStato.Errore Then
                            logRow("CodStato") = Enumerati.OffertaDettaglio_CodStato.Errore.ToString("D")
                        End If
                    End If

                Next

            Next
            dtOfferte = Nothing

            .EndLoadData()
            ' Marks the tally rows unchanged. The table is only read through Select and Find and
            ' is never saved itself.
            .AcceptChanges()

        End With

    End Sub

    ''' <summary>
    ''' Applies the same rule as offer headers, tagged Coupons (5), with the coupon ID stored in the
    ''' IDOfferta column and -1 in both entity columns. A Nothing dataset adds no rows, as happens
    ''' for register models that are called without coupons.
    ''' </summary>
    Private Sub FillApplyLogCoupon(ByVal Coupons As DataSet)

        If Coupons Is Nothing Then
            Exit Sub
        End If

        With _dtAppOffLogs

            Dim oID As Long
            Dim oStato As Enumerati.OffertaTestata_Stato
            Dim logRow As DataRow

            .BeginLoadData()

            Dim dtCoupons As DataTable = Coupons.Tables("Coupon")
            For Each CouponRow As DataRow In dtCoupons.Rows

                oID = CLng(CouponRow("IDCoupon"))
                oStato = CShort(CouponRow("CodStato"))

                logRow = .Rows.Find({LogRowType.Coupons.ToString("D"), oID, -1, -1})
                If logRow Is Nothing Then
                    If oStato = Enumerati.OffertaTestata_Stato.Attiva OrElse
                        oStato = Enumerati.OffertaTestata_Stato.DaAnnullare Then
                        .Rows.Add(LogRowType.Coupons.ToString("D"), oID, -1, -1, oStato.ToString("D"))
                    Else
                        .Rows.Add(LogRowType.Coupons.ToString("D"), oID, -1, -1, Enumerati.OffertaTestata_Stato.Errore.ToString("D"))
                    End If
                Else
                    If oStato <> Enumerati.OffertaTestata_Stato.Attiva AndAlso
                        oStato <> Enumerati.OffertaTestata_Stato.DaAnnullare AndAlso
                        CShort(logRow("CodStato")) <> Enumerati.OffertaTestata_Stato.Errore Then
                        logRow("CodStato") = Enumerati.OffertaTestata_Stato.Errore.ToString("D")
                    End If
                End If
            Next
            dtCoupons = Nothing

            .EndLoadData()
            .AcceptChanges()

        End With

    End Sub

    ''' <summary>
    ''' Folds article and register-code statuses from one store's article dataset into
    ''' _dtVarArtAppLogs. An article seen for the first time is logged as Eliminato only when its
    ''' status is Eliminato; every other status is logged as Errore. Later stores can only move the
    ''' row to Errore. Register codes are read through the Articoli_CodiciCassa relation, and
    ''' Eliminata and DaEliminare are accepted for them.
    ''' </summary>
    Private Sub FillApplyLogVarArtCasse(ByVal VarArtCassa As DataSet)
        With _dtVarArtAppLogs
            Dim oID As Integer
            Dim oRowAnagArt As DataRow
            Dim oStatoArt As Enumerati.Articolo_CodStato
            Dim oCodiceCassa As String
            Dim oStatoCodArtCassa As Enumerati.ArtCodiceCassa_Stato
            Dim logRow As DataRow

            .BeginLoadData()
            Dim dtArts As DataTable = VarArtCassa.Tables("Articolo")
            For i As Integer = 0 To dtArts.Rows.Count - 1
                oRowAnagArt = dtArts.Rows(i)
                oID = oRowAnagArt("IDArt")
                oStatoArt = CShort(oRowAnagArt("CodStato"))

                ' The article row key is (Art, IDArt, "", -1). The empty code and the -1
                ' scale-counter ID only fill the key.
                logRow = .Rows.Find({LogRowType.Art.ToString("D"), oID, String.Empty, -1})
                If logRow Is Nothing Then
                    .Rows.Add(LogRowType.Art.ToString("D"), oID, String.Empty, -1, If(oStatoArt = Enumerati.Articolo_CodStato.Eliminato, oStatoArt.ToString("D"), Enumerati.Articolo_CodStato.Errore.ToString("D")))
                Else
                    If oStatoArt <> Enumerati.Articolo_CodStato.Eliminato AndAlso
                        CShort(logRow("CodStato")) <> Enumerati.Articolo_CodStato.Errore Then
                        logRow("CodStato") = Enumerati.Articolo_CodStato.Errore.ToString("D")
                    End If
                End If

                For Each DRCodArtCassa As DataRow In oRowAnagArt.GetChildRows("Articoli_CodiciCassa")

                    oCodiceCassa = DRCodArtCassa("Codice").ToString()
                    oStatoCodArtCassa = CShort(DRCodArtCassa("CodStato"))

                    ' Register codes are keyed by article and code text, with -1 in the
                    ' scale-counter part, so the same code under two articles gets two rows.
                    logRow = .Rows.Find({LogRowType.CodArtCassa.ToString("D"), oID, oCodiceCassa, -1})
                    If logRow Is Nothing Then
                        If oStatoCodArtCassa = Enumerati.ArtCodiceCassa_Stato.Eliminata OrElse
                            oStatoCodArtCassa = Enumerati.ArtCodiceCassa_Stato.DaEliminare Then
                            .Rows.Add(LogRowType.CodArtCassa.ToString("D"), oID, oCodiceCassa, -1, oStatoCodArtCassa.ToString("D"))
                        Else
                            .Rows.Add(LogRowType.CodArtCassa.ToString("D"), oID, oCodiceCassa, -1, Enumerati.ArtCodiceCassa_Stato.Errore.ToString("D"))
                        End If
                    Else
                        If oStatoCodArtCassa <> Enumerati.ArtCodiceCassa_Stato.Eliminata AndAlso
                            oStatoCodArtCassa <> Enumerati.ArtCodiceCassa_Stato.DaEliminare AndAlso
                            CShort(logRow("CodStato")) <> Enumerati.ArtCodiceCassa_Stato.Errore Then
                            logRow("CodStato") = Enumerati.ArtCodiceCassa_Stato.Errore.ToString("D")
                        End If
                    End If

                Next

            Next
            dtArts = Nothing
            .EndLoadData()
            .AcceptChanges()

        End With
    End Sub

    ''' <summary>
    ''' Scale-code statuses, keyed by article, code and scale-counter ID, as read through the
    ''' Articoli_CodiciBilancia relation. No article row is written here. The first sighting records
    ''' whatever status the code has. A later store reporting anything other than Eliminata turns
    ''' the row into Errore, unless it already is. It is called only from the scale stage, so stores
    ''' without a scale model add nothing.
    ''' </summary>
    Private Sub FillApplyLogVarArtBil(ByVal VarArtBil As DataSet)

        With _dtVarArtAppLogs

            Dim oID As Integer
            Dim oRowAnagArt As DataRow
            Dim oCodiceBilancia As String
            Dim oIDBancoBilancia As Integer
            Dim oStatoCodArtBil As Enumerati.ArtCodiceBilancia_Stato
            Dim logRow As DataRow

            .BeginLoadData()

            Dim dtArts As DataTable = VarArtBil.Tables("Articolo")
            For i As Integer = 0 To dtArts.Rows.Count - 1
                oRowAnagArt = dtArts.Rows(i)
                oID = oRowAnagArt("IDArt")

                For Each DRCodArtBil As DataRow In oRowAnagArt.GetChildRows("Articoli_CodiciBilancia")

                    oCodiceBilancia = DRCodArtBil("Codice").ToString()
                    oIDBancoBilancia = CInt(DRCodArtBil("IDBancoBilancia"))
                    oStatoCodArtBil = CInt(DRCodArtBil("CodStato"))

                    logRow = .Rows.Find({LogRowType.CodArtBil.ToString("D"), oID, oCodiceBilancia, oIDBancoBilancia})
                    If logRow Is Nothing Then
                        .Rows.Add(LogRowType.CodArtBil.ToString("D"), oID, oCodiceBilancia, oIDBancoBilancia, oStatoCodArtBil.ToString("D"))
                    Else
                        If oStatoCodArtBil <> Enumerati.ArtCodiceBilancia_Stato.Eliminata AndAlso
                            CInt(logRow("CodStato")) <> Enumerati.ArtCodiceBilancia_Stato.Errore Then
                            logRow("CodStato") = Enumerati.ArtCodiceBilancia_Stato.Errore.ToString("D")
                        End If
                    End If

                Next

            Next
            dtArts = Nothing

            .EndLoadData()
            .AcceptChanges()

        End With

    End Sub

    ''' <summary>
    ''' Copies the tallied outcomes into the master datasets _VarArt, _VarOff and _VarCoupon, not
    ''' into the per-store copies. Every logged ID is expected to exist in the matching master
    ''' table, because the result of each Find is written to directly. Items with no tally row keep
    ''' their current status.
    ''' </summary>
    Private Sub ConsolidateApplyChangesResults()

        'Articolo i.e. Varianti
        Dim dtArts As DataTable = _VarArt.Tables("Articolo")
        Dim dtArtsCassa As DataTable = _VarArt.Tables("Articolo_CodiciCassa")
        Dim dtArtsBil As DataTable = _VarArt.Tables("Articolo_CodiciBilancia")

        Dim drVarArtAppLogs() As DataRow
        Dim drArt, drArtCassa, drArtBil As DataRow
        Dim oIDArt As Integer

        ' Only article rows (CodTipo 1) drive this loop, ordered by IDArt.
        drVarArtAppLogs = _dtVarArtAppLogs.Select(String.Format("CodTipo = {0:D}", LogRowType.Art), "IDArt")

        For Each logRow As DataRow In drVarArtAppLogs

            oIDArt = logRow("IDArt")
            drArt = dtArts.Rows.Find(oIDArt)
            drArt("CodStato") = logRow("CodStato")

            ' The register codes of an article are checked only while the article is not Errore.
            ' Example: article 10 is logged Eliminato, and its codes come back with an Errore
            ' among them. Codes are copied in turn up to the first Errore. The article then
            ' becomes Errore, the remaining codes in the selection are not copied, and the
            ' scale-code block below is skipped.
            If CShort(drArt("CodStato")) <> Enumerati.Articolo_CodStato.Errore Then

                'Controlla Dettagli Articoli\CodiciCassa
                Dim drVarArtCodCassaAppLogs() As DataRow
                drVarArtCodCassaAppLogs = _dtVarArtAppLogs.Select(String.Format("CodTipo = {0:D} AND IDArt = {1}", LogRowType.CodArtCassa, oIDArt), "IDArt")

                For Each logRowCodArtCassa As DataRow In drVarArtCodCassaAppLogs
                    ' A single-value Find means Articolo_CodiciCassa is keyed by Codice alone.
                    drArtCassa = dtArtsCassa.Rows.Find(logRowCodArtCassa("Codice").ToString())
                    drArtCassa("CodStato") = logRowCodArtCassa("CodStato")
                    If CShort(logRowCodArtCassa("CodStato")) = Enumerati.Articolo_CodStato.Errore Then
                        drArt("CodStato") = Enumerati.Articolo_CodStato.Errore.ToString("D")
                        Exit For
                    End If
                Next

            End If

            ' Scale codes are checked only if the register-code pass left the article without
            ' Errore. They are matched on the two-part key (Codice, IDBancoBil).
            If CShort(drArt("CodStato")) <> Enumerati.Articolo_CodStato.Errore Then

                'Controlla Dettagli Articoli\CodiciBilancia
                Dim drVarArtCodBilAppLogs() As DataRow
                drVarArtCodBilAppLogs = _dtVarArtAppLogs.Select(String.Format("CodTipo = {0:D} AND IDArt = {1}", LogRowType.CodArtBil, oIDArt), "IDArt")

                For Each logRowCodArtBil As DataRow In drVarArtCodBilAppLogs
                    drArtBil = dtArtsBil.Rows.Find({logRowCodArtBil("Codice"), logRowCodArtBil("IDBancoBil")})
                    drArtBil("CodStato") = logRowCodArtBil("CodStato")
                    If CShort(logRowCodArtBil("CodStato")) = Enumerati.Articolo_CodStato.Errore Then
                        drArt("CodStato") = Enumerati.Articolo_CodStato.Errore.ToString("D")
                        Exit For
                    End If
                Next

            End If

        Next

        'Offerte
        Dim dtTestateOff As DataTable = _VarOff.Tables("OffertaTestata")
        Dim dtDettaglioOff As DataTable = _VarOff.Tables("OffertaDettaglio")

        Dim drVarOffAppLogs() As DataRow
        ' Offer headers are the rows tagged with value 3, the same tag used when they were
        ' written.
        drVarOffAppLogs = _dtAppOffLogs.Select(String.Format("CodTipo = {0:D}", LogRowType.CodArtBil), "IDOfferta")

        Dim drOfferta, drDettaglioOffVar As DataRow
        Dim oIDOfferta As Long

        For Each logRow As DataRow In drVarOffAppLogs

            oIDOfferta = CLng(logRow("IDOfferta"))
            drOfferta = dtTestateOff.Rows.Find(oIDOfferta)
            drOfferta("CodStato") = logRow("CodStato")

            ' Offer details follow the same pattern: each status is copied onto the
            ' OffertaDettaglio row found by (offer, entity type, entity ID). The first Errore
            ' marks the header Errore and stops the loop.
            If CShort(drOfferta("CodStato")) <> Enumerati.OffertaTestata_Stato.Errore Then

                'Controlla Offerte\Prodotti
                Dim drVarOffProdAppLogs() As DataRow
                drVarOffProdAppLogs = _dtAppOffLogs.Select(String.Format("CodTipo = {0:D} AND IDOfferta = {1}", LogRowType.OffertaDettaglio, oIDOfferta), "IDOfferta")

                For Each logRowOffProd As DataRow In drVarOffProdAppLogs
                    drDettaglioOffVar = dtDettaglioOff.Rows.Find({oIDOfferta, logRowOffProd("CodTipoEntitaAnag"), logRowOffProd("IDEntitaAnag")})
                    drDettaglioOffVar("CodStato") = logRowOffProd("CodStato")
                    If CShort(logRowOffProd("CodStato")) = Enumerati.OffertaDettaglio_CodStato.Errore Then
                        drOfferta("CodStato") = Enumerati.OffertaTestata_Stato.Errore.ToString("D")
                        Exit For
                    End If
                Next

            End If

        Next

        'Coupons
        Dim dtCoupons As DataTable = _VarCoupon.Tables("Coupon")

        Dim drCoupAppLogs() As DataRow
        ' Coupon outcomes are read back from the IDOfferta column, where FillApplyLogCoupon stored
        ' the coupon ID. They are copied with no further checks.
        drCoupAppLogs = _dtAppOffLogs.Select(String.Format("CodTipo = {0:D}", LogRowType.Coupons), "IDOfferta")

        Dim drCoupon As DataRow
        Dim oIDCoupon As Long

        For Each logRow As DataRow In drCoupAppLogs
            oIDCoupon = CLng(logRow("IDOfferta"))
            drCoupon = dtCoupons.Rows.Find(oIDCoupon)
            drCoupon("CodStato") = logRow("CodStato")
        Next

    End Sub

#End Region

#Region " Variazioni Articoli\Offerte "

    ''' <summary>
    ''' ErrVarCasse is raised when the register stage of any store throws, and ErrVarBilance when
    ''' its scale stage throws. A failure in the label stage raises no event but still makes the run
    ''' fail.
    ''' </summary>
    Public Event ErrVarCasse()
    Public Event ErrVarBilance()

    ''' <summary>
    ''' Runs InvArt.bat from the Bat folder after a register export, with a normal, unfocused
    ''' window.
    ''' </summary>
    Private Sub EseguiInvArt()

        Dim strBatFullFileName As String = IO.Path.Combine(_strBatPath, "InvArt.bat")

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.None, $"Avvio comando applicazione variazioni '{strBatFullFileName}'", Nothing, Nothing)
        Processes.ExecExtCmd(strBatFullFileName, Nothing, AppWinStyle.NormalNoFocus, 600000, True, Nothing)

    End Sub

    ''' <summary>
    ''' Runs InvTPVar.bat, in a minimized window, after the TPVariazioni export.
    ''' </summary>
    Private Sub EseguiInvTPVar()

        Dim strBatFullFileName As String = IO.Path.Combine(_strBatPath, "InvTPVar.bat")

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.None, $"Avvio comando applicazione TPVariazioni '{strBatFullFileName}'", Nothing, Nothing)
        Processes.ExecExtCmd(strBatFullFileName, Nothing, AppWinStyle.MinimizedNoFocus, 600000, True, Nothing)

    End Sub

    ''' <summary>
    ''' Runs InvArtBil.bat after a scale export.
    ''' </summary>
    Private Sub EseguiInvArtBil()

        Dim strBatFullFileName As String = IO.Path.Combine(_strBatPath, "InvArtBil.bat")

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.None, $"Avvio comando applicazione variazioni bilance'{strBatFullFileName}'", Nothing, Nothing)
        Processes.ExecExtCmd(strBatFullFileName, Nothing, AppWinStyle.NormalNoFocus, 600000, True, Nothing)

    End Sub

    ''' <summary>
    ''' Runs InvVarEtichette.bat after a shelf-label export.
    ''' </summary>
    Private Sub EseguiInvVarEtichette()

        Dim strBatFullFileName As String = IO.Path.Combine(_strBatPath, "InvVarEtichette.bat")

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.None, $"Avvio comando applicazione variazioni etichette elettroniche '{strBatFullFileName}'", Nothing, Nothing)
        Processes.ExecExtCmd(strBatFullFileName, Nothing, AppWinStyle.NormalNoFocus, 600000, True, Nothing)

    End Sub

    ''' <summary>
    ''' Sets up the register writer with the store, the datasets and _strAggPath. Register
    ''' departments are loaded before ApplicaVarArt so that the writer already holds them when it
    ''' builds the change file. The batch runs only if the article file or the offer file exists
    ''' with a non-zero length, so a store with nothing to send launches no batch.
    ''' </summary>
    Private Sub ApplicaVarNetPos(ByVal PuntoVendita As Anag.PuntiVendita.PuntoVendita, ByVal VarArt As DataSet, ByVal Offerte As DataSet)

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.None, "Inizio generazione file variazioni Ditron NetPos.", Nothing, Nothing)

        Dim ditronNP As New Ditron_NetPos With {
            .PuntoVendita = PuntoVendita,
            .VarArt = VarArt,
            .Offerte = Offerte,
            .PathExport = _strAggPath
        }

        Using RepartiCassa As New Sydadex.Anag.RepartiCassa(_DBParams)
            ditronNP.ApplicaRepartiCassa(RepartiCassa.ItemList(Nothing, Nothing, Nothing, Nothing, Nothing))
        End Using

        ditronNP.ApplicaVarArt()

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.None, "Fine generazione file variazioni Ditron NetPos.", Nothing, Nothing)

        If (IO.File.Exists(ditronNP.VarArtFullFileName) AndAlso Not FileIO.FileSystem.GetFileInfo(ditronNP.VarArtFullFileName).Length = 0) OrElse
           (IO.File.Exists(ditronNP.OfferteFullFileName) AndAlso Not FileIO.FileSystem.GetFileInfo(ditronNP.OfferteFullFileName).Length = 0) Then
            EseguiInvArt()
        End If

    End Sub

    ''' <summary>
    ''' Follows the same steps as ApplicaVarNetPos without loading departments. The batch runs only
    ''' when one of the two output files is non-empty.
    ''' </summary>
    Private Sub ApplicaVarBelteNix(ByVal PuntoVendita As Anag.PuntiVendita.PuntoVendita, ByVal VarArt As DataSet, ByVal Offerte As DataSet)

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.None, "Inizio generazione file variazioni BelteNix.", Nothing, Nothing)

        Dim BelteNix As New BelteNix With {
            .PuntoVendita = PuntoVendita,
            .VarArt = VarArt,
            .Offerte = Offerte,
            .PathExport = _strAggPath
        }

        BelteNix.ApplicaVarArt()

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.None, "Fine generazione file variazioni BelteNix.", Nothing, Nothing)

        If (IO.File.Exists(BelteNix.VarArtFullFileName) AndAlso Not FileIO.FileSystem.GetFileInfo(BelteNix.VarArtFullFileName).Length = 0) OrElse
           (IO.File.Exists(BelteNix.OfferteFullFileName) AndAlso Not FileIO.FileSystem.GetFileInfo(BelteNix.OfferteFullFileName).Length = 0) Then
            EseguiInvArt()
        End If

    End Sub

    ''' <summary>
    ''' Writes the changes straight into a separate SQL Server database, and runs no batch
    ''' afterwards. The connection comes from general setting 49, read as
    ''' "server|database|user|password" split on '|'; the fourth part goes through Stringhe.Decode
    ''' before use. A value with fewer than four parts throws IndexOutOfRangeException, which the
    ''' register-stage handler in Execute catches.
    ''' </summary>
    Private Sub ApplicaVarIlConto(ByVal PuntoVendita As Anag.PuntiVendita.PuntoVendita, ByVal VarArt As DataSet, ByVal Offerte As DataSet)

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.None, "Inizio scrittura variazioni nel DB de Il Conto.", Nothing, Nothing)

        Dim OIlConto As New IlConto With {
            .PuntoVendita = PuntoVendita,
            .VarArt = VarArt,
            .Offerte = Offerte
        }

        Dim CfgItems() As String

        CfgItems = _Config.GetValString(Configurazioni.TipoConf.Generale, 49).Split("|"c)

        OIlConto.DBParams = New DB.SqlServer.MSSqlServer.DBParams() With {
                .DBServer = CfgItems(0),
                .DBName = CfgItems(1),
                .DBUserName = CfgItems(2),
                .DBUserPwd = Stringhe.Decode(CfgItems(3), "<DECODE_KEY>")
            }

        Using RepartiCassa As New Anag.RepartiCassa(_DBParams)
            OIlConto.ApplicaRepartiCassa(RepartiCassa.ItemList(Nothing, Nothing, Nothing, Nothing, Nothing))
        End Using
        Using HReparti As New Sydadex.Anag.HoReCaReparti(_DBParams)
            ' Department and preparation-center lists are limited to this store and ordered by
            ' Codice. Register departments are loaded unfiltered.
            OIlConto.ApplicaHoReCaReparti(HReparti.ItemList(Nothing, $"IDPV = {PuntoVendita.ID}", "Codice", Nothing, Nothing))
        End Using
        Using CPrep As New Sydadex.Anag.HoReCaCentriPrep(_DBParams)
            OIlConto.ApplicaHoReCaCentriPreparazione(CPrep.ItemList(Nothing, $"IDPV = {PuntoVendita.ID}", "Codice"))
        End Using
        OIlConto.ApplicaVarArt()

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.None, "Fine scrittura variazioni nel DB de Il Conto.", Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' This is the only register path besides TPVariazioni that also receives coupons.
    ''' EnableAlternativePrices comes from setting (40, 2), defaulting to False. The batch always
    ''' runs, whatever was produced.
    ''' </summary>
    Private Sub ApplicaVarSysEVO(ByVal PuntoVendita As Anag.PuntiVendita.PuntoVendita, ByVal VarArt As DataSet, ByVal Offerte As DataSet, ByVal Coupons As DataSet)

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.None, "Inizio scrittura variazioni\offerte su DB System.", Nothing, Nothing)

        Dim Sys As New SysEVO With {
            .PuntoVendita = PuntoVendita,
            .VarArt = VarArt,
            .Offerte = Offerte,
            .Coupons = Coupons,
            .EnableAlternativePrices = _Config.GetValBoolean(40, 2, False),
            .PathExport = _strAggPath
        }

        Using RepartiCassa As New Anag.RepartiCassa(_DBParams)
            Sys.ApplicaRepartiCassa(RepartiCassa.ItemList(Nothing, Nothing, Nothing, Nothing, Nothing))
        End Using
        Sys.ApplicaVarArt()

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.None, "Fine scrittura variazioni\offerte su DB System.", Nothing, Nothing)

        EseguiInvArt()

    End Sub

    ''' <summary>
    ''' Same as ApplicaVarSysEVO but without coupons and without an export path. The batch still
    ''' runs every time.
    ''' </summary>
    Private Sub ApplicaVarSysEVOSQLite(ByVal PuntoVendita As Anag.PuntiVendita.PuntoVendita, ByVal VarArt As DataSet, ByVal Offerte As DataSet)

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.None, "Inizio scrittura variazioni\offerte su DB System (SQLite).", Nothing, Nothing)

        Dim Sys As New SysEVOSQLite With {
            .PuntoVendita = PuntoVendita,
            .VarArt = VarArt,
            .Offerte = Offerte,
            .EnableAlternativePrices = _Config.GetValBoolean(40, 2, False)
        }

        Using RepartiCassa As New Anag.RepartiCassa(_DBParams)
            Sys.ApplicaRepartiCassa(RepartiCassa.ItemList(Nothing, Nothing, Nothing, Nothing, Nothing))
        End Using
        Sys.ApplicaVarArt()

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.None, "Fine scrittura variazioni\offerte su DB System (SQLite).", Nothing, Nothing)

        EseguiInvArt()

    End Sub

    ''' <summary>
    ''' No departments are loaded for this writer, and InvArt.bat runs unconditionally after the
    ''' export.
    ''' </summary>
    Private Sub ApplicaVarWincorUGalaxy(ByVal PuntoVendita As Anag.PuntiVendita.PuntoVendita, ByVal VarArt As DataSet, ByVal Offerte As DataSet)

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.None, "Inizio generazione file variazioni Wincor Ugalaxy.", Nothing, Nothing)

        Dim Wincor As New Wincor_Ugalaxy With {
            .PuntoVendita = PuntoVendita,
            .VarArt = VarArt,
            .Offerte = Offerte,
            .PathExport = _strAggPath
        }

        Wincor.ApplicaVarArt()

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.None, "Fine generazione file variazioni Wincor Ugalaxy.", Nothing, Nothing)

        EseguiInvArt()

    End Sub

    ''' <summary>
    ''' Export path from general setting 28. Excluded department IDs come from general setting 50
    ''' split on '|'. Secondary registry data comes from the VarArt object. Unlike the other
    ''' register paths, it finishes with InvTPVar.bat.
    ''' </summary>
    Private Sub ApplicaVarTPVariazioni(ByVal PuntoVendita As Anag.PuntiVendita.PuntoVendita, ByVal VarArt As DataSet, ByVal VarOfferte As DataSet, ByVal VarCoupons As DataSet)

        Dim Galaxy As New ExportTPVariazioni(_DBParams) With {
            .PuntoVendita = PuntoVendita,
            .VarArt = VarArt,
            .VarOfferte = VarOfferte,
            .VarCoupons = VarCoupons,
            .VarAnagArtSecondarie = _VariazioniArt.GetDSAnagArtSecondarie(Nothing),
            .PathExport = _Config.GetValString(Configurazioni.TipoConf.Generale, 28),
            .IDsRepartiEsclusi = CStr(_Config.GetValString(Configurazioni.TipoConf.Generale, 50)).Split("|"c)
        }
        Galaxy.Execute()

        EseguiInvTPVar()

    End Sub


    ''' <summary>
    ''' The scale writers take the article copy, the offer copy and the store's price cluster, and
    ''' export into general setting 1 plus "agg". This one always runs InvArtBil.bat; the next two
    ''' run it only if their output file is non-empty.
    ''' </summary>
    Private Sub ApplicaVarMettlerWinShop(ByVal IDClusterPrezzi As Integer, ByVal dsVariazioniArtCassa As DataSet, ByVal OfferteBilance As DataSet)

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.None, "Inizio generazione file variazioni Mettler WinShop.", Nothing, Nothing)

        Dim WinShop As New Mettler_WinShop(dsVariazioniArtCassa, OfferteBilance, IDClusterPrezzi)
        WinShop.SetPathExport(IO.Path.Combine(_Config.GetValString(Configurazioni.TipoConf.Generale, 1), "agg"))
        WinShop.ApplicaVarArticolo()

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.None, "Fine generazione file variazioni Mettler WinShop.", Nothing, Nothing)

        EseguiInvArtBil()

    End Sub

    Private Sub ApplicaVarOmega(ByVal IDClusterPrezzi As Integer, ByVal dsVariazioniArtCassa As DataSet, ByVal OfferteBilance As DataSet)

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.None, "Inizio generazione file variazioni Omega.", Nothing, Nothing)

        Dim Omega As New Omega(dsVariazioniArtCassa, OfferteBilance, IDClusterPrezzi)
        Omega.SetPathExport(IO.Path.Combine(_Config.GetValString(Configurazioni.TipoConf.Generale, 1), "agg"))
        Omega.ApplicaVarArticolo()

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.None, "Fine generazione file variazioni Omega.", Nothing, Nothing)

        If (IO.File.Exists(Omega.VarArtFullFileName) AndAlso Not FileIO.FileSystem.GetFileInfo(Omega.VarArtFullFileName).Length = 0) Then
            EseguiInvArtBil()
        End If
        Omega = Nothing

    End Sub

    Private Sub ApplicaVarWinSWGX(ByVal IDClusterPrezzi As Integer, ByVal dsVariazioniArtCassa As DataSet, ByVal OfferteBilance As DataSet)

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.None, "Inizio generazione file variazioni WinSWGX.", Nothing, Nothing)

        Dim SWGX As New Bizerba_WinSWGX(dsVariazioniArtCassa, OfferteBilance, IDClusterPrezzi)
        SWGX.SetPathExport(IO.Path.Combine(_Config.GetValString(Configurazioni.TipoConf.Generale, 1), "agg"))
        SWGX.ApplicaVarArticolo()

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.None, "Fine generazione file variazioni WinSWGX.", Nothing, Nothing)

        If (IO.File.Exists(SWGX.VarpFullFileName) AndAlso Not FileIO.FileSystem.GetFileInfo(SWGX.VarpFullFileName).Length = 0) Then
            EseguiInvArtBil()
        End If
        SWGX = Nothing

    End Sub

    ''' <summary>
    ''' The label writer takes the article and offer copies, the store ID and the price cluster.
    ''' InvVarEtichette.bat always follows.
    ''' </summary>
    Private Sub ApplicaVarTeldarioProfimax(ByVal IDPV As Integer, ByVal IDClusterPrezzi As Integer, ByVal VarArt As DataSet, ByVal Offerte As DataSet)

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.None, "Inizio generazione file variazioni Teldario Profimax.", Nothing, Nothing)

        Dim Teldario As New TeldarioProfimax(VarArt, Offerte, IDPV, IDClusterPrezzi)
        Teldario.ApplicaVarArticolo()

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.None, "Fine generazione file variazioni Teldario Profimax.", Nothing, Nothing)

        EseguiInvVarEtichette()

    End Sub

    Private Sub ApplicaVarTeldarioProfimaxPers1(ByVal IDPV As Integer, ByVal IDClusterPrezzi As Integer, ByVal VarArt As DataSet, ByVal Offerte As DataSet)

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.None, "Inizio generazione file variazioni Teldario Profimax (Personalizzazione 1).", Nothing, Nothing)

        ' Same as ApplicaVarTeldarioProfimax, with CodPersonalizzazione set to 1 on the writer.
        Dim Teldario As New TeldarioProfimax(VarArt, Offerte, IDPV, IDClusterPrezzi) With {.CodPersonalizzazione = 1}
        Teldario.ApplicaVarArticolo()

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.None, "Fine generazione file variazioni Teldario Profimax (Personalizzazione 1).", Nothing, Nothing)

        EseguiInvVarEtichette()

    End Sub

    ''' <summary>
    ''' Moves every Attiva offer in _VarOff that names the article, or the article's group, to
    ''' AttivaVariata, so that re-queuing an article also re-sends its running offers. Offers in any
    ''' other status are left as they are. An IDGruppoArt of -1 means no group is checked. _VarOff
    ''' must already be loaded.
    ''' </summary>
    Private Sub SetStatoOfferta(IDArt As Integer, IDGruppoArt As Integer)

        Dim drOfferta As DataRow
        Dim strSearchExpr As String
        Dim drDettaglioOffVar() As DataRow
        Dim oIDOfferta As Integer

        strSearchExpr = $"IDEntitaAnag = {IDArt} AND CodTipoEntitaAnag = {Enumerati.OffertaDettaglio_CodTipoEntitaAnag.Articolo.ToString("D")}"
        drDettaglioOffVar = _VarOff.Tables("OffertaDettaglio").[Select](strSearchExpr)

        For Each drDettOff As DataRow In drDettaglioOffVar

            oIDOfferta = drDettOff("IDOffertaTestata")
            drOfferta = _VarOff.Tables("OffertaTestata").Rows.Find(oIDOfferta)
            If CShort(drOfferta("CodStato")) = Enumerati.OffertaTestata_Stato.Attiva Then
                Log.WriteLog(Log.LevelType.Notice, Log.LoggerType.None, $"Segnata offerta ID '{oIDOfferta}' come Attiva Variata a seguito accodamento variazione articolo.", Nothing, Nothing)
                drOfferta("CodStato") = Enumerati.OffertaTestata_Stato.AttivaVariata.ToString("D")
            End If

        Next

        'Verifica eventuale Offerta Attiva su Gruppo di riferimento
        If IDGruppoArt <> -1 Then

            strSearchExpr = $"IDEntitaAnag = {IDGruppoArt} AND CodTipoEntitaAnag = {Enumerati.OffertaDettaglio_CodTipoEntitaAnag.GruppoMerceologico.ToString("D")}"
            Dim drDettaglioOffGrpVar() As DataRow = _VarOff.Tables("OffertaDettaglio").[Select](strSearchExpr)

            For Each drDettOff As DataRow In drDettaglioOffGrpVar

                oIDOfferta = drDettOff("IDOffertaTestata")
                drOfferta = _VarOff.Tables("OffertaTestata").Rows.Find(oIDOfferta)
                If CShort(drOfferta("CodStato")) = Enumerati.OffertaTestata_Stato.Attiva Then
                    Log.WriteLog(Log.LevelType.Notice, Log.LoggerType.None, $"Segnata offerta ID '{oIDOfferta}' come Attiva Variata a seguito accodamento variazione articolo di un gruppo articoli.", Nothing, Nothing)
                    drOfferta("CodStato") = Enumerati.OffertaTestata_Stato.AttivaVariata.ToString("D")
                End If

            Next

        End If

    End Sub

    ''' <summary>
    ''' Chooses the stores and loads the pending article changes (status DaVariare). The fixed
    ''' filter keeps stores whose Codice is not 0 and whose FLMagEsterno is 0.
    ''' </summary>
    Public Sub FillDSVarArt()

        Using PuntiVendita As New Anag.PuntiVendita(_DBParams)

            Dim strWhereCond As String = "Codice <> 0 AND FLMagEsterno = 0"
            If _SelIDsPV IsNot Nothing AndAlso _SelIDsPV.Count <> 0 Then
                strWhereCond &= $" AND IDPV IN ({String.Join(",", _SelIDsPV)})"
            End If

            _IDsPV = PuntiVendita.GetItemIDs(strWhereCond, Nothing, 0)
            _blnOnlyOnePV = _IDsPV.Count.Equals(1)

            If _blnOnlyOnePV Then
                Dim CodModelliCasse() As String = {Enumerati.PuntoVendita_CodModelloCasse.ExportEsterno.ToString("D"), Enumerati.PuntoVendita_CodModelloCasse.TPVariazioni.ToString("D")}
                ' With a single store, the second argument is True only if that store's register
                ' model code is ExportEsterno or TPVariazioni. Array.IndexOf returns 0 or 1 for
                ' those and -1 for any other model, which gives False. Exit Sub inside Using still
                ' disposes PuntiVendita.
                _VarArt = _VariazioniArt.GetDSVarArt(Enumerati.Articolo_CodStato.DaVariare, Not Array.IndexOf(CodModelliCasse, PuntiVendita.GetCodModelloCasse(_IDsPV(0)).ToString("D")) = -1)
                Exit Sub
            End If

            ' With several stores, or none, the argument is always True.
            _VarArt = _VariazioniArt.GetDSVarArt(Enumerati.Articolo_CodStato.DaVariare, True)

        End Using

    End Sub

    Public Sub FillDSOff()
        _VarOff = _VariazioniArt.GetDSOffApplicare()
    End Sub

    Public Sub FillDSCoupons()
        _VarCoupon = _VariazioniArt.GetDSCouponApplicare()
    End Sub

    ''' <summary>
    ''' Appends one article and its detail rows to _VarArt, so _VarArt must be loaded first. Detail
    ''' rows are read from the database by IDArt and copied with ImportRow. The supplier tables are
    ''' filled only when _VarArt contains them. The article is then set to DaVarExPos, and its
    ''' active offers are flagged through SetStatoOfferta.
    ''' </summary>
    Public Sub AddItem(ByVal Articolo As Sydadex.Anag.Articoli.Articoli.Articolo)

        If _dtUnitaMisura Is Nothing Then
            Using UnitaMisura As New Sydadex.Anag.UnitaMisura(_DBParams)
                Dim ColNames() As String = {"IDUnitaMisura", "Codice", "Sigla"}
                _dtUnitaMisura = UnitaMisura.ItemList(ColNames, Nothing, Nothing, Nothing, Nothing)
            End Using
        End If

        Dim drArt As DataRow = _VarArt.Tables("Articolo").NewRow
        Articoli.Item2DataRow(Articolo, drArt, _dtUnitaMisura)

        _VarArt.Tables("Articolo").Rows.Add(drArt)
        Log.WriteLog(Log.LevelType.Notice, Log.LoggerType.None, $"Accodata variazione articolo ID '{Articolo.ID}'", Nothing, Nothing)

        'Carica Dettagli Articoli
        Dim strWhereCond As String
        Dim dtDettArt As DataTable
        Dim dtVarDettArt As DataTable

        Using Articoli As New Sydadex.Anag.Articoli.Articoli(_DBParams)

            Using ArtCodiciCassa As New Sydadex.Anag.Articoli.ArtCodiciCassa(_DBParams),
                ArtCodiciBilancia As New Sydadex.Anag.Articoli.ArtCodiciBilancia(_DBParams),
                ArtPrezziVendCluster As New Sydadex.Anag.Articoli.ArtPrezziVendCluster(_DBParams),
                ArtForn As New Sydadex.Anag.Articoli.ArticoliForn(_DBParams),
                ArticoliFornPV As New Sydadex.Anag.Articoli.ArticoliFornPV(_DBParams),
                ArtFornPrezziListino As New Sydadex.Anag.Articoli.ArtFornPrezziListino(_DBParams)

                'Articoli_CodiciCassa
                strWhereCond = $"IDArt = {Articolo.ID}"
                dtDettArt = ArtCodiciCassa.ItemList(Nothing, strWhereCond, Nothing, Nothing, Nothing)
                dtVarDettArt = _VarArt.Tables("Articolo_CodiciCassa")
                For Each rw As DataRow In dtDettArt.Rows
                    dtVarDettArt.ImportRow(rw)
                Next
                dtVarDettArt = Nothing

                'Articoli_CodiciBilancia
                dtDettArt = ArtCodiciBilancia.ItemList(Nothing, strWhereCond, Nothing, Nothing, Nothing)
                dtVarDettArt = _VarArt.Tables("Articolo_CodiciBilancia")
                For Each rw As DataRow In dtDettArt.Rows
                    dtVarDettArt.ImportRow(rw)
                Next
                dtVarDettArt = Nothing

                'Articoli_PrezziVend_Cluster
                dtDettArt = ArtPrezziVendCluster.ItemList(Nothing, strWhereCond, Nothing, Nothing, Nothing)
                dtVarDettArt = _VarArt.Tables("Articolo_PrezzoVendCluster")
                For Each rw As DataRow In dtDettArt.Rows
                    dtVarDettArt.ImportRow(rw)
                Next
                dtVarDettArt = Nothing

                If _VarArt.Tables("Fornitore_Articoli") IsNot Nothing Then
                    dtDettArt = ArtForn.ItemList(Nothing, strWhereCond, Nothing, Nothing, Nothing)
                    dtVarDettArt = _VarArt.Tables("Fornitore_Articoli")
                    For Each rw As DataRow In dtDettArt.Rows
                        dtVarDettArt.ImportRow(rw)
                    Next
                    dtVarDettArt = Nothing
                End If

                If _VarArt.Tables("Fornitore_PuntoVendita_Articoli") IsNot Nothing Then
                    dtDettArt = ArticoliFornPV.ItemList(Nothing, strWhereCond, Nothing, Nothing, Nothing)
                    dtVarDettArt = _VarArt.Tables("Fornitore_PuntoVendita_Articoli")
                    For Each rw As DataRow In dtDettArt.Rows
                        dtVarDettArt.ImportRow(rw)
                    Next
                    dtVarDettArt = Nothing
                End If

                If _VarArt.Tables("Fornitore_Articoli_PrezziListino") IsNot Nothing Then
                    ' Esporto solamente i prezzi a partire da almeno 180 giorni indietro
                    strWhereCond &= $" AND DataInizioValidita >= '{Now.Date.AddDays(-180):yyyyMMdd}'"
                    dtDettArt = ArtFornPrezziListino.ItemList(Nothing, strWhereCond, Nothing, Nothing, Nothing)
                    dtVarDettArt = _VarArt.Tables("Fornitore_Articoli_PrezziListino")
                    For Each rw As DataRow In dtDettArt.Rows
                        dtVarDettArt.ImportRow(rw)
                    Next
                    dtVarDettArt = Nothing
                End If
                ' The status change is written only after all detail rows have been copied into
                ' _VarArt.
                Articoli.SetArtStatus(Articolo.ID, Enumerati.Articolo_CodStato.DaVarExPos, False)

                'Verifica eventuale Offerta Attiva su Articolo di riferimento
                SetStatoOfferta(Articolo.ID, Articolo.IDGruppoArt)

            End Using

        End Using

    End Sub

    ''' <summary>
    ''' Runs the register, scale and label stages for one store. Each stage has its own Try, so a
    ''' failure in one does not stop the others. The return value is False if any stage threw.
    ''' </summary>
    Private Function Execute(ByVal PV As Sydadex.Anag.PuntiVendita.PuntoVendita, ByVal OnlyOnePV As Boolean) As Boolean

        Dim blnSuccess As Boolean = True
        Dim dsVariazioniArt, dsVariazioniOff As DataSet
        Dim dsVariazioniCoupon As DataSet
        Dim dsVariazioniArtBil, dsVariazioniOffBil As DataSet
        Dim dsVariazioniArtEti, dsVariazioniOffEti As DataSet
        Dim dsVariazioniArtCassa As DataSet

        'Se è previsto solamente un PV con entrambi i Nos, utilizza direttamente i dataset, senza clonarli.
        If OnlyOnePV AndAlso
            PV.CodModelloBilance = Enumerati.PuntoVendita_CodModelloBilance.Nessuno AndAlso
            PV.CodModelloEtichette = Enumerati.PuntoVendita_CodModelloEtichette.Nessuno Then

            dsVariazioniArt = _VarArt
            dsVariazioniOff = _VarOff
            dsVariazioniCoupon = _VarCoupon

        Else

            'Crea Dataset di lavoro ulteriori
            dsVariazioniArt = _VarArt.Copy
            dsVariazioniOff = _VarOff.Copy
            dsVariazioniCoupon = _VarCoupon.Copy

        End If

        If PV.CodModelloBilance <> Enumerati.PuntoVendita_CodModelloBilance.Nessuno Then

            ' Scale copies are taken from the masters, not from the register copies, so the scale
            ' stage never sees register-stage statuses.
            dsVariazioniArtBil = _VarArt.Copy
            dsVariazioniOffBil = _VarOff.Copy

        Else

            dsVariazioniArtBil = Nothing
            dsVariazioniOffBil = Nothing

        End If

        If PV.CodModelloEtichette <> Enumerati.PuntoVendita_CodModelloEtichette.Nessuno Then

            dsVariazioniArtEti = _VarArt.Copy()
            dsVariazioniOffEti = _VarOff.Copy()

        Else

            ' When there is no label model, the label Select Case matches nothing and these
            ' datasets go unused.
            dsVariazioniOffEti = Nothing

        End If

        'Controlla se bisogna generare il Libro Ingredienti DSG\Zoe prima di creare il Dataset per le variazioni Bilance
        Dim intExportLibroIngredientiDSG As Integer = _Config.GetValInt32(Configurazioni.TipoConf.Generale, 52)
        ' Any non-zero value of general setting 52 makes the extra copy. The ingredient book
        ' itself is built only when the value is exactly 1 and the store has a scale model.
        If intExportLibroIngredientiDSG <> 0 Then
            dsVariazioniArtCassa = _VarArt.Copy()
        Else
            dsVariazioniArtCassa = Nothing
        End If

        'Applicazione Variazioni Articoli e Offerte su NOS Cassa
        Try

            ' A model with no matching Case exports nothing. The register logs below are still
            ' filled from the unchanged copies.
            Select Case PV.CodModelloCasse
                Case Enumerati.PuntoVendita_CodModelloCasse.TPVariazioni
                    ApplicaVarTPVariazioni(PV, dsVariazioniArt, dsVariazioniOff, dsVariazioniCoupon)
                Case Enumerati.PuntoVendita_CodModelloCasse.WincorEveo
                    ApplicaVarWincorUGalaxy(PV, dsVariazioniArt, dsVariazioniOff)
                Case Enumerati.PuntoVendita_CodModelloCasse.SysEvo
                    ApplicaVarSysEVO(PV, dsVariazioniArt, dsVariazioniOff, dsVariazioniCoupon)
                Case Enumerati.PuntoVendita_CodModelloCasse.SysEvoSQLite
                    ApplicaVarSysEVOSQLite(PV, dsVariazioniArt, dsVariazioniOff)
                Case Enumerati.PuntoVendita_CodModelloCasse.NetPos
                    ApplicaVarNetPos(PV, dsVariazioniArt, dsVariazioniOff)
                Case Enumerati.PuntoVendita_CodModelloCasse.BelteNix
                    ApplicaVarBelteNix(PV, dsVariazioniArt, dsVariazioniOff)
                Case Enumerati.PuntoVendita_CodModelloCasse.IlConto
                    ApplicaVarIlConto(PV, dsVariazioniArt, dsVariazioniOff)
            End Select

            ' The logs are filled unless the store has the one register model named here and no
            ' scale model.
            If PV.CodModelloCasse <> Enumerati.PuntoVendita_CodModelloCasse.WincorEveoMTTP OrElse
            PV.CodModelloBilance <> Enumerati.PuntoVendita_CodModelloBilance.Nessuno Then
                FillApplyLogVarArtCasse(dsVariazioniArt)
                FillApplyLogOfferteCassa(dsVariazioniOff)
                FillApplyLogCoupon(dsVariazioniCoupon)
            End If

            ' Records a VarArtVarOff flow entry for the store, stamped now. This happens only if
            ' the export and the log filling did not throw.
            Using LogFlusso As New LogFlussi(_DBParams)
                With LogFlusso
                    Dim VarArtVarOff As New LogFlussi.LogFlusso
                    With VarArtVarOff
                        .IDPV = PV.ID
                        .CodTipo = LogFlussi.Tipo.VarArtVarOff
                        .Data = Now
                        .DataFlusso = #1/1/1900#
                    End With
                    .AddItem(VarArtVarOff)
                End With
            End Using

        Catch ex As Exception
            Log.WriteLog(Log.LevelType.Err, Log.LoggerType.Db, Nothing, ex, Nothing)
            Log.WriteLog(Log.LevelType.Err, Log.LoggerType.None, ex.Message, Nothing, Nothing)
            blnSuccess = False
            RaiseEvent ErrVarCasse()
        End Try

        'Applicazione Variazioni Articoli e Offerte su NOS Bilance
        Try

            If PV.CodModelloBilance <> Enumerati.PuntoVendita_CodModelloBilance.Nessuno Then

                Select Case PV.CodModelloBilance
                    Case Enumerati.PuntoVendita_CodModelloBilance.MettlerWinShop
                        ApplicaVarMettlerWinShop(PV.IDClusterPrezzi, dsVariazioniArtBil, dsVariazioniOffBil)
                    Case Enumerati.PuntoVendita_CodModelloBilance.Omega
                        ApplicaVarOmega(PV.IDClusterPrezzi, dsVariazioniArtBil, dsVariazioniOffBil)
                    Case Enumerati.PuntoVendita_CodModelloBilance.Bizerba_WinSWGX, Enumerati.PuntoVendita_CodModelloBilance.Bizerba_WinSWGX4
                        ApplicaVarWinSWGX(PV.IDClusterPrezzi, dsVariazioniArtBil, dsVariazioniOffBil)
                End Select

                If intExportLibroIngredientiDSG = 1 Then
                    Dim OLibroIngredientiDSG As New LibroIngredientiDSG(dsVariazioniArtCassa)
                    ' General setting 53 must parse as a Short. If it does not, the exception
                    ' lands in this stage's handler and raises ErrVarBilance.
                    OLibroIngredientiDSG.CodDitta = Short.Parse(_Config.GetValString(Configurazioni.TipoConf.Generale, 53))
                    OLibroIngredientiDSG.Execute()
                End If

                ' Filled after the scale export, so the tally reflects what the writer left in the
                ' scale copy.
                FillApplyLogVarArtBil(dsVariazioniArtBil)

            End If

        Catch ex As Exception
            Log.WriteLog(Log.LevelType.Err, Log.LoggerType.Db, Nothing, ex, Nothing)
            Log.WriteLog(Log.LevelType.Err, Log.LoggerType.None, ex.Message, Nothing, Nothing)
            blnSuccess = False
            RaiseEvent ErrVarBilance()
        End Try

        'Applicazione Variazioni Offerte su NOS Etichette
        Try

            Select Case PV.CodModelloEtichette
                Case Enumerati.PuntoVendita_CodModelloEtichette.TeldarioProfimax
                    ApplicaVarTeldarioProfimax(PV.ID, PV.IDClusterPrezzi, dsVariazioniArtEti, dsVariazioniOffEti)
                Case Enumerati.PuntoVendita_CodModelloEtichette.TeldarioProfimaxParam1
                    ApplicaVarTeldarioProfimaxPers1(PV.ID, PV.IDClusterPrezzi, dsVariazioniArtEti, dsVariazioniOffEti)
            End Select

        Catch ex As Exception
            Log.WriteLog(Log.LevelType.Err, Log.LoggerType.Db, Nothing, ex, Nothing)
            Log.WriteLog(Log.LevelType.Err, Log.LoggerType.None, ex.Message, Nothing, Nothing)
            blnSuccess = False
        End Try

        Return blnSuccess

    End Function

    ''' <summary>
    ''' Loads any missing datasets, resets the tallies and processes every selected store. Results
    ''' are consolidated and the stored statuses reset only when every store succeeded; otherwise
    ''' the masters are left unconsolidated for a later run.
    ''' </summary>
    Public Sub Execute()

        ' If either of the two is missing, both are reloaded, replacing whichever one the caller
        ' had set.
        If _VarArt Is Nothing OrElse _VarOff Is Nothing Then
            FillDSVarArt()
            FillDSOff()
        End If
        If _VarCoupon Is Nothing Then
            FillDSCoupons()
        End If

        InitApplyLogs()

        Dim blnSuccess As Boolean = True
        Using PuntiVendita As New Anag.PuntiVendita(_DBParams)

            ' _IDsPV is normally set by FillDSVarArt. If a caller supplies VarArt and VarOff through
            ' the properties without calling FillDSVarArt, the store list is loaded here with the same filter.
            If _IDsPV Is Nothing Then
                Dim strWhereCond As String = "Codice <> 0 AND FLMagEsterno = 0"
                If _SelIDsPV IsNot Nothing AndAlso _SelIDsPV.Count <> 0 Then
                    strWhereCond &= $" AND IDPV IN ({String.Join(",", _SelIDsPV)})"
                End If
                _IDsPV = PuntiVendita.GetItemIDs(strWhereCond, Nothing, 0)
                _blnOnlyOnePV = _IDsPV.Count.Equals(1)
            End If
            For i As Integer = 0 To _IDsPV.Count - 1
                ' Uses And rather than AndAlso, so every store is still processed after one fails.
                ' Example: results True, False, True give False overall, with all three stores
                ' attempted.
                blnSuccess = blnSuccess And Execute(PuntiVendita.GetItem(_IDsPV(i)), _blnOnlyOnePV)
            Next

        End Using

        'Logica di aggregazione dei risultati delle applicazioni sulle varie NOS(Casse, Bilance, Etichette)
        If blnSuccess Then
            ' The reset calls depend on the statuses that this consolidation has just written into
            ' the masters, so it must run first.
            ConsolidateApplyChangesResults()
            _VariazioniArt.ResetCodStatoVarArt(_VarArt)
            _VariazioniArt.ResetStatoOfferta(_VarOff, _VarCoupon)
            _VariazioniArt.EliminaCancellazioniApplicate()
        End If

    End Sub

#End Region

#Region " .ctor "

    ''' <summary>
    ''' Reads configuration once to derive the batch and export folders, and creates the VarArt
    ''' helper used by the Fill methods and the final reset. All of these share the caller's
    ''' DBParams.
    ''' </summary>
    Public Sub New(ByVal DBParams As DB.SqlServer.MSSqlServer.DBParams)

        _DBParams = DBParams

        _Config = New Configurazioni(_DBParams)
        _strBatPath = IO.Path.Combine(New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetEntryAssembly()).DirectoryPath, "Bat")
        _strAggPath = IO.Path.Combine(_Config.GetValString(Configurazioni.TipoConf.Generale, 1), "agg")

        _VariazioniArt = New VarArt(_DBParams)

    End Sub

#End Region

#Region " IDisposable "

    Private disposedValue As Boolean

    'IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)

        If Not disposedValue Then
            If disposing Then
                ' Metti qui il codice per liberare le risorse gestite in modo esplicito (oggetti gestiti)
                If _Config IsNot Nothing Then
                    _Config.Dispose()
                    _Config = Nothing
                End If
                If _VariazioniArt IsNot Nothing Then
                    _VariazioniArt.Dispose()
                    _VariazioniArt = Nothing
                End If
                If _dtUnitaMisura IsNot Nothing Then
                    _dtUnitaMisura.Dispose()
                    _dtUnitaMisura = Nothing
                End If
            End If
        End If

        disposedValue = True

    End Sub

    ''' <summary>
    ''' Runs Dispose(True) and suppresses finalization.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
