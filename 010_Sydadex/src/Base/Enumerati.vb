Namespace Base

    ''' <summary>
    ''' Enumerati condivisi dalle parti del gestionale.
    ''' </summary>
    Public Class Enumerati

        Public Enum DocVendRiga_Tipo As Short
            Merce = 1
            Nota = 2
            FreccGiuInizio = 3
            FreccGiuFine = 4
        End Enum

        Public Enum DocVendRiga_TipoOmaggio As Short
            NonOmaggio = 0
        End Enum

        Public Enum Articolo_TipoVend As Short
            QuantitaFissa = 0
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

    End Class

End Namespace
