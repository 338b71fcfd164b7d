' Imports the supplier's variation file and its order-info files into the article master data:
' articles, till codes, scale codes, the supplier-article link, purchase prices, and current or
' future sale prices. GALROTEC_Variazioni fills class-level state first: the till-code, price,
' label and scale DataTables and the default IDs for department, label layouts, VAT rate and the
' PZ/KG units. It then calls GALROTEC_Articolo or GALROTEC_Offerte for each record, and those
' methods read that state, so they need GALROTEC_Variazioni to run first. GALROTEC_AnagTerm is
' separate: it reads fixed-position "ART*." files from the Term folder to update orderability and
' carton sizes, then hands each file to SevenZipCompress.
Imports System.IO
Imports Sydadex.Anag
Imports Sydadex.Base.Enumerati
Imports Sydadex.Base.Enumerati.Articolo_TipoArtForn
Imports Sydadex.Contabilita.Documenti
Imports Sydadex.Shared
Imports Sydadex.Shared.MathFunctions
Imports Sydadex.Shared.SevenZipCompress
Imports Utility_DB
Imports Utility_String.CString

Partial Public Class ImportFlussiCeDi
#Region "Dichiarazione variabili private globali"
#Region "Parametri generali per import"
#End Region
#Region "Anagrafiche"
#End Region
#End Region

#Region "Anagrafiche GALROTEC"

    ''' <summary>
    ''' Creates or updates one article from a split variation record, then syncs its till codes,
    ''' scale codes, supplier link, purchase prices and sale prices. It expects GALROTEC_Variazioni
    ''' to have loaded _dtCodiciCassa, _dtPrezzi, _dtInfoLabels, _dtInfoBilancia and the default
    ''' IDs.
    ''' </summary>
    Private Sub GALROTEC_Articolo(RecParts() As String, IDClusterPrezzi As Integer)
        ' Leading zeros are dropped so the supplier code matches the stored form; for example
        ' "0004711" becomes "4711". GALROTEC_Variazioni and GALROTEC_AnagTerm trim the same way
        ' before their lookups.
        Dim strCodArtForn As String = RecParts(9).TrimStart("0"c)
        ' Single quotes are doubled so that a code containing an apostrophe does not break the
        ' DataTable.Select filter expression.
        Dim drCodiciCassa() As DataRow = _dtCodiciCassa.Select(String.Format("CodArtForn = '{0}'", strCodArtForn.Replace("'", "''")))
        Dim drInfoLabel As DataRow
        Dim art As Articoli.Articoli.Articolo
        art.ID = _ArticoliForn.GetItemIDArt(_intIDFornCeDi, strCodArtForn)
        Dim artOld As Articoli.Articoli.Articolo
        Dim artCodCassa As Articoli.ArtCodiciCassa.ArtCodiceCassa
        Dim strCodiceCassa As String
        Dim intNumPuntiFid, intIDCategoriaTessFid As Integer
        Dim lngIDArtForn As Long
        Dim artFornPrezzo As Articoli.ArtFornPrezziListino.ArtFornPrezzoListino
        Dim artPrezzoVend As Articoli.ArtPrezziVendCluster.ArtPrezzoVendCluster
        Dim artStoricoPrezzo As Articoli.ArtStoricoPrezziVend.ArtStoricoPrezzoVend
        Dim dtaDecorrenza As Date

        ' When the supplier code is unknown, the article is searched through its till codes, and
        ' the first till code already tied to an article wins.
        If art.ID = -1 AndAlso drCodiciCassa.Length > 0 Then
            For Each drCodCassa As DataRow In drCodiciCassa
                art.ID = _ArtCodiciCassa.GetItemIDArt(drCodCassa("CodiceCassa").ToString().Trim())
                If art.ID <> -1 Then
                    Exit For
                End If
            Next
        End If

        ' An ID of -1 still means a new article, and several later branches test that same value.
        If art.ID = -1 Then
            art.SetDefault()
            art.CodStato = Articolo_CodStato.NuovoDaCompletare
            art.IDLayoutEtichettaStandard = _intIDLayoutEtichettaStandard
            art.NumEtichetteStandard = 1
            art.IDLayoutEtichettaOfferta = _intIDLayoutEtichettaOfferta
            art.NumEtichetteOfferta = 1
        Else
            art = _Articoli.GetItem(art.ID)
        End If
        ' Snapshot of the article before the record is applied; the change checks after saving
        ' compare against it.
        artOld = art

        If _UsaDescrArtCeDi OrElse art.ID = -1 Then
            art.Descrizione = RecParts(10).Trim()
            ' The short description is the first 25 characters of the full one, so a 30-character
            ' description is cut and a 20-character one is kept whole.
            art.DescrBreve = If(art.Descrizione.Length <= 25, art.Descrizione, art.Descrizione.Substring(0, 25))
        End If

        ' Only the first character of this field is checked: "1" or "3" means sold by weight, and
        ' anything else means sold by piece.
        Select Case RecParts(20).Substring(0, 1)
            Case "1", "3"
                art.CodTipoVendArt = Articolo_TipoVend.APeso
            Case Else
                art.CodTipoVendArt = Articolo_TipoVend.APezzo
        End Select

        ' Rows.Find needs a primary key on the label table, and the check first skips the lookup
        ' when there is no table or it has no rows.
        drInfoLabel = If(_dtInfoLabels Is Nothing OrElse _dtInfoLabels.Rows.Count = 0, Nothing, _dtInfoLabels.Rows.Find(New Object() {strCodArtForn}))
        If drInfoLabel Is Nothing Then
            ' Without label info, the pack unit follows the selling type (KG by weight, PZ by
            ' piece) with a pack quantity of 1.
            art.IDUnitaMisuraConf = If(art.CodTipoVendArt = Articolo_TipoVend.APeso, _intIDUnitaMisuraKG, _intIDUnitaMisuraPZ)
            art.QtaConf = 1D
        Else
            art.IDUnitaMisuraConf = _UnitaMisura.GetItemIDBySigla(drInfoLabel("UMConf").ToString())
            If art.IDUnitaMisuraConf = -1 Then
                art.IDUnitaMisuraConf = If(art.CodTipoVendArt = Articolo_TipoVend.APeso, _intIDUnitaMisuraKG, _intIDUnitaMisuraPZ)
            End If
            art.QtaConf = CDec(drInfoLabel("QtaConf"))
        End If

        ' The VAT rate is parsed with the invariant culture, so "22.00" reads as 22 whatever the
        ' machine locale; an unmatched rate falls back to the default.
        art.IDAliquotaIVA = _AliquoteIVA.GetItemID(Decimal.Parse(RecParts(11), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture), Nothing, False)
        If art.IDAliquotaIVA = -1 Then
            art.IDAliquotaIVA = _intIDAliquotaIVADefault
        End If

        ' When the flag is set, field 8 always overwrites the till department. Otherwise only new
        ' articles get the default, and existing ones keep theirs.
        If _UsaRepCassaCeDi Then
            art.IDRepartoCassa = _RepartiCassa.GetItemID(Integer.Parse(RecParts(8)), True)
        ElseIf art.ID = -1 Then
            art.IDRepartoCassa = _intIDRepCassaDefault
        End If

        If art.ID = -1 Then
            _Articoli.AddItem(art)
        Else
            _Articoli.UpdItem(art)
            ' Articles still new-to-complete or cancelled are not switched to Variato. Only a
            ' change in short description, VAT rate or till department marks the others.
            If art.CodStato <> Articolo_CodStato.NuovoDaCompletare AndAlso art.CodStato <> Articolo_CodStato.Annullato Then
                If art.DescrBreve <> artOld.DescrBreve OrElse art.IDAliquotaIVA <> artOld.IDAliquotaIVA OrElse art.IDRepartoCassa <> artOld.IDRepartoCassa Then
                    _Articoli.SetArtStatus(art.ID, Articolo_CodStato.Variato, False)
                End If
                ' Shelf labels are queued only for articles sold at the tills on or after
                ' _dtaSbarramentoEtichette, and only when the description or the pack unit or
                ' quantity changed.
                If art.DataUltimaVenditaCasse >= _dtaSbarramentoEtichette Then
                    If art.Descrizione <> artOld.Descrizione OrElse art.IDUnitaMisuraConf <> artOld.IDUnitaMisuraConf OrElse art.QtaConf <> artOld.QtaConf Then
                        _ArtEtichetteCodaStampa.SetFlagEtichettaScaffale(art.ID, 0, False, False, art.Descrizione <> artOld.Descrizione, art.IDUnitaMisuraConf <> artOld.IDUnitaMisuraConf OrElse art.QtaConf <> artOld.QtaConf, False, False, False, Nothing, False)
                    End If
                End If
            End If
        End If

        ' Points-collection till codes are all given the loyalty category whose code is "1".
        intIDCategoriaTessFid = _CategorieTessFid.GetItemID("1")
        ' For each till code of this supplier code, a missing one is created for the article. With
        ' zero points its type comes from GetTipoArtCodiceCassa; otherwise it becomes a
        ' points-collection code priced at the fidelity contribution.
        For Each drCodCassa As DataRow In drCodiciCassa
            strCodiceCassa = drCodCassa("CodiceCassa").ToString().Trim()
            intNumPuntiFid = CInt(drCodCassa("NumPuntiFid"))
            artCodCassa.SetDefault()
            artCodCassa.ID = _ArtCodiciCassa.GetItemID(strCodiceCassa)
            If artCodCassa.ID = -1 Then
                artCodCassa.IDArt = art.ID
                artCodCassa.Codice = strCodiceCassa
                If intNumPuntiFid = 0 Then
                    artCodCassa.CodTipo = _ArtCodiciCassa.GetTipoArtCodiceCassa(strCodiceCassa)
                Else
                    artCodCassa.CodTipo = ArtCodiceCassa_Tipo.RaccoltaPunti
                    artCodCassa.IDRaccoltaFid = _RaccolteFid.GetItemID(drCodCassa("CodRaccoltaFid").ToString(), True)
                    artCodCassa.IDCategoriaTessFid = intIDCategoriaTessFid
                    artCodCassa.CostoPunti = intNumPuntiFid
                    artCodCassa.Prezzo = CDec(drCodCassa("ContributoFid"))
                End If
                artCodCassa.CodStato = ArtCodiceCassa_Stato.Nuovo
                _ArtCodiciCassa.AddItem(artCodCassa)
                If art.CodStato <> Articolo_CodStato.NuovoDaCompletare AndAlso art.CodStato <> Articolo_CodStato.Annullato Then
                    _Articoli.SetArtStatus(art.ID, Articolo_CodStato.Variato, False)
                End If
            Else
                ' A till code already tied to another article is moved here only when
                ' _SpostaCodiciCassa is set, and a moved code turns Variato.
                artCodCassa = _ArtCodiciCassa.GetItem(artCodCassa.ID)
                If artCodCassa.IDArt <> art.ID AndAlso _SpostaCodiciCassa Then
                    artCodCassa.IDArt = art.ID
                    If intNumPuntiFid <> 0 Then
                        artCodCassa.CodTipo = ArtCodiceCassa_Tipo.RaccoltaPunti
                        artCodCassa.IDRaccoltaFid = _RaccolteFid.GetItemID(drCodCassa("CodRaccoltaFid").ToString(), True)
                        artCodCassa.IDCategoriaTessFid = intIDCategoriaTessFid
                        artCodCassa.CostoPunti = intNumPuntiFid
                        artCodCassa.Prezzo = CDec(drCodCassa("ContributoFid"))
                    End If
                    artCodCassa.CodStato = ArtCodiceCassa_Stato.Variato
                    _ArtCodiciCassa.UpdItem(artCodCassa)
                    If art.CodStato <> Articolo_CodStato.NuovoDaCompletare AndAlso art.CodStato <> Articolo_CodStato.Annullato Then
                        _Articoli.SetArtStatus(art.ID, Articolo_CodStato.Variato, False)
                    End If
                End If
            End If
        Next

        Dim drInfoBilancia() As DataRow
        Dim drBil As DataRow
        Dim bytCodBanco As Byte
        Dim intIdxBanco As Integer
        Dim artCodBil As Articoli.ArtCodiciBilancia.ArtCodiceBilancia
        ' Scale rows are read in counter order. When _PLUBilBanchi is empty every counter is
        ' imported; otherwise only listed counters are imported and renumbered through
        ' _PLUBilBanchiConv at the same index.
        If _dtInfoBilancia IsNot Nothing AndAlso _PLUBilImportEnabled Then
            drInfoBilancia = _dtInfoBilancia.Select(String.Format("CodArtForn = '{0}'", strCodArtForn.Replace("'", "''")), "CodBanco")
            For i As Integer = 0 To drInfoBilancia.GetUpperBound(0)
                drBil = drInfoBilancia(i)
                bytCodBanco = CByte(drBil("CodBanco"))
                If _PLUBilBanchi IsNot Nothing AndAlso _PLUBilBanchi.Length > 0 Then
                    intIdxBanco = Array.IndexOf(_PLUBilBanchi, bytCodBanco.ToString())
                Else
                    intIdxBanco = -1
                End If
                If _PLUBilBanchi Is Nothing OrElse _PLUBilBanchi.Length = 0 OrElse intIdxBanco <> -1 Then
                    artCodBil.SetDefault()
                    ' For example, with _PLUBilBanchi {"3","5"} and _PLUBilBanchiConv {"1","2"},
                    ' counter 5 is found at index 1 and becomes counter 2, while counter 4 is
                    ' skipped.
                    If intIdxBanco <> -1 Then
                        bytCodBanco = Byte.Parse(_PLUBilBanchiConv(intIdxBanco))
                    End If
                    artCodBil.Codice = drBil("Codice").ToString()
                    If _PLUBilAddCodBanco Then
                        ' The counter is prefixed to the code padded to four digits, so counter 2
                        ' and code "17" give "20017".
                        artCodBil.Codice = bytCodBanco & artCodBil.Codice.PadLeft(4, "0"c)
                    End If
                    artCodBil.IDBancoBilancia = _BanchiBilancia.GetItemID(bytCodBanco, True)
                    artCodBil.ID = _ArtCodiciBilancia.GetItemID(artCodBil.Codice, artCodBil.IDBancoBilancia)
                    If artCodBil.ID <> -1 Then
                        artCodBil = _ArtCodiciBilancia.GetItem(artCodBil.ID)
                    End If
                    ' A new scale code, or one reassigned from another article, marks both the
                    ' code and the article as Variato.
                    If artCodBil.ID = -1 Then
                        artCodBil.Stato = ArtCodiceBilancia_Stato.Nuovo
                        _Articoli.SetArtStatus(art.ID, Articolo_CodStato.Variato, False)
                    ElseIf artCodBil.IDArt <> art.ID Then
                        artCodBil.Stato = ArtCodiceBilancia_Stato.Variato
                        _Articoli.SetArtStatus(art.ID, Articolo_CodStato.Variato, False)
                    End If
                    artCodBil.IDArt = art.ID
                    artCodBil.Tipo = CType(CShort(drBil("CodTipo")), ArtCodiceBilancia_Tipo)
                    ' With no linked till code, the row's CodCassa is looked up. A missing one is
                    ' created as a Bilancia code for this article; an existing one is linked only
                    ' if it already belongs to this article.
                    If artCodBil.IDArtCodCassa = -1 Then
                        artCodCassa.SetDefault()
                        artCodCassa.Codice = drBil("CodCassa").ToString()
                        artCodCassa.ID = _ArtCodiciCassa.GetItemID(artCodCassa.Codice)
                        If artCodCassa.ID = -1 Then
                            artCodCassa.IDArt = artCodBil.IDArt
                            artCodCassa.CodTipo = ArtCodiceCassa_Tipo.Bilancia
                            artCodCassa.CodStato = ArtCodiceCassa_Stato.Nuovo
                            _ArtCodiciCassa.AddItem(artCodCassa)
                            artCodBil.IDArtCodCassa = artCodCassa.ID
                            ' Linking a till code changes an aligned scale code, so it drops back
                            ' to Variato.
                            If artCodBil.Stato = ArtCodiceBilancia_Stato.Allineato Then
                                artCodBil.Stato = ArtCodiceBilancia_Stato.Variato
                                _Articoli.SetArtStatus(art.ID, Articolo_CodStato.Variato, False)
                            End If
                        Else
                            artCodCassa = _ArtCodiciCassa.GetItem(artCodCassa.ID)
                            If artCodCassa.IDArt = art.ID Then
                                artCodBil.IDArtCodCassa = artCodCassa.ID
                                If artCodBil.Stato = ArtCodiceBilancia_Stato.Allineato Then
                                    artCodBil.Stato = ArtCodiceBilancia_Stato.Variato
                                    _Articoli.SetArtStatus(art.ID, Articolo_CodStato.Variato, False)
                                End If
                            End If
                        End If
                    Else
                        ' An already linked till code is moved to follow the scale code's article.
                        artCodCassa = _ArtCodiciCassa.GetItem(artCodBil.IDArtCodCassa)
                        If artCodCassa.IDArt <> artCodBil.IDArt Then
                            artCodCassa.IDArt = artCodBil.IDArt
                            _ArtCodiciCassa.UpdItem(artCodCassa)
                        End If
                    End If
                    ' The four ingredient lines go into label fields 2 to 5 only when ingredient
                    ' import is enabled.
                    If _PLUBilIngredientiImportEnabled Then
                        artCodBil.Etichetta2 = drBil("Ingredienti1").ToString().Trim()
                        artCodBil.Etichetta3 = drBil("Ingredienti2").ToString().Trim()
                        artCodBil.Etichetta4 = drBil("Ingredienti3").ToString().Trim()
                        artCodBil.Etichetta5 = drBil("Ingredienti4").ToString().Trim()
                    End If
                    If artCodBil.ID = -1 Then
                        _ArtCodiciBilancia.AddItem(artCodBil)
                    Else
                        _ArtCodiciBilancia.UpdItem(artCodBil)
                    End If
                End If
            Next
        End If

        ' A missing supplier-article link is created and marked orderable at each sales point in
        ' _IDsPVClusterPrezzi. Its new ID feeds the purchase-price rows below.
        lngIDArtForn = _ArticoliForn.GetItemID(_intIDFornCeDi, strCodArtForn)
        If lngIDArtForn = -1 Then
            Dim artForn As Articoli.ArticoliForn.ArticoloForn
            artForn.SetDefault()
            artForn.IDFornitore = _intIDFornCeDi
            artForn.CodArtForn = strCodArtForn
            artForn.IDArt = art.ID
            _ArticoliForn.AddItem(artForn)
            lngIDArtForn = artForn.ID
            For i As Integer = 0 To _IDsPVClusterPrezzi.Count - 1
                _ArticoliFornPV.SetInfoOrdinabilità(artForn.ID, _IDsPVClusterPrezzi(i), True, #1/1/1900#)
            Next
        End If

        ' Each price row is handled by its start date, so one supplier code can carry several
        ' dated prices.
        For Each drPrezzo As DataRow In _dtPrezzi.Select(String.Format("CodArtForn = '{0}'", strCodArtForn.Replace("'", "''")))
            dtaDecorrenza = CDate(drPrezzo("DataDecorrenza"))
            If lngIDArtForn <> -1 Then
                artFornPrezzo.SetDefault()
                artFornPrezzo.IDArtForn = lngIDArtForn
                artFornPrezzo.IDClusterPrezzi = IDClusterPrezzi
                artFornPrezzo.DataInizioValidita = dtaDecorrenza
                ' Purchase prices are keyed by supplier article, price cluster, purchase type and
                ' start date, so the same date overwrites and a new date adds a row.
                artFornPrezzo.ID = _ArtFornPrezziListino.GetItemID(artFornPrezzo.IDArtForn, artFornPrezzo.IDClusterPrezzi, ArtFornPrezzoListino_Tipo.Acquisto, artFornPrezzo.DataInizioValidita, #1/1/1900#)
                If artFornPrezzo.ID <> -1 Then
                    artFornPrezzo = _ArtFornPrezziListino.GetItem(artFornPrezzo.ID)
                End If
                artFornPrezzo.Prezzo = CDec(drPrezzo("PrzListino"))
                If artFornPrezzo.ID = -1 Then
                    _ArtFornPrezziListino.AddItem(artFornPrezzo)
                Else
                    _ArtFornPrezziListino.UpdItem(artFornPrezzo)
                End If
            End If

            Dim decPrzVendita As Decimal = CDec(drPrezzo("PrzVendita"))
            ' A sale price of zero means the row has no sale price, and only its purchase price is
            ' used.
            If decPrzVendita <> 0 Then
                ' A price starting today is applied at once. A future one goes to the price
                ' history below, and an earlier date is ignored for sale prices.
                If dtaDecorrenza = Now.Date Then
                    artPrezzoVend.IDArt = art.ID
                    artPrezzoVend.IDClusterPrezzi = IDClusterPrezzi
                    artPrezzoVend = _ArtPrezziVendCluster.GetItem(artPrezzoVend.IDArt, artPrezzoVend.IDClusterPrezzi)
                    ' When the article has no sale price in this cluster, the supplier price
                    ' becomes both the applied and the recommended price, and a shelf label is
                    ' queued.
                    If artPrezzoVend.PrezzoVendIvato = 0 Then
                        artPrezzoVend.PrezzoVendIvato = decPrzVendita
                        ' The net price comes from MenoIVA applied to the VAT-inclusive price with
                        ' the article's rate.
                        artPrezzoVend.PrezzoVend = MenoIVA(decPrzVendita, artPrezzoVend.AliquotaIVA, 2)
                        artPrezzoVend.PrezzoVendConsigliato = decPrzVendita
                        artPrezzoVend.PrezzoVendConsigliatoData = dtaDecorrenza
                        artPrezzoVend.PrezzoVendConsigliatoCodApplicazione = Articoli.ArtPrezziVendCluster.PrezzoVendConsigliatoCodApplicazione.Applicato
                        _ArtPrezziVendCluster.AddItem(artPrezzoVend)
                        _ArtEtichetteCodaStampa.SetFlagEtichettaScaffale(artPrezzoVend.IDArt, 0, False, False, False, False, False, True, False, Nothing, False)
                    ElseIf _UsaPrzVendCons AndAlso artPrezzoVend.PrezzoVendIvato <> decPrzVendita Then
                        ' The direction of change picks the label flag: going from 2.50 to 2.20
                        ' sets the decrease flag, and going from 2.20 to 2.50 sets the increase
                        ' flag.
                        Dim blnPrezzoRibassato As Boolean = artPrezzoVend.PrezzoVendIvato > decPrzVendita
                        Dim blnPrezzoAumentato As Boolean = artPrezzoVend.PrezzoVendIvato < decPrzVendita
                        artPrezzoVend.PrezzoVendIvato = decPrzVendita
                        artPrezzoVend.PrezzoVend = MenoIVA(decPrzVendita, artPrezzoVend.AliquotaIVA, 2)
                        artPrezzoVend.PrezzoVendConsigliato = decPrzVendita
                        artPrezzoVend.PrezzoVendConsigliatoData = dtaDecorrenza
                        artPrezzoVend.PrezzoVendConsigliatoCodApplicazione = Articoli.ArtPrezziVendCluster.PrezzoVendConsigliatoCodApplicazione.Applicato
                        _ArtEtichetteCodaStampa.SetFlagEtichettaScaffale(artPrezzoVend.IDArt, 0, False, False, False, False, blnPrezzoRibassato, blnPrezzoAumentato, False, Nothing, False)
                        _ArtPrezziVendCluster.AddItem(artPrezzoVend)
                    ElseIf artPrezzoVend.PrezzoVendConsigliatoData < dtaDecorrenza AndAlso artPrezzoVend.PrezzoVendConsigliato <> decPrzVendita Then
                        artPrezzoVend.PrezzoVendConsigliato = decPrzVendita
                        artPrezzoVend.PrezzoVendConsigliatoData = dtaDecorrenza
                        artPrezzoVend.PrezzoVendConsigliatoCodApplicazione = Articoli.ArtPrezziVendCluster.PrezzoVendConsigliatoCodApplicazione.NonApplicato
                        _ArtPrezziVendCluster.AddItem(artPrezzoVend)
                    End If
                ElseIf dtaDecorrenza > Now.Date Then
                    artStoricoPrezzo.SetDefault()
                    artStoricoPrezzo.IDClusterPrezzi = IDClusterPrezzi
                    artStoricoPrezzo.IDArt = art.ID
                    artStoricoPrezzo.Data = dtaDecorrenza
                    ' The history cause depends on _UsaPrzVendCons, so future prices are recorded
                    ' as supplier variations or as supplier recommendations.
                    artStoricoPrezzo.CodCausale = If(_UsaPrzVendCons, Articoli.ArtStoricoPrezziVend.Causale.VariazioneCeDi, Articoli.ArtStoricoPrezziVend.Causale.PrezzoConsigliatoCeDi)
                    artStoricoPrezzo.PrezzoVendIvato = decPrzVendita
                    _ArtStoricoPrezziVend.AddItem(artStoricoPrezzo)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads one variation file. The till-code, price, scale and label tables are loaded first
    ''' because GALROTEC_Articolo queries them for every record.
    ''' </summary>
    Private Sub GALROTEC_Variazioni(FileVar As String, IDClusterPrezzi As Integer, Optional CodClusterPrezzi As String = Nothing, Optional OnlyOneClusterPrezzi As Boolean = True)
        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Generale, "Inizio importazione anagrafica articoli\offerte GALROTEC", Nothing, Nothing)

        ' These tables are read once per file and held in class fields, so each GALROTEC_Articolo
        ' call filters them rather than rereading the file.
        _dtCodiciCassa = GALROTEC_GetDataTableCodiciCassa(FileVar)
        _dtPrezzi = GALROTEC_GetDataTablePrezzi(FileVar)
        ' Label info comes from the first "NWE*." file in the same folder as the variation file.
        ' When there is none, labels fall back to default pack units.
        Dim strFilesInfoLabels() As String = Directory.GetFiles(Path.GetDirectoryName(FileVar), "NWE*.")
        _dtInfoLabels = If(strFilesInfoLabels.Length = 0, Nothing, GALROTEC_GetDataTableInfoEtichette(strFilesInfoLabels(0)))
        ' Scale data is loaded only when scale or ingredient import is enabled. GALROTEC_Articolo
        ' checks for Nothing before using it.
        _dtInfoBilancia = If(_PLUBilImportEnabled OrElse _PLUBilIngredientiImportEnabled, GALROTEC_GetDataTableInfoBilancia(FileVar), Nothing)

        ' Default IDs are resolved once here because GALROTEC_Articolo uses them for every new
        ' article.
        _intIDRepCassaDefault = _RepartiCassa.GetDefaultItemID()
        _intIDLayoutEtichettaStandard = _LayoutEtichette.GetDefaultItemID(LayoutEtichette.TipoLayout.Standard)
        _intIDLayoutEtichettaOfferta = _LayoutEtichette.GetDefaultItemID(LayoutEtichette.TipoLayout.Offerta)
        _intIDAliquotaIVADefault = _AliquoteIVA.GetDefaultItemID()
        _intIDUnitaMisuraPZ = _UnitaMisura.GetItemIDBySigla("PZ")
        _intIDUnitaMisuraKG = _UnitaMisura.GetItemIDBySigla("KG")

        Dim strRec As String
        Dim recParts(), recPartsOfferta() As String
        Using sr As New StreamReader(FileVar, System.Text.Encoding.Default)
            Do
                strRec = sr.ReadLine()
                If strRec Is Nothing Then
                    Exit Do
                End If
                ' Shorter lines are skipped, so the fixed-position substrings below cannot run
                ' past the end of the line.
                If strRec.Length >= 1331 Then
                    Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.Generale, "Record: " & strRec, Nothing, Nothing)
                    ' Only the first 433 characters are split on "!". Field 2 is the record type
                    ' and field 9 the supplier code, and the third character of field 16 must be
                    ' "1" for any action.
                    recParts = strRec.Substring(0, 433).Split({"!"c}, StringSplitOptions.None)

                    ' Types 01, 04 and 07 create or update the article.
                    If (recParts(2) = "01" OrElse recParts(2) = "04" OrElse recParts(2) = "07") AndAlso recParts(16).Substring(2, 1) = "1" Then
                        GALROTEC_Articolo(recParts, IDClusterPrezzi)
                    ElseIf (recParts(2) = "02" OrElse recParts(2) = "03") AndAlso recParts(16).Substring(2, 1) = "1" Then
                        Dim artFornPV As Articoli.ArticoliFornPV.ArticoloFornPV
                        Dim lngIDArtForn As Long = _ArticoliForn.GetItemID(_intIDFornCeDi, recParts(9).TrimStart("0"c))
                        Dim dtaNPO As Date = Date.ParseExact(recParts(3), "yyyyMMd", System.Globalization.CultureInfo.InvariantCulture)
                        For i As Integer = 0 To _IDsPVClusterPrezzi.Count - 1
                            artFornPV = _ArticoliFornPV.GetItem(lngIDArtForn, _IDsPVClusterPrezzi(i))
                            If artFornPV.IDArtForn <> -1 AndAlso artFornPV.IDPV <> -1 Then
                                If artFornPV.Ordinabile OrElse artFornPV.DataNPO < dtaNPO Then
                                    _ArticoliFornPV.SetInfoOrdinabilità(artFornPV.IDArtForn, artFornPV.IDPV, False, dtaNPO)
                                End If
                            End If
                        Next
                    End If

                    ' Offer types 05 and 06 are tested apart from the chain above. Their offer
                    ' data is the 273 characters starting at 1034, split on "!".
                    If (recParts(2) = "05" OrElse recParts(2) = "06") AndAlso recParts(16).Substring(2, 1) = "1" Then
                        recPartsOfferta = strRec.Substring(1034, 273).Split({"!"c}, StringSplitOptions.None)
                        GALROTEC_Offerte(recParts, recPartsOfferta, IDClusterPrezzi, CodClusterPrezzi, OnlyOneClusterPrezzi)
                    End If
                End If
            Loop
        End Using

        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Generale, "Fine importazione anagrafica articoli\offerte GALROTEC", Nothing, Nothing)
    End Sub

    Private Sub GALROTEC_AnagClientiFidelity()
    End Sub

    ''' <summary>
    ''' Reads every "ART*." file in the Term folder and updates order info for supplier articles
    ''' that already exist. Each file is handed to SevenZipCompress once read.
    ''' </summary>
    Private Sub GALROTEC_AnagTerm()
        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Generale, "Inizio importazione info per ordini GALROTEC", Nothing, Nothing)

        ' The folder is created when missing, so an empty run finds no files rather than failing.
        _PathFileFlussi = Path.Combine(_RootPathFileFlussi, "Term")
        If Not Directory.Exists(_PathFileFlussi) Then
            Directory.CreateDirectory(_PathFileFlussi)
        End If

        Dim strRec As String
        Dim artForn As Articoli.ArticoliForn.ArticoloForn
        Dim artFornPV As Articoli.ArticoliFornPV.ArticoloFornPV
        ' Sales point IDs are fetched once and reused for every discontinued record in every file.
        Dim IDsPV As ObjectModel.Collection(Of Integer) = _PuntiVendita.GetItemIDs(Nothing, Nothing, 0)

        For Each strFile As String In FileIO.FileSystem.GetFiles(PathFileFlussi, FileIO.SearchOption.SearchTopLevelOnly, "ART*.")
            Dim intPezziCartone As Integer
            Using sr As New StreamReader(strFile, System.Text.Encoding.Default)
                Do
                    strRec = sr.ReadLine()
                    If strRec Is Nothing Then
                        Exit Do
                    End If
                    ' Records of at least 51 characters are read. Only those whose unit at
                    ' position 43 is "PZ" are processed, and unknown supplier codes are ignored.
                    If strRec.Length >= 51 Then
                        If strRec.Substring(43, 2).ToUpper() = "PZ" Then
                            artForn.CodArtForn = strRec.Substring(1, 7).TrimStart("0"c)
                            artForn.ID = _ArticoliForn.GetItemID(_intIDFornCeDi, artForn.CodArtForn)
                            If artForn.ID <> -1 Then
                                ' A leading "2" marks the article as not orderable wherever it is
                                ' still orderable. Any other leading character updates the pieces
                                ' per carton instead.
                                If strRec.Substring(0, 1) = "2" Then
                                    For i As Integer = 0 To IDsPV.Count - 1
                                        artFornPV = _ArticoliFornPV.GetItem(artForn.ID, IDsPV(i))
                                        If artFornPV.IDArtForn <> -1 AndAlso artFornPV.IDPV <> -1 AndAlso artFornPV.Ordinabile Then
                                            _ArticoliFornPV.SetInfoOrdinabilità(artFornPV.IDArtForn, artFornPV.IDPV, False, #1/1/1900#)
                                        End If
                                    Next
                                Else
                                    artForn = _ArticoliForn.GetItem(artForn.ID)
                                    ' Pieces per carton are the five digits at position 45, so
                                    ' "00012" reads as 12. The record is saved only when the value
                                    ' differs.
                                    intPezziCartone = Integer.Parse(strRec.Substring(45, 5))
                                    If artForn.PezziCartone <> intPezziCartone Then
                                        artForn.PezziCartone = intPezziCartone
                                        _ArticoliForn.UpdItem(artForn)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Loop
            End Using
            ' BackupFile runs after the Using block has closed the reader, so the file is no
            ' longer held open.
            Call New SevenZipCompress().BackupFile(strFile, True)
        Next

        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Generale, "Fine importazione info per ordini GALROTEC", Nothing, Nothing)
    End Sub

#End Region

End Class
