' Sends article, offer, coupon, fidelity, department and billing-customer data to the till system
' in two ways: records handed field by field to the API wrapper of the till database, and
' promotion XML files moved into the export folder. ApplicaVarArt drives the main run: offers
' first, then the selected articles not yet written, then the coupon file. Each database write
' fills one of the reusable Sys* records and calls OkScritturaDb, which opens the database itself.
' The public Apply methods close it once after their loops through ChiudiDb. Rows that have been
' handled get their CodStato columns rewritten to processed states.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Text
Imports System.Xml
Imports Sydadex.Anag
Imports Sydadex.Base
Imports Sydadex.Base.Enumerati
Imports Sydadex.Shared
Imports Sydadex.Shared.Log
Imports MiveZaDB

Partial Public Class SysEVO
    Inherits Sydadex.DataExchange.ExportsMFBase

#Region "Attributi"

    ''' <summary>
    ''' IDs of articles already sent to the till by this instance. ApplicaOfferteStandard adds each
    ''' article it rewrites for an offer, and ApplicaVarArt adds every article it meets. An article
    ''' touched by an offer is therefore not written again by the plain article pass, and a repeated
    ''' IDArt in the article table is written once. Entries are only ever added in this class.
    ''' </summary>
    Private _IDsArtVar As New Collection(Of Integer)
    ''' <summary>
    ''' XML writer opened by ApplicaOfferte and written to by ApplicaSysEvoOfferte, and reused by
    ''' ApplicaCoupon. It is non-Nothing only while a document is being built. The Finally blocks
    ''' rely on this: a writer still set there means the document was left unfinished, so its temp
    ''' file must be deleted.
    ''' </summary>
    Private _xtw As System.Xml.XmlTextWriter
    ''' <summary>
    ''' Reusable API records, one per till archive. A writer method sets fields on the matching
    ''' record and then calls OkScritturaDb, which passes the whole record to the API insert.
    ''' OkLetturaDb fills the same record from the database. Any field a method does not set keeps
    ''' what the previous write or read left in it, so the order of calls matters. For example,
    ''' ScriviArt reads an offer into SysOfferte, changes only its effects and writes it back.
    ''' </summary>
    Private SysArticoli As New API.plu_dll
    Private SysOfferte As New API.off_dll
    Private SysClienti As New API.cli_dll
    Private SysFidelity As New API.punti_dll
    Private SysPromozioni As New API.promo_dll
    Private SysReparti As New API.rep_dll

    ''' <summary>
    ''' Variabile che conterrà message box con l'esito delle operazioni inerenti
    ''' richieste dalla libreria databases.dll
    ''' </summary>
    Private _strDescrLastError As String = Nothing

    ''' <summary>
    ''' Variabile che conterrà il numero di errori ricevuti dalla funzione
    ''' richiamata della libreria
    ''' </summary>
    Private _NumeroErroreDb As Integer = 0

#End Region

#Region "Dichiarazione strutture"

    ''' <summary>
    ''' Struttura di appoggio per l'impostazione della data da inviare al posdb.
    ''' </summary>
    ''' <remarks>
    ''' <list>
    ''' <item>
    '''     <term>Note di programmazione</term>
    '''     <description>
    '''     Il database di sistema tratta le date in un formato particolare:
    '''     gli anni vengono passati al netto del 1900, mentre i mesi vanno passati
    '''     sottratti di uno.
    '''     </description>
    ''' </item>
    ''' </list>
    ''' </remarks>
    Public Structure DataPos
        ''' <summary>
        ''' Giorno is the plain day of month, 1 to 31. Only Mese and Anno are shifted when
        ''' DataPerPos builds the structure.
        ''' </summary>
        Public Giorno As Short
        Public Mese As Short
        Public Anno As Short
    End Structure

#End Region

#Region "Enumerazioni"
    ''' <summary>
    ''' Selects which API record OkScritturaDb, OkLetturaDb and OkCancellaDb act on. Each method
    ''' handles only some members. A member with no branch, or with the empty Commessi, Categorie
    ''' and Coupon branches of the write, does nothing. The call still reports success because the
    ''' error number stays 0.
    ''' </summary>
    Private Enum Archivi
        Articoli
        Promozioni
        Categorie
        Clienti
        Commessi
        Coupon
        Fidelity
        Gruppi
        Iva
        Modificatori
        Offerte
        Operatori
        Pagamenti
        Reparti
        Vuoti
    End Enum

    ''' <summary>
    ''' Passed unchanged to DllInsertPlu and DllInsertOfferta as their change-output argument. By
    ''' declaration order No is 0 and Si is 1. Si is the value the OkScritturaDb documentation asks
    ''' for when modified articles are wanted in output.
    ''' </summary>
    Private Enum CreaPlumodif
        No
        Si
    End Enum

#End Region

#Region "Properties"
    ''' <summary>
    ''' Fixed values written into the SByte yes/no option fields of the API records, such as Stato
    ''' and most Flag* fields. These fields take character codes, as shown where FlagPrezzoObbl is
    ''' filled with Asc of a column's text. The same two numbers appear literally as Cumulo values
    ''' in ScriviOfferta.
    ''' </summary>
    Private ReadOnly Property OpzioneSI As SByte
        Get
            Return 49
        End Get
    End Property
    Private ReadOnly Property OpzioneNO As SByte
        Get
            Return 50
        End Get
    End Property

#End Region

#Region "funzioni private"

    ''' <summary>
    ''' Routine con il compito di chiudere il data base gestito dal file databases.dll
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ChiudiDb()
        ' Ends the till database session. Every Ok* call opens the database itself, and every call
        ' to OkScritturaDb and OkLetturaDb in this class passes ChiudiDb False. The session is
        ' therefore still open after the last write, and the public Apply methods call this once
        ' after their loops to close it.
        API.CloseDbase()
    End Sub

    ''' <summary>
    ''' Routine con il compito di apertura del database utilizzando la libreria di funzioni
    ''' contenute nel file databases.dll
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ApriDb()
        ' Opens the till database and keeps the API result in _NumeroErroreDb. Only a nonzero
        ' result puts text from EsitoDbPos into _strDescrLastError. After a 0 result the previous
        ' message stays, so the number, not the message, tells whether the open worked.
        _NumeroErroreDb = API.OpenDbase()
        If _NumeroErroreDb <> 0 Then
            _strDescrLastError = EsitoDbPos(_NumeroErroreDb)
        End If
    End Sub

    ''' <summary>
    ''' routine con lo scopo di convertire il messaggio numerico di esito
    ''' di una operazione sul database casse in stringa, in modo da poterlo
    ''' trascrivere nel campo di log inerente il tipo di operazione richiesta.
    ''' </summary>
    ''' <param name="CodiceErrore">codice di esito della transazione su db</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Il codice errore viene restituito in formato stringa
    ''' (maggiori informazioni sui codici nei manuali di prphyp)
    ''' </remarks>
    Private Function EsitoDbPos(CodiceErrore As Integer) As String
        ' Maps an API result code to the text that callers log or keep in _strDescrLastError. The
        ' codes fall into groups: 0 for success, low numbers for missing or linked records, the
        ' 100 range for offer and field validation, and the 1000 range for library, file and
        ' session states. Any code not listed returns the number in a fixed text. For example, 999
        ' gives 'ERRORE NUMERO 999', so an unexpected code still produces a traceable message.
        Dim strRet As String
        Try
            Select Case CodiceErrore
                Case API.RisultatiDLL.DLL_OK_DB '// NO ERROR (0)
                    strRet = "Procedura andata a buon fine"
                Case API.RisultatiDLL.NO_IVA_DB '     1 =Iva Mancante
                    strRet = "Iva Mancante"
                Case API.RisultatiDLL.NO_OFFERTA_DB '      2 =Offerta Mancante
                    strRet = "Offerta Mancante"
                Case API.RisultatiDLL.NO_PLU_DB '  3 =Plu Mancante (nell'inserimento di un coupon)
                    strRet = "Plu Mancante (nell'inserimento di un coupon)"
                Case API.RisultatiDLL.NO_VUOTO_DB '    4 =Vuoto mancante
                    strRet = "Vuoto mancante"
                Case API.RisultatiDLL.NO_CLIENTE_DB '   5 =Cliente mancante
                    strRet = "Cliente mancante"
                Case API.RisultatiDLL.GENERR_DB '      6 =Generico errore di DB
                    strRet = "Generico errore di DB"
                Case API.RisultatiDLL.KEYNOTFOUND_DB '     7 =Chiave di record non trovata
                    strRet = "Chiave di record non trovata"
                Case API.RisultatiDLL.IVA_DUPL_DB '    8 =Iva Duplicata
                    strRet = "Iva Duplicata"
                Case API.RisultatiDLL.CONNESSIONE_DB '    9 =Connessione in qualche set
                    strRet = "Connessione in qualche set"
                Case API.RisultatiDLL.PARAMERR_DB '    10=Errore parametri routine
                    strRet = "Errore parametri routine"
                Case API.RisultatiDLL.UNDRFLOWPAGE_DB '    11=Numero di pagine minore di 5 (errore interno)
                    strRet = "Numero di pagine minore di 5 (errore interno)"
                Case API.RisultatiDLL.OVRFLOWPAGE_DB '    12=Numero di pagine troppo alto (errore interno)
                    strRet = "Numero di pagine troppo alto (errore interno)"
                Case API.RisultatiDLL.NO_TENDER_DB '    13=Tender Mancante
                    strRet = "Tender Mancante"
                Case API.RisultatiDLL.TENDERCONN_DB '    14=Tender Connesso
                    strRet = "Tender Connesso"
                Case API.RisultatiDLL.ENDOFSET_DB '       15=Si è giunti alla fine della lista member
                    strRet = "Si è giunti alla fine della lista member"
                Case API.RisultatiDLL.NORECPLU_DB '     16=Errore di nessun legame con offerte
                    strRet = "Errore di nessun legame con offerte"
                Case API.RisultatiDLL.NO_CONNESSIONE_DB '    17=Nessuna connessione in qualche set
                    strRet = "Nessuna connessione in qualche set"
                Case API.RisultatiDLL.SCANEOF_DB '  18=Nella scan file,  flag stato eof
                    strRet = "Nella scan file,  flag stato eof"
                Case API.RisultatiDLL.SCANTOF_DB '       19=Inizio del file
                    strRet = "Inizio del file"
                Case API.RisultatiDLL.ACCESS_DENIED_DB '  20=Accesso a record riservato (es. codcli.)
                    strRet = "Accesso a record riservato (es. codcli.)"
                Case API.RisultatiDLL.PLU_CONNESSO_DB '  21=Plu già connesso
                    strRet = "Plu già connesso"
                Case API.RisultatiDLL.ERR_IVA_LINK ' 22=Iva non cancellabile,  poiché risulta essere legata a plu
                    strRet = "Iva non cancellabile,  poiché risulta essere legata a plu"
                Case API.RisultatiDLL.GRUPPO_CONNESSO_DB '  23=Gruppo connesso a BarCode
                    strRet = "Gruppo connesso a BarCode"
                Case API.RisultatiDLL.CATEGORIA_CONNESSO_DB '   24=Categoria connesso a BarCode
                    strRet = "Categoria connesso a BarCode"
                Case API.RisultatiDLL.REPARTO_CONNESSO_DB '   25=Reparto connesso a BarCode
                    strRet = "Reparto connesso a BarCode"
                Case API.RisultatiDLL.NO_REP_TOCONNECT_DB '   26=Nessun reparto da connettere
                    strRet = "Nessun reparto da connettere"
                Case API.RisultatiDLL.REPNOTFOUND_DB '   27=Plu non connesso a reparto
                    strRet = "Plu non connesso a reparto"
                Case API.RisultatiDLL.REPDEFNOTFOUND_DB '   28=Manca il reparto di default (0000)
                    strRet = "Manca il reparto di default (0000)"
                Case API.RisultatiDLL.IVANOTFOUND_DB '  29=IVA da legare a PLU non esistente
                    strRet = "IVA da legare a PLU non esistente"
                Case API.RisultatiDLL.NO_CATEG_DB '  30=Categoria Mancante
                    strRet = "Categoria Mancante"
                Case API.RisultatiDLL.NO_GROUP_DB '  31=Gruppo mancante
                    strRet = "Gruppo mancante"
                Case API.RisultatiDLL.NO_INTCODE_DB '  32=Codice Interno mancante
                    strRet = "Codice Interno mancante"
                Case API.RisultatiDLL.ERR_NUM_MULT_SCALE_DB '  33=Numero di fattori  diverso da 1 per vendite da bilancia.
                    strRet = "Numero di fattori  diverso da 1 per vendite da bilancia."
                Case API.RisultatiDLL.ERR_NUM_DEC_SCALE_DB ' 34=Numero di decimali diverso da 3 per vendite da bilancia.
                    strRet = "Numero di decimali diverso da 3 per vendite da bilancia."
                Case API.RisultatiDLL.ERR_OBBL_PESO_SCALE_DB '35=Occorre rendere obbligatorio l'inserimento del peso per vendite da bilancia.
                    strRet = "Occorre rendere obbligatorio l'inserimento del peso per vendite da bilancia."
                Case API.RisultatiDLL.ERR_EAN2_SCALE_DB ' 36=Un plu venduto da bilancia NON puo' essere un EAN2.
                    strRet = "Un plu venduto da bilancia NON puo' essere un EAN2."
                Case API.RisultatiDLL.ERR_VUOTO_SCALE_DB ' 37=Un plu venduto da bilancia NON puo' essere collegato ad un vuoto.
                    strRet = "Un plu venduto da bilancia NON puo' essere collegato ad un vuoto."

                Case API.RisultatiDLL.VOLTECASO_DB_ERR '     100=Incongruenza volte-caso
                    strRet = "Incongruenza volte-caso"
                Case API.RisultatiDLL.HALOLALO_DB_ERR '  101=Errore nei dati Halo-Lalo
                    strRet = "Errore nei dati Halo-Lalo"
                Case API.RisultatiDLL.DESCR_DB_ERR '   102=Il campo descrizione non è stato introdotto
                    strRet = "Il campo descrizione non è stato introdotto"
                Case API.RisultatiDLL.SOGLIASUBT_DB_ERR ' 	 103=La soglia subtotale è minore dell'effetto
                    strRet = "La soglia subtotale è minore dell'effetto"
                Case API.RisultatiDLL.VOLTE_DB_ERR ' 104=Il valore di volte non è supportato dal tipo offerta
                    strRet = "Il valore di volte non è supportato dal tipo offerta"
                Case API.RisultatiDLL.CUMULO_SU_OFF ' 105=Il flag cumulo non può essere 2 per questo tipo di offerta
                    strRet = "Il flag cumulo non può essere 2 per questo tipo di offerta"
                Case API.RisultatiDLL.NOCODPLU_DB_ERR ' 	106=Il  codice di riferimento dell'offerta non può essere vuoto
                    strRet = "Il  codice di riferimento dell'offerta non può essere vuoto"
                Case API.RisultatiDLL.CODPLU_DB_ERR ' 	107=Il codice plu immesso nel codice di riferimento non esiste in tabella
                    strRet = "Il codice plu immesso nel codice di riferimento non esiste in tabella"
                Case API.RisultatiDLL.VALEFF_DB_ERR ' 108=Il valore effetto non è congruente con gli altri dati
                    strRet = "Il valore effetto non è congruente con gli altri dati"
                Case API.RisultatiDLL.CODCOUP_DB_ERR '   109=Il coupon immesso nel codice di riferimento non esiste in tabella
                    strRet = "Il coupon immesso nel codice di riferimento non esiste in tabella"
                Case API.RisultatiDLL.SOGLIA_DB_ERR '   110=Per questo tipo di offera le soglie devono essere a zero
                    strRet = "Per questo tipo di offera le soglie devono essere a zero"
                Case API.RisultatiDLL.PREZZIALT_DB_ERR '      111=Non tutti i prezzi alternativi sono contenuti nell'halo lalo
                    strRet = "Non tutti i prezzi alternativi sono contenuti nell'halo lalo"
                Case API.RisultatiDLL.CASO_DB_ERR '      112=Il valore di casualità non può essere attivo
                    strRet = "Il valore di casualità non può essere attivo"
                Case API.RisultatiDLL.DATAFINE_DB_ERR '          113=La data di inizio è posteriore a quella di fine
                    strRet = "La data di inizio è posteriore a quella di fine"
                Case API.RisultatiDLL.VUOTO_MAXM_DB_ERR '       114=Il collegamento Plu-Vuoto non può essere effettuato per incongruenza con il Num. Moltiplicazioni
                    strRet = "Il collegamento Plu-Vuoto non può essere effettuato per incongruenza con il Num. Moltiplicazioni"
                Case API.RisultatiDLL.VUOTO_NUMM_DB_ERR '      115=Il collegamento Plu-Vuoto non puo' essere effettuato per incongruenza con le cifre significative sulla moltiplicazione
                    strRet = "Il collegamento Plu-Vuoto non puo' essere effettuato per incongruenza con le cifre significative sulla moltiplicazione"
                Case API.RisultatiDLL.FAT_CONV_DB_ERR '       116=Il fattore di conversione e' errato
                    strRet = "Il fattore di conversione e' errato"
                Case API.RisultatiDLL.OFF_MOLT_DB_ERR '      117=Offerta MxN e cifre significative su molt. per gli articoli collegati
                    strRet = "Offerta MxN e cifre significative su molt. per gli articoli collegati"
                Case API.RisultatiDLL.EAN2_MOLT_DB_ERR '  118=Errore Ean2/moltiplicazioni
                    strRet = "Errore Ean2/moltiplicazioni"
                Case API.RisultatiDLL.COD_OPERAT_DB_ERR ' 119=Codice già presente nel file operatore
                    strRet = "Codice già presente nel file operatore"
                Case API.RisultatiDLL.COD_CLI_DB_ERR '120=Codice gia presente nel file cliente
                    strRet = "Codice gia presente nel file cliente"
                Case API.RisultatiDLL.OFF5_EAN2_DB_ERR '122=Codice per messaggio esplicito errore collegamento offerta/plu
                    strRet = "Codice per messaggio esplicito errore collegamento offerta/plu"

                Case API.RisultatiDLL.EFT_DB_ERR ' 137=Tender con EFT attivo e dati incongruenti
                    strRet = "Tender con EFT attivo e dati incongruenti"
                Case API.RisultatiDLL.SOGLIANUM_DB_ERR '   138=Le offerte di tipo 10 e 11 devono avere attiva la soglia in qty
                    strRet = "Le offerte di tipo 10 e 11 devono avere attiva la soglia in qty"
                Case API.RisultatiDLL.DATARANGE_DB_ERR '142=la data di attivazione coincide con un altro record (promozioni)
                    strRet = "la data di attivazione coincide con un altro record (promozioni)"
                Case API.RisultatiDLL.VEND_NO_BLOC_DB_ERR ' 144=il plu ha il costo impostato ma la vendita non è bloccata (promozioni)
                    strRet = "il plu ha il costo impostato ma la vendita non è bloccata (promozioni)"
                Case API.RisultatiDLL.PROMONOTF_DB_ERR ' 145=la promozione impostata nel plu non esiste
                    strRet = "la promozione impostata nel plu non esiste"
                Case API.RisultatiDLL.MANCAPROMO_DB_ERR ' 146=il plu ha una rendita o un costo ma non ha impostato il codice della promozione
                    strRet = "il plu ha una rendita o un costo ma non ha impostato il codice della promozione"
                Case API.RisultatiDLL.PROMO_FILE_ERR ' 	147=errore nel file promozioni
                    strRet = "errore nel file promozioni"
                Case API.RisultatiDLL.NO_RENDITA_COSTO_DB_ERR ' 148=il plu ha una promozione impostata,  ma non ha una rendita o un costo (promozioni)
                    strRet = "il plu ha una promozione impostata,  ma non ha una rendita o un costo (promozioni)"
                Case API.RisultatiDLL.PROMO_CONN_ERR ' 149=promozione gia' connessa ad un cliente
                    strRet = "promozione gia' connessa ad un cliente"
                Case API.RisultatiDLL.PROMO_NONSALV_ERR ' 150=Promozione non ancora memorizzata
                    strRet = "Promozione non ancora memorizzata"
                Case API.RisultatiDLL.RITARDOOFF_DB_ERR ' 151=Offerta con azione posticipata non legata a fidelity
                    strRet = "Offerta con azione posticipata non legata a fidelity"
                Case API.RisultatiDLL.MULTISOGLIACAUSA_ERR '	152=Errore multisoglia (troppe cause)
                    strRet = "Errore multisoglia (troppe cause)"
                Case API.RisultatiDLL.ER_PLUMESE_DB ' 	153=Errore nell'inserimento del plu nel file statistico mensile
                    strRet = "Errore nell'inserimento del plu nel file statistico mensile"
                Case API.RisultatiDLL.CLIEXT_NOFIND_DB_ERR '154=Errore: non esiste relazione tra clienti e clienti estesi
                    strRet = "Errore: non esiste relazione tra clienti e clienti estesi"
                Case API.RisultatiDLL.FORN_NOT_FOUND '155=Non esiste il codice fornitore da collegare al plu
                    strRet = "Non esiste il codice fornitore da collegare al plu"
                Case API.RisultatiDLL.PLUBCRDISALL_DB '       156=Disallineamento del file plu con il file bcr
                    strRet = "Disallineamento del file plu con il file bcr"
                Case API.RisultatiDLL.CODTEN_DB_ERR '    157=Il codice tender immesso non esiste in archivio
                    strRet = "Il codice tender immesso non esiste in archivio"


                Case API.RisultatiDLL.CLIFID_NOTFOUND ' 	180=Cliente non trovato nel file fidelity (listacli.dat)
                    strRet = "Cliente non trovato nel file fidelity (listacli.dat)"

                ' Codes from 1000 up describe library, file or session states rather than a bad
                ' record. Some are labelled warnings, such as 1003, 1005 and 1014. OkScritturaDb,
                ' OkLetturaDb and OkCancellaDb still treat every nonzero code as a failure and log
                ' it as an error.
                Case API.RisultatiDLL.DLL_ERR_DB '      1000=Errore nella dll
                    strRet = "Errore nella dll"
                Case API.RisultatiDLL.DLL_ERROPEN_DB '     1001=Errore aprendo il database delle casse
                    strRet = "Errore aprendo il database delle casse"
                Case API.RisultatiDLL.DLL_ERRFILECFG_DB ' 	1002=Errore nel file di configurazione della dll
                    strRet = "Errore nel file di configurazione della dll"
                Case API.RisultatiDLL.DLL_ALREADYLINKED_DB '1003=L'offerta e l'articolo sono già collegati (warning)
                    strRet = "L'offerta e l'articolo sono già collegati (warning)"
                Case API.RisultatiDLL.DLL_KEYNOTFOUND_DB ' 1004=Codice non trovato in archivio
                    strRet = "Codice non trovato in archivio"
                Case API.RisultatiDLL.DLL_OFFNOTLINKED ' 	1005=Warning: l'offerta non e' linkata al plu specificato
                    strRet = "Warning: l'offerta non e' linkata al plu specificato"
                Case API.RisultatiDLL.DLL_ERROPENFILECLI '	According with the result codes in databases.dll, this code (1006/ERR_APPCLIST) cannot be generated.
                    strRet = "Errore aprendo listacli.dat"
                Case API.RisultatiDLL.DLL_ERRDBCLI ' 	1007=Errore nel db dei clienti (fidelity)
                    strRet = "Errore nel db dei clienti (fidelity)"
                Case API.RisultatiDLL.DLL_ERROPENFILETMP ' 	1008=Errore nella creazione del file temporaneo (fidelity)
                    strRet = "Errore nella creazione del file temporaneo (fidelity)"
                Case API.RisultatiDLL.DLL_FILEDBMISSING ' 		1009=Mancano i file db per l'allineamento tra clienti e fidelity
                    strRet = "Mancano i file db per l'allineamento tra clienti e fidelity"
                Case API.RisultatiDLL.DLL_ERROPENDBFID ' 	1010=Errore aprendo il database di fidelity (promo_db)
                    strRet = "Errore aprendo il database di fidelity (promo_db)"
                Case API.RisultatiDLL.DLL_ERRWRITE_DB '1011=Errore scrivendo nel data base di fidelity (promo_db)
                    strRet = "Errore scrivendo nel data base di fidelity (promo_db)"
                Case API.RisultatiDLL.DLL_ERROPENFILECLIMSG '      1012=Errore aprendo il file dei messaggi (msgcli.dat)
                    strRet = "Errore aprendo il file dei messaggi (msgcli.dat)"
                Case API.RisultatiDLL.DLL_ERRWRITEFILECLI '     1013=Errore scrivendo il file dei messaggi (msgcli.dat)
                    strRet = "Errore scrivendo il file dei messaggi (msgcli.dat)"
                Case API.RisultatiDLL.DLL_MSGCLINOTEQUAL '      1014=Warning: il cliente non e' linkato al messaggio specificato
                    strRet = "Warning: il cliente non e' linkato al messaggio specificato"
                Case API.RisultatiDLL.DLL_ERRCLOSEDB '	According with the result codes in databases.dll, this code (1015/ERR_CHIUSURA_DB) cannot be generated.
                    strRet = "Errore durante la chiusura del database casse."
                Case API.RisultatiDLL.DLL_ERRSN '	According with the result codes in databases.dll, this code (1016/ERR_NOPASS) cannot be generated.
                    strRet = "Dll non registrata con protezione password."

                Case API.RisultatiDLL.DLL_MULT_INSTANCES_DB ' 	1102=DATABASE APERTO DA UN'ALTRA APPLICAZIONE(RIPROVARE IN SEGUITO).
                    strRet = "DATABASE APERTO DA UN'ALTRA APPLICAZIONE(RIPROVARE IN SEGUITO)."

                Case API.RisultatiDLL.DLL_ERRPROMOMISSING ' 	1017=Funzione DllPromocli: specificato un Tipo Promozione diverso da zero ma il campo promozione e' zero
                    strRet = "Funzione DllPromocli: specificato un Tipo Promozione diverso da zero ma il campo promozione e' zero"

                Case API.RisultatiDLL.DLL_DBOPENED ' 	1100=warning: database aperto
                    strRet = "warning: database aperto"
                Case API.RisultatiDLL.DLL_DBCLOSED ' 	1101=warning: database chiuso
                    strRet = "warning: database chiuso"

                Case Else
                    strRet = "ERRORE NUMERO " & CodiceErrore
            End Select
        Catch ex As Exception
            ' The Catch guards only the message building. If it is ever reached, the exception
            ' text takes the place of the mapped message, so the function still returns a string.
            strRet = ex.Message.ToString
        End Try
        Return strRet
    End Function

    ''' <summary>
    ''' Routine che in base all'archivio d'input effettua la scrittura
    ''' su db di sistema utilizzando la libreria database.dll
    ''' </summary>
    ''' <param name="CodicePlu">Valorizzare a null nel caso il tipo di archivio non esiga l'impostazione del codice ricerca</param>
    ''' <param name="Archivio">specifica su quale archivio effettuare la scrittura dati</param>
    ''' <param name="CreaModifichePlu">
    '''Valorizzare a 1 nel caso in cui si vogliano ottenere in uscita gli articoli modificati
    '''(per effettuare aggiornamenti sulle casse real-time)
    ''' </param>
    ''' <param name="ChiudiDb">Specifica se è necessario chiudere o meno il database di sistema alla fine della routine</param>
    ''' <returns>False in caso di errore. La variabile _strDescrLastError conterrà il messaggio esplicativo</returns>
    ''' <remarks></remarks>
    Private Function OkScritturaDb(CodicePlu As String, Archivio As Archivi, CreaModifichePlu As CreaPlumodif, ChiudiDb As Boolean) As Boolean
        ' Writes the Sys* record chosen by Archivio, which the caller must have filled beforehand,
        ' and turns the API result into True or False. The database is opened on every call
        ' without checking the open result. The error number is reset first, so an archive with no
        ' insert branch returns True. The Finally closes the database only when ChiudiDb is True.
        ' This also happens after the early Return False and after an exception.
        Dim result As Boolean
        Try
            API.OpenDbase()
            _NumeroErroreDb = 0
            Select Case Archivio
                Case Archivi.Articoli
                    ' In Visual Basic, comparing a string with Nothing treats Nothing as empty, so
                    ' a code made only of spaces is rejected. CodicePlu is only checked here,
                    ' never assigned: the code actually written is whatever SysArticoli.Codice
                    ' already holds.
                    If CodicePlu.Trim = Nothing Then
                        _strDescrLastError = "Codice articolo mancante"
                        Return False
                    Else
                        _NumeroErroreDb = API.DllInsertPlu(SysArticoli, CreaModifichePlu)
                    End If
                Case Archivi.Promozioni
                    _NumeroErroreDb = API.DllInsertPromozione(SysPromozioni)
                Case Archivi.Clienti
                    _NumeroErroreDb = API.DllInsertCliente(SysClienti)
                Case Archivi.Fidelity
                    _NumeroErroreDb = API.DllInsertPunti(SysFidelity)
                Case Archivi.Offerte
                    _NumeroErroreDb = API.DllInsertOfferta(SysOfferte, CreaModifichePlu)
                Case Archivi.Reparti
                    _NumeroErroreDb = API.DllInsertReparto(SysReparti)
                ' Commessi, Categorie and Coupon have no insert. The error number stays 0, and the
                ' call reports success without writing anything.
                Case Archivi.Commessi

                Case Archivi.Categorie

                Case Archivi.Coupon

            End Select
            ' _strDescrLastError is set only on failure. After a success it still holds the text
            ' of the last failure, so callers read it only in their failure branches.
            If _NumeroErroreDb = 0 Then
                result = True
            Else
                result = False
                _strDescrLastError = EsitoDbPos(_NumeroErroreDb)
            End If
        Catch ex As Exception
            result = False
            ' An exception's message is kept behind a fixed prefix and a carriage return. Log
            ' lines built from _strDescrLastError can therefore span two lines.
            _strDescrLastError = String.Concat("Errore nella scrittura dei dati", vbCr, ex.Message.ToString)
        Finally
            If ChiudiDb Then API.CloseDbase()
        End Try
        Return result

    End Function

    ''' <summary>
    ''' Routine con lo scopo di cancellare un dato tipo di record in base al codice ricerca dallo stesso.
    ''' </summary>
    ''' <param name="Archivio">Archivio nel quale eseguire la cancellazione dei dati</param>
    ''' <param name="CodiceRicerca">Codice di ricerca</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OkCancellaDb(Archivio As Archivi, CodiceRicerca As String) As Boolean
        ' Deletes one record by key. For Articoli the key goes into SysArticoli.Codice; for
        ' Offerte it is parsed as a Short into SysOfferte.CodiceOfferta. Any other archive deletes
        ' nothing and returns True. A non-numeric or out-of-range offer key throws inside the Try
        ' and returns False with the generic read-error prefix. For example, '40000' is beyond the
        ' Short range. Unlike the write and read helpers, this method always closes the database
        ' in its Finally.
        Dim result As Boolean
        Try
            _NumeroErroreDb = 0

            API.OpenDbase()
            Select Case Archivio

                Case Archivi.Articoli
                    ' This overwrites the code in the shared article record. Only the code is set;
                    ' the other fields keep their last values when the record is passed to the
                    ' delete.
                    SysArticoli.Codice = CodiceRicerca
                    _NumeroErroreDb = API.DllDeletePlu(SysArticoli)

                Case Archivi.Offerte
                    SysOfferte.CodiceOfferta = Short.Parse(CodiceRicerca)
                    _NumeroErroreDb = API.DllDeleteOfferta(SysOfferte)
            End Select
            If _NumeroErroreDb = 0 Then
                result = True
            Else
                result = False
                _strDescrLastError = EsitoDbPos(_NumeroErroreDb)
            End If
        Catch ex As Exception
            result = False
            _strDescrLastError = String.Concat("Errore nella lettura dei dati", vbCr, ex.Message.ToString)
        Finally
            API.CloseDbase()
        End Try
        Return result

    End Function

    ''' <summary>
    ''' Routine che in base all'archivio d'input effettua la lettura dal
    ''' db di sistema utilizzando la libreria database.dll
    ''' </summary>
    ''' <param name="Archivio">specifica su quale archivio effettuare la scrittura dati</param>
    ''' <param name="CodiceRicerca">Valorizzare a null nel caso il tipo di archivio non esiga l'impostazione del codice ricerca</param>
    ''' <param name="ChiudiDb">Specifica se è necessario chiudere o meno il database di sistema alla fine della routine</param>
    ''' <returns>False in caso di errore. La variabile _strDescrLastError conterrà il messaggio esplicativo</returns>
    ''' <remarks></remarks>
    Private Function OkLetturaDb(Archivio As Archivi, CodiceRicerca As String,
                         ChiudiDb As Boolean) As Boolean
        ' Loads one record into the shared Sys* record by setting its key and calling the API
        ' read. After a success the record holds the stored values, and a following OkScritturaDb
        ' writes them back with any changes. The key is parsed as a Short for Offerte, so a code
        ' such as 'A1' throws and returns False. The database is closed only when ChiudiDb is True
        ' and the read did not throw, because the close sits inside the Try and not in a Finally.
        Dim result As Boolean
        Try
            _NumeroErroreDb = 0
            API.OpenDbase()
            Select Case Archivio
                Case Archivi.Articoli
                    SysArticoli.Codice = CodiceRicerca
                    _NumeroErroreDb = API.DllReadPlu(SysArticoli)
                Case Archivi.Clienti
                    SysClienti.Codice = CodiceRicerca
                    _NumeroErroreDb = API.DllReadCliente(SysClienti)
                Case Archivi.Fidelity
                    SysFidelity.Codice = CodiceRicerca
                    _NumeroErroreDb = API.DllReadPunti(SysFidelity)

                Case Archivi.Offerte
                    SysOfferte.CodiceOfferta = Short.Parse(CodiceRicerca)
                    _NumeroErroreDb = API.DllReadOfferta(SysOfferte)

            End Select
            If _NumeroErroreDb = 0 Then
                result = True
            Else
                result = False
                _strDescrLastError = EsitoDbPos(_NumeroErroreDb)
            End If
            If ChiudiDb = True Then
                API.CloseDbase()
            End If
        Catch ex As Exception
            result = False
            _strDescrLastError = String.Concat("Errore nella lettura dei dati", vbCr, ex.Message.ToString)
        End Try
        Return result

    End Function

#End Region

#Region "funzioni pubbliche"
    ''' <summary>
    ''' Splits a date into the Short fields the till records expect. When SottraeMese is True the
    ''' month is reduced by one, so month 1 becomes 0 and month 12 becomes 11. Every caller in this
    ''' class passes True. The year becomes year minus 1900, so every year from 2000 on gives three
    ''' digits, above 99. On an exception the function value is reset to the default structure, with
    ''' all three fields 0.
    ''' </summary>
    Public Function DataPerPos(DataPassata As Date, SottraeMese As Boolean) As DataPos
        Try
            With DataPerPos
                .Giorno = CShort(DataPassata.Day)
                .Mese = CShort(DataPassata.Month)
                If SottraeMese Then .Mese -= 1S
                .Anno = CShort(CShort(DataPassata.Year) - 1900)
            End With
        Catch ex As Exception
            DataPerPos = Nothing
        End Try

    End Function
#End Region

    ''' <summary>
    ''' Builds one till article record from an article row and one of its checkout-code rows, and
    ''' writes it. It returns False only when the article write fails. The optional arguments come
    ''' from ApplicaOfferteStandard. PrzVendOff is the offer price, CodOffCasseTaglioPrezzo is the
    ''' till offer code for a price cut (-1 means none), and PrzVendOff2 to PrzVendOff4 are the tier
    ''' prices. In a price cut the article keeps its own price, and the linked till offer is read
    ''' and rewritten with the differences as its effects. Failed offer writes are only logged.
    ''' </summary>
    Private Function ScriviArt(ByRef drArt As DataRow,
                               ByRef drArtCodCassa As DataRow,
                               Optional PrzVendOff As Decimal = 0,
                               Optional CodOffCasseTaglioPrezzo As Short = -1,
                               Optional PrzVendOff2 As Decimal = 0,
                               Optional PrzVendOff3 As Decimal = 0,
                               Optional PrzVendOff4 As Decimal = 0) As Boolean
        Dim result As Boolean = True

        ' The checkout code, not the article, is the till key. An article with several codes is
        ' written once per code, and each write takes its price, pack size and type from
        ' drArtCodCassa.
        Dim CodArt As String = drArtCodCassa("Codice").ToString.Trim
        Dim ArticoloTipoVend As Articolo_TipoVend = CType(CShort(drArt("CodTipoVendArt")), Articolo_TipoVend)
        Dim ArtCodCassaTipo As ArtCodiceCassa_Tipo = CType(drArtCodCassa("CodTipo"), ArtCodiceCassa_Tipo)
        Dim CodOffertaCassa As Short = CShort(drArtCodCassa("CodOffertaCassa"))

        With SysArticoli

            .Codice = CodArt

            ' The last argument is True only when a price-cut offer code was passed. 25 is the
            ' length handed to GetDescrArtBreve.
            .Descrizione = GetDescrArtBreve(drArtCodCassa("Descrizione").ToString.Trim,
                                            drArt("Descrizione").ToString.Trim,
                                            drArt("DescrBreve").ToString.Trim, 25, Not CodOffCasseTaglioPrezzo = -1)

            ' NumPezzi is the piece count of the checkout code. The price-cut path requires
            ' exactly 1. A code of the same article with more pieces falls into the second pricing
            ' branch below, where GetPrzVend receives PrzVendOff.
            Dim NumPezzi As Integer = CInt(drArtCodCassa("NumPezzi"))

            ' A checkout code of type offer carries its own offer code. A negative price on
            ' such a code is not a price. It becomes a subtotal value discount bound to the
            ' fidelity card, valid from the collection start to the collection end,
            ' and the article price becomes 0. Example: price -5 gives an offer with effect 5
            ' and a plu with price 0.
            If ArtCodCassaTipo = ArtCodiceCassa_Tipo.CodCassaOfferta Then
                .Prezzo = CDbl(drArtCodCassa("Prezzo"))
                If .Prezzo < 0 Then
                    ScriviOfferta(String.Empty,
                                  CodOffertaCassa,
                                  drArtCodCassa("CodRaccoltaFid").ToString.Trim,
                                  drArtCodCassa("CodCategoriaTessFid").ToString,
                                  OffertaDettaglio_CodTipoEntitaAnag.TesseraFid,
                                  OffertaDettaglio_Tipo.SconValSubtot,
                                  GiorniSettimana.Tutti,
                                  OffertaDettaglio_CodTipoValoreAttivazione.ValQty,
                                  String.Empty,
                                  CDate(drArtCodCassa("RaccoltaFidelity_DataInizio")),
                                  CDate(drArtCodCassa("RaccoltaFidelity_DataFine")),
                                  1, 1, Math.Abs(.Prezzo), 0, 0, 0, 0, 0, 0, 0, 0)
                    .Prezzo = 0
                End If
            Else
                ' Price-cut case: an offer code was given, the offer price is positive, the
                ' article is sold by unit and the code is a single piece. Here GetPrzVend gets 0
                ' instead of PrzVendOff in the offer-price slot. The discount is then carried by
                ' the offer effects computed further down from this .Prezzo. In every other case
                ' GetPrzVend receives PrzVendOff, which is 0 unless the caller passed an offer
                ' price.
                If PrzVendOff > 0 AndAlso CodOffCasseTaglioPrezzo <> -1 AndAlso
                   ArticoloTipoVend = Articolo_TipoVend.Unita AndAlso NumPezzi = 1 Then
                    .Prezzo = CDbl(GetPrzVend(drArt.GetChildRows("Articoli_PrezziVendita"),
                                              CDec(drArtCodCassa("Prezzo")),
                                              CDec(drArtCodCassa("ScontoVal")),
                                              CDec(drArtCodCassa("ScontoPerc")), NumPezzi,
                                              0, 1))
                Else
                    .Prezzo = CDbl(GetPrzVend(drArt.GetChildRows("Articoli_PrezziVendita"),
                                              CDec(drArtCodCassa("Prezzo")),
                                              CDec(drArtCodCassa("ScontoVal")),
                                              CDec(drArtCodCassa("ScontoPerc")), NumPezzi,
                                              PrzVendOff, 1))
                End If

            End If

            ' An offer-type checkout code, or any code whose computed price is 0, gets status
            ' OpzioneNO. Every other code gets OpzioneSI.
            .Stato = If(ArtCodCassaTipo = ArtCodiceCassa_Tipo.CodCassaOfferta OrElse .Prezzo = 0, OpzioneNO, OpzioneSI)

            ' With alternative prices enabled, slots 0 to 3 come from GetPrzVend called with the
            ' last argument 2 to 5 and no base price or discounts, and slot 4 repeats the main
            ' price. Without them, all five slots hold the main price; for example, a price of
            ' 2.40 fills every slot with 2.40.
            If _EnableAlternativePrices Then
                Dim tmp As Decimal
                .FlagPrezzoMod = OpzioneSI
                ReDim .ArrayPrezziAlternativi(4)
                tmp = GetPrzVend(drArt.GetChildRows("Articoli_PrezziVendita"), 0, 0, 0,
                                 CInt(drArtCodCassa("NumPezzi")), 0, 2)
                .ArrayPrezziAlternativi(0) = CDbl(tmp)
                tmp = GetPrzVend(drArt.GetChildRows("Articoli_PrezziVendita"), 0, 0, 0,
                                 CInt(drArtCodCassa("NumPezzi")), 0, 3)
                .ArrayPrezziAlternativi(1) = CDbl(tmp)
                tmp = GetPrzVend(drArt.GetChildRows("Articoli_PrezziVendita"), 0, 0, 0,
                                 CInt(drArtCodCassa("NumPezzi")), 0, 4)
                .ArrayPrezziAlternativi(2) = CDbl(tmp)
                tmp = GetPrzVend(drArt.GetChildRows("Articoli_PrezziVendita"), 0, 0, 0,
                                 CInt(drArtCodCassa("NumPezzi")), 0, 5)
                .ArrayPrezziAlternativi(3) = CDbl(tmp)
                .ArrayPrezziAlternativi(4) = .Prezzo
            Else
                'impostiamo a zero il prezzo alternativo.
                .FlagPrezzoMod = OpzioneNO
                .ArrayPrezziAlternativi = {.Prezzo, .Prezzo, .Prezzo, .Prezzo, .Prezzo}
            End If

            Dim dblValIva As Double

            If PuntoVendita.FatturaPA_RegimeFiscale = PuntoVendita_FatturaPA_RegimeFiscale.RF14 Then
                dblValIva = 0.00000002 'tricamuffa per dire alla procedura di non inserire l'iva sullo scontrino.
            Else
                dblValIva = CDbl(drArt("AliquotaIVA"))
                ' A zero rate is replaced by the nature code divided by 10^8. For example, nature
                ' code 3 gives 0.00000003, while a nature code of 0 leaves the rate at 0.
                If dblValIva = 0 Then
                    dblValIva = CDbl(drArt("CodNaturaAliquotaIVA")) / 100000000
                End If
            End If

            .Iva = dblValIva
            ' Fixed bounds written into every article record. Neither value comes from the rows.
            .ValoreMassimo = 999999.99
            .ValoreMinimo = 0

            '*************************************
            If PrzVendOff > 0 AndAlso CodOffCasseTaglioPrezzo <> -1 AndAlso
               ArticoloTipoVend = Articolo_TipoVend.Unita AndAlso NumPezzi = 1 Then
                ' Reads the price-cut offer into SysOfferte so that only its effect values change.
                ' The rest of the offer, already written by ApplicaOfferteStandard through
                ' ScriviOfferta, is kept. ScriviOfferta writes this offer type with all effects at
                ' 0, so this is where they get their values. The database is left open for the
                ' write that follows.
                If OkLetturaDb(Archivi.Offerte, CodOffCasseTaglioPrezzo.ToString, False) Then
                    Dim ValSub As Double
                    ' The tier 1 effect is the unit discount: article price minus offer price,
                    ' rounded to cents with halves away from zero. For example, .Prezzo 3.50 and
                    ' PrzVendOff 2.99 give 0.51. The effect is assigned only when it differs, but
                    ' the offer is written back below either way.
                    ValSub = Math.Round(.Prezzo - CDbl(PrzVendOff), 2, MidpointRounding.AwayFromZero)
                    If SysOfferte.ValoreEffetto(0) <> ValSub Then
                        SysOfferte.ValoreEffetto(0) = ValSub
                    End If

                    ' The further tiers are nested. Tier 3 is computed only when tier 2 has a
                    ' price, and tier 4 only when tier 3 has one. Each tier multiplies the price
                    ' by that tier's quantity threshold, read from the stored offer. For example,
                    ' .Prezzo 3.50, SogliaPluNum(1) 2 and PrzVendOff2 6.00 give 3.50 × 2 − 6.00 =
                    ' 1.00.
                    If PrzVendOff2 <> 0 Then
                        ValSub = Math.Round(.Prezzo * SysOfferte.SogliaPluNum(1) - CDbl(PrzVendOff2), 2, MidpointRounding.AwayFromZero)
                        If SysOfferte.ValoreEffetto(1) <> ValSub Then
                            SysOfferte.ValoreEffetto(1) = ValSub
                        End If
                        If PrzVendOff3 <> 0 Then
                            ValSub = Math.Round(.Prezzo * SysOfferte.SogliaPluNum(2) - CDbl(PrzVendOff3), 2, MidpointRounding.AwayFromZero)
                            If SysOfferte.ValoreEffetto(2) <> ValSub Then
                                SysOfferte.ValoreEffetto(2) = ValSub
                            End If

                            If PrzVendOff4 <> 0 Then
                                ValSub = Math.Round(.Prezzo * SysOfferte.SogliaPluNum(3) - CDbl(PrzVendOff4), 2, MidpointRounding.AwayFromZero)
                                If SysOfferte.ValoreEffetto(3) <> ValSub Then
                                    SysOfferte.ValoreEffetto(3) = ValSub
                                End If
                            End If
                        End If
                    End If

                    ' The offer is written back even when no effect changed. A failure is logged
                    ' but does not change ScriviArt's result.
                    If OkScritturaDb(String.Empty, Archivi.Offerte, CreaPlumodif.Si, False) Then
                        Log.WriteLog(LevelType.Info, LoggerType.Database, String.Format("Scrittura offerta '{0}' effettauta correttamente.", CodOffCasseTaglioPrezzo), Nothing, Nothing)

                    Else
                        Log.WriteLog(LevelType.Error, LoggerType.Database, String.Format("Errore scrittura offerta '{0}' errore: '{1}'", CodOffCasseTaglioPrezzo, _strDescrLastError))

                    End If
                Else
                    Log.WriteLog(LevelType.Error, LoggerType.Database, String.Format("Errore lettura offerta taglio prezzo codice '{0}' errore '{1}'", CodOffCasseTaglioPrezzo, _strDescrLastError))
                End If
            End If
            '*************************************

            ReDim .ArrayOfferteAmt(9)
            ' ArrayOfferteAmt was reset to ten zeros just above. An offer-type code links only to
            ' its own till offer, in slot 0. Other codes get the quantity offer codes that
            ' GetCodiciOfferteQta returns for the article, parsed as Short, one per slot. The
            ' array has ten slots, so an eleventh code would fall outside it and throw. A
            ' non-numeric code throws in Short.Parse.
            If ArtCodCassaTipo = ArtCodiceCassa_Tipo.CodCassaOfferta Then
                .ArrayOfferteNum = {CodOffertaCassa, 0, 0, 0, 0, 0, 0, 0, 0, 0}
            Else
                ReDim .ArrayOfferteNum(9)
                Dim tmpArr As String() = GetCodiciOfferteQta(CInt(drArt("IDArt")))
                For i As Integer = 0 To tmpArr.GetUpperBound(0)
                    .ArrayOfferteNum(i) = Short.Parse(tmpArr(i))
                Next
            End If
            ' Asc gives the character code of the first character of the column text, so the text
            ' '1' becomes 49. An empty text makes Asc throw, and nothing in ScriviArt catches it.
            .FlagPrezzoObbl = CType(Asc(drArt("OpzioniVendita_CodImpostaPrezzo").ToString), SByte)
            .FlagValiditaObbl = OpzioneNO
            .FlagQuantObbl = CType(Asc(drArt("OpzioniVendita_CodImpostaQuantita").ToString), SByte)
            .FlagStringaObbl = If(CBool(drArt("OpzioniVendita_ObbligoCodiceAccessorio")), OpzioneSI, OpzioneNO)
            .FlagReso = If(CBool(drArt("OpzioniVendita_ResoConsentito")), OpzioneSI, OpzioneNO)
            .FlagScontabSubtot = If(CBool(drArt("OpzioniVendita_ScontiSubtotale")), OpzioneSI, OpzioneNO)
            .FlagScontabile = If(CBool(drArt("OpzioniVendita_Scontabile")), OpzioneSI, OpzioneNO)
            .FlagBapPostPlu = If(CBool(drArt("OpzioniVendita_EseguiScript")), OpzioneSI, OpzioneNO)

            ' FlagEan2 depends on the checkout-code type. For the two barcode types, a 6-character
            ' code and a 7-character code each get their own value. Any other length leaves
            ' FlagEan2 as the previous article written through SysArticoli left it. Every other
            ' code type takes the same FlagEan2, and the sale type sets decimals and
            ' multiplications: weight gives 2 and 1, volume or area 3 and 1, anything else 0 and
            ' 3.
            Select Case ArtCodCassaTipo
                Case ArtCodiceCassa_Tipo.BarCodeUnità
                    If CodArt.Length.Equals(6) Then
                        .FlagEan2 = 49 '1
                    ElseIf CodArt.Length.Equals(7) Then
                        .FlagEan2 = 54 '6
                    End If
                    .NumeroDecimali = 0
                    .NumeroMoltiplicazioni = 1

                Case ArtCodiceCassa_Tipo.BarCodeNum2
                    If CodArt.Length.Equals(6) Then
                        .FlagEan2 = 50 '2
                    ElseIf CodArt.Length.Equals(7) Then
                        .FlagEan2 = 55 '7
                    End If
                    .NumeroDecimali = 0
                    .NumeroMoltiplicazioni = 1

                Case Else
                    Select Case ArticoloTipoVend
                        Case Articolo_TipoVend.Peso
                            .FlagEan2 = 51 '3
                            .NumeroDecimali = 2
                            .NumeroMoltiplicazioni = 1
                        Case Articolo_TipoVend.Volume,
                             Articolo_TipoVend.Area
                            .FlagEan2 = 51 '3
                            .NumeroDecimali = 3
                            .NumeroMoltiplicazioni = 1
                        Case Else
                            .FlagEan2 = 51 '3
                            .NumeroDecimali = 0
                            .NumeroMoltiplicazioni = 3
                    End Select
            End Select

            .FlagSingleItem = If(CBool(drArt("OpzioniVendita_FinalizzaScontrino")), OpzioneSI, OpzioneNO)
            .Vuoto = String.Empty
            .RegaloBollini = 0

            ' The checkout code's fidelity collection code fills the first promotion slot. An
            ' empty code gives 0, and a non-numeric one throws. The points cost fills the first
            ' cost slot. The other two slots of each array are 0.
            Dim CodRaccFid As String = drArtCodCassa("CodRaccoltaFid").ToString.Trim
            .ArrayPromozioni = {If(String.IsNullOrEmpty(CodRaccFid), 0, Integer.Parse(CodRaccFid)), 0, 0}

            .ArrayCostoBollini = {CInt(drArtCodCassa("CostoPunti")), 0, 0}
            .Tipo = String.Empty

            ' The department code is left-padded to four digits; for example, 7 becomes '0007'.
            ' This is the same shape ApplicaRepartiCassa uses when writing departments.
            .Reparto = drArt("CodRepartoCassa").ToString.PadLeft(4, "0"c)

            .FlagItemizer2 = OpzioneNO

            ' This assignment comes after the one from OpzioniVendita_EseguiScript, so the written
            ' record always carries OpzioneNO in this field.
            .FlagBapPostPlu = OpzioneNO


            ' Only this write decides the return value. The log line reads the price from
            ' SysArticoli after the call, which is the value that was sent.
            If OkScritturaDb(CodArt, Archivi.Articoli, CreaPlumodif.Si, False) Then
                Log.WriteLog(LevelType.Info, LoggerType.Database, String.Format("Scrittura variazione articolo '{0}' prezzo '{1}' avvenuta senza errori.", CodArt, SysArticoli.Prezzo), Nothing, Nothing)
            Else
                Log.WriteLog(LevelType.Error, LoggerType.Database, String.Format("Errore scrittura variazione articolo '{0}' prezzo {1} errore: '{2}'", CodArt, SysArticoli.Prezzo, _strDescrLastError))
                result = False
            End If
        End With
        Return result

    End Function

    ''' <summary>
    ''' Fills SysOfferte from explicit values and writes it as till offer CodOffertaCassa, returning
    ''' the result of the write. The effect code and description come from the offer type. A type
    ''' not handled below, such as SconPercSubtot, keeps those two values from the previous offer in
    ''' SysOfferte. Dates go through DataPerPos, weekdays are remapped to the till's bit order, and
    ''' thresholds and effects are laid out by activation type. Short.Parse on the fidelity codes is
    ''' not guarded, so a bad code throws to the caller.
    ''' </summary>
    Private Function ScriviOfferta(CodOffertaTestata As String,
                                   CodOffertaCassa As Short,
                                   CodRaccoltaFid As String,
                                   CodCategoriaTessFid As String,
                                   CodTipoEntitaAnag As OffertaDettaglio_CodTipoEntitaAnag,
                                   CodTipoOfferta As OffertaDettaglio_Tipo,
                                   CodGGAttivazione As GiorniSettimana,
                                   CodTipoValAtt As OffertaDettaglio_CodTipoValoreAttivazione,
                                   Descrizione As String,
                                   DataInizio As Date,
                                   DataFine As Date,
                                   ValAttStep As Double,
                                   ValAtt As Double,
                                   ValRicompensa As Double,
                                   ValAtt2 As Double,
                                   ValRicompensa2 As Double,
                                   ValAtt3 As Double,
                                   ValRicompensa3 As Double,
                                   ValAtt4 As Double,
                                   ValRicompensa4 As Double,
                                   SogliaSubtotale As Double,
                                   SogliaAtt As Double) As Boolean

        With SysOfferte

            .CodiceOfferta = CodOffertaCassa
            ' The offer status is always OpzioneSI. Removing an offer goes through OkCancellaDb,
            ' not through writing an inactive offer.
            .StatoOfferta = OpzioneSI

            ' For SconValPostAttrTessFid, SconValArt and SconPercArt, the effect code depends on
            ' whether a second tier exists, that is, whether ValAtt2 is not 0. A single tier gives
            ' 31, 11 and 10 respectively; a tiered offer gives 21, 21 and 20.
            Select Case CodTipoOfferta
                Case OffertaDettaglio_Tipo.SconValPostAttrTessFid
                    If ValAtt2 = 0 Then
                        .CodiceEffetto = 31
                        .Descrizione = "Taglio Prezzo"
                    Else
                        .CodiceEffetto = 21
                        .Descrizione = "Sconto Val. Art."
                    End If

                Case OffertaDettaglio_Tipo.SconValArt
                    .CodiceEffetto = If(ValAtt2 = 0, 11S, 21S)
                    .Descrizione = "Sconto Val. Art."

                Case OffertaDettaglio_Tipo.SconPercArt
                    .CodiceEffetto = If(ValAtt2 = 0, 10S, 20S)
                    .Descrizione = "Sconto Perc. Art."

                Case OffertaDettaglio_Tipo.MixMatch
                    ' 5=Mix-Match;
                    .CodiceEffetto = 5
                    .Descrizione = "Mix-Match"

                Case OffertaDettaglio_Tipo.SconValSubtot
                    '1=Sconto Val. SubTot
                    .CodiceEffetto = 1
                    .Descrizione = "Sconto Val. SubTot"

                Case OffertaDettaglio_Tipo.PuntiFidelityArt
                    '7=Punti Fidelity Art.
                    .CodiceEffetto = 7
                    .Descrizione = "Punti Fidelity Art."

                Case OffertaDettaglio_Tipo.BollinoAlPortatore,
                     OffertaDettaglio_Tipo.BollinoBruciato '13=BollinoBruciato
                    '7=Genera Coupon
                    .CodiceEffetto = 7
                    .Descrizione = "Bollini"
                Case OffertaDettaglio_Tipo.Coupon
                    '7=Genera Coupon
                    .CodiceEffetto = 7
                    .Descrizione = Descrizione

            End Select

            Dim tmpdate As Date

            tmpdate = DataInizio
            ' Hour and minute are kept as separate fields. DataPerPos supplies the day, the month
            ' minus one and the year minus 1900. For example, 14:30 on day 5 of month 6 gives hour
            ' 14, minute 30, mday 5 and mon 5.
            .tm_hourInizio = CShort(tmpdate.Hour)
            .tm_minInizio = CShort(tmpdate.Minute)
            Dim PosDate As DataPos = DataPerPos(tmpdate, True)
            .tm_mdayInizio = PosDate.Giorno
            .tm_monInizio = PosDate.Mese
            .tm_yearInizio = PosDate.Anno

            tmpdate = DataFine
            .tm_hourFine = CShort(tmpdate.Hour)
            .tm_minFine = CShort(tmpdate.Minute)
            PosDate = DataPerPos(tmpdate, True)
            .tm_mdayFine = PosDate.Giorno
            .tm_monFine = PosDate.Mese
            .tm_yearFine = PosDate.Anno

            ' Rebuilds the weekday mask bit by bit. The source flags hold Monday in the lowest bit
            ' and Sunday in the highest. The till mask wants Sunday in bit 0 and each following
            ' day one bit higher. For example, Monday plus Wednesday in the source (1 + 4) becomes
            ' 2 + 8 = 10, and all seven days give 127.
            Dim tmp As Short
            tmp = 0
            If (CodGGAttivazione And GiorniSettimana.Dom) = GiorniSettimana.Dom Then
                '64=Domenica
                tmp += 1S
            End If
            If (CodGGAttivazione And GiorniSettimana.Lun) = GiorniSettimana.Lun Then
                '1=Lunedì
                tmp += 2S
            End If
            If (CodGGAttivazione And GiorniSettimana.Mar) = GiorniSettimana.Mar Then
                '2=Martedì
                tmp += 4S
            End If
            If (CodGGAttivazione And GiorniSettimana.Mer) = GiorniSettimana.Mer Then
                '4=Mercoledì
                tmp += 8S
            End If
            If (CodGGAttivazione And GiorniSettimana.Gio) = GiorniSettimana.Gio Then
                '8=Giovedì
                tmp += 16S
            End If
            If (CodGGAttivazione And GiorniSettimana.Ven) = GiorniSettimana.Ven Then
                '16=Venerdì
                tmp += 32S
            End If
            If (CodGGAttivazione And GiorniSettimana.Sab) = GiorniSettimana.Sab Then
                '32=Sabato
                tmp += 64S
            End If
            '0=Vale per nessun giorno;
            '1=Lunedì
            '2=Martedì
            '3=Lunedì e Martedì
            '4=Mercoledì
            '5=Lunedì e Mercoledì
            '6=Martedì e Mercoledì
            '7=Lunedì, Martedì, Mercoledì
            '8=Giovedì
            '9=Lunedì e Giovedì
            '10=Martedì e Giovedì
            '11=Lunedì, Martedì, Giovedì
            '12=Mercoledì e Giovedì
            '13=Lunedì, Mercoledì, Giovedì
            '14=Martedì, Mercoledì, Giovedì
            '127=Tutti i giorni
            '191=GG Invertiti attivi

            .GiorniSettimana = tmp

            ' Coupons also set bit 7, so a coupon valid every day ends at 127 + 128 = 255.
            If CodTipoOfferta = OffertaDettaglio_Tipo.Coupon Then
                .GiorniSettimana += 128S
            End If

            ' The value bounds and the randomness setting are the same fixed values for every
            ' offer.
            .ValoreMassimo = 99999999
            .ValoreMinimo = 0
            .Casualita = 0
            ' Thresholds go to the quantity array for ValQty and to the amount array for Importo,
            ' and the other array is cleared to four zeros. Any other activation type leaves both
            ' arrays as the previous offer in SysOfferte left them.
            Select Case CodTipoValAtt
                Case OffertaDettaglio_CodTipoValoreAttivazione.ValQty
                    ReDim .SogliaPluAmt(3)
                    .SogliaPluNum = {ValAtt, ValAtt2, ValAtt3, ValAtt4}
                Case OffertaDettaglio_CodTipoValoreAttivazione.Importo
                    .SogliaPluAmt = {ValAtt, ValAtt2, ValAtt3, ValAtt4}
                    ReDim .SogliaPluNum(3)
            End Select

            .SogliaSubTrans = SogliaSubtotale
            .SogliaAttivazione = SogliaAtt

            ' MixMatch writes one effect, the difference between activation and reward; for
            ' example, ValAtt 3 and ValRicompensa 2 give 1. SconValPostAttrTessFid is written with
            ' four zero effects, which ScriviArt fills later from the article price. All other
            ' types take the four rewards as given.
            If CodTipoOfferta = OffertaDettaglio_Tipo.MixMatch Then
                .ValoreEffetto = {ValAtt - ValRicompensa, 0, 0, 0}
            ElseIf CodTipoOfferta = OffertaDettaglio_Tipo.SconValPostAttrTessFid Then
                ReDim .ValoreEffetto(3)
            Else
                .ValoreEffetto = {ValRicompensa, ValRicompensa2, ValRicompensa3, ValRicompensa4}
            End If

            ' Burnt and bearer stamps use the header code as their coupon key. Coupons and
            ' fidelity points use the collection code. Every other type gets an empty key.
            If CodTipoOfferta = OffertaDettaglio_Tipo.Coupon OrElse
                CodTipoOfferta = OffertaDettaglio_Tipo.PuntiFidelityArt Then
                'Gestione punti fidelity riguardante raccolte fidelity
                'e scatto ritardato coupon
                .CodBollinoCoupon = CodRaccoltaFid
            ElseIf CodTipoOfferta = OffertaDettaglio_Tipo.BollinoBruciato OrElse CodTipoOfferta = OffertaDettaglio_Tipo.BollinoAlPortatore Then
                .CodBollinoCoupon = CodOffertaTestata
            Else
                .CodBollinoCoupon = String.Empty
            End If

            ' Coupons and burnt stamps get cumulation value 50; all other types get 49. Fidelity
            ' points and bearer stamps always get NumeroVolte 2. Other types get 1 when ValAttStep
            ' is 0 and 2 otherwise, so the negative-price offer from ScriviArt, which passes a
            ' step of 1, gets 2.
            .Cumulo = If(CodTipoOfferta = OffertaDettaglio_Tipo.Coupon OrElse CodTipoOfferta = OffertaDettaglio_Tipo.BollinoBruciato, 50, 49)
            .NumeroVolte = If(CodTipoOfferta = OffertaDettaglio_Tipo.PuntiFidelityArt OrElse CodTipoOfferta = OffertaDettaglio_Tipo.BollinoAlPortatore, 2, If(ValAttStep = 0, 1, 2))
            'assegnazione livello offerta.
            .LivelloOfferta = If(String.IsNullOrEmpty(CodCategoriaTessFid), 0S, Short.Parse(CodCategoriaTessFid))
            ' The card category becomes the offer level, or 0 when the category is empty. For
            ' coupons and fidelity points the collection code is also parsed into ScattoRitardato.
            ' For those two types an empty collection code therefore throws a FormatException out
            ' of ScriviOfferta.
            If CodTipoOfferta = OffertaDettaglio_Tipo.Coupon OrElse CodTipoOfferta = OffertaDettaglio_Tipo.PuntiFidelityArt Then
                .ScattoRitardato = Short.Parse(CodRaccoltaFid) 'Assegnazione codice raccolta legata al coupon.
            Else
                .ScattoRitardato = 0
            End If

            ' The database stays open after this write; the Apply method that started the run
            ' closes it.
            Dim result = OkScritturaDb(String.Empty, Archivi.Offerte, CreaPlumodif.Si, False)

            If result Then
                Log.WriteLog(LevelType.Info, LoggerType.Database, String.Format("Scrittura offerta '{0}' effettauta correttamente.", .CodiceOfferta), Nothing, Nothing)
            Else
                Log.WriteLog(LevelType.Error, LoggerType.Database, String.Format("ERRORE scrittura offerta '{0}' errore: '{1}'", .CodiceOfferta, _strDescrLastError))
            End If
            Return result
        End With
    End Function

    Private Function ScriviOfferta(drTestataOfferta As DataRow, drDettaglioOfferta As DataRow) As Boolean

        ' A detail date equal to the sentinel date falls back to the header date. A detail without
        ' its own period therefore runs for the whole header period.
        Dim DataIniz As Date = CDate(drDettaglioOfferta("DataInizio"))
        If DataIniz = #1/1/1900# Then
            DataIniz = CDate(drTestataOfferta("DataInizio"))
        End If

        Dim DataFine As Date = CDate(drDettaglioOfferta("DataFine"))
        If DataFine = #1/1/1900# Then
            DataFine = CDate(drTestataOfferta("DataFine"))
        End If

        ' The header supplies the offer code, fidelity collection, card category and weekdays. The
        ' detail supplies the till offer code, entity and offer types, description and all numeric
        ' values. CType and CDbl throw on DBNull, so every detail column read here must hold a
        ' value.
        Return ScriviOfferta(drTestataOfferta("Codice").ToString.Trim,
                      CType(drDettaglioOfferta("CodOffertaCassa"), Short),
                      drTestataOfferta("CodRaccoltaFid").ToString.Trim,
                      drTestataOfferta("CodCategoriaTessFid").ToString.Trim,
                      CType(CShort(drDettaglioOfferta("CodTipoEntitaAnag")), OffertaDettaglio_CodTipoEntitaAnag),
                      CType(CShort(drDettaglioOfferta("CodTipo")), OffertaDettaglio_Tipo),
                      CType(CByte(drTestataOfferta("CodGGAttivazione")), GiorniSettimana),
                      CType(CShort(drDettaglioOfferta("CodTipoValAtt")), OffertaDettaglio_CodTipoValoreAttivazione),
                      drDettaglioOfferta("Descrizione").ToString.Trim,
                      DataIniz,
                      DataFine,
                      CDbl(drDettaglioOfferta("ValAttStep")),
                      CDbl(drDettaglioOfferta("ValAtt")),
                      CDbl(drDettaglioOfferta("ValRicompensa")),
                      CDbl(drDettaglioOfferta("ValAtt2")),
                      CDbl(drDettaglioOfferta("ValRicompensa2")),
                      CDbl(drDettaglioOfferta("ValAtt3")),
                      CDbl(drDettaglioOfferta("ValRicompensa3")),
                      CDbl(drDettaglioOfferta("ValAtt4")),
                      CDbl(drDettaglioOfferta("ValRicompensa4")),
                      CDbl(drDettaglioOfferta("SogliaSubtotale")),
                      CDbl(drDettaglioOfferta("SogliaAtt")))
    End Function

    ''' <summary>
    ''' Writes the point balances of one fidelity card into SysFidelity. Nothing or an empty array
    ''' returns True without touching the database. At most three balances are written, one per slot
    ''' in row order, and any further rows are ignored.
    ''' </summary>
    Private Function ScriviSaldiTessFid(CodiceTessera As String,
                                        arrSaldiTessera() As DataRow) As Boolean
        Dim result As Boolean

        If arrSaldiTessera Is Nothing OrElse arrSaldiTessera.Length = 0 Then
            Return True
        End If
        With SysFidelity

            .Codice = CodiceTessera
            ReDim .CodicePromozione(2)
            ReDim .PuntiAccumulati(2)
            ' ReDim to -1 gives an empty array. Off_Conting gets 30 zeroed slots and Preno 3.
            ' Because ReDim runs without Preserve, every array is rebuilt zeroed for each card,
            ' and nothing carries over from the previous card.
            ReDim .CampiSuppl(-1)
            ReDim .Off_Conting(29)
            ReDim .Preno(2)

            'Valorizzazione punti accumulati per il cliente.
            'Ogni cliente ha associati 3 coupon

            Dim Punti As Integer

            ' GetUpperBound checks that a row exists for each slot. With two balance rows, slots 0
            ' and 1 are filled and slot 2 keeps its 0 from the ReDim.
            For indUnivoco As Integer = 0 To 2
                If arrSaldiTessera.GetUpperBound(0) >= indUnivoco Then

                    Dim drSaldoTessera As DataRow = arrSaldiTessera(indUnivoco)

                    ' The conversion to Short throws on a non-numeric or out-of-range collection
                    ' code. Nothing here catches it.
                    .CodicePromozione(indUnivoco) = CType(drSaldoTessera("CodRaccoltaFid"), Short)

                    ' The point slot is unsigned, so negative balances are written as 0. For
                    ' example, −5 becomes 0 and 120 stays 120.
                    Punti = CInt(drSaldoTessera("SaldoTotale"))

                    .PuntiAccumulati(indUnivoco) = If(Punti > 0, CUInt(Punti), 0UI)

                    drSaldoTessera = Nothing

                End If
            Next
            ' Nothing is passed as the code because only the Articoli branch of OkScritturaDb
            ' checks it.
            result = OkScritturaDb(Nothing, Archivi.Fidelity, CreaPlumodif.No, False)

            If result Then
                Log.WriteLog(LevelType.Info, LoggerType.Database, String.Format("Scrittura saldo cliente fidelity '{0}' avvenuta senza errori.", CodiceTessera), Nothing, Nothing)
            Else
                Log.WriteLog(LevelType.Error, LoggerType.Database, String.Format("Errore scrittura saldo cliente fidelity '{0}' errore: '{1}'", CodiceTessera, _strDescrLastError))
            End If
            Return result
        End With
    End Function

    ''' <summary>
    ''' Writes one fidelity card as a till customer and, only if that succeeds, writes its balances
    ''' through ScriviSaldiTessFid. The result is False when either write fails. Only the status,
    ''' expiry, display name and first category slot come from the row; the address and tax fields
    ''' are written empty.
    ''' </summary>
    Private Function ScriviAnagClienteFid(TessFid As DataRow) As Boolean
        Dim result As Boolean = True

        Dim CodiceTessera As String = TessFid("Codice").ToString

        With SysClienti

            .Codice = CodiceTessera
            .StatoCliente = If(CType(CShort(TessFid("CodStato")), TesseraFid_Stato) = TesseraFid_Stato.Attiva, OpzioneSI, OpzioneNO)

            Dim PosDate As DataPos = DataPerPos(CDate(TessFid("DataScadenza")), True)
            .AnnoScadenza = PosDate.Anno
            .MeseScadenza = PosDate.Mese
            .GiornoScadenza = PosDate.Giorno

            Dim Nome As String = TessFid("Nome").ToString
            Dim Cognome As String = TessFid("Cognome").ToString

            Dim RaSoc As String
            ' Builds the display name. The placeholder pair 'CLIENTE' and 'FIDELITY', in any case
            ' and ignoring surrounding spaces, is kept as written. If either part is empty, the
            ' fixed text 'CLIENTE FIDELITY' is used. Otherwise the name is the first name, the
            ' surname initial and a dot; for example, Nome 'ABC' and Cognome 'DEF' give 'ABC D.'.
            ' Only the comparison trims, so a surname starting with a space gives a blank initial.
            If Nome.ToUpper.Trim.Equals("CLIENTE") AndAlso Cognome.ToUpper.Trim.Equals("FIDELITY") Then
                RaSoc = String.Concat(Nome, Space(1), Cognome)
            Else
                If String.IsNullOrEmpty(Nome) OrElse String.IsNullOrEmpty(Cognome) Then
                    RaSoc = "CLIENTE FIDELITY"
                Else
                    RaSoc = String.Concat(Nome, Space(1), Cognome.Substring(0, 1), ".")
                End If

            End If

            .RagioneSociale = RaSoc
            .AliasCliente = String.Empty
            .Indirizzo = String.Empty
            .CAP = String.Empty
            .Localita = String.Empty
            .Provincia = String.Empty
            .PartitaIva = String.Empty
            .CodiceFiscale = String.Empty
            ' The card category goes into the first of ten customer type slots, and the other nine
            ' are 0. CShort throws on a non-numeric category.
            .TipoCliente = {CShort(TessFid("CodCatTessFid")), 0, 0, 0, 0, 0, 0, 0, 0, 0}

            If OkScritturaDb(Nothing, Archivi.Clienti, CreaPlumodif.No, False) Then
                Log.WriteLog(LevelType.Info, LoggerType.Database, String.Format("Scrittura cliente fidelity '{0}' avvenuta senza errori.", CodiceTessera), Nothing, Nothing)

                Dim SaldiFidTessera() As DataRow = TessFid.GetChildRows("TessereFid_SaldoAccumulatoreFid")

                result = result AndAlso ScriviSaldiTessFid(CodiceTessera, SaldiFidTessera)

            Else
                Log.WriteLog(LevelType.Error, LoggerType.Database, String.Format("Errore scrittura cliente fidelity '{0}' errore: '{1}'", CodiceTessera, _strDescrLastError))
                result = False
            End If
        End With
        Return result
    End Function

    ''' <summary>
    ''' Writes one fidelity collection as a till promotion: its code parsed as a Short, its
    ''' description, and its start, end and prize-collection dates, each split through DataPerPos. A
    ''' non-numeric code throws out of this method, and ApplicaInfoFidelity does not catch it.
    ''' </summary>
    Private Function ScriviRaccoltaFid(drRaccoltaFid As DataRow) As Boolean

        Dim result As Boolean = True

        With SysPromozioni
            .CodicePromo = Short.Parse(drRaccoltaFid("Codice").ToString)
            .Descrizione = drRaccoltaFid("Descrizione").ToString

            Dim PosDate As DataPos = DataPerPos(CDate(drRaccoltaFid("DataInizio")), True)
            .AnnoInizio = PosDate.Anno
            .MeseInizio = PosDate.Mese
            .GiornoInizio = PosDate.Giorno

            PosDate = DataPerPos(CDate(drRaccoltaFid("DataFine")), True)
            .AnnoFine = PosDate.Anno
            .MeseFine = PosDate.Mese
            .GiornoFine = PosDate.Giorno

            PosDate = DataPerPos(CDate(drRaccoltaFid("DataFineRitiroPremi")), True)
            .AnnoRitiro = PosDate.Anno
            .MeseRitiro = PosDate.Mese
            .GiornoRitiro = PosDate.Giorno

            If OkScritturaDb(Nothing, Archivi.Promozioni, CreaPlumodif.No, False) Then
                Log.WriteLog(LevelType.Info, LoggerType.Database, String.Format("Scrittura raccolta fidelity '{0}' avvenuta senza errori.", .CodicePromo), Nothing, Nothing)
            Else
                Log.WriteLog(LevelType.Error, LoggerType.Database, String.Format("Errore scrittura raccolta fidelity '{0}' errore: '{1}'", .CodicePromo, _strDescrLastError))
                result = False
            End If
        End With
        Return result
    End Function

    ''' <summary>
    ''' Writes every coupon row of _dsCoupons into one promotion XML file, then moves the file to
    ''' the export folder under a time-stamped name. Each coupon becomes a Promozione containing, in
    ''' order: emission controls, emission causes, the benefit, the printed coupon and the
    ''' redemption controls and constraints. Nothing is written when the dataset is Nothing or the
    ''' Coupon table has no rows. After each coupon is written, its CodStato is moved on in the
    ''' dataset.
    ''' </summary>
    Private Sub ApplicaCoupon()
        If _dsCoupons IsNot Nothing Then
            With _dsCoupons

                Const NonSpecificata = "NonSpecificata"

                Dim drCoupon As DataRow
                Dim dtCoupons As DataTable = .Tables("Coupon")

                Dim Valore As Decimal

                Dim CodTipoRedenzione As Coupon_RedenzioneTipo
                Dim CodTipoCoupon As Coupon_Tipo
                Dim GGValiditaEm As String
                Dim GGSettimana As GiorniSettimana
                Dim CodStatoOfferta As OffertaTestata_Stato 'offerta macro
                If dtCoupons.Rows.Count = 0 Then
                    Exit Sub
                End If

                ' The document is built in a temp file and moved to _PathExport only once it is
                ' complete. If an exception occurs, it leaves the Try through the Finally, which
                ' deletes the temp file, and the move below is never reached.
                Dim PathSaveFile As String = FileIO.FileSystem.GetTempFileName

                _xtw = New XmlTextWriter(PathSaveFile, New UTF8Encoding(False)) With {
                    .Formatting = Formatting.Indented,
                    .Indentation = 2,
                    .QuoteChar = """"c
                }

                Try
                _xtw.WriteStartDocument()
                _xtw.WriteStartElement("EvoPromoDb")

                ' Both prefix declarations sit on the root element. Every later xsi:type attribute
                ' relies on the xsi prefix declared here.
                _xtw.WriteAttributeString("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
                _xtw.WriteAttributeString("xmlns:xsd", "http://www.w3.org/2001/XMLSchema")

                _xtw.WriteStartElement("ElencoPromo")

                For iCoupon As Integer = 0 To dtCoupons.Rows.Count - 1

                    drCoupon = dtCoupons.Rows(iCoupon)

                    ' The header state is read once per coupon. It is used for both PromoAttiva
                    ' values and for the state update at the end of the loop.
                    CodStatoOfferta = CType(drCoupon("CodStato"), OffertaTestata_Stato)

                    _xtw.WriteStartElement("Promozione")
                    _xtw.WriteAttributeString("xsi:type", "EvoCoupon")

                    ' The till promotion code is the coupon's till offer code plus 40000; for
                    ' example, 12 becomes 40012. ApplicaSysEvoOfferte writes offer codes without
                    ' this offset.
                    _xtw.WriteElementString("CodicePromo", (CInt(drCoupon("CodOffertaCassa")) + 40000).ToString) 'kCodeOffset
                    _xtw.WriteElementString("DescrizionePromo", drCoupon("DescrBreve").ToString)
                    _xtw.WriteElementString("TipoPromo", NonSpecificata)

                    _xtw.WriteStartElement("ValoriPromo")

                    ' Only positive benefit values are listed, formatted with the invariant
                    ' culture and at most two decimals. For example, 7.5 gives '7.5' and 10 gives
                    ' '10'. A coupon whose values are all 0 gets an empty ValoriPromo.
                    For Each drVal As DataRow In drCoupon.GetChildRows("Coupon_CouponValoriBeneficioconst")
                        Valore = CDec(drVal("Valore"))
                        If Valore > 0 Then
                            _xtw.WriteElementString("double", Valore.ToString("##0.##", CultureInfo.InvariantCulture))
                        End If
                    Next

                    ' After ValoriPromo is closed, the emission Controlli block follows. The
                    ' coupon is active only when its header is not Cancellata and emission is
                    ' enabled. Dates get the fixed start and end times of the day. Times come from
                    ' TimeSpan columns, added to the sentinel date and formatted as HHmmss; for
                    ' example, 8 h 30 m gives '083000'. A TimeSpan of a day or more wraps around.
                    _xtw.WriteEndElement() 'chiusura ValoriPromo

                    'parte ControlliPerEmissione

                    _xtw.WriteStartElement("Controlli")

                    'PromoAttiva
                    _xtw.WriteElementString("PromoAttiva", (CodStatoOfferta <> OffertaTestata_Stato.Cancellata AndAlso CBool(drCoupon("Emissione_FLAbilita"))).ToString.ToLower)

                    'PrioritaPromo
                    _xtw.WriteElementString("PrioritaPromo", CShort(drCoupon("Emissione_PrioritaCasse")).ToString("##0", CultureInfo.InvariantCulture))
                    'DataInizioValidita
                    _xtw.WriteElementString("DataInizioValidita", CDate(drCoupon("Emissione_DataInizio")).ToString("yyyy-MM-ddT00:00:00"))

                    'DataFineValidita
                    _xtw.WriteElementString("DataFineValidita", CDate(drCoupon("Emissione_DataFine")).ToString("yyyy-MM-ddT23:59:59"))

                    'OraMinutoSecondoInizio
                    _xtw.WriteElementString("OraMinutoSecondoInizio", (#1/1/1900# + CType(drCoupon("Emissione_OraInizio"), TimeSpan)).ToString("HHmmss"))

                    'OraMinutoSecondoFine
                    _xtw.WriteElementString("OraMinutoSecondoFine", (#1/1/1900# + CType(drCoupon("Emissione_OraFine"), TimeSpan)).ToString("HHmmss"))

                    'GiorniValidita
                    GGSettimana = CType(CByte(drCoupon("Emissione_GGSettimana")), GiorniSettimana)
                    '0=Vale per nessun giorno;
                    '1=Lunedì
                    '2=Martedì
                    '3=Lunedì e Martedì
                    '4=Mercoledì
                    '5=Lunedì e Mercoledì
                    '6=Martedì e Mercoledì
                    '7=Lunedì, Martedì, Mercoledì
                    '8=Giovedì
                    '9=Lunedì e Giovedì
                    '10=Martedì e Giovedì
                    '11=Lunedì, Martedì, Giovedì
                    '12=Mercoledì e Giovedì
                    '13=Lunedì, Mercoledì, Giovedì
                    '14=Martedì, Mercoledì, Giovedì
                    '127=Tutti i giorni
                    '191=GG Invertiti attivi

                    'GGValiditaEm

                    GGValiditaEm = If((GGSettimana And GiorniSettimana.Lun) = GiorniSettimana.Lun, "1", "0") &
                        If((GGSettimana And GiorniSettimana.Mar) = GiorniSettimana.Mar, "1", "0") &
                        If((GGSettimana And GiorniSettimana.Mer) = GiorniSettimana.Mer, "1", "0") &
                        If((GGSettimana And GiorniSettimana.Gio) = GiorniSettimana.Gio, "1", "0") &
                        If((GGSettimana And GiorniSettimana.Ven) = GiorniSettimana.Ven, "1", "0") &
                        If((GGSettimana And GiorniSettimana.Sab) = GiorniSettimana.Sab, "1", "0") &
                        If((GGSettimana And GiorniSettimana.Dom) = GiorniSettimana.Dom, "1", "0")

                    ' GiorniValidita is a seven-character string, Monday first and Sunday last,
                    ' with one character per day; for example, Monday plus Friday gives '1000100'.
                    ' It reads the source flags directly, without the bit remapping that
                    ' ScriviOfferta applies for the database.
                    _xtw.WriteElementString("GiorniValidita", GGValiditaEm)
                    'NumeroMassimoScatti
                    _xtw.WriteElementString("NumeroMassimoScatti", CShort(drCoupon("Emissione_MaxScatti")).ToString("##0", CultureInfo.InvariantCulture))

                    'Contingentata
                    _xtw.WriteElementString("Contingentata", "false")


                    'ValoreMassimoDiSconto
                    _xtw.WriteElementString("ValoreMassimoDiSconto", "0")


                    'ValoreMinimoDiSconto
                    _xtw.WriteElementString("ValoreMinimoDiSconto", "0")

                    'CasseAbilitatePerXML
                    _xtw.WriteElementString("CasseAbilitatePerXML", String.Empty)

                    ' For emission, Contingentata, both discount bounds and CasseAbilitatePerXML
                    ' are fixed. The redemption block below takes its discount bounds from the
                    ' coupon row.
                    _xtw.WriteEndElement() 'chiusura controlliperemissione



                    'PArte vincoli emissione
                    _xtw.WriteStartElement("Cause")

                    ' Emission causes come from four child tables: spending thresholds, articles,
                    ' departments and card categories. Each becomes an OggettoScontrino with
                    ' Vincolo and Beneficio true and weight 0. Only rows of type Emissione count
                    ' here; the Redenzione rows of the same tables are written later under
                    ' VincoliRedenzione. Spending thresholds of 0 or less are skipped.
                    Dim drCouponSoglieSpesa() As DataRow = drCoupon.GetChildRows("Coupon_CouponSoglieSpesa")
                    Dim CodTipoSoglia As Coupon_TipoSoglia

                    For iCouponSoglieSpesa As Integer = 0 To drCouponSoglieSpesa.Length - 1
                        Dim drCouponSoglieSp As DataRow = drCouponSoglieSpesa(iCouponSoglieSpesa)

                        CodTipoSoglia = CType(drCouponSoglieSp("CodTipo"), Coupon_TipoSoglia)

                        If CodTipoSoglia = Coupon_TipoSoglia.Emissione Then
                            Valore = CDec(drCouponSoglieSp("Valore"))
                            If Valore > 0 Then
                                _xtw.WriteStartElement("OggettoScontrino")
                                _xtw.WriteAttributeString("TipoElemento", "trailer_sct")
                                _xtw.WriteAttributeString("Codice", "ValoreSoglia")
                                _xtw.WriteAttributeString("Quantita", "0")
                                _xtw.WriteAttributeString("SogliaValore", Valore.ToString("##0.##", CultureInfo.InvariantCulture))

                                'FLObbligatorio"
                                _xtw.WriteAttributeString("CausaNecessaria", CBool(drCouponSoglieSp("FLObbligatorio")).ToString.ToLower)

                                'Impostazione sempre a True
                                _xtw.WriteAttributeString("Vincolo", "true")
                                _xtw.WriteAttributeString("Beneficio", "true")
                                _xtw.WriteAttributeString("PesoElemento", "0")

                                _xtw.WriteEndElement() 'chiusura oggetto Scontrino
                            End If
                        End If
                    Next

                    ' Article causes are written per checkout code. An article threshold row with
                    ' three checkout codes yields three plu_sct entries sharing that row's
                    ' quantity, value and mandatory flag. An article row without checkout codes
                    ' produces no entry.
                    Dim drCouponArts() As DataRow = drCoupon.GetChildRows("Coupon_CouponArts")
                    Dim drCouponArtsCS() As DataRow
                    Dim drCouponArt As DataRow
                    Dim drCouponArtsCSItm As DataRow
                    Dim numLoop As Integer
                    Dim QtaSoglia As Integer
                    Dim ValSoglia As Decimal

                    For iCouponArts As Integer = 0 To drCouponArts.Length - 1
                        drCouponArt = drCouponArts(iCouponArts)

                        CodTipoSoglia = CType(drCouponArt("CodTipo"), Coupon_TipoSoglia)

                        If CodTipoSoglia = Coupon_TipoSoglia.Emissione Then

                            drCouponArtsCS = drCouponArt.GetChildRows("Coupon_CouponArts_CodArtCassa")

                            For iCouponArtsCS As Integer = 0 To drCouponArtsCS.Length - 1
                                drCouponArtsCSItm = drCouponArtsCS(iCouponArtsCS)


                                _xtw.WriteStartElement("OggettoScontrino")
                                _xtw.WriteAttributeString("TipoElemento", "plu_sct")
                                _xtw.WriteAttributeString("Codice", drCouponArtsCSItm("Codice").ToString)
                                'QtaSoglia
                                QtaSoglia = CInt(drCouponArt("SogliaQta"))
                                _xtw.WriteAttributeString("Quantita", QtaSoglia.ToString)
                                ValSoglia = CDec(drCouponArt("SogliaVal"))
                                _xtw.WriteAttributeString("SogliaValore", ValSoglia.ToString("##0.##", CultureInfo.InvariantCulture))

                                'FLObbligatorio
                                _xtw.WriteAttributeString("CausaNecessaria", CBool(drCouponArt("FLObbligatorio")).ToString.ToLower)

                                'Impostazione sempre a True
                                _xtw.WriteAttributeString("Vincolo", "true")
                                _xtw.WriteAttributeString("Beneficio", "true")
                                _xtw.WriteAttributeString("PesoElemento", "0")

                                _xtw.WriteEndElement() 'chiusura oggetto Scontrino
                            Next
                        End If
                    Next

                    Dim drCoupRepsCas As DataRow()
                    Dim drCoupRepCas As DataRow

                    ' Department causes use the department till code as written, and unlike
                    ' spending thresholds they are not filtered by value. A department threshold
                    ' of 0 is still written.
                    drCoupRepsCas = drCoupon.GetChildRows("Coupon_CouponRepsCassa")
                    numLoop = 0

                    Do While numLoop < drCoupRepsCas.Length
                        'SOGLIE A VALORE
                        drCoupRepCas = drCoupRepsCas(numLoop)

                        CodTipoSoglia = CType(drCoupRepCas("CodTipo"), Coupon_TipoSoglia)
                        If CodTipoSoglia = Coupon_TipoSoglia.Emissione Then


                            _xtw.WriteStartElement("OggettoScontrino")
                            _xtw.WriteAttributeString("TipoElemento", "rep_sct")
                            _xtw.WriteAttributeString("Codice", drCoupRepCas("CodRepCassa").ToString)
                            'QtaSoglia
                            QtaSoglia = CInt(drCoupRepCas("SogliaQta"))
                            _xtw.WriteAttributeString("Quantita", QtaSoglia.ToString)

                            ValSoglia = CDec(drCoupRepCas("SogliaVal"))
                            _xtw.WriteAttributeString("SogliaValore", ValSoglia.ToString("##0.##", CultureInfo.InvariantCulture))

                            'FLObbligatorio
                            _xtw.WriteAttributeString("CausaNecessaria", CBool(drCoupRepCas("FLObbligatorio")).ToString.ToLower)
                            'Impostazione sempre a True
                            _xtw.WriteAttributeString("Vincolo", "true")
                            _xtw.WriteAttributeString("Beneficio", "true")
                            _xtw.WriteAttributeString("PesoElemento", "0")

                            _xtw.WriteEndElement() 'chiusura oggetto Scontrino

                        End If
                        numLoop += 1
                    Loop

                    'catTessFid
                    drCouponSoglieSpesa = drCoupon.GetChildRows("Coupon_CouponCatTessFid")
                    ' Card-category causes have no CodTipo filter. Every category row is written
                    ' here and again in the redemption constraints, with quantity and value 0. The
                    ' array first used for spending thresholds now holds these rows.
                    numLoop = 0

                    Dim drCouponCatTesFid As DataRow

                    Do While numLoop < drCouponSoglieSpesa.Length
                        drCouponCatTesFid = drCouponSoglieSpesa(numLoop)

                        _xtw.WriteStartElement("OggettoScontrino")
                        _xtw.WriteAttributeString("TipoElemento", "clustercli_sct")
                        _xtw.WriteAttributeString("Codice", drCouponCatTesFid("CodCatTessFid").ToString)
                        _xtw.WriteAttributeString("Quantita", "0")
                        _xtw.WriteAttributeString("SogliaValore", "0")
                        _xtw.WriteAttributeString("CausaNecessaria", CBool(drCouponCatTesFid("FLObbligatorio")).ToString.ToLower)
                        'Impostazione sempre a True
                        _xtw.WriteAttributeString("Vincolo", "true")
                        _xtw.WriteAttributeString("Beneficio", "true")
                        _xtw.WriteAttributeString("PesoElemento", "0")

                        _xtw.WriteEndElement() 'chiusura oggetto Scontrino

                        numLoop += 1
                    Loop

                    _xtw.WriteEndElement() 'fine sezione cause.


                    'Impostazione default per inibizioni.
                    _xtw.WriteStartElement("Inibizioni")
                    _xtw.WriteEndElement() 'chiusura inibizioni emissione

                    ' Each exclusion flag of emission adds an Esclusione with an empty value and a
                    ' date range covering the whole DateTime span. No flag set leaves Esclusioni
                    ' empty.
                    _xtw.WriteStartElement("Esclusioni")

                    If CBool(drCoupon("Emissione_FLEscludiArtConSconto")) Then
                        _xtw.WriteStartElement("Esclusione")
                        _xtw.WriteAttributeString("Tipologia", "ArticoliScontati")
                        _xtw.WriteAttributeString("Valore", String.Empty)
                        _xtw.WriteAttributeString("DataInizio", "0001-01-01T00:00:00")
                        _xtw.WriteAttributeString("DataFine", "9999-12-31T23:59:59")
                        _xtw.WriteEndElement()
                    End If
                    If CBool(drCoupon("Emissione_FLEscludiRepCassaConSconto")) Then
                        _xtw.WriteStartElement("Esclusione")
                        _xtw.WriteAttributeString("Tipologia", "RepartiScontati")
                        _xtw.WriteAttributeString("Valore", String.Empty)
                        _xtw.WriteAttributeString("DataInizio", "0001-01-01T00:00:00")
                        _xtw.WriteAttributeString("DataFine", "9999-12-31T23:59:59")
                        _xtw.WriteEndElement()
                    End If

                    _xtw.WriteEndElement() 'chiusura esclusioni

                    ' These settings are fixed for every coupon; only AgisciSoloSuScontabiliSubTot
                    ' comes from the row. A single StepPromo of 0 is written, whereas offers list
                    ' their tier thresholds.
                    _xtw.WriteElementString("PromoFittizia", "true")
                    _xtw.WriteElementString("IncipitArticoliEsclusi", "#")
                    _xtw.WriteElementString("AgisciSoloSuScontabiliSubTot", CBool(drCoupon("Emissione_FLSoloPLUScontSubTot")).ToString.ToLower)
                    _xtw.WriteElementString("CampagnaPromo", "0")
                    _xtw.WriteElementString("SoglieMutuamenteEsclusive", "true")
                    _xtw.WriteStartElement("StepPromo")
                    _xtw.WriteElementString("double", "0")
                    _xtw.WriteEndElement() 'fine step promo

                    _xtw.WriteStartElement("PromoSuperiori")
                    _xtw.WriteEndElement() 'fine promo superiori
                    _xtw.WriteStartElement("Raggruppamenti")
                    _xtw.WriteEndElement() 'fine promo superiori

                    _xtw.WriteElementString("TaglioPrezzo", "false")
                    _xtw.WriteElementString("DisattivaEsclusioniStatiche", "false")
                    _xtw.WriteElementString("EscludiArticoliConteggiatiDallePromoSuccessive", "false")

                    _xtw.WriteStartElement("Beneficio")

                    ' Payment redemption gets a payment benefit type, and every other redemption
                    ' type gets a discount benefit. The second switch below then writes either the
                    ' payment code or the modifier code, both taken from
                    ' Redenzione_CodRifContabCassa.
                    CodTipoRedenzione = CType(drCoupon("Redenzione_CodTipo"), Coupon_RedenzioneTipo)
                    Select Case CodTipoRedenzione
                        Case Coupon_RedenzioneTipo.Pagamento
                            _xtw.WriteAttributeString("xsi:type", "DefinizioneBeneficioPagamento")
                        Case Else
                            _xtw.WriteAttributeString("xsi:type", "DefinizioneBeneficioSconto")
                    End Select
                    'NumeroCouponDaStampare
                    _xtw.WriteElementString("NumeroCouponDaStampare", CShort(drCoupon("Emissione_NumStampare")).ToString("##0", CultureInfo.InvariantCulture))

                    'TipoCoupon
                    CodTipoCoupon = CType(drCoupon("CodTipo"), Coupon_Tipo)
                    ' Only Bruciato and AlPortatore write TipoCoupon inside Beneficio; any other
                    ' coupon type omits the element. Inside CouponDaStampare further down,
                    ' TipoCoupon is always written as 'Portatore'.
                    Select Case CodTipoCoupon
                        Case Coupon_Tipo.Bruciato
                            _xtw.WriteElementString("TipoCoupon", "Bruciato")
                        Case Coupon_Tipo.AlPortatore
                            _xtw.WriteElementString("TipoCoupon", "Al_Portatore")
                    End Select

                    'CodiciItemAffetti
                    _xtw.WriteElementString("CodiciItemAffetti", String.Empty) 'null condizione


                    _xtw.WriteElementString("AgisciSoloSuPluScontabili", "false")
                    _xtw.WriteElementString("EscludiPluGiaScontati", "false")
                    _xtw.WriteElementString("CodiciArticoloEsclusi", String.Empty)
                    _xtw.WriteElementString("CodiciRepartoEsclusi", String.Empty)

                    _xtw.WriteElementString("AccorpaScatti", CBool(drCoupon("Emissione_FLAccorpaScatti")).ToString.ToLower)

                    ' True only when Beneficio_CodTipoImportoCalcolo is exactly 1.
                    _xtw.WriteElementString("CalcolaValInEmissione", (CShort(drCoupon("Beneficio_CodTipoImportoCalcolo")) = 1).ToString.ToLower)

                    ' A redemption type other than the three listed writes neither a code nor a
                    ' calculation type, so Beneficio keeps only the elements written above.
                    Select Case CodTipoRedenzione
                        Case Coupon_RedenzioneTipo.Pagamento
                            _xtw.WriteElementString("CodicePagamento", CShort(drCoupon("Redenzione_CodRifContabCassa")).ToString("##0", CultureInfo.InvariantCulture))

                            _xtw.WriteElementString("TipoDiCalcolo", "ValoreFisso")
                        Case Coupon_RedenzioneTipo.ScontoPercentuale
                            'CodiceModificatore
                            _xtw.WriteElementString("CodiceModificatore", CShort(drCoupon("Redenzione_CodRifContabCassa")).ToString("##0", CultureInfo.InvariantCulture))

                            _xtw.WriteElementString("TipologiaEffetto", "Spesa")
                            _xtw.WriteElementString("TipologiaSconto", "Percentuale")

                        Case Coupon_RedenzioneTipo.ScontoValore
                            _xtw.WriteElementString("CodiceModificatore", CShort(drCoupon("Redenzione_CodRifContabCassa")).ToString("##0", CultureInfo.InvariantCulture))

                            _xtw.WriteElementString("TipologiaEffetto", "Spesa")
                            _xtw.WriteElementString("TipologiaSconto", "ValoreFisso")
                    End Select
                    _xtw.WriteEndElement() 'chiusura benficio

                    'Parte Coupon da stampare
                    _xtw.WriteStartElement("CouponDaStampare")
                    _xtw.WriteElementString("idCoupon", "0")
                    _xtw.WriteElementString("StampaIntestazione", "false")
                    _xtw.WriteElementString("TaglioCarta", "false")
                    _xtw.WriteElementString("Contingentato", "false")
                    _xtw.WriteElementString("SogliaMinima", "0")
                    _xtw.WriteElementString("QuantiaResidua", "0")

                    _xtw.WriteStartElement("RigaCoupon")
                    _xtw.WriteAttributeString("numero", "0")
                    _xtw.WriteAttributeString("Tipo", "TXT")
                    _xtw.WriteAttributeString("Format", "G")
                    _xtw.WriteAttributeString("Giustifica", "C")
                    _xtw.WriteAttributeString("Testo", drCoupon("DescrBreve").ToString.Trim)
                    _xtw.WriteEndElement() 'chiusura oggetto coupon

                    Dim drCouponMsgScon() As DataRow = drCoupon.GetChildRows("Coupon_CouponMsgScontrino")
                    Dim txt As String

                    ' Blank message lines are skipped, so the written NumRiga values can have
                    ' gaps. A style or alignment outside the listed cases writes no Tipo and
                    ' Format, or no Giustifica, for that line.
                    For iCouponMsgScontr As Integer = 0 To drCouponMsgScon.Length - 1
                        Dim drCouponMsgScont As DataRow = drCouponMsgScon(iCouponMsgScontr)

                        txt = drCouponMsgScont("Testo").ToString.Trim

                        If String.IsNullOrEmpty(txt) = False Then
                            _xtw.WriteStartElement("RigaCoupon")
                            _xtw.WriteAttributeString("numero", CShort(drCouponMsgScont("NumRiga")).ToString("##0", CultureInfo.InvariantCulture))

                            Select Case CType(drCouponMsgScont("CodStile"), CouponMsgScontrino_Stile)
                                Case CouponMsgScontrino_Stile.Text_no
                                    _xtw.WriteAttributeString("Tipo", "TXT")
                                    _xtw.WriteAttributeString("Format", "N")
                                Case CouponMsgScontrino_Stile.Text_di_Add
                                    _xtw.WriteAttributeString("Tipo", "TXT")
                                    _xtw.WriteAttributeString("Format", "G")
                                Case CouponMsgScontrino_Stile.Code_a_Barre
                                    _xtw.WriteAttributeString("Tipo", "BAR")
                                    _xtw.WriteAttributeString("Format", "G")
                                Case CouponMsgScontrino_Stile.Disegno
                                    _xtw.WriteAttributeString("Tipo", "DRW")
                                    _xtw.WriteAttributeString("Format", "G")
                            End Select

                            Select Case CType(drCouponMsgScont("CodAllinea"), CouponMsgScontrino_Allinea)
                                Case CouponMsgScontrino_Allinea.Sinistra
                                    _xtw.WriteAttributeString("Giustifica", "S")
                                Case CouponMsgScontrino_Allinea.Centrato
                                    _xtw.WriteAttributeString("Giustifica", "C")
                                Case CouponMsgScontrino_Allinea.Destra
                                    _xtw.WriteAttributeString("Giustifica", "D")
                            End Select


                            _xtw.WriteAttributeString("Testo", txt)
                            _xtw.WriteEndElement() 'chiusura coupon messaggio scontrino
                        End If

                    Next

                    _xtw.WriteElementString("TipoCoupon", "Portatore")
                    _xtw.WriteElementString("TipologiaCalcolo", "AmmontareFisso")
                    _xtw.WriteElementString("ValorePerCalcolo", "0")
                    _xtw.WriteElementString("TipoFruibilita", "Sconto")
                    _xtw.WriteElementString("CouponCircolare", "false")

                    _xtw.WriteEndElement() 'chiusura coupon da stampare

                    'parte Controlli per riscatto
                    _xtw.WriteStartElement("ControlliPerRedenzione")
                    ' Redemption activity uses the redemption flag with the same header-state test
                    ' as emission. Priority is fixed at 0 here, while emission takes it from the
                    ' row.
                    _xtw.WriteElementString("PromoAttiva", (CodStatoOfferta <> OffertaTestata_Stato.Cancellata AndAlso CBool(drCoupon("Redenzione_FLAbilita"))).ToString.ToLower)
                    _xtw.WriteElementString("PrioritaPromo", "0")

                    'DataInizioValidita
                    _xtw.WriteElementString("DataInizioValidita", CDate(drCoupon("Redenzione_DataInizio")).ToString("yyyy-MM-ddT00:00:00"))

                    'DataFineValidita
                    _xtw.WriteElementString("DataFineValidita", CDate(drCoupon("Redenzione_DataFine")).ToString("yyyy-MM-ddT23:59:59"))

                    'OraMinutoSecondoInizio
                    _xtw.WriteElementString("OraMinutoSecondoInizio", (#1/1/1900# + CType(drCoupon("Redenzione_OraInizio"), TimeSpan)).ToString("HHmmss"))

                    'OraMinutoSecondoFine
                    _xtw.WriteElementString("OraMinutoSecondoFine", (#1/1/1900# + CType(drCoupon("Redenzione_OraFine"), TimeSpan)).ToString("HHmmss"))

                    ' This is the same Monday-first string as for emission, built from the
                    ' redemption weekdays.
                    GGSettimana = CType(CByte(drCoupon("Redenzione_GGSettimana")), GiorniSettimana)
                    GGValiditaEm = If((GGSettimana And GiorniSettimana.Lun) = GiorniSettimana.Lun, "1", "0") &
                            If((GGSettimana And GiorniSettimana.Mar) = GiorniSettimana.Mar, "1", "0") &
                            If((GGSettimana And GiorniSettimana.Mer) = GiorniSettimana.Mer, "1", "0") &
                            If((GGSettimana And GiorniSettimana.Gio) = GiorniSettimana.Gio, "1", "0") &
                            If((GGSettimana And GiorniSettimana.Ven) = GiorniSettimana.Ven, "1", "0") &
                            If((GGSettimana And GiorniSettimana.Sab) = GiorniSettimana.Sab, "1", "0") &
                            If((GGSettimana And GiorniSettimana.Dom) = GiorniSettimana.Dom, "1", "0")

                    _xtw.WriteElementString("GiorniValidita", GGValiditaEm)


                    'NumeroMassimoScatti
                    _xtw.WriteElementString("NumeroMassimoScatti", CShort(drCoupon("Redenzione_MaxScatti")).ToString("##0", CultureInfo.InvariantCulture))

                    'Contingentata
                    _xtw.WriteElementString("Contingentata", "false")

                    'ValoreMassimoDiSconto
                    _xtw.WriteElementString("ValoreMassimoDiSconto", CDec(drCoupon("Redenzione_MaxVal")).ToString("##0.##", CultureInfo.InvariantCulture))

                    'ValoreMinimoDiSconto
                    _xtw.WriteElementString("ValoreMinimoDiSconto", CDec(drCoupon("Redenzione_MinVal")).ToString("##0.##", CultureInfo.InvariantCulture))

                    'CasseAbilitatePerXML
                    _xtw.WriteElementString("CasseAbilitatePerXML", String.Empty)
                    'NumMaxGiorniDaEmissione
                    _xtw.WriteElementString("NumMaxGiorniDaEmissione", CShort(drCoupon("Emissione_GGValidita")).ToString("##0", CultureInfo.InvariantCulture))

                    ' NumMaxGiorniDaEmissione, written just above, is read from
                    ' Emissione_GGValidita even though it sits in the redemption block.
                    _xtw.WriteEndElement() 'fine controlli per redenzione

                    'Inizio parte vincoli riscatto
                    _xtw.WriteStartElement("VincoliRedenzione")

                    ' Redemption constraints repeat the cause layout using the Redenzione rows.
                    ' Only the spending-threshold entries carry the extra InContinuoDopoLaSoglia
                    ' attribute.
                    drCouponSoglieSpesa = drCoupon.GetChildRows("Coupon_CouponSoglieSpesa")

                    For iCouponSoglieSpesa As Integer = 0 To drCouponSoglieSpesa.Length - 1
                        Dim drCouponSoglieSp As DataRow = drCouponSoglieSpesa(iCouponSoglieSpesa)

                        CodTipoSoglia = CType(drCouponSoglieSp("CodTipo"), Coupon_TipoSoglia)

                        If CodTipoSoglia = Coupon_TipoSoglia.Redenzione Then
                            Valore = CDec(drCouponSoglieSp("Valore"))

                            If Valore > 0 Then
                                _xtw.WriteStartElement("OggettoScontrino")
                                _xtw.WriteAttributeString("TipoElemento", "trailer_sct")
                                _xtw.WriteAttributeString("Codice", "ValoreSoglia")
                                _xtw.WriteAttributeString("Quantita", "0")
                                _xtw.WriteAttributeString("SogliaValore", Valore.ToString("##0.##", CultureInfo.InvariantCulture))

                                'FLObbligatorio"
                                _xtw.WriteAttributeString("CausaNecessaria", CBool(drCouponSoglieSp("FLObbligatorio")).ToString.ToLower)
                                'Impostazione sempre a True
                                _xtw.WriteAttributeString("Vincolo", "true")
                                _xtw.WriteAttributeString("Beneficio", "true")
                                'Inserimenti aggiuntivi per verificare sempre il valore della soglia.
                                _xtw.WriteAttributeString("InContinuoDopoLaSoglia", "false")

                                _xtw.WriteAttributeString("PesoElemento", "0")

                                _xtw.WriteEndElement() 'chiusura oggetto Scontrino
                            End If
                        End If
                    Next

                    drCouponArts = drCoupon.GetChildRows("Coupon_CouponArts")

                    For iCouponArts As Integer = 0 To drCouponArts.Length - 1
                        drCouponArt = drCouponArts(iCouponArts)

                        CodTipoSoglia = CType(drCouponArt("CodTipo"), Coupon_TipoSoglia)

                        If CodTipoSoglia = Coupon_TipoSoglia.Redenzione Then

                            drCouponArtsCS = drCouponArt.GetChildRows("Coupon_CouponArts_CodArtCassa")

                            For iCouponArtsCS As Integer = 0 To drCouponArtsCS.Length - 1
                                drCouponArtsCSItm = drCouponArtsCS(iCouponArtsCS)


                                _xtw.WriteStartElement("OggettoScontrino")
                                _xtw.WriteAttributeString("TipoElemento", "plu_sct")
                                _xtw.WriteAttributeString("Codice", drCouponArtsCSItm("Codice").ToString)
                                'QtaSoglia
                                QtaSoglia = CInt(drCouponArt("SogliaQta"))
                                _xtw.WriteAttributeString("Quantita", QtaSoglia.ToString)
                                ValSoglia = CDec(drCouponArt("SogliaVal"))
                                _xtw.WriteAttributeString("SogliaValore", ValSoglia.ToString("##0.##", CultureInfo.InvariantCulture))

                                'FLObbligatorio
                                _xtw.WriteAttributeString("CausaNecessaria", CBool(drCouponArt("FLObbligatorio")).ToString.ToLower)


                                'Impostazione sempre a True
                                _xtw.WriteAttributeString("Vincolo", "true")
                                _xtw.WriteAttributeString("Beneficio", "true")
                                _xtw.WriteAttributeString("PesoElemento", "0")

                                _xtw.WriteEndElement() 'chiusura oggetto Scontrino
                            Next
                        End If

                    Next

                    drCoupRepsCas = drCoupon.GetChildRows("Coupon_CouponRepsCassa")

                    For iCoupRepCas As Integer = 0 To drCoupRepsCas.Length - 1
                        drCoupRepCas = drCoupRepsCas(iCoupRepCas)

                        If CType(drCoupRepCas("CodTipo"), Coupon_TipoSoglia) = Coupon_TipoSoglia.Redenzione Then
                            _xtw.WriteStartElement("OggettoScontrino")
                            _xtw.WriteAttributeString("TipoElemento", "rep_sct")
                            _xtw.WriteAttributeString("Codice", drCoupRepCas("CodRepCassa").ToString)
                            'QtaSoglia
                            QtaSoglia = CInt(drCoupRepCas("SogliaQta"))
                            _xtw.WriteAttributeString("Quantita", QtaSoglia.ToString)

                            ValSoglia = CDec(drCoupRepCas("SogliaVal"))
                            _xtw.WriteAttributeString("SogliaValore", ValSoglia.ToString("##0.##", CultureInfo.InvariantCulture))

                            'FLObbligatorio
                            _xtw.WriteAttributeString("CausaNecessaria", CBool(drCoupRepCas("FLObbligatorio")).ToString.ToLower)


                            'Impostazione sempre a True
                            _xtw.WriteAttributeString("Vincolo", "true")
                            _xtw.WriteAttributeString("Beneficio", "true")
                            _xtw.WriteAttributeString("PesoElemento", "0")

                            _xtw.WriteEndElement() 'chiusura oggetto Scontrino

                        End If
                    Next

                    drCouponSoglieSpesa = drCoupon.GetChildRows("Coupon_CouponCatTessFid")

                    For iCouponCatTessFid As Integer = 0 To drCouponSoglieSpesa.Length - 1
                        drCouponCatTesFid = drCouponSoglieSpesa(iCouponCatTessFid)

                        _xtw.WriteStartElement("OggettoScontrino")
                        _xtw.WriteAttributeString("TipoElemento", "clustercli_sct")
                        _xtw.WriteAttributeString("Codice", drCouponCatTesFid("CodCatTessFid").ToString)
                        _xtw.WriteAttributeString("Quantita", "0")
                        _xtw.WriteAttributeString("SogliaValore", "0")
                        _xtw.WriteAttributeString("CausaNecessaria", CBool(drCouponCatTesFid("FLObbligatorio")).ToString.ToLower)

                        'Impostazione sempre a True
                        _xtw.WriteAttributeString("Vincolo", "true")
                        _xtw.WriteAttributeString("Beneficio", "true")
                        _xtw.WriteAttributeString("PesoElemento", "0")

                        _xtw.WriteEndElement() 'chiusura oggetto Scontrino
                    Next

                    _xtw.WriteEndElement() 'fine sezione Vincoli riscatto

                    'prima Sezione Eslusioni Riscatto
                    _xtw.WriteStartElement("EsclusioniRedenzione")

                    If CBool(drCoupon("Redenzione_FLEscludiArtConSconto")) Then
                        _xtw.WriteStartElement("Esclusione")
                        _xtw.WriteAttributeString("Tipologia", "ArticoliScontati")
                        _xtw.WriteAttributeString("Valore", String.Empty)
                        _xtw.WriteAttributeString("DataInizio", "0001-01-01T00:00:00")
                        _xtw.WriteAttributeString("DataFine", "9999-12-31T23:59:59")
                        _xtw.WriteEndElement() 'chiusura esclusione
                    End If

                    If CBool(drCoupon("Redenzione_FLEscludiRepCassaConSconto")) Then
                        _xtw.WriteStartElement("Esclusione")
                        _xtw.WriteAttributeString("Tipologia", "RepartiScontati")
                        _xtw.WriteAttributeString("Valore", String.Empty)
                        _xtw.WriteAttributeString("DataInizio", "0001-01-01T00:00:00")
                        _xtw.WriteAttributeString("DataFine", "9999-12-31T23:59:59")
                        _xtw.WriteEndElement() 'chiusura esclusione

                    End If

                    _xtw.WriteEndElement() 'chiusura sezione esclusioni riscatto

                    _xtw.WriteStartElement("InibizioniRedenzione")
                    _xtw.WriteEndElement() 'chiusura sezione InibizioniRedenzione

                    ' DefinizioneSoglie is the same for every coupon: a trailer value threshold
                    ' with an empty code and an empty value.
                    _xtw.WriteStartElement("DefinizioneSoglie")
                    _xtw.WriteElementString("TipoElemento", "trailer_sct")
                    _xtw.WriteElementString("CodiceElemento", String.Empty)
                    _xtw.WriteElementString("TipoSoglia", "Valore")
                    _xtw.WriteElementString("ValoreSogliaPerXML", String.Empty)

                    _xtw.WriteEndElement()

                    _xtw.WriteElementString("AgisciSoloSuScontabiliSubTotRedenzione", CBool(drCoupon("Redenzione_FLSoloPLUScontSubTot")).ToString.ToLower)
                    _xtw.WriteElementString("DisattivaStampaBarcodeCoupon", "false")
                    _xtw.WriteElementString("DisattivaStampaRigheFisseCoupon", "false")
                    _xtw.WriteEndElement() 'chiusura controlli per redenzione

                    ' State change after the coupon is written: UsoAutomatico and Congelato become
                    ' Confermato, and Cancellata becomes Modificato; any other state stays.
                    ' ToString("D") stores the enum's numeric text in the column.
                    Select Case CodStatoOfferta
                        Case OffertaTestata_Stato.UsoAutomatico, OffertaTestata_Stato.Congelato
                            drCoupon("CodStato") = OffertaTestata_Stato.Confermato.ToString("D")
                        Case OffertaTestata_Stato.Cancellata
                            drCoupon("CodStato") = OffertaTestata_Stato.Modificato.ToString("D")
                    End Select

                Next

                ' After the last coupon, the document gets an empty static-exclusions block and
                ' two fixed settings, the same trailer ApplicaOfferte writes.
                _xtw.WriteEndElement() 'Fine elenco promo
                _xtw.WriteStartElement("EsclusioniStatiche")
                _xtw.WriteEndElement() 'Fine elenco promo
                _xtw.WriteElementString("IncipitEscludiArticoli", "#")
                _xtw.WriteElementString("AbilitaScattiPromoContestuali", "false")

                _xtw.WriteEndElement()

                ' Closing the writer and setting _xtw to Nothing marks the document as complete,
                ' which tells the Finally not to delete the file.
                _xtw.Close()
                _xtw.Dispose()
                _xtw = Nothing
                Finally
                    ' Reached with _xtw still set only when an exception interrupted the writing.
                    ' The partial temp file is removed, and the exception continues to the caller.
                    If _xtw IsNot Nothing Then
                        _xtw.Close()
                        _xtw = Nothing
                        FileIO.FileSystem.DeleteFile(PathSaveFile)
                    End If
                End Try

                ' The file name carries a timestamp down to five fraction-of-second digits, so
                ' EvoCoupon is followed by 19 digits.
                FileIO.FileSystem.MoveFile(PathSaveFile, IO.Path.Combine(_PathExport, $"EvoCoupon{Now:yyyyMMddHHmmssfffff}.XML"))
                dtCoupons = Nothing

            End With
        End If
    End Sub

    ''' <summary>
    ''' Funzione di invio dei dati all'interno del file sysevo.inc standard
    ''' </summary>
    ''' <param name="OffTestata"></param>
    ''' <param name="OffDett"></param>
    ''' <remarks></remarks>
    Private Sub ApplicaOfferteStandard(ByRef OffTestata As DataRow, ByRef OffDett As DataRow)
        ' Handles one offer detail that is not a subtotal offer. A header already Confermato is
        ' skipped entirely, and its detail keeps its state. Otherwise, when the header belongs to
        ' this store's price cluster and lists this store, the till offer is written or deleted.
        ' Every linked article's non-offer checkout codes are then rewritten through ScriviArt
        ' with the offer's prices. The detail is marked Elaborato even when the header targets
        ' another store.
        Dim statoteste = CType(OffTestata("CodStato"), OffertaTestata_Stato)
        If statoteste <> OffertaTestata_Stato.Confermato Then

            Dim tmpIDClusterPrezzi = CInt(OffTestata("IDClusterPrezzi"))

            ' IDPVAttivazione is a pipe-separated list of store IDs, compared as whole strings.
            ' With '3|7|12', store 7 matches; with '17' alone, it does not.
            Dim arrPVs = OffTestata("IDPVAttivazione").ToString.Split("|"c)

            'Validazione data per verificare che debba essere scritta nel file.
            If tmpIDClusterPrezzi = PuntoVendita.IDClusterPrezzi Then
                If Array.IndexOf(arrPVs, PuntoVendita.ID.ToString) <> -1 Then

                    ' UsoAutomatico and Congelato write the offer, and Cancellata deletes it by
                    ' till offer code. Other states write nothing here but still rewrite the
                    ' linked articles below.
                    Select Case statoteste
                        Case OffertaTestata_Stato.UsoAutomatico,
                            OffertaTestata_Stato.Congelato
                            ScriviOfferta(OffTestata, OffDett)
                        Case OffertaTestata_Stato.Cancellata
                            OkCancellaDb(Archivi.Offerte, OffDett("CodOffertaCassa").ToString)
                    End Select
                    Dim IDArt As Integer
                    Dim CodTipo As OffertaDettaglio_Tipo = CType(CShort(OffDett("CodTipo")), OffertaDettaglio_Tipo)
                    Dim CodTipoEntitaAnag As OffertaDettaglio_CodTipoEntitaAnag = CType(CShort(OffDett("CodTipoEntitaAnag")), OffertaDettaglio_CodTipoEntitaAnag)
                    Dim CodStato As OffertaDettaglio_CodStato = CType(CShort(OffDett("CodStato")), OffertaDettaglio_CodStato)

                    ' Only details aimed at articles, a store or a fidelity card have article rows
                    ' to rewrite. Other entity types get only the offer write or delete above.
                    If CodTipoEntitaAnag = OffertaDettaglio_CodTipoEntitaAnag.Articolo OrElse
                        CodTipoEntitaAnag = OffertaDettaglio_CodTipoEntitaAnag.PuntoVendita OrElse
                        CodTipoEntitaAnag = OffertaDettaglio_CodTipoEntitaAnag.TesseraFid Then

                        Dim drOffertaDettagliArt() As DataRow = OffDett.GetChildRows("TableRelName_DettaglioOff_Articoli")

                        For Each drOffertaDettArt As DataRow In drOffertaDettagliArt

                            For Each drArticoloCodCassa As DataRow In drOffertaDettArt.GetChildRows("Articoli_CodiciCassa")
                                ' Offer-type checkout codes are left out of this rewrite.
                                If CShort(drArticoloCodCassa("CodTipo")) <> ArtCodiceCassa_Tipo.CodCassaOfferta Then

                                    ' A cancelled header or a deleted detail rewrites the article
                                    ' without offer arguments, so its price is computed without
                                    ' the offer.
                                    If statoteste = OffertaTestata_Stato.Cancellata OrElse CodStato = OffertaDettaglio_CodStato.Eliminato Then
                                        ScriviArt(drOffertaDettArt, drArticoloCodCassa)
                                    Else
                                        ' SconValPostAttrTessFid passes the rewards and the till
                                        ' offer code, which triggers the price-cut path in
                                        ' ScriviArt. SconValArt, SconPercArt and MixMatch pass
                                        ' only the offer price. Other types rewrite the article
                                        ' without offer arguments.
                                        Select Case CodTipo
                                            Case OffertaDettaglio_Tipo.SconValPostAttrTessFid
                                                ScriviArt(drOffertaDettArt, drArticoloCodCassa,
                                                          CDec(OffDett("ValRicompensa")),
                                                          CShort(OffDett("CodOffertaCassa")),
                                                          CDec(OffDett("ValRicompensa2")),
                                                          CDec(OffDett("ValRicompensa3")),
                                                          CDec(OffDett("ValRicompensa4")))

                                            Case OffertaDettaglio_Tipo.SconValArt,
                                                    OffertaDettaglio_Tipo.SconPercArt,
                                                    OffertaDettaglio_Tipo.MixMatch
                                                ScriviArt(drOffertaDettArt, drArticoloCodCassa,
                                                          PrzVendOff:=CDec(OffDett("PrezzoVend")))

                                            Case Else
                                                ScriviArt(drOffertaDettArt, drArticoloCodCassa)

                                        End Select

                                    End If

                                    IDArt = CInt(drOffertaDettArt("IDArt"))

                                    ' Recording the ID stops ApplicaVarArt from writing the
                                    ' article again in its own pass.
                                    If _IDsArtVar.IndexOf(IDArt) = -1 Then _IDsArtVar.Add(IDArt)

                                End If
                            Next
                        Next
                    End If
                End If
            End If
            OffDett("CodStato") = OffertaDettaglio_CodStato.Elaborato.ToString("D")
        End If

    End Sub

    ''' <summary>
    ''' Writes one subtotal offer detail as a Promozione of the open EvoPromo XML, in the form
    ''' ApplicaCoupon gives coupons: the whole file replaces the till's promotions, so confirmed
    ''' offers are written again and cancelled ones go out with PromoAttiva false. Only offers of
    ''' this store's price cluster and store are written; the detail is then marked Elaborato.
    ''' </summary>
    Private Sub ApplicaSysEvoOfferte(ByRef OffTestata As DataRow, ByRef OffDett As DataRow)
        ' Writes into _xtw while ApplicaOfferte, the only caller, has its ElencoPromo element
        ' open. Unlike ApplicaOfferteStandard, there is no check on the header state here.
        Dim statoteste = CType(OffTestata("CodStato"), OffertaTestata_Stato)
        If CInt(OffTestata("IDClusterPrezzi")) = PuntoVendita.IDClusterPrezzi AndAlso
            Array.IndexOf(OffTestata("IDPVAttivazione").ToString.Split("|"c), PuntoVendita.ID.ToString) <> -1 Then

            ' Sentinel dates fall back to the header dates, as in ScriviOfferta. Unlike the
            ' coupons, the start and end times come from the dates themselves.
            Dim DataIniz As Date = CDate(OffDett("DataInizio"))
            If DataIniz = #1/1/1900# Then DataIniz = CDate(OffTestata("DataInizio"))
            Dim DataFine As Date = CDate(OffDett("DataFine"))
            If DataFine = #1/1/1900# Then DataFine = CDate(OffTestata("DataFine"))
            Dim GGSettimana = CType(CByte(OffTestata("CodGGAttivazione")), GiorniSettimana)
            Dim Inv = CultureInfo.InvariantCulture

            _xtw.WriteStartElement("Promozione")
            _xtw.WriteAttributeString("xsi:type", "EvoPromo")
            ' Offer codes go out without the 40000 offset that coupon codes get.
            _xtw.WriteElementString("CodicePromo", OffDett("CodOffertaCassa").ToString)
            _xtw.WriteElementString("DescrizionePromo", OffDett("Descrizione").ToString.Trim)
            _xtw.WriteElementString("TipoPromo", "NonSpecificata")
            _xtw.WriteStartElement("ValoriPromo")
            ' Only positive rewards are listed. For example, rewards 5, 10, 0 and 0 give two
            ' values, '5' and '10'.
            For Each Col In {"ValRicompensa", "ValRicompensa2", "ValRicompensa3", "ValRicompensa4"}
                If CDec(OffDett(Col)) > 0 Then _xtw.WriteElementString("double", CDec(OffDett(Col)).ToString("##0.##", Inv))
            Next
            _xtw.WriteEndElement() 'chiusura ValoriPromo

            _xtw.WriteStartElement("Controlli")
            ' A detail in state Eliminato is also exported inactive, even under an active header.
            _xtw.WriteElementString("PromoAttiva", (statoteste <> OffertaTestata_Stato.Cancellata AndAlso CShort(OffDett("CodStato")) <> OffertaDettaglio_CodStato.Eliminato).ToString.ToLower)
            _xtw.WriteElementString("PrioritaPromo", "0")
            _xtw.WriteElementString("DataInizioValidita", DataIniz.ToString("yyyy-MM-ddT00:00:00"))
            _xtw.WriteElementString("DataFineValidita", DataFine.ToString("yyyy-MM-ddT23:59:59"))
            _xtw.WriteElementString("OraMinutoSecondoInizio", DataIniz.ToString("HHmmss"))
            ' An end date with no time of day is taken as the whole last day. For example, a
            ' midnight end gives '235959', while 18:00 gives '180000'.
            _xtw.WriteElementString("OraMinutoSecondoFine", If(DataFine.TimeOfDay = TimeSpan.Zero, "235959", DataFine.ToString("HHmmss")))
            ' Monday first, as for the coupons.
            _xtw.WriteElementString("GiorniValidita", String.Concat({GiorniSettimana.Lun, GiorniSettimana.Mar, GiorniSettimana.Mer, GiorniSettimana.Gio,
                                                                      GiorniSettimana.Ven, GiorniSettimana.Sab, GiorniSettimana.Dom}.Select(Function(G) If((GGSettimana And G) = G, "1", "0"))))
            ' A step value of 0 writes '1'; any other step writes '0'.
            _xtw.WriteElementString("NumeroMassimoScatti", If(CDec(OffDett("ValAttStep")) = 0, "1", "0"))
            _xtw.WriteElementString("Contingentata", "false")
            _xtw.WriteElementString("ValoreMassimoDiSconto", "0")
            _xtw.WriteElementString("ValoreMinimoDiSconto", "0")
            _xtw.WriteElementString("CasseAbilitatePerXML", String.Empty)
            _xtw.WriteEndElement() 'chiusura Controlli

            ' Causes: the subtotal threshold, then the card category when the offer names one.
            _xtw.WriteStartElement("Cause")
            _xtw.WriteStartElement("OggettoScontrino")
            _xtw.WriteAttributeString("TipoElemento", "trailer_sct")
            _xtw.WriteAttributeString("Codice", "ValoreSoglia")
            _xtw.WriteAttributeString("Quantita", "0")
            ' The threshold is the larger of ValAtt and SogliaSubtotale; for example, 50 and 30
            ' give '50'.
            _xtw.WriteAttributeString("SogliaValore", Math.Max(CDec(OffDett("ValAtt")), CDec(OffDett("SogliaSubtotale"))).ToString("##0.##", Inv))
            _xtw.WriteAttributeString("CausaNecessaria", "true")
            _xtw.WriteAttributeString("Vincolo", "true")
            _xtw.WriteAttributeString("Beneficio", "true")
            _xtw.WriteAttributeString("PesoElemento", "0")
            _xtw.WriteEndElement() 'chiusura oggetto Scontrino
            If Not String.IsNullOrEmpty(OffTestata("CodCategoriaTessFid").ToString.Trim) Then
                _xtw.WriteStartElement("OggettoScontrino")
                _xtw.WriteAttributeString("TipoElemento", "clustercli_sct")
                _xtw.WriteAttributeString("Codice", OffTestata("CodCategoriaTessFid").ToString.Trim)
                _xtw.WriteAttributeString("Quantita", "0")
                _xtw.WriteAttributeString("SogliaValore", "0")
                _xtw.WriteAttributeString("CausaNecessaria", "true")
                _xtw.WriteAttributeString("Vincolo", "true")
                _xtw.WriteAttributeString("Beneficio", "true")
                _xtw.WriteAttributeString("PesoElemento", "0")
                _xtw.WriteEndElement() 'chiusura oggetto Scontrino
            End If
            _xtw.WriteEndElement() 'fine sezione cause

            _xtw.WriteStartElement("Inibizioni")
            _xtw.WriteEndElement()
            _xtw.WriteStartElement("Esclusioni")
            _xtw.WriteEndElement()
            _xtw.WriteElementString("PromoFittizia", "false")
            _xtw.WriteElementString("IncipitArticoliEsclusi", "#")
            _xtw.WriteElementString("AgisciSoloSuScontabiliSubTot", "true")
            _xtw.WriteElementString("CampagnaPromo", "0")
            _xtw.WriteElementString("SoglieMutuamenteEsclusive", "true")
            ' One step per tier threshold (ValAtt..ValAtt4), matching the values above.
            _xtw.WriteStartElement("StepPromo")
            For Each Col In {"ValAtt", "ValAtt2", "ValAtt3", "ValAtt4"}
                ' ValAtt is always listed, even when 0, so StepPromo is never empty; the other
                ' tiers appear only when positive. For example, thresholds 50, 100, 0 and 0 give
                ' '50' and '100'.
                If CDec(OffDett(Col)) > 0 OrElse Col = "ValAtt" Then _xtw.WriteElementString("double", CDec(OffDett(Col)).ToString("##0.##", Inv))
            Next
            _xtw.WriteEndElement() 'fine step promo
            _xtw.WriteStartElement("PromoSuperiori")
            _xtw.WriteEndElement()
            _xtw.WriteStartElement("Raggruppamenti")
            _xtw.WriteEndElement()
            _xtw.WriteElementString("TaglioPrezzo", "false")
            _xtw.WriteElementString("DisattivaEsclusioniStatiche", "false")
            _xtw.WriteElementString("EscludiArticoliConteggiatiDallePromoSuccessive", "false")

            _xtw.WriteStartElement("Beneficio")
            _xtw.WriteAttributeString("xsi:type", "DefinizioneBeneficioSconto")
            _xtw.WriteElementString("TipologiaEffetto", "Spesa")
            ' SconPercSubtot gives a percentage discount. The only other type routed here,
            ' SconValSubtot, gives a fixed value.
            _xtw.WriteElementString("TipologiaSconto", If(CShort(OffDett("CodTipo")) = OffertaDettaglio_Tipo.SconPercSubtot, "Percentuale", "ValoreFisso"))
            _xtw.WriteEndElement() 'chiusura beneficio

            _xtw.WriteEndElement() 'chiusura Promozione
        End If
        ' Also reached when the cluster or store check fails, so a skipped detail is marked as
        ' well.
        OffDett("CodStato") = OffertaDettaglio_CodStato.Elaborato.ToString("D")
    End Sub

    ''' <summary>
    ''' Walks every offer header in one of four states, and each of its details. Subtotal offers go
    ''' into a new promotion XML file; every other offer type goes to the till database through
    ''' ApplicaOfferteStandard. Header states then move on: UsoAutomatico and Congelato become
    ''' Confermato, and Cancellata becomes Modificato. The XML file is exported only when at least
    ''' one subtotal detail was seen; otherwise the temp file is deleted.
    ''' </summary>
    Private Sub ApplicaOfferte()
        Log.WriteLog(LevelType.Info, LoggerType.Database, "Inizio scrittura flusso offerte.")

        Dim filtro As String

        ' Builds a DataTable filter of the form 'CodStato IN (...)' from the numeric values of the
        ' four states. The D format writes the numbers rather than the enum names.
        filtro = String.Format("{0} IN ({1:D},{2:D},{3:D},{4:D})", "CodStato",
                               OffertaTestata_Stato.UsoAutomatico,
                               OffertaTestata_Stato.Confermato,
                               OffertaTestata_Stato.Congelato,
                               OffertaTestata_Stato.Cancellata)
        'Filtra le offerte in attesa, da canc, congel);

        Dim Cnt As Integer
        Dim drOffertaTestata As DataRow()
        Dim drOffertaDettaglio As DataRow()
        Dim drOffertaTest As DataRow
        Dim drOffertaDett As DataRow
        Dim IDOffertaTestata As Long
        Dim CodTipo As OffertaDettaglio_Tipo

        drOffertaTestata = _dsOfferte.Tables("OffertaTestata").Select(filtro)

        Dim PathSaveFile As String = FileIO.FileSystem.GetTempFileName

        _xtw = New XmlTextWriter(PathSaveFile, New UTF8Encoding(False)) With {
            .Formatting = Formatting.Indented,
            .Indentation = 2,
            .QuoteChar = """"c
        }

        Try
        _xtw.WriteStartDocument()
        _xtw.WriteStartElement("EvoPromoDb")

        _xtw.WriteAttributeString("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
        _xtw.WriteAttributeString("xmlns:xsd", "http://www.w3.org/2001/XMLSchema")

        _xtw.WriteStartElement("ElencoPromo")

        Cnt = 0

        For indTest As Integer = 0 To drOffertaTestata.GetUpperBound(0)
            drOffertaTest = drOffertaTestata(indTest)
            IDOffertaTestata = CLng(drOffertaTest("IDOffertaTestata"))

            Log.WriteLog(LevelType.Info, LoggerType.Database, $"Inizio scrittura Offerte ID {IDOffertaTestata}")


            ' Details are selected by header ID rather than through a relation. IDOffertaTestata
            ' is numeric, so the value needs no quoting.
            filtro = String.Format("{0} = {1}", "IDOffertaTestata", CLng(drOffertaTest("IDOffertaTestata")))

            drOffertaDettaglio = _dsOfferte.Tables("OffertaDettaglio").Select(filtro)

            For indDettOff As Integer = 0 To drOffertaDettaglio.Length - 1

                drOffertaDett = drOffertaDettaglio(indDettOff)

                CodTipo = CType(drOffertaDett("CodTipo"), OffertaDettaglio_Tipo)

                Select Case CodTipo
                    ' Cnt counts every subtotal detail handed over, including ones
                    ' ApplicaSysEvoOfferte then skips for another store. A file can therefore be
                    ' exported with no Promozione in it.
                    Case OffertaDettaglio_Tipo.SconPercSubtot, OffertaDettaglio_Tipo.SconValSubtot
                        ApplicaSysEvoOfferte(drOffertaTest, drOffertaDett)
                        Cnt += 1
                    Case Else
                        ApplicaOfferteStandard(drOffertaTest, drOffertaDett)
                End Select

            Next

            Log.WriteLog(LevelType.Info, LoggerType.Database, $"Fine scrittura Offerte ID {IDOffertaTestata}")

            ' The header state is moved on only after all its details, so both paths above see the
            ' original state.
            Select Case CType(drOffertaTest("CodStato"), OffertaTestata_Stato)
                Case OffertaTestata_Stato.UsoAutomatico, OffertaTestata_Stato.Congelato
                    drOffertaTest("CodStato") = OffertaTestata_Stato.Confermato.ToString("D")
                Case OffertaTestata_Stato.Cancellata
                    drOffertaTest("CodStato") = OffertaTestata_Stato.Modificato.ToString("D")
            End Select

        Next

        _xtw.WriteEndElement() 'Fine elenco promo
        _xtw.WriteStartElement("EsclusioniStatiche")
        _xtw.WriteEndElement() 'Fine elenco promo
        _xtw.WriteElementString("IncipitEscludiArticoli", "#")
        _xtw.WriteElementString("AbilitaScattiPromoContestuali", "false")

        _xtw.WriteEndElement()

        _xtw.Close()
        _xtw.Dispose()
        _xtw = Nothing
        Finally
            If _xtw IsNot Nothing Then
                _xtw.Close()
                _xtw = Nothing
                FileIO.FileSystem.DeleteFile(PathSaveFile)
            End If
        End Try

        ' GetTempFileName always creates the temp file, so it has to be deleted when no subtotal
        ' offer was seen.
        If Cnt = 0 Then
            FileIO.FileSystem.DeleteFile(PathSaveFile)
        Else
            FileIO.FileSystem.MoveFile(PathSaveFile, IO.Path.Combine(_PathExport, $"EvoPromo{Now:yyyyMMddHHmmssfffff}.XML"))
        End If

        Log.WriteLog(LevelType.Info, LoggerType.Database, "Fine scrittura flusso offerte.")

    End Sub

#Region "overrides"
    ''' <summary>
    ''' Runs a whole export. Offers come first, so articles touched by offers are written with offer
    ''' prices and recorded in _IDsArtVar. Each selected article not yet recorded is then written
    ''' once per checkout code. Checkout codes in state Eliminato are deleted from the till right
    ''' after that write. The database is then closed and the coupon file written. For a selected
    ''' article, every checkout code and the article itself end as Elaborato.
    ''' </summary>
    Public Overrides Sub ApplicaVarArt()

        ApplicaOfferte()

        Dim drArticolo As DataRow
        Dim toUpd As Boolean
        Dim Selezionato As Boolean
        Dim IDArt As Integer

        Dim dtArticoli As DataTable = _dsVarArt.Tables("Articolo")
        For Cnt As Integer = 0 To dtArticoli.Rows.Count - 1
            drArticolo = dtArticoli.Rows(Cnt)
            IDArt = CInt(drArticolo("IDArt"))

            ' An ID already present means ApplicaOfferteStandard wrote this article, or an earlier
            ' row had the same ID. In both cases ScriviArt is skipped for all its codes, while
            ' deletions and state changes still happen. Unselected articles are added to the list
            ' too.
            toUpd = Not (_IDsArtVar.IndexOf(IDArt) = -1)
            Selezionato = CBool(drArticolo("Selection"))

            If Not toUpd Then _IDsArtVar.Add(IDArt)


            For Each drCodCassa As DataRow In drArticolo.GetChildRows("Articoli_CodiciCassa")

                If Selezionato Then
                    If Not toUpd Then ScriviArt(drArticolo, drCodCassa)

                    ' The delete uses the code as it stands on the checkout row. OkCancellaDb
                    ' closes the database, and the next write reopens it.
                    If CShort(drCodCassa("CodStato")) = ArtCodiceCassa_Stato.Eliminato Then
                        If OkCancellaDb(Archivi.Articoli, drCodCassa("Codice").ToString) Then
                            Log.WriteLog(LevelType.Info, LoggerType.Database, $"Cancellazione articolo '{drCodCassa("Codice")}' avvenuta senza errori.")
                        Else
                            Log.WriteLog(LevelType.Error, LoggerType.Database, $"Errore cancellazione articolo '{drCodCassa("Codice")}' errore: '{_strDescrLastError}'")
                        End If

                    End If

                    drCodCassa("CodStato") = ArtCodiceCassa_Stato.Elaborato.ToString("D")


                End If
            Next

            If Selezionato Then drArticolo("CodStato") = Articolo_CodStato.Elaborato.ToString("D")

        Next
        dtArticoli = Nothing

        ' Closes the session left open by the last article write, before the coupon XML is built
        ' without the database.
        ChiudiDb()

        ApplicaCoupon()
    End Sub

    ''' <summary>
    ''' Collections are written before cards, and the database is closed once at the end. Failed
    ''' writes are logged by the writer methods and do not stop the loops; an exception from a
    ''' non-numeric code does.
    ''' </summary>
    Public Overrides Sub ApplicaInfoFidelity(InfoFidelity As DataSet)
        Dim dtRaccoltaFidelity As DataTable = InfoFidelity.Tables("RaccoltaFidelity")

        For i As Integer = 0 To dtRaccoltaFidelity.Rows.Count - 1
            ScriviRaccoltaFid(dtRaccoltaFidelity.Rows(i))
        Next

        dtRaccoltaFidelity = Nothing

        Dim dtTessereFid As DataTable = InfoFidelity.Tables("TesseraFidelity")

        For i As Integer = 0 To dtTessereFid.Rows.Count - 1
            ScriviAnagClienteFid(dtTessereFid.Rows(i))
        Next

        dtTessereFid = Nothing

        ChiudiDb()

    End Sub

    ''' <summary>
    ''' Nothing is sent for VAT rates here. Each article record carries its rate from the article
    ''' row in ScriviArt.
    ''' </summary>
    Public Overrides Sub ApplicaAliquoteIVA(AliquoteIVA As DataTable)
        'Non necessitiamo dell'impostazione di queste scritture per il sitem

    End Sub

    ''' <summary>
    ''' Writes each department with its code left-padded to four digits (for example, '12' becomes
    ''' '0012'), a fixed group '0000' and zero offer counters. Each result is logged, and the
    ''' database is closed once after the loop.
    ''' </summary>
    Public Overrides Sub ApplicaRepartiCassa(RepartiCassa As DataTable)

        Log.WriteLog(LevelType.Debug, LoggerType.Database, "Inizio scrittura reparti cassa su DB System.")

        For indRep As Integer = 0 To RepartiCassa.Rows.Count - 1

            Dim drRepCassa As DataRow = RepartiCassa.Rows(indRep)

            SysReparti.Codice = drRepCassa("Codice").ToString.Trim.PadLeft(4, "0"c) 'CODICE ==> 4 CIFRE+'\0'
            SysReparti.Descrizione = drRepCassa("Descrizione").ToString 'DESCRIZIONE ==> 25 CARATTERI+'\0'
            SysReparti.Gruppo = "0000" 'GRUPPO ==> 4 CIFRE+'\0'
            SysReparti.OffAmmontare = 0 'NUMERICO-256 ==> 4 cifre+'\0'
            SysReparti.OffNumero = 0 'NUMERICO-65536 ==> 5 cifre+'\0'

            If OkScritturaDb(Nothing, Archivi.Reparti, CreaPlumodif.No, False) Then
                Log.WriteLog(LevelType.Info, LoggerType.Database, $"Scrittura reparto casse '{SysReparti.Codice}' avvenuta senza errori.", Nothing, Nothing)
            Else
                Log.WriteLog(LevelType.Error, LoggerType.Database, $"Errore scrittura reparto cassa '{SysReparti.Codice}' errore: '{_strDescrLastError}'")
            End If

            drRepCassa = Nothing

        Next

        ChiudiDb()
        Log.WriteLog(LevelType.Debug, LoggerType.Database, "Fine scrittura reparti cassa su DB System.")

    End Sub

    ''' <summary>
    ''' Writes every billing customer as an active till customer with a fixed expiry and only the
    ''' company name; address and tax fields are sent empty. Each write is logged, and the database
    ''' is closed after the loop.
    ''' </summary>
    Public Overrides Sub ApplicaClientiFatt(ClientiFatturazione As DataTable)

        Dim Codice As String

        For Each drCliFattura As DataRow In ClientiFatturazione.Rows
            'TYPE cli_typ IS RECORD
            '//  Codice : C04(Chr$(3)+""); a linked file
            '//  FlagRilasciaFidelity : C01("0"); a logical field 0 = flag inutilizzato
            '//  StatoCliente : C02("0"); a logical field 0 = Inattivo da verificare 1=attivo
            'Vedi tabella sotto
            '//  MeseScadenza : C02("0");  numeric from 1 to 12
            '//  AnnoScadenza : C02("0");  numeric from 0 to 99
            '//  GiornoScadenza : C02("0"); numeric from 1 to 31
            Codice = drCliFattura("Codice").ToString
            SysClienti.Codice = Codice
            SysClienti.StatoCliente = OpzioneSI

            Dim PosDate As DataPos

            ' The expiry is a literal in the code, not taken from the row, so every billing
            ' customer gets the same one.
            PosDate = DataPerPos(#12/31/2020#, True)

            SysClienti.AnnoScadenza = PosDate.Anno
            SysClienti.MeseScadenza = PosDate.Mese
            SysClienti.GiornoScadenza = PosDate.Giorno

            SysClienti.RagioneSociale = drCliFattura("RagioneSociale").ToString
            SysClienti.AliasCliente = String.Empty
            SysClienti.Indirizzo = String.Empty
            SysClienti.CAP = String.Empty
            SysClienti.Localita = String.Empty
            SysClienti.Provincia = String.Empty
            SysClienti.PartitaIva = String.Empty
            SysClienti.CodiceFiscale = String.Empty
            'Sotto devo passare l'intero array con l'eventuale cluster.
            SysClienti.TipoCliente = {CShort(CShort(drCliFattura("CodPrezzo")) + 90), 0, 0, 0, 0, 0, 0, 0, 0, 0}

            ' The customer type set above is the price code plus 90; for example, price code 2
            ' gives 92. The other nine slots are 0.
            If OkScritturaDb(Nothing, Archivi.Clienti, CreaPlumodif.No, False) Then
                Log.WriteLog(LevelType.Info, LoggerType.Database, $"Scrittura cliente fatturazione '{Codice}' avvenuta senza errori.", Nothing, Nothing)
            Else
                Log.WriteLog(LevelType.Error, LoggerType.Database, $"Errore scrittura cliente fatturazione '{Codice}' errore: '{_strDescrLastError}'")
            End If
        Next

        ChiudiDb()

    End Sub

    ''' <summary>
    ''' No HoReCa preparation centres or HoReCa departments are sent by this exporter.
    ''' </summary>
    Public Overrides Sub ApplicaHoReCaCentriPreparazione(HoReCaCentriPreparazione As DataTable)
        'Non necessitiamo delle tavole soprastanti per la soluzione System

    End Sub

    Public Overrides Sub ApplicaHoReCaReparti(HoReCaReparti As DataTable)
        'Non necessitiamo delle tavole soprastanti per la soluzione System

    End Sub

#End Region

#Region "Costruttore e distruttore classe"
    ''' <summary>
    ''' The constructor does nothing. The API records and the ID collection are created by their
    ''' field initialisers.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

End Class
