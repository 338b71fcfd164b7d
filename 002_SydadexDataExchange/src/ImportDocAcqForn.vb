' Reads supplier purchase-document files in two layouts, semicolon-delimited and fixed-width, into
' an in-memory DataSet of header and line rows, resolving or creating article master data along
' the way. InitDataset must run first, because every reader writes into _dsDocAcq and takes
' temporary header IDs and row numbers from its tables. For each line, InitAnagArt resolves the
' article into the shared _Articolo and _ArticoloFornitore fields. When the lookup leaves
' _Articolo.ID at -1, CreaArticoloNonCensito creates the article with its cash codes, supplier
' link and cluster price. The line row then reads its IDs, unit, pack quantity and carton size
' from those two fields.
Imports System.Globalization
Imports System.IO
Imports Sydadex.Anag
Imports Sydadex.Anag.Articoli
Imports Sydadex.Base.Enumerati
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports Sydadex.Doc
Imports Sydadex.Doc.DocAcqTestate
Imports Sydadex.Doc.DocAcqRighe
Imports Sydadex.Shared

Partial Public Class ImportDocAcqForn
    Implements IDisposable

#Region " Private"
    ''' <summary>
    ''' Supplier, point of sale and price cluster that every created header, line, supplier link and
    ''' cluster price row is stamped with.
    ''' </summary>
    Private _IDFornitore As Integer
    Private _IDPV As Integer
    Private _IDClusterPrezzi As Integer

    ''' <summary>
    ''' VAT rate used when a file line leaves its VAT field blank.
    ''' </summary>
    Private ReadOnly _decAliquotaDefault As Decimal
    Private ReadOnly _DBParams As DBParams
    Private _Fornitore As Fornitori.Fornitore
    Private _FornitorePV As FornPuntiVendita.FornPuntoVendita
    Private _SovrascriviDocAcqVerificati As Boolean
    ''' <summary>
    ''' Holds the headers and lines built by the readers. Rows are linked through IDDocAcqTestata,
    ''' using the negative temporary IDs from GetTemporaryID.
    ''' </summary>
    Private _dsDocAcq As DataSet
    ''' <summary>
    ''' Fallback unit of measure and cash department for new articles, applied when
    ''' CreaArticoloNonCensito receives -1 for these.
    ''' </summary>
    Private ReadOnly _intIDUnitaMisuraDefault As Integer
    Private ReadOnly _intIDRepartoCassaDefault As Integer
    ''' <summary>
    ''' Default label layouts. A value of -1 means no layout is set on new articles, and their label
    ''' counts stay at the default.
    ''' </summary>
    Private ReadOnly _intIDLayoutEtichettaStandardDefault As Integer
    Private ReadOnly _intIDLayoutEtichettaOffertaDefault As Integer

    Private _Articoli As Anag.Articoli.Articoli
    Private _ArtCodiciCassa As Anag.Articoli.ArtCodiciCassa
    Private _ArticoliFornitore As Anag.Articoli.ArticoliForn
    Private _ArtPrezziVendCluster As Anag.Articoli.ArtPrezziVendCluster
    Private _AliquoteIVA As AliquoteIVA

    ''' <summary>
    ''' Working records for the line being imported. InitAnagArt and the Crea methods overwrite
    ''' them, and the readers read them to fill the line row, so they are only valid until the next
    ''' line is processed.
    ''' </summary>
    Private _Articolo As Anag.Articoli.Articoli.Articolo
    Private _ArticoloFornitore As Anag.Articoli.ArticoliForn.ArticoloForn
    ''' <summary>
    ''' Not touched by the methods here; it has the same two-column shape as the table
    ''' Renvivo_GetDataTableCodiciCassa returns.
    ''' </summary>
    Private _dtCodiciCassa As DataTable

    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

#End Region

#Region " Properties"
    Public Property SovrascriviDocAcqVerificati As Boolean
        Get
            Return _SovrascriviDocAcqVerificati
        End Get
        Set(value As Boolean)
            _SovrascriviDocAcqVerificati = value
        End Set
    End Property
#End Region

#Region " Private costs"
    ''' <summary>
    ''' Inizializza il dataset che conterrà le testate e le righe degli ordini
    ''' </summary>
    Private Sub InitDataset()
        ' Both tables are loaded with a filter on ID -1 to get the database schema with no rows.
        ' The relation lets each line row point to its header through IDDocAcqTestata.
        Using DocAcqTestate As New DocAcqTestate(_DBParams)
            Using DocAcqRighe As New DocAcqRighe(_DBParams)
                Dim where = String.Format("{0} = -1", NameOf(DocAcqTestata.Columns.IDDocAcqTestata))

                Dim DtDocAcqTestate = DocAcqTestate.ItemList(Nothing, where, Nothing)
                DtDocAcqTestate.TableName = "DocAcqTestata"

                Dim DtDocAcqRighe = DocAcqRighe.ItemList(Nothing, where, Nothing, Nothing, Nothing)
                DtDocAcqRighe.TableName = "DocAcqRighe"

                _dsDocAcq = New DataSet
                _dsDocAcq.Tables.Add(DtDocAcqTestate)
                _dsDocAcq.Tables.Add(DtDocAcqRighe)
                ' The relation requires each line's IDDocAcqTestata to match an existing header.
                ' That is why the readers add the header row before any of its lines.
                _dsDocAcq.Relations.Add("DocAcqTestate-DocAcqRighe", _dsDocAcq.Tables("DocAcqTestata").Columns(NameOf(DocAcqTestata.Columns.IDDocAcqTestata)), _
                    _dsDocAcq.Tables("DocAcqRighe").Columns(NameOf(DocAcqTestata.Columns.IDDocAcqTestata)))
            End Using
        End Using
    End Sub

    Private Function GetTemporaryID() As Integer
        Dim objObj As Object
        Dim loc_id As Integer

        ' Takes the smallest negative ID already used and goes one lower. With headers -2 and -3
        ' present, MIN is -3 and the result is -4. On an empty table the result is -2, so -1, the
        ' value the code treats as "none" elsewhere, is never handed out.
        objObj = _dsDocAcq.Tables("DocAcqTestata").Compute(String.Format("MIN({0})", NameOf(DocAcqTestata.Columns.IDDocAcqTestata)), String.Format("{0} < 0", NameOf(DocAcqTestata.Columns.IDDocAcqTestata)))
        If ((objObj IsNot Nothing) AndAlso (Not IsDBNull(objObj))) Then
            loc_id = CInt(objObj) - 1
        Else
            loc_id = -2
        End If

        Return loc_id
    End Function

    Private Function GetNumRiga() As Integer
        Dim objObj As Object
        Dim intNumRiga As Integer

        objObj = _dsDocAcq.Tables("DocAcqRighe").Compute(String.Format("MAX({0})", NameOf(DocAcqRiga.Columns.NumRiga)), String.Empty)
        If ((objObj IsNot Nothing) AndAlso (Not IsDBNull(objObj))) Then
            intNumRiga = CInt(objObj) + 1
        Else
            intNumRiga = 1
        End If

        Return intNumRiga
    End Function

    Private Function GetTestataDoc(ByVal Numero As String, ByVal Data As Date, ByVal Tipo As DocAcqTestata_Tipo) As DataRow
        Dim TestataDoc As DataRow

        ' Single quotes in Numero are doubled so the value stays one literal in the DataTable
        ' filter. The date goes between # marks as a DataTable date literal, and the type is
        ' formatted as its numeric value with D.
        Dim filter As String = String.Format("{0} = '{1}' AND  {2} = #{3:MM/dd/yy}# AND {4} = {5:D}", _
            NameOf(DocAcqTestata.Columns.Numero), Replace(Numero, "'", "''"), _
            NameOf(DocAcqTestata.Columns.Data), Data, _
            NameOf(DocAcqTestata.Columns.CodTipo), Tipo)


        ' Returns only the first matching header, or Nothing when none matches.
        Dim drs() As DataRow = _dsDocAcq.Tables(NameOf(DocAcqTestata)).Select(filter, Nothing)
        If (drs.Length = 0) Then
            TestataDoc = Nothing
        Else
            TestataDoc = drs(0)
        End If

        Return TestataDoc
    End Function

    ''' <summary>
    ''' Inizializza i parametri per la riga del documento
    ''' </summary>
    Private Sub InitAnagArt(ByVal CodArtForn As String, ByVal CodiciCassa() As String, Optional ByVal PezziCartone As Integer = 1)

        ' _Articolo is reset before the lookups, so an article from a previous line cannot carry
        ' over. Callers test _Articolo.ID = -1 afterwards to decide whether to create a new
        ' article.
        _Articolo.SetDefault()
        _ArticoloFornitore = GetArtForn(CodArtForn)

        ' Lookup order: first the supplier's own code for this supplier, then each cash code in
        ' turn. The first cash code that resolves to an article wins, and the loop stops there.
        If _ArticoloFornitore.ID = -1 Then
            'L'articolo del fornitore non è stato trovato quindi scorre l'array dei codici a cassa uno dopo l'altro fino a quando non trova l'articolo relativo al codice a cassa.
            If ((CodiciCassa IsNot Nothing) AndAlso _
                (CodiciCassa.Length > 0)) Then
                For Each CodiceCassa As String In CodiciCassa
                    If (Not String.IsNullOrEmpty(CodiceCassa)) Then
                        _Articolo = GetArt(CodiceCassa)

                        'Se viene trovato allora crea l'articolo fornitore non censito e tutti i codici a cassa non censiti
                        If (_Articolo.ID <> -1) Then
                            ' Registers the supplier code against the article found through the
                            ' cash code, and adds any of the line's cash codes not yet known. A
                            ' later line with the same supplier code is then found by the first
                            ' lookup.
                            CreaArticoloFornitoreNonCensito(CodArtForn, PezziCartone)
                            CreaCodiciCassaNonCensiti(CodiciCassa)
                            Exit For
                        End If
                    End If
                Next
            End If
        Else
            'L'articolo del fornitore è stato trovato quindi lo cerca nell'anagrafica per ottenere l'articolo
            _Articolo = GetArt(_ArticoloFornitore.IDArt)
            'Crea i codici a cassa non censiti
            CreaCodiciCassaNonCensiti(CodiciCassa)
        End If

        'Se lo stato dell'articolo è pari a 998 (Bozza) allora lo mette a 999 (Assortimento obbligatorio)
        If (_Articolo.CodStato = Articolo_CodStato.Bozza) Then
            ' Promotes a draft article to active and sets StatoAssortimento to 1 on its price
            ' record for the current cluster. The record comes from GetItem and is saved back with
            ' AddItem.
            _Articoli.SetArtStatus(_Articolo.ID, Articolo_CodStato.Censito_Attivo, False)
            Dim ArtPV = _ArtPrezziVendCluster.GetItem(_Articolo.ID, _IDClusterPrezzi)
            ArtPV.StatoAssortimento = 1
            _ArtPrezziVendCluster.AddItem(ArtPV)
        End If
    End Sub

    Private Function GetArt(ByVal IDArt As Integer) As Anag.Articoli.Articoli.Articolo
        Return _Articoli.GetItem(IDArt)
    End Function

    ''' <summary>
    ''' Resolves a cash code to its article. An unknown code returns a defaulted article instead of
    ''' Nothing, so callers can test its ID without a null check.
    ''' </summary>
    Private Function GetArt(ByVal CodiceCassa As String) As Anag.Articoli.Articoli.Articolo
        Dim Art As New Anag.Articoli.Articoli.Articolo
        Dim ArtCodCassa = _ArtCodiciCassa.GetItem(CodiceCassa)
        If (ArtCodCassa.ID = -1) Then
            Art.SetDefault()
        Else
            Art = GetArt(ArtCodCassa.IDArt)
        End If

        Return Art
    End Function

    Private Function GetArtForn(ByVal CodArtForn As String) As Anag.Articoli.ArticoliForn.ArticoloForn
        ' Two-step lookup: GetItemID finds the link by supplier and supplier code, then GetItem
        ' loads it. The caller tests the returned ID against -1.
        Return _ArticoliFornitore.GetItem(_ArticoliFornitore.GetItemID(_IDFornitore, CodArtForn))
    End Function

    Private Sub CreaArticoloFornitoreNonCensito(ByVal CodArtForn As String, ByVal PezziCartone As Integer)
        ' Nothing is created for an empty supplier code. _ArticoloFornitore is reused, so after
        ' this call it holds the new link, and the readers take PezziCartone from it.
        If (Not String.IsNullOrEmpty(CodArtForn)) Then
            _ArticoloFornitore.SetDefault()
            _ArticoloFornitore.IDFornitore = _IDFornitore
            _ArticoloFornitore.IDArt = _Articolo.ID
            _ArticoloFornitore.CodArtForn = CodArtForn
            _ArticoloFornitore.PezziCartone = PezziCartone
            _ArticoloFornitore.Attivo = True
            _ArticoloFornitore.Nota = String.Empty
            _ArticoliFornitore.AddItem(_ArticoloFornitore)
        End If
    End Sub

    Private Sub CreaCodiciCassaNonCensiti(ByVal CodiciCassa() As String)
        ' Empty entries are filtered out, and codes already registered to any article are left
        ' untouched. Each new code is bound to the current _Articolo.ID, so _Articolo must already
        ' be resolved or created.
        If ((CodiciCassa IsNot Nothing) AndAlso (CodiciCassa.Length <> 0)) Then

            ' A single record object is reused for every code and reset with SetDefault on each
            ' pass before its fields are filled.
            Dim ArtCodiceCassa As New Anag.Articoli.ArtCodiciCassa.ArtCodiceCassa
            For Each CodiceCassa In (From n In CodiciCassa Where (Not String.IsNullOrEmpty(n)))
                If _ArtCodiciCassa.GetItemID(CodiceCassa) = -1 Then
                    ArtCodiceCassa.SetDefault()
                    ArtCodiceCassa.IDArt = _Articolo.ID
                    ArtCodiceCassa.Codice = CodiceCassa
                    ArtCodiceCassa.CodTipo = _ArtCodiciCassa.GetTipoArtCodiceCassa(CodiceCassa)
                    ArtCodiceCassa.CodStato = ArtCodiceCassa_Stato.Censito_Attivo
                    ArtCodiceCassa.Descrizione = String.Empty
                    ArtCodiceCassa.NumPezzi = 1
                    ArtCodiceCassa.Prezzo = 0.0
                    ArtCodiceCassa.ScontoVal = 0.0
                    ArtCodiceCassa.DataUltimaVendita = #1/1/1900#

                    _ArtCodiciCassa.AddItem(ArtCodiceCassa)
                End If
            Next
        End If

    End Sub

    Private Sub CreaArticoloNonCensito(ByVal CodArtForn As String, ByVal CodiciCassa() As String, _
                                               ByVal Descrizione As String, ByVal AliquotaIVA As Decimal, ByVal PrezzoAcq As Decimal, _
                                                Optional ByVal PezziCartone As Integer = 1, _
                                                Optional ByVal IDUMConf As Integer = -1, _
                                                Optional ByVal QtaConf As Decimal = 0.0, _
                                                Optional ByVal CodTipoVendArt As Articolo_TipoVend = Articolo_TipoVend.APeso, _
                                                Optional ByVal IDRepartoCassa As Integer = -1)

        _Articolo.SetDefault()
        _Articolo.CodStato = Articolo_CodStato.Censito_Attivo
        _Articolo.Codice = String.Empty
        _Articolo.Descrizione = Descrizione
        ' DescrBreve holds at most 25 characters. A 30-character description keeps its first 25,
        ' and a shorter one is copied whole.
        If (_Articolo.Descrizione.Length > 25) Then
            _Articolo.DescrBreve = _Articolo.Descrizione.Substring(0, 25)
        Else
            _Articolo.DescrBreve = _Articolo.Descrizione
        End If
        _Articolo.CodTipoVendArt = CodTipoVendArt
        _Articolo.IDGruppoArt = -1
        _Articolo.IDCategoria = -1
        _Articolo.IDClasse = -1
        _Articolo.IDSottoClasse = -1
        ' The VAT rate is mapped to its registry ID through the AliquoteIVA list loaded in this
        ' object.
        _Articolo.IDAliquotaIVA = _AliquoteIVA.GetItemID(AliquotaIVA)
        ' A value of -1 for the unit or cash department, and 0 for QtaConf, means "not supplied".
        ' These fall back to the configured defaults and to a pack quantity of 1.
        If (IDUMConf = -1) Then
            _Articolo.IDUnitaMisuraConf = _intIDUnitaMisuraDefault
        Else
            _Articolo.IDUnitaMisuraConf = IDUMConf
        End If
        If (QtaConf = 0.0D) Then
            _Articolo.QtaConf = 1
        Else
            _Articolo.QtaConf = QtaConf
        End If
        If IDRepartoCassa = -1 Then
            _Articolo.IDRepartoCassa = _intIDRepartoCassaDefault
        Else
            _Articolo.IDRepartoCassa = IDRepartoCassa
        End If
        If (_intIDLayoutEtichettaStandardDefault <> -1) Then
            _Articolo.IDLayoutEtichettaStandard = _intIDLayoutEtichettaStandardDefault
            _Articolo.NumEtichetteStandard = 1
        End If
        If _intIDLayoutEtichettaOffertaDefault <> -1 Then
            _Articolo.IDLayoutEtichettaOfferta = _intIDLayoutEtichettaOffertaDefault
            _Articolo.NumEtichetteOfferta = 1
        End If
        _Articolo.IDProduttore = -1
        _Articolo.CodPosizionamento = Anag.Articoli.Articoli.Posizionamento.Nessuno
        _Articolo.CodStagionalita = Anag.Articoli.Articoli.Stagionalita.Nessuna
        _Articolo.Nota = String.Empty
        _Articolo.PathImmagine = String.Empty

        ' The article is added before the cash codes and the supplier link, because both of those
        ' read _Articolo.ID.
        _Articoli.AddItem(_Articolo)

        CreaCodiciCassaNonCensiti(CodiciCassa)

        ' CodTipoVendArt is not passed by either reader, so articles created here take the APeso
        ' default. The fixed-width reader also leaves PezziCartone at 1.
        CreaArticoloFornitoreNonCensito(CodArtForn, PezziCartone)

        'Inizializza i dati legati al cluster
        Dim ArtPrezzoVendCluster As New Anag.Articoli.ArtPrezziVendCluster.ArtPrezzoVendCluster
        ' Creates the article's price record for the current cluster. Only the purchase price from
        ' the file is set, all selling prices start at zero, and the article enters the assortment
        ' with StatoAssortimento 1.
        ArtPrezzoVendCluster.SetDefault()

        ArtPrezzoVendCluster.IDClusterPrezzi = _IDClusterPrezzi
        ArtPrezzoVendCluster.IDArt = _Articolo.ID

        ArtPrezzoVendCluster.PrezzoAcq = PrezzoAcq
        ArtPrezzoVendCluster.PrezzoVend = 0.0
        ArtPrezzoVendCluster.PrezzoVendIvato = 0.0
        ArtPrezzoVendCluster.PrezzoVend2 = 0.0
        ArtPrezzoVendCluster.PrezzoVendIvato2 = 0.0
        ArtPrezzoVendCluster.PrezzoVend3 = 0.0
        ArtPrezzoVendCluster.PrezzoVendIvato3 = 0.0
        ArtPrezzoVendCluster.PrezzoVend4 = 0.0
        ArtPrezzoVendCluster.PrezzoVendIvato4 = 0.0
        ArtPrezzoVendCluster.PrezzoVend5 = 0.0
        ArtPrezzoVendCluster.PrezzoVendIvato5 = 0.0
        ArtPrezzoVendCluster.StatoAssortimento = 1
        ArtPrezzoVendCluster.PrezzoVendConsigliato = 0.0
        ArtPrezzoVendCluster.PrezzoVendConsigliatoData = #1/1/1900#
        ArtPrezzoVendCluster.PrezzoVendConsigliatoCodApplicazione = Anag.Articoli.ArtPrezziVendCluster.PrezzoVendConsigliatoCodApplicazione.Nessuna

        _ArtPrezziVendCluster.AddItem(ArtPrezzoVendCluster)

    End Sub

    ''' <summary>
    ''' Builds a supplier-code to cash-code table from a fixed-width file. If the file is missing,
    ''' the result is an empty table that still has both columns.
    ''' </summary>
    Private Function Renvivo_GetDataTableCodiciCassa(ByVal FileCodiciCassa As String) As DataTable
        Dim dtCodCassa As New DataTable
        dtCodCassa.Columns.Add(New DataColumn("CodArtForn", GetType(String)))
        dtCodCassa.Columns.Add(New DataColumn("CodiceCassa", GetType(String)))

        If (File.Exists(FileCodiciCassa)) Then
            Dim DrCodCassa As DataRow
            Dim sRiga, CodArtForn, CodCassa As String

            Using srRead As New StreamReader(FileCodiciCassa)
                While (True)
                    sRiga = srRead.ReadLine
                    If (sRiga Is Nothing) Then
                        Exit While
                    ElseIf (Not String.IsNullOrEmpty(sRiga)) Then
                        ' Lines shorter than 18 characters are skipped. Characters 0 to 8 hold the
                        ' supplier code, and everything from index 10 on holds the cash code. The
                        ' character at index 9 is not read.
                        If (sRiga.Length >= 18) Then
                            CodArtForn = sRiga.Substring(0, 9).Trim
                            CodCassa = sRiga.Substring(10, sRiga.Length - 10).Trim
                            ' A code is kept only if it passes the UPC/EAN check and is numeric.
                            ' Rows whose code fails either test are dropped.
                            If (Not eBarCode.IsUpcEanOK(CodCassa)) Then
                                CodCassa = String.Empty
                            End If
                            If (Not String.IsNullOrEmpty(CodCassa)) Then
                                If (IsNumeric(CodCassa)) Then
                                    DrCodCassa = dtCodCassa.NewRow
                                    DrCodCassa("CodArtForn") = CodArtForn
                                    DrCodCassa("CodiceCassa") = CodCassa
                                    dtCodCassa.Rows.Add(DrCodCassa)
                                End If
                            End If
                        End If
                    End If
                End While
            End Using
        End If

        Return dtCodCassa
    End Function
#End Region

#Region "Import Doc Calnemex XX"
    ''' <summary>
    ''' Importazione del documento acquisto per SELTENOR S.L.
    ''' </summary>
    Private Sub ReadDocCalnemex(ByVal FullFileName As String)
        Dim DrDocAcqCurr As DataRow = Nothing
        Dim DrDocAcqRiga As DataRow = Nothing
        'A;0;000000215;1961;20160629;
        'P;2 ;000000212;000002 ;20160607;20160601; 1;9789017231070 ;25,32;000000000 ;2505, ;          ;9789017231070                   ;122,53;0;0;0;1;101;0;                    ;1;1
        'R;0;000000215;1961;20160629;1;2002602   ;4;  13,28;   0,00;0;0;0           ;1;6;0.00;NN          ;
        ',0;',US;20160629;0;0.00;FT;0;  0;   0;216;20160629;120,28;
        'A;0;000000223;1137;20161228;
        'P;70;000000221;000016 ;20161201;;8;9788806190196 ;14,25;000000000 ;2375, ;          ;9788806190196                   ;22,80;0;0;0;1;012345600345                    ;1;1
        'P;9.026 ;000000221;000001 ;20161130;20161128;;1 ;9788885551024 ;13,50;000000000 ;2250, ;          ;                                ;18,00;0;0;0;4;  2250                    ;1;1
        'AliquotaIVA
        Dim AliquoteIVA As New AliquoteIVA(_DBParams)
        ' Field layout read below: 1 is the number, 2 the date as yyyyMMdd, 3 the supplier code, 4
        ' the cash code, 5 the description, 6 units per carton, 7 the quantity in hundredths, 8
        ' the price in ten-thousandths, and 9 the VAT rate.
        Dim sRiga As String, SplField() As String
        Dim CodArtForn As String, CodiceCassa As String
        Dim Descrizione As String
        Dim AliquotaIVA As Decimal, PrezzoAcq As Decimal
        Dim AliquotaIVAStr As String, PrezzoAcqStr As String
        Dim PezziCartoneStr As String
        Dim PezziCartone As Integer
        Dim DataTemp As Date
        Dim NumeroTemp As String

        Try
            Using SRRead As StreamReader = New StreamReader(FullFileName)
                While True
                    sRiga = SRRead.ReadLine()
                    If sRiga Is Nothing Then Exit While
                    SplField = sRiga.Split(";"c)
                    ' Lines with fewer than 10 fields are skipped silently. Parse failures in the
                    ' date, carton, price or quantity fields throw out of the method, and Finally
                    ' still disposes the local VAT list.
                    If SplField.Length >= 10 Then
                        NumeroTemp = SplField(1).Trim()
                        DataTemp = Date.ParseExact(SplField(2).Trim(), "yyyyMMdd", CultureInfo.InvariantCulture)

                        ' A new header starts whenever the number or date differs from the
                        ' previous line. Lines of one document must therefore be contiguous, or
                        ' the same document gets more than one header.
                        If (DrDocAcqCurr Is Nothing) OrElse (DrDocAcqCurr("Numero").ToString <> NumeroTemp) OrElse (CDate(DrDocAcqCurr("Data")) <> DataTemp) Then
                            DrDocAcqCurr = _dsDocAcq.Tables("DocAcqTestata").NewRow()

                            DrDocAcqCurr("IDDocAcqTestata") = GetTemporaryID()
                            DrDocAcqCurr("IDPV") = _IDPV
                            DrDocAcqCurr("IDFornitore") = _IDFornitore
                            DrDocAcqCurr("CodIDMercato") = String.Empty
                            DrDocAcqCurr("CodStato") = CStr(CInt(DocAcqTestata_Stato.SenzaErrori))
                            DrDocAcqCurr("CodTipo") = DocAcqTestata_Tipo.Doc_DDT
                            DrDocAcqCurr("Numero") = NumeroTemp
                            DrDocAcqCurr("Data") = DataTemp
                            DrDocAcqCurr("DataMov") = DataTemp
                            ' Cost add-ons, discounts and transport charges for the header are
                            ' copied from the supplier's point-of-sale settings, not from the
                            ' file.
                            DrDocAcqCurr("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc()
                            DrDocAcqCurr("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal()
                            DrDocAcqCurr("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc()
                            DrDocAcqCurr("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal()
                            DrDocAcqCurr("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc()
                            DrDocAcqCurr("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal()
                            DrDocAcqCurr("SpeseTrasportoIVA") = 0D
                            DrDocAcqCurr("FLMultiForn") = False
                            DrDocAcqCurr("DataTrasmissione") = #1/1/1900#
                            DrDocAcqCurr("Nota") = String.Empty
                            DrDocAcqCurr("TimeStampCol") = Nothing

                            _dsDocAcq.Tables("DocAcqTestata").Rows.Add(DrDocAcqCurr)
                        End If

                        CodArtForn = SplField(3).Trim()
                        CodiceCassa = SplField(4).Trim()
                        PezziCartoneStr = SplField(6).Trim()
                        PezziCartone = Integer.Parse(PezziCartoneStr)
                        ' Resolves the article before the price and VAT are parsed. Only when the
                        ' lookup fails do those values feed the new article record.
                        InitAnagArt(CodArtForn, New String() {CodiceCassa}, PezziCartone)

                        Descrizione = SplField(5).Trim()

                        AliquotaIVAStr = SplField(9).Trim()
                        If (String.IsNullOrEmpty(AliquotaIVAStr)) Then
                            AliquotaIVA = _decAliquotaDefault
                        Else
                            AliquotaIVA = Decimal.Parse(AliquotaIVAStr)

                        End If
                        PrezzoAcqStr = SplField(8).Trim()
                        ' The price field is scaled by 10000. For example, 125300 becomes 12.53.
                        PrezzoAcq = Decimal.Divide(Decimal.Parse(PrezzoAcqStr), 10000)
                        If _Articolo.ID = -1 Then
                            CreaArticoloNonCensito(CodArtForn, New String() {CodiceCassa}, Descrizione, AliquotaIVA, PrezzoAcq, PezziCartone)
                        End If

                        DrDocAcqRiga = _dsDocAcq.Tables("DocAcqRighe").NewRow()

                        DrDocAcqRiga("IDDocAcqTestata") = DrDocAcqCurr("IDDocAcqTestata")
                        ' Every value on the line comes from the file or from the resolved
                        ' article. Costo and CostoNettoSconti are equal because no line discount
                        ' or add-on is applied.
                        DrDocAcqRiga("NumRiga") = GetNumRiga()
                        DrDocAcqRiga("CodTipo") = CStr(CInt(DocAcqRiga_Tipo.Articolo))
                        DrDocAcqRiga("IDArt") = _Articolo.ID
                        DrDocAcqRiga("IDFornitore") = _IDFornitore
                        DrDocAcqRiga("IDDeposito") = -1
                        DrDocAcqRiga("CodArtForn") = CodArtForn
                        ' CodVendita is filled only when the cash code passes the UPC/EAN check.
                        ' Otherwise it is left empty.
                        If (eBarCode.IsUpcEanOK(CodiceCassa)) Then
                            DrDocAcqRiga("CodVendita") = CodiceCassa
                        Else
                            DrDocAcqRiga("CodVendita") = String.Empty
                        End If
                        DrDocAcqRiga("CodLetturaTerm") = String.Empty
                        DrDocAcqRiga("QtaConf") = _Articolo.QtaConf
                        DrDocAcqRiga("Descrizione") = Descrizione
                        DrDocAcqRiga("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf
                        DrDocAcqRiga("PezziCartone") = _ArticoloFornitore.PezziCartone
                        DrDocAcqRiga("AliquotaIVA") = AliquotaIVA
                        DrDocAcqRiga("FLOrdinabile") = True
                        DrDocAcqRiga("CodTipoListino") = CStr(CInt((DocAcqRiga_TipoPrezzo.ListinoForn)))
                        DrDocAcqRiga("CostoNettoSconti") = PrezzoAcq
                        DrDocAcqRiga("CostoAggVal") = 0D
                        DrDocAcqRiga("CostoAggPerc") = 0D
                        DrDocAcqRiga("ScontoVal") = 0D
                        DrDocAcqRiga("ScontoPerc") = String.Empty
                        DrDocAcqRiga("Costo") = PrezzoAcq
                        DrDocAcqRiga("IDUnitaMisuraAcq") = CInt(CUMQta.Conf)
                        ' Quantity is scaled by 100, so 250 becomes 2.5 packs. The unit of
                        ' purchase is the pack (CUMQta.Conf).
                        DrDocAcqRiga("Quantita") = Decimal.Divide(Decimal.Parse(SplField(7).Trim()), 100)
                        DrDocAcqRiga("QtaMisura") = 0D
                        DrDocAcqRiga("FLEsportato") = False
                        DrDocAcqRiga("Nota") = String.Empty
                        DrDocAcqRiga("InfoExport") = String.Empty
                        DrDocAcqRiga("TimeStampCol") = Nothing

                        _dsDocAcq.Tables("DocAcqRighe").Rows.Add(DrDocAcqRiga)
                    End If

                End While
            End Using

        Finally
            AliquoteIVA.Dispose()
        End Try
    End Sub
#End Region

#Region "Import Doc Pac Renvivo"
    ''' <summary>
    ''' Importazione del documento acquisto per RENVIVO SRL
    ''' </summary>
    Private Sub ReadDocPAC(ByVal FullFileName As String)

        Dim DrDocAcqCurr As DataRow = Nothing
        Dim DrDocAcqRiga As DataRow = Nothing

        ' Lines shorter than 281 characters are skipped. All field positions below are fixed
        ' character offsets in the line.
        Const MaxCharRow As Integer = 281
        Dim AliquoteIVA As New AliquoteIVA(_DBParams)
        Dim sRiga As String
        Dim CodArtForn As String
        Dim Descrizione As String, DescrArticolo As String
        Dim AliquotaIVA As Decimal, PrezzoAcq As Decimal
        Dim AliquotaIVAStr As String, PrezzoAcqStr As String
        Dim DataTemp As Date
        Dim NumeroTemp As String

        Try
            Using SRRead As StreamReader = New StreamReader(FullFileName)

                While True
                    sRiga = SRRead.ReadLine()
                    If sRiga Is Nothing Then
                        Exit While
                    ElseIf (Not String.IsNullOrEmpty(sRiga)) Then
                        If (sRiga.Length >= MaxCharRow) Then
                            ' Characters 12 to 18 hold the document number, with leading zeros
                            ' removed: 0000215 becomes 215. Characters 21 to 28 hold the date as
                            ' yyyyMMdd.
                            NumeroTemp = sRiga.Substring(12, 7).TrimStart("0"c)
                            DataTemp = Date.ParseExact(sRiga.Substring(21, 8), "yyyyMMdd", CultureInfo.InvariantCulture)

                            ' As in the semicolon reader, a change of number or date opens a new
                            ' header, so a document's lines must be contiguous.
                            If (DrDocAcqCurr Is Nothing) OrElse (DrDocAcqCurr("Numero").ToString <> NumeroTemp) OrElse (CDate(DrDocAcqCurr("Data")) <> DataTemp) Then
                                DrDocAcqCurr = _dsDocAcq.Tables("DocAcqTestata").NewRow()

                                DrDocAcqCurr("IDDocAcqTestata") = GetTemporaryID()
                                DrDocAcqCurr("IDPV") = _IDPV
                                DrDocAcqCurr("IDFornitore") = _IDFornitore
                                DrDocAcqCurr("CodIDMercato") = String.Empty
                                DrDocAcqCurr("CodStato") = CStr(CInt(DocAcqTestata_Stato.SenzaErrori))
                                DrDocAcqCurr("CodTipo") = DocAcqTestata_Tipo.Doc_DDT
                                DrDocAcqCurr("Numero") = NumeroTemp
                                DrDocAcqCurr("Data") = DataTemp
                                DrDocAcqCurr("DataMov") = DataTemp
                                DrDocAcqCurr("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc()
                                DrDocAcqCurr("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal()
                                DrDocAcqCurr("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc()
                                DrDocAcqCurr("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal()
                                DrDocAcqCurr("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc()
                                DrDocAcqCurr("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal()
                                DrDocAcqCurr("SpeseTrasportoIVA") = 0D
                                DrDocAcqCurr("FLMultiForn") = False
                                DrDocAcqCurr("DataTrasmissione") = #1/1/1900#
                                DrDocAcqCurr("Nota") = String.Empty
                                DrDocAcqCurr("TimeStampCol") = Nothing

                                _dsDocAcq.Tables("DocAcqTestata").Rows.Add(DrDocAcqCurr)
                            End If

                            CodArtForn = sRiga.Substring(48, 15).Trim()

                            ' Characters 266 to 278 hold the single code passed to InitAnagArt and
                            ' CreaArticoloNonCensito as the cash code, despite the variable's
                            ' name.
                            DescrArticolo = sRiga.Substring(266, 13).Trim()
                            InitAnagArt(CodArtForn, New String() {DescrArticolo})

                            Descrizione = sRiga.Substring(63, 30).Trim()

                            ' Characters 93 to 95 hold the VAT rate. A blank field falls back to
                            ' _decAliquotaDefault.
                            AliquotaIVAStr = sRiga.Substring(93, 3).Trim()
                            If (String.IsNullOrEmpty(AliquotaIVAStr)) Then
                                AliquotaIVA = _decAliquotaDefault
                            Else
                                AliquotaIVA = Decimal.Parse(AliquotaIVAStr)
                            End If
                            ' Characters 209 to 219 hold the price in hundredths, parsed without
                            ' trimming: 00000001328 becomes 13.28.
                            PrezzoAcqStr = sRiga.Substring(209, 11)
                            PrezzoAcq = Decimal.Divide(Decimal.Parse(PrezzoAcqStr), 100)
                            If _Articolo.ID = -1 Then
                                ' A new article with a blank description is named "Articolo " plus
                                ' the supplier code. For a known article, a blank description is
                                ' taken from the registry.
                                If (String.IsNullOrEmpty(Descrizione)) Then Descrizione = "Articolo " + CodArtForn
                                CreaArticoloNonCensito(CodArtForn, New String() {DescrArticolo}, Descrizione, AliquotaIVA, PrezzoAcq)
                            ElseIf (String.IsNullOrEmpty(Descrizione)) Then
                                Descrizione = _Articolo.Descrizione
                            End If

                            DrDocAcqRiga = _dsDocAcq.Tables("DocAcqRighe").NewRow()

                            DrDocAcqRiga("IDDocAcqTestata") = DrDocAcqCurr("IDDocAcqTestata")
                            DrDocAcqRiga("NumRiga") = GetNumRiga()
                            DrDocAcqRiga("CodTipo") = CStr(CInt(DocAcqRiga_Tipo.Articolo))
                            DrDocAcqRiga("IDArt") = _Articolo.ID
                            DrDocAcqRiga("IDFornitore") = _IDFornitore
                            DrDocAcqRiga("IDDeposito") = -1
                            DrDocAcqRiga("CodArtForn") = CodArtForn
                            ' CodVendita stays empty in this layout, and PezziCartone comes from
                            ' the resolved supplier link.
                            DrDocAcqRiga("CodVendita") = String.Empty
                            DrDocAcqRiga("CodLetturaTerm") = String.Empty
                            DrDocAcqRiga("QtaConf") = _Articolo.QtaConf
                            DrDocAcqRiga("Descrizione") = Descrizione
                            DrDocAcqRiga("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf
                            DrDocAcqRiga("PezziCartone") = _ArticoloFornitore.PezziCartone
                            DrDocAcqRiga("AliquotaIVA") = AliquotaIVA
                            DrDocAcqRiga("FLOrdinabile") = True
                            DrDocAcqRiga("CodTipoListino") = CStr(CInt((DocAcqRiga_TipoPrezzo.ListinoForn)))
                            DrDocAcqRiga("CostoNettoSconti") = PrezzoAcq
                            DrDocAcqRiga("CostoAggVal") = 0D
                            DrDocAcqRiga("CostoAggPerc") = 0D
                            DrDocAcqRiga("ScontoVal") = 0D
                            DrDocAcqRiga("ScontoPerc") = String.Empty
                            DrDocAcqRiga("Costo") = PrezzoAcq
                            DrDocAcqRiga("IDUnitaMisuraAcq") = CInt(CUMQta.Conf)
                            ' Characters 192 to 200 hold the quantity in hundredths, so 000000300
                            ' becomes 3 packs.
                            DrDocAcqRiga("Quantita") = Decimal.Divide(Decimal.Parse(sRiga.Substring(192, 9).Trim()), 100)
                            DrDocAcqRiga("FLEsportato") = False
                            DrDocAcqRiga("Nota") = String.Empty
                            DrDocAcqRiga("InfoExport") = String.Empty
                            DrDocAcqRiga("TimeStampCol") = Nothing

                            _dsDocAcq.Tables("DocAcqRighe").Rows.Add(DrDocAcqRiga)
                        End If
                    End If
                End While
            End Using

        Finally
            ' The local VAT list is released here even when a parse error leaves the loop early.
            AliquoteIVA.Dispose()
        End Try
    End Sub
#End Region

End Class
