Namespace Base

    ''' <summary>
    ''' Enumerati condivisi dalle parti del gestionale.
    ''' </summary>
    Public Module Enumerati

        Public Enum DocVendRiga_Tipo As Short
            Merce = 1
            Nota = 2
            FreccGiuInizio = 3
            FreccGiuFine = 4
            ' Goods line: the article rows of FatturaPA_Export, ExportDocVendClienteFatt and the TP imports
            Articolo = 1
            Riga = 1
            Riga_Articolo = 1
            ' Text line: the rows every export leaves out of the goods (FatturaPA_Export, the transport-cost sum)
            Note = 2
            Descrizione = 2
            Riga_Estesa = 2
            Sconto = 5
        End Enum

        Public Enum DocVendRiga_TipoOmaggio As Short
            ' Not free (FatturaPA_Export)
            NonOmaggio = 0
            NO = 0
            OmaggioCompleto = 1
        End Enum

        Public Enum Articolo_TipoVend As Short
            ' By piece: the "quantity in Quantita" branch of every supplier-document import, Case Else of the
            ' unit Select Cases, the generic articles of ExportContabilita, "PCE" in ExportDocVendClienteFatt
            QuantitaFissa = 0
            Pezzo = 0
            APezzo = 0
            AlPezzo = 0
            VenditaPezzo = 0
            PezzoFisso = 0
            TipoPezzo = 0
            Unita = 0
            Qta = 0
            A = 0
            AQuantita = 0
            ACollo = 0
            AConfezione = 0
            acquisto = 0
            ARTVEND_STD = 0
            AZeroPerMille = 0
            NonaMisura = 0
            VendibileNoLettura = 0
            QuantitaMisura = 0
            ' By weight ("KG"/"KGM" in every unit Select Case; APesoAPezzo takes KG in ImportTPTerm)
            Peso = 1
            APeso = 1
            VenditaPeso = 1
            PesoVariabile = 1
            Kilogrammo = 1
            aKilogrammi = 1
            atvKG = 1
            TipoPesoCassa = 1
            APesoAPezzo = 1
            ' Fixed weight (pre-packed): SysEVOSQLite's TipoPesoFisso branch, Ditron and the Renvivo import
            PesoFisso = 2
            APesoFisso = 2
            TipoPesoFisso = 2
            ' By volume ("LT"/"LTR"; AMetro takes LT in ImportTPTerm, PrezzoVariabile is "LT" in ImportFlussiCeDi.OBLEREXCentroSud)
            Volume = 3
            ALitro = 3
            Litro = 3
            InLitri = 3
            TipoLiquido = 3
            PrezzoVariabile = 3
            AMetro = 3
            ' By length ("MT"/"MTR"; APesoAPrezzo takes MT in ImportTPTerm)
            Lunghezza = 4
            ALungMetro = 4
            Metro = 4
            InMetri = 4
            UMeQMCollegata = 4
            APesoAPrezzo = 4
            ' By area
            Area = 5
            SUPERFICIE = 5
            QtaACollo = 6
        End Enum

        ' Stati di testate offerte e coupon (OffertaTestata.CodStato, Coupon.CodStato).
        Public Enum OffertaTestata_Stato As Short
            ' New: just created (006 SetDefault of offers and coupons)
            [New] = 0
            Creato = 0
            ' Imported, to be activated: the state each CeDi import gives the headers it creates and updates
            Definita = 1
            EmessoProvvisorio = 1
            AttesaAttivazione = 1
            DaConfermare = 1
            DaInserire = 1
            OFFERTA_DINAMICA = 2
            ' The states sent to the tills. Each list of states to send maps position by position onto the
            ' header filter of 002 VarArt (AttivatoAutomaticamente, AttivatoManualmente, AttivatoInMasterizzazione,
            ' CancellatoInMasterizzazione) or, with three names, onto its coupon filter (the last three): the
            ' offer lines (006 OfferteDettaglio), the coupon children (006 Coupon*) and the till drivers of 002
            ' must select the same headers, since 002's DataSet relations join children to these headers.
            AttivatoAutomaticamente = 3
            Programmata = 3
            UsoAutomatico = 3
            AttivaModificata = 3
            AttivatoManualmente = 4
            InAttesa = 4
            Approvata = 4
            Esportato = 4
            CONCLUSA_POSITIVAMENTE = 4
            Confermato = 4
            DatiCaricati = 4
            DaAttivare = 4
            DaImportare = 4
            DaVariare = 4
            Inserita = 4
            InVigore = 4
            Attiva = 4
            AttivatoInMasterizzazione = 5
            InCorso = 5
            Pianificata = 5
            Attivo = 5
            IN_APPROVAZIONE = 5
            Congelato = 5
            AggForzata = 5
            Pubblicato = 5
            InCorsoPerValidazioni = 5
            Nuova = 5
            Numerata = 5
            InSospeso = 5
            Aperto = 5
            InPromozione = 5
            ' Withdrawal to send: the last of each list above, the one the till drivers treat as removal
            CancellatoInMasterizzazione = 6
            Preparazione = 6
            InApprovazione = 6
            InAttesaDiAttivazione = 6
            IN_LAVORAZIONE = 6
            Cancellata = 6
            Terminato = 6
            EliminatodaPC = 6
            Esaurita = 6
            Stampata = 6
            Scaduta = 6
            Sospesa = 6
            DaEliminare = 6
            DaAnnullare = 6
            ' Sent and active: the state the till drivers give the active headers they have sent
            Trasmessa = 7
            Variato = 7
            Variata = 7
            DaAzzerare = 7
            AttivaVariata = 7
            Storno = 7
            ' Withdrawn: the state the till drivers give the withdrawals they have sent
            CancellatoDefinitivamente = 8
            Cancellato = 8
            DaNonEsportare = 8
            DaEscludereDaVarianti = 8
            Chiusa = 8
            Modificato = 8
            Errore = 9
        End Enum

        ' Esito di OfferteTestata.CheckItem (la prima regola non rispettata).
        Public Enum OffertaTestata_CheckItemResult
            OK
            CodeMissing
            CodeAlreadyExists
            DescriptionMissing
            DateStartAfterDateEnd
            POSMissing
            DayOfWeekMissing
            CardCategoryMissing
            RaccoltaMissing
        End Enum

        ' Giorni della settimana come maschera di bit (Lun = 1 ... Dom = 64).
        <Flags>
        Public Enum GiorniSettimana As Short
            ' No day
            NoDay = 0
            nessuno = 0
            ' Monday to Sunday: short and long names
            Lun = 1
            Lunedi = 1
            Mar = 2
            Martedi = 2
            Mer = 4
            Mercoledi = 4
            Gio = 8
            Giovedi = 8
            Ven = 16
            Venerdi = 16
            Sab = 32
            Sabato = 32
            Dom = 64
            Domenica = 64
            ' Every day (the default of offers and coupons)
            AllDays = 127
            AllWeek = 127
            Tutti = 127
        End Enum

        ' Tipo di offerta della riga (OffertaDettaglio.CodTipo, anche ScontrinoDettaglio.CodTipoOfferta).
        Public Enum OffertaDettaglio_Tipo As Short
            ' None: the offer type each receipt import writes on lines without an offer
            Nullo = 0
            NA = 0
            Valore_nullo = 0
            Nessuna = 0
            ' Offer price on the article (006 SetDefault; 002 SysEVO writes SconValPostAttrTessFid as "Taglio Prezzo"; scale exports take type 1)
            Standard = 1
            Base = 1
            TipoClassico = 1
            OFFERTASPECIALE = 1
            Taglio_prezzo = 1
            Pluraliz_TaglioPrezzo = 1
            SconValPostAttrTessFid = 1
            PrezzoFisso = 1
            Prezzo = 1
            Prodotto_A_Prezzo_Fisso = 1
            ' Value discount on the article: the value branch of each till driver and the lines of each import that set ValRicompensa
            SCONTO_ARTICOLO = 2
            SconValArt = 2
            Sconto_Val = 2
            SconValN = 2
            ScontoVal = 2
            OffertaSconto_Val = 2
            Sconto_Assoluto = 2
            VAL = 2
            ' Percentage discount on the article: the percentage branch of each till driver and import
            SconPercArt = 3
            Sconto_Perc = 3
            SconPercN = 3
            ScontoPerc = 3
            OffertaSconto_Perc = 3
            SconPerc = 3
            ' Mix and match
            MixMatch = 4
            Mix_Match = 4
            Offerta_MixAndMatch = 4
            PromoMix = 4
            ' Value discount on the subtotal
            SconValSubtot = 5
            SconValN_SubTot = 5
            OffertaSconto_ValSubTot = 5
            SubTotSconto = 5
            ' Fidelity points on the article
            PuntiFidelityArt = 6
            PuntoFedelta = 6
            Punti = 6
            Coupon = 7
            SconPercSubtot = 8
            BollinoAlPortatore = 12
            ' 13 as the comment in 002 SysEVO gives it
            BollinoBruciato = 13
            ' One type each, in no parallel with another name
            ScontoValVal = 20
            ScontoValDopoValAtt = 21
            FascePluraliz = 22
            BuonoPremio = 23
            Cliente = 24
            Categoria = 25
            Articolo = 26
            PromoMixRip = 27
            Combo = 28
            Sconto = 29
            Reparto = 30
            NonDefinita = 31
            Fid_Sconto_percentuale = 32
            Fid_Sconto_a_valore = 33
            Off_Pagamento_supplementare = 34
            Off_Prezzo_per_X = 35
            Fid_Punto_a_rapporto = 36
            Fid_Sconto_a_Valore_su_reparto = 37
            Fid_Punto_a_Valore = 38
            Sct_Perc_su_reparto = 39
            Omaggio_prodotto_generico = 40
            Off_Prezzo_a_valore = 41
            Omaggio_combinazione_prodotto_omaggio = 42
            Off_1X_2X = 43
            Off_Quantita_limite_scontata = 44
            Off_Applicazioni_periodiche_prezzo_bloccato = 45
            Vantaggio_Fisso = 46
            Prodotto_AQ_Prezzo_Prom = 47
            A_N_Paga_M = 48
            PromoC = 49
            PromoTotale = 50
            SCPeso = 51
            SDMIncipiente = 52
            SConOffIncipiente = 53
            OffertaFid = 54
            SD = 55
            MagPrezzo = 56
            SRep = 57
            YPaghL_XOmaggioS_INVW_RCOM = 58
            CashBack = 59
            Omaggio = 60
            MultiPunto = 61
            Sconti = 62
            ScontiFisso = 63
            Descrizione_Promozionale = 64
            Sconto_Spesa_Fissa = 65
            Articolo_Premio = 66
            Modificatore_Manuale = 67
            Sconto_di_riga = 68
            Condizionale = 69
            Qta = 70
            Sottocosto = 71
            SottocostoSottoSoglia = 72
            Sconto_CartaAgg = 73
            CartaFideltyCumuloBollini = 74
            SconoValore = 75
            SommaValore = 76
            SommaPerc = 77
            PrezzoVariab = 78
            Documentale = 79
            ImportoFisso = 80
            Omaggio_Qta_GratisQta = 81
            ValAttStep = 82
            TipoPrima = 83
            Regalo = 84
            BuonoFedelta = 85
            Catalogo = 86
            PromozioneInValuta = 87
            Sconto_con_Estensione = 88
        End Enum

        ' Stato delle righe offerta (OffertaDettaglio.CodStato).
        Public Enum OffertaDettaglio_CodStato As Short
            ' Sent: the state uspResetCodStatoOffertaDettaglio restores and the one the till drivers give the lines they have sent
            Elaborato = 0
            Variato = 0
            DaNonEsportare = 0
            DaEscludereDaVarianti = 0
            Cancellazione = 0
            ' To send: a new or changed line (006 SetDefault, the state each import gives its lines, 002 VarArt's Dati_variati)
            DaElaborare = 1
            Dati_variati = 1
            PREVISTO = 1
            Attivo = 1
            Pubblicato = 1
            EmessoProvvisorio = 1
            DaImportare = 1
            DaInserire = 1
            Definitivo = 1
            ' Withdrawn: the line the till drivers remove (each checks its own name next to the header's removal state)
            Cancellato = 2
            Eliminato = 2
            Eliminata = 2
            DaEliminare = 2
            EliminatoManualmente = 2
            Bloccata = 2
            Sospesa = 2
            DeletedOnPdC = 2
            Errore = 3
        End Enum

        ' Tipo di anagrafica della riga offerta (IDEntitaAnag ne è l'ID).
        Public Enum OffertaDettaglio_CodTipoEntitaAnag As Short
            ' Article: every import sets IDEntitaAnag to an article ID under one of these names
            Articolo = 1
            ITEM_ARTICOLO = 1
            Art = 1
            Articoli = 1
            ArticoloNormale = 1
            ArticoloClone = 1
            ArtForn = 1
            ArticoliFornitori = 1
            ArticoliForn = 1
            ArticoliClienti = 1
            ArtCodCassa = 1
            ' Merchandise group: the second of the parallel Select Case lists (article, group, department)
            GruppoMerceologico = 2
            GruppoMer = 2
            Gruppo = 2
            LineeMerceologiche = 2
            Hierarchy = 2
            Categoria = 2
            ClasseMerceologica = 2
            ' Till department: the third of those lists
            Reparto = 3
            Reparti = 3
            Repo = 3
            RepartoCassa = 3
            PuntoVendita = 4
            TesseraFid = 5
        End Enum

        ' Su cosa si misura la soglia di attivazione della riga offerta.
        Public Enum OffertaDettaglio_CodTipoValoreAttivazione As Short
            ' Quantity (pieces): parallel Select Case branches of 002 SysEVO and SysEVOSQLite, and the imports
            Quantita = 0
            QtaTot = 0
            ValQty = 0
            ITEM = 0
            NumeroPezzi = 0
            ' Amount
            Importo = 1
            ImpCassa = 1
            ValImporto = 1
            Fisso = 2
            Moltiplicatore = 3
        End Enum

        Public Enum Coupon_Tipo As Short
            Standard = 0
            Bruciato = 1
            AlPortatore = 2
        End Enum

        Public Enum Coupon_RedenzioneTipo As Short
            SconRegza = 0
            Pagamento = 1
            ScontoPercentuale = 2
            ScontoValore = 3
        End Enum

        ' 1 = importo calcolato in emissione (002 SysEVO CalcolaValInEmissione).
        Public Enum Coupon_Beneficio_CodTipoImportoCalcolo As Short
            Valore = 0
        End Enum

        Public Enum Coupon_Beneficio_CodTipoCalcolo As Short
            RegOffAssCoupon = 0
        End Enum

        Public Enum CouponSogliaSpesa_Tipo As Short
            Valore = 0
        End Enum

        Public Enum CouponMsgScontrino_Stile As Short
            ' Normal text (the till format "N")
            Normale = 0
            Text_no = 0
            Text_di_Add = 1
            Code_a_Barre = 2
            Disegno = 3
        End Enum

        Public Enum CouponMsgScontrino_Allinea As Short
            ' Left
            Sinistro = 0
            Sinistra = 0
            Centrato = 1
            Destra = 2
        End Enum

        ' NULL: tipo non indicato (AddItems/DataRow2Item prendono allora quello della riga).
        Public Enum CouponArt_Tipo As Short
            NULL = -1
        End Enum

        Public Enum CouponRepCassa_Tipo As Short
            NULL = -1
        End Enum

        ' Stato articolo (Articolo.CodStato). 998 is the state ImportFlussiCeDi.EvbeRexTPListini writes for a new article not ready to sell.
        Public Enum Articolo_CodStato As Short
            ' No state: GetDSVarArt's default (active, disabled and cancelled articles)
            None = -1
            ' Aligned: the state ResetCodStato restores, the mark each till driver gives the articles it has
            ' sent (Elaborato, Variato, Cancellazione, DaEscludereDaVarianti, DaNonEsportare, DaEliminare)
            ' and the one ApplicaVarArt counts as applied (Eliminato); "A" is ImportTerm's active state
            Attivo = 0
            A = 0
            Censito_Attivo = 0
            Eliminato = 0
            Elaborato = 0
            Variato = 0
            Cancellazione = 0
            DaEscludereDaVarianti = 0
            DaNonEsportare = 0
            DaEliminare = 0
            ' Changed, to send: the state ApplicaVarArt reads (DaVariare) and each import gives a changed article
            DaVariare = 1
            Modificato = 1
            AttesaInvio = 1
            DaInserire = 1
            Attivo_InAggiornamento = 1
            VariazioneStruttura = 1
            DaConfermare = 1
            DaEtichettare = 1
            DaVerificare = 1
            PoAcqPrSpPreContab = 1
            ' Not active: ImportTerm writes N for every state but A
            Disattivato = 2
            N = 2
            FuoriAssortim = 2
            ' Cancelled, removal to send (Ditron's DaCancellare, the imports' cancelled and obsolete states)
            Cancellato = 3
            DaCancellare = 3
            Annullato = 3
            ToDel = 3
            ObsoletoDefinitivo = 3
            Sostituito = 4
            Esaurito = 5
            ' Imported from the central flows, reset after sending (VarArt)
            Importato = 6
            Importato_NoImportatoreDatiCEDI = 6
            DaVarExPos = 7
            ' Error: one value with the till-code and scale-code logs ApplicaVarArt compares with it
            Errore = 9
            ' New: the state each import gives the article it creates
            Nuovo = 998
            AttesaAttivazioneLocale = 998
            AttesaDiVerifica_AppenaCaricata = 998
            Importato_ConImportatoreDatiCEDI = 998
            NuovoDaCompletare = 998
            DaValorizzare = 998
            Abilitato = 998
            Bozza = 998
            DaCompletare = 998
            PREVISTO = 998
        End Enum

        Public Enum Articolo_HoReCaTipoArt As Short
            Tabacchi = 1
        End Enum

        ' Tipo articolo-fornitore (importato da ImportFlussiCeDi.GALROTEC; nessun membro nominato).
        Public Enum Articolo_TipoArtForn As Short
            NonDefinito = 0
        End Enum

        ' Stato codice cassa (Articolo_CodiciCassa.CodStato).
        Public Enum ArtCodiceCassa_Stato As Short
            ' Aligned: the state ResetCodStato restores, the mark each till driver gives the codes it has sent
            ' (Elaborato, Variato, Cancellazione, DaEscludereDaVarianti, DaNonEsportare, TPListini's
            ' CodiceCassaEsportato) and the ones ApplicaVarArt counts as applied (Eliminata, DaEliminare)
            Attivo = 0
            Elaborato = 0
            Variato = 0
            Cancellazione = 0
            DaEscludereDaVarianti = 0
            DaNonEsportare = 0
            CodiceCassaEsportato = 0
            Eliminata = 0
            DaEliminare = 0
            ' New code: the "new barcode" branch of each import (ImportFlussiCeDi.ElrilinArticoli/.RaltanixRenvivo/.Renvivo/.DradeNor/.EvbeRexArticoli/.Pelravio/.OBLEREXCentroSud/.OBLEREXCentroSudNew, document imports)
            Nuovo = 1
            AttesaAttivazioneLocale = 1
            CodiceAttivoDefinitivo = 1
            PerCassa = 1
            Verificato = 1
            Errati = 1
            DaInserire = 1
            Censito_Attivo = 1
            [Default] = 1
            ' Moved to another article: the parallel "code on another article" branch of those imports
            Modificato = 2
            AttesaAttivazione = 2
            Attivo_InCodifica = 2
            OK = 2
            ' Deleted, removal to send (SysEVO deletes Eliminato codes, VarArt drops DeletedOnPdC after sending)
            Cancellato = 3
            DaCancellare = 3
            Eliminato = 3
            DeletedOnPdC = 3
            Importato = 4
            Errore = 9
        End Enum

        ' Tipo codice cassa (Articolo_CodiciCassa.CodTipo); 7, 9 and 11 as the Teldario names give them.
        Public Enum ArtCodiceCassa_Tipo As Short
            Non_definito = 0
            ' Full barcode: SysEVO's BarCodeUnità branch is SysEVOSQLite's CodiceEAN13 (FlagEan2 1/6)
            EAN13 = 1
            EAN = 1
            CodiceEAN13 = 1
            BarCodeUnità = 1
            UpcEan = 1
            Tradizionale = 1
            ' Reduced code: BarCodeNum2 is SysEVOSQLite's CodiceRidottoEAN13 (FlagEan2 2/7)
            CodiceRidotto = 2
            CodiceRidottoEAN13 = 2
            BarCodeNum2 = 2
            Ean8 = 3
            ITF = 4
            ' The till's own code
            Interno = 5
            Internal = 5
            Codice = 5
            CodiceCassa = 5
            Codice_Cassa = 5
            Plu = 6
            Monouso_Bil_preval_tipo_7_json = 7
            CodiceTareDiPeso = 8
            Monouso_Bil_pesoprev_tipo_9_json = 9
            Bilancia = 10
            Monouso_bil_prezzot_tipo_11_json = 11
            CodCassaOfferta = 12
            ' Fidelity points collection code (Ditron, ImportFlussiCeDi.GALROTEC)
            RaccoltaFid = 13
            RaccoltaPunti = 13
            ProprioDaCoupons = 14
            PrincipaleAggiuntivo = 15
            ACQ = 16
        End Enum

        ' ExportContabilita compares CodTipoVendArt with it: Generico is the by-piece sale type.
        Public Enum ArtCodiciCassa_Tipo As Short
            Generico = Articolo_TipoVend.QuantitaFissa
        End Enum

        ' Stato codice bilancia (Articolo_CodiciBilancia.CodStato).
        Public Enum ArtCodiceBilancia_Stato As Short
            ' Aligned: the state ResetCodStato restores, the mark the scale drivers give the codes they have
            ' sent (Bizerba Variato, Mettler/Omega DaEliminare, DaNonEsportare), ApplicaVarArt's applied state
            ' (Eliminata) and OK (ImportFlussiCeDi.Renvivo)
            Allineato = 0
            Variato = 0
            DaNonEsportare = 0
            DaEliminare = 0
            Eliminata = 0
            OK = 0
            ' New code
            Nuovo = 1
            DaInserire = 1
            ' Changed code
            Modificato = 2
            DaModificare = 2
            ' Removal from the scale to send (ExportDatiBilancia's delete record; VarArt drops DeletedOnPdC after sending)
            DaEliminare_ManoBilancia = 3
            DeletedOnPdC = 3
            Importato = 4
            Errore = 9
        End Enum

        Public Enum ArtCodiceBilancia_Tipo As Short
            ' Weighed at the scale: Peso_NETTO writes "0", CodArtPLU is column 53 = "0"
            Peso_NETTO = 0
            Sfuso = 0
            DaBilancia = 0
            NormaleFunzionalita = 0
            CodArtPLU = 0
            ' Pre-packed: Peso_LORDOP writes "1"
            Peso_LORDOP = 1
            Preconfezionamento = 1
            Preconfezionato = 1
            LibFunzionalita = 1
            CodArtGS1 = 1
            Calcolo = 2
            Fisso = 3
        End Enum

        Public Enum ArtFornPrezzoListino_Tipo As Short
            ' No valid type (rows not saved)
            NULL = -1
            NonValorizzato = -1
            ' Base list price: the plain price branch of each import (an open-ended validity is Inserimento)
            BASE = 0
            Normale = 0
            Listino = 0
            Prezzo = 0
            Baseline = 0
            Anagrafico = 0
            Acquisto = 0
            Inserimento = 0
            Prezzo_Negoziato = 0
            ' Promotional price
            PROMOZIONALE = 1
            Promo = 1
            Promozione = 1
            Offerta = 1
        End Enum

        Public Enum ArtStoricoLotti_Tipo As Short
            NonDefinito = 0
        End Enum

        ' Documento di un lotto: TPDocPV_Export writes the first name, ImportTracciatiBase reads the second.
        Public Enum ArtStoricoLotti_TipoDoc As Short
            ' Purchase document
            DocAcq = 1
            Acquisto = 1
            ' Goods transfer
            DocTrasfMerci = 2
            TrasferimentoMerc = 2
            ' Sale to a customer
            DocVend = 3
            VenditaCliente = 3
            LottoAzioneCommPV = 4
        End Enum

        ' Natura IVA della FatturaPA: N1 = 1, N2.1 = 21 ...
        Public Enum AliquoteIVA_FatturaPA_Natura As Short
            Natura1 = 1
            Natura2 = 2
            Natura2_1 = 21
            ' N2.2 (ImportAnagTabacchi)
            Natura2_2 = 22
            N2_2 = 22
            Natura3 = 3
            Natura3_1 = 31
            Natura3_2 = 32
            Natura3_3 = 33
            Natura3_4 = 34
            Natura3_5 = 35
            Natura3_6 = 36
            Natura4 = 4
            Natura5 = 5
            Natura6 = 6
            Natura6_1 = 61
            Natura6_2 = 62
            Natura6_3 = 63
            Natura6_4 = 64
            Natura6_5 = 65
            Natura6_6 = 66
            Natura6_7 = 67
            Natura6_8 = 68
            Natura6_9 = 69
            Natura7 = 7
        End Enum

        Public Enum ClienteFatt_FatturaPA_EsigibilitaIVA As Short
            Immediata = 0
            Differita = 1
            ConScissionePagamenti = 2
        End Enum

        Public Enum ClienteFatt_FatturaPA_Tipo As Short
            SoggettoConPartitaIVA = 0
            ' 2: FatturaPA_Export also tests this type as the literal 2 (versione FPA12)
            PrivatoConCF = 2
            PrivatoSenzaCF = 1
            AziendaFuoriUE = 3
        End Enum

        Public Enum ClienteFatt_TipoFileExportDocVend As Short
            [Nothing] = 0
            PAM_Euritmo = 1
            TPDocCliente = 2
        End Enum

        ' Soglie dei coupon (CouponSoglieSpesa.CodTipo, the column of CouponSogliaSpesa_Tipo).
        Public Enum Coupon_TipoSoglia As Short
            Emissione = 0
            Redenzione = 1
        End Enum

        ' ID dell'unità di misura "confezione" (ImportDocAcqForn.MaioranaGambardellaCrai gives 1 to every unit not by weight, volume or length).
        Public Enum CUMQta As Short
            Conf = 1
        End Enum

        ' Tipo riga documento di acquisto (DocAcqRiga.CodTipo).
        Public Enum DocAcqRiga_Tipo As Short
            ' Goods line: the article line of each supplier-document import
            Articolo = 1
            ArticoloARigoConLotti = 1
            Normale = 1
            RigaMerce = 1
            ' Text line
            Commento = 2
            Descrittiva = 2
            Messaggio = 2
            NonCensito = 5
            Variabile = 6
            SpeseAggiuntive = 7
            CauzioneNoSconto = 8
            CorrispettivoCessione = 9
            Conto_Lavoro = 10
            CessaD = 11
            OnyAciclico = 12
        End Enum

        ' Omaggio della riga di acquisto (DocAcqRiga.CodOmaggio).
        Public Enum DocAcqRiga_TipoOmaggio As Short
            Normale = 0
            Omaggio = 1
            Campione = 2
        End Enum

        ' The same column as DocAcqRiga_TipoOmaggio under the name ImportDocAcqForn.BavaSigmaCampaniaOveralGDO gives it.
        Public Enum DocAcqRiga_Omaggio As Short
            Normale = DocAcqRiga_TipoOmaggio.Normale
            Omaggio = DocAcqRiga_TipoOmaggio.Omaggio
        End Enum

        Public Enum DocAcqRiga_TipoPrezzo As Short
            ' Price read from the supplier's document or list: the one each document import gives its lines
            Listino = 0
            Acquisto = 0
            Acquisto_PuntoVendita = 0
            BASE = 0
            CostoScontoUnico = 0
            FORN = 0
            ListinoConfermato = 0
            ListinoForn = 0
            ListinoNetto = 0
            NonDefinito = 0
            PrezzoNettoFattura = 0
            ProveniendoDaDocAcqFornitore = 0
            Standard = 0
            SuListino = 0
            ' From the valid supplier price list in the registry (ImportTerm)
            ListinoFornFisso = 1
            UltimoAcquisto = 2
        End Enum

        Public Enum DocAcqTestata_Stato As Short
            ' Open, to check: the state each document import gives the header it creates (NonSet when
            ' the financial documents are managed, ImportTracciatiBase)
            Aperto = 0
            Acquisito = 0
            Archiviato = 0
            DaCompletare = 0
            DaOrdinare = 0
            InCorso = 0
            Inviato_al_Punto_Vendita = 0
            Modificabile = 0
            NonElaborato = 0
            NonSet = 0
            SenzaErrori = 0
            ToImport = 0
            daValidare = 0
            unknown = 0
            Confermato = 1
            Inviato = 2
            Cancellato = 3
        End Enum

        ' Tipo documento di acquisto (DocAcqTestata.CodTipo; written as a number in the TP files).
        Public Enum DocAcqTestata_Tipo As Short
            unknown = 0
            ' Delivery note: the plain document type of each supplier-document import
            DDT = 1
            Doc_DDT = 1
            BollaAcquisto = 1
            BollaIngresso = 1
            BollaCedi = 1
            Carico = 1
            DocAccPC = 1
            DocumentoAcquisto = 1
            Acquisto = 1
            Normale = 1
            Fattura = 2
            NotaDiCredito = 3
            ' Return
            Reso = 4
            BollaDiReso = 4
            FatturaReso = 5
            Ordine = 6
            OrdRifornimento = 7
            OrdineDeposito = 8
            ConsegnaDeposito = 9
            Controllo = 10
            CoCoFo = 11
            Preventivo = 12
            Carico_Ajust = 13
            Bonifica = 14
            BollaOmaggio = 15
        End Enum

        Public Enum DocTrasfMerciRighe_Tipo As Short
            Articolo = 1
        End Enum

        Public Enum DocTrasfMerciTestate_Stato As Short
            Pronto = 0
            Inviata = 1
            Confermato = 2
        End Enum

        Public Enum DocVendTestata_AspettoBeni As Short
            ASalve = 1
            Pacchi = 2
        End Enum

        Public Enum DocVendTestata_Porto As Short
            Partenza = 1
            Assegnato = 2
        End Enum

        Public Enum DocVendTestata_Stato As Short
            DaElaborare = 0
            DaCompletare = 1
            Confermato = 2
        End Enum

        ' Tipo documento di vendita (DocVendTestata.CodTipo).
        Public Enum DocVendTestata_Tipo As Short
            ' Invoice
            Fattura = 1
            FatturaVend = 1
            FatturaVendita = 1
            FattureDiVendita = 1
            ' Accompanying invoice
            FatturaAccompagnatoriaVend = 2
            FattAcc = 2
            ' Delivery note
            DDT = 3
            DDTVend = 3
            ' Credit note
            NotaCredito = 4
            NotaCreditoVend = 4
            NotaDebito = 5
            FatturaSempl = 6
            FatturaDiff = 7
            PreFatture = 8
            Scontrini = 9
            NoteDiPagamento = 10
            Controllo = 11
            Ordine = 12
        End Enum

        Public Enum DocVendTestata_TipoTrasporto As Short
            NonDefinito = 0
            Corriere = 1
        End Enum

        ' Tipo dettaglio cassetto (EDrawerTransactionDetail.Tipo): one per list of EDrawerTrans.
        Public Enum EDrawerTransactionDetails_Tipo As Short
            Inseriti = 1
            Erogati = 2
            Trasferiti = 3
            Generico1 = 4
            Generico2 = 5
            Generico3 = 6
            Generico4 = 7
        End Enum

        Public Enum EOD_StatoTrasm As Short
            Non_definita = 0
            Non_Trasmesso = 1
            Trasmissione_in_corso = 2
            Trasmesso = 3
        End Enum

        ' Condizioni di pagamento FatturaPA: TP01 = 1 ...
        Public Enum FatturaPA_InfoPagamento_Condizioni As Short
            PagamentoAFunPagamento = 1
            PagamentoRateale = 2
            AnticipoDoc = 3
        End Enum

        ' Modalità di pagamento FatturaPA: MP01 = 1 ...
        Public Enum FatturaPA_InfoPagamento_Modalita As Short
            Contanti = 1
            AssegnoBancarioLiberoIntrasferibile = 2
            AssegnoCirolare = 3
            Caccidifondi = 4
            Bonifico = 5
            AssegnoBancario = 6
            BollettinoBancaPostale = 7
            ManRID = 8
            AccreditoSuContoBancoPosta = 9
            BonificoBancoPosta = 10
            Sdd = 11
            Lottopagamento = 12
            PresentazioneDominio = 13
            SepaDirectDebit = 14
            SepaDirectDebitB2B = 15
            Procedura = 16
            Vaglia = 17
            Posta = 18
            Annullo = 19
            SepaDirectDebitCore = 20
            PagoPA = 21
            IPTHiddenModeMBT = 22
        End Enum

        ' Stato di trasmissione FatturaPA dei documenti di vendita.
        Public Enum FatturaPA_StatoTrasm As Short
            NonAncoraTrasmesso = 1
            RecapitataInvioSDI = 2
            Report = 3
            ' Waiting for the export: the documents FatturaPA_Export and ExportDocVendClienteFatt select ("stato 998")
            DaTrasmettere = 998
            AttesaEsportazione = 998
        End Enum

        ' Tipo FatturaPA ricevuta: TD01 = 1 ...
        Public Enum FatturePA_Tipo As Short
            Fattura = 1
            Acconto_Anticipo = 2
            Acconto_Anticipo_Su_Parcella = 3
            NotaDiCredito = 4
            NotaDiDebito = 5
            Parcella = 6
        End Enum

        Public Enum Fornitore_TipoFileAnagArt As Short
            NONDEFINITO = 0
            MODERNA = 1
            MODERNARI = 2
            SIDISTELISOFTROMA = 3
            ECOR = 4
            GAMBARDELLA = 5
            SIDISWINCOSMOS = 6
            CRAITIRRENO = 7
            SISACENTROSUD_DISMESSO = 8
            GRUPPODIPALO = 9
            SISACENTROSUD = 10
        End Enum

        ' Tracciato dei documenti del fornitore (Fornitore.CodTipoFileDoc), in the order of ImportDocAcqForn.Execute's Select Case.
        Public Enum Fornitore_TipoFileDoc As Short
            DocNone = 0
            DocSAIS = 1
            DocPAC = 2
            DocMaiorana = 3
            DocGambardella = 4
            DocPilato = 5
            DocSidis = 6
            DocCrai = 7
            DocSDA = 8
            DocGrieco = 9
            DocIngromarket = 10
            DocProdis = 11
            DocViscio = 12
            DocModerna = 13
            DocUnicoopTirreno = 14
            DocOblerex = 15
            DocMaioranaAffiliati = 16
            DocDolceCapanna = 17
            DocDolceCapannaCash = 18
            DocGottardo = 19
            DocStarHolding = 20
            DocPratesi = 21
            DocDiPalo = 22
            DocMagoSolProf = 23
            DocCaramico = 24
            DocSidisWinCosmos = 25
            DocMonge = 26
            DocLeDelizie = 27
            DocBava = 28
            DocSigmaCampania = 29
            DocOveralGdo = 30
            DocPetrillo = 31
            DocBellu = 32
            DocCasaPiu = 33
            DocVitulano = 34
            DocBirImport = 35
            TrattProdDocCliente = 36
            DocFatigati = 37
            DocEsseci = 38
            DocCesar = 39
            DocGMF = 40
            DocGMFAffiliati = 41
        End Enum

        ' Codici delle gestioni (tabella Gestioni, Settings.Gestioni.GetCodAbilitazione).
        Public Enum Gestioni As Short
            Area_AnagraficheArt_RepartiStat = 1
            OFFERTE = 2
        End Enum

        Public Enum Inventario_Stato As Short
            Bozza = 0
            Chiuso = 1
        End Enum

        Public Enum Inventario_Tipo As Short
            NonDefinito = 0
        End Enum

        Public Enum Lingua As Short
            None = 0
            ' Italian
            Italiano = 1
            IT = 1
        End Enum

        ' Giorni di attivazione dell'offerta (Wincor: Giorno1 = lunedì): i bit di CodGGAttivazione, come GiorniSettimana.
        Public Enum OffertaTestata_CodGGAttivazione As Short
            Giorno1 = 1
            Giorno2 = 2
            Giorno3 = 4
            Giorno4 = 8
            Giorno5 = 16
            Giorno6 = 32
            Giorno7 = 64
        End Enum

        Public Enum PagamentiBase_Tipo As Short
            RimessaDiretta = 1
            RiBa = 2
            Bonifico = 3
            Assegno = 4
            Carta_di_Credito = 5
        End Enum

        Public Enum PuntoVendita_CodModelloBilance As Short
            Nessuno = 0
            Bizerba_WinSWGX = 1
            Bizerba_WinSWGX4 = 2
            MettlerWinShop = 3
            Omega = 4
            Zenith = 5
        End Enum

        ' Modello casse del punto vendita: ApplicaVarArt picks the till driver, ImportDatacollect the reader.
        Public Enum PuntoVendita_CodModelloCasse As Short
            TPVariazioni = 1
            WincorEveo = 2
            WincorEveoMTTP = 3
            ' SysEVO: its driver (SysEVO) and its reader (ImportSystemDC)
            SysEvo = 4
            eSystem = 4
            SysEvoSQLite = 5
            ' NetPOS LeonardoWin: driver Ditron_NetPos, reader ImportNetPosDC
            NetPos = 6
            eLeonardoWin = 6
            ' Procas: driver BelteNix, reader ImportBelteNix
            BelteNix = 7
            eProcas = 7
            ' The stores InterfacciamentoIlConto serves
            IlConto = 8
            Senaf = 8
            eSystemOrafo = 9
            eLeonardoMicro = 10
            eMPoint = 11
            ExportEsterno = 12
            eMagazzinoEsterno = 13
            eShopDirector = 14
            Epos_3G = 15
            TomprintBill = 16
            SeicentoDl = 17
            Cripto_Cassa = 18
            Deposito_Sede_CASIP_Azienda = 19
        End Enum

        Public Enum PuntoVendita_CodModelloEtichette As Short
            Nessuno = 0
            TeldarioProfimax = 1
            TeldarioProfimaxParam1 = 2
        End Enum

        ' FatturaPA_Export writes the member name (RF01..RF19, the FatturaPA codes), so no member has an alias;
        ' RF14 is the margin scheme for second-hand goods that SysEVO tests.
        Public Enum PuntoVendita_FatturaPA_RegimeFiscale As Short
            RF01 = 1 : RF02 = 2 : RF04 = 4 : RF05 = 5 : RF06 = 6 : RF07 = 7 : RF08 = 8 : RF09 = 9 : RF10 = 10
            RF11 = 11 : RF12 = 12 : RF13 = 13 : RF14 = 14 : RF15 = 15 : RF16 = 16 : RF17 = 17 : RF18 = 18 : RF19 = 19
        End Enum

        ' Versione del tracciato TPVariazioni (0: the other price layout of ExportTPVariazioni).
        Public Enum PuntoVendita_VerTPVariazioni As Short
            TpVariazioni_99_9_99_999 = 1
        End Enum

        ' Stato scontrino (Scontrino.CodStato).
        Public Enum Scontrini_Stato As Short
            ' Valid: the readers' Valido is the issued state the accounting export selects; 1 as ImportDC's
            ' filter on the valid rows reads it
            Valido = 1
            Emesso = 1
            Confermato = 1
            Annullato = 2
            ELABORATO = 3
        End Enum

        ' Tipo scontrino (Scontrino.CodTipo); ImportSystemDC's transaction tags give 1 to 7.
        Public Enum Scontrini_Tipo As Short
            ' Sale receipt (NetPos type 1)
            Vendita = 1
            Fiscale = 1
            FiscaleTessera = 2
            Pagamento = 3
            Prelievo = 4
            Apertura = 5
            Chiusura = 6
            Reso = 7
            ' Non-fiscal receipt
            NONFISCALE = 8
            NoFiscale = 8
            ANNULLO = 9
            SCARICO = 10
            DocSospeso = 11
            TipoDR = 12
        End Enum

        ' Stato riga scontrino (ScontrinoDettaglio.CodStato), the same values as Scontrini_Stato.
        Public Enum ScontrinoDettaglio_Stato As Short
            ' Valid: the readers' Valido is the eNormale ImportDC selects and the issued state of the exports
            Valido = 1
            eNormale = 1
            Emesso = 1
            Confermato = 1
            Annullato = 2
            DA_ELABORARE = 3
        End Enum

        ' Tipo riga scontrino (ScontrinoDettaglio.CodTipo): the readers write it, ImportDC splits the discounts by it.
        Public Enum ScontrinoDettaglio_Tipo As Short
            ' Article sale: the readers' sale line is ImportDC's eArticolo
            Vendita = 1
            Normale = 1
            eArticolo = 1
            Articolo = 1
            eArtListino = 2
            eArtScontato = 3
            Reso = 4
            ' Article discount: ImportDC's eSconto (NetPos Offerta_t, BelteNix Offerta)
            eSconto = 5
            Offerta_t = 5
            Offerta = 5
            SCONTO = 5
            ' Payment: ExportTracciatiBase writes Tender rows, ImportTracciatiBase reads TenderED
            Pagamento = 6
            Tender = 6
            TenderED = 6
            RESTO = 7
            Fidelity = 8
            PuntiFidelity = 9
            RitiroPremio = 10
            PrenotazionePremio = 11
            Prelievo = 12
            Versamento = 13
            VAR = 14
            TipoRF = 15
            TipoDR = 16
            TipoRC = 17
            TipoRP = 18
            TipoRS = 19
            TipoBO = 20
            InscrizioneFid = 21
            ' Receipt-level discount, spread over the articles by ImportDC (eScontoTotale): 998 as ImportSystemDC
            ' writes it ("Dati Senza") and BelteNix names it; NetPos Offerta_f
            eScontoTotale = 998
            Offerta_f = 998
            FileDC0998 = 998
            Senza = 998
            Sconto_a_cascata = 998
            ScontoSubTotale = 998
        End Enum

        ' Modo di immissione della riga (ScontrinoDettaglio.CodTipoInput).
        Public Enum ScontrinoDettaglio_TipoInput As Short
            ' Unknown: each reader's third case
            [Default] = 0
            Nullo = 0
            Non_Noto = 0
            ' Keyboard
            Tastiera = 1
            Manuale = 1
            ' Code scanned
            Codice = 2
            Bar_Code_Scanning = 2
            Mouse = 3
            IlConto = 4
        End Enum

        ' Origine del prezzo della riga (ScontrinoDettaglio.CodTipoPrezzo).
        Public Enum ScontrinoDettaglio_TipoPrezzo As Short
            ' Unknown: each reader's third case
            [Default] = 0
            Nullo = 0
            Non_Noto = 0
            ' Keyed in
            Manuale = 1
            Immesso = 1
            Digitato = 1
            ' From the registry
            Anagrafica = 2
            Desunto = 2
            Listino = 2
            Dichiarato = 3
        End Enum

        Public Enum TesseraFid_Stato As Short
            Attiva = 1
        End Enum

        Public Enum TipoValorizzazioneMagazzino As Short
            UltimoPrezzoAcq = 1
        End Enum

    End Module

End Namespace
