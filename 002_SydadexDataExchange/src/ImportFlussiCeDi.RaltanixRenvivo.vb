' Imports two supplier feeds into the local master data. The Raltanix part opens an Access
' database, reads offer headers from locte, and for each header it writes reads the matching lines
' from locmo. The Renvivo part reads fixed-width text files whose names are a letter followed by
' the yyyyMMdd flow date: R holds till departments, M holds the merchandise tree, and A holds
' articles, paired with a T file of barcodes. Each record follows the same pattern: look the code
' up, where -1 means not found; load the existing item; overwrite fields; then call AddItem or
' UpdItem. Shared state lives in class fields such as _PathFileFlussi, _RaltanixDBConn, the Usa*
' switches and the data-access collections.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports Sydadex.Anag
Imports Sydadex.Anag.Articoli
Imports Sydadex.Base
Imports Sydadex.Base.Enumerati
Imports Sydadex.DB.OleDB
Imports Sydadex.DB.SqlServer
Imports Sydadex.Offerte
Imports Sydadex.Shared

Partial Public Class ImportFlussiCeDi

#Region " Private Member "

#End Region

#Region " Raltanix "

    ''' <summary>
    ''' Upserts one detail row for each locmo line of the given header whose barcode resolves to an
    ''' article barcode record. Lines whose barcode is unknown are skipped without any log.
    ''' </summary>
    Private Sub Raltanix_OfferteDettaglio(ByVal IDOffertaTestata As Long, ByVal CodiceOffertaTestata As String, ByVal AnnoOffertaTestata As Short)
        Dim NumeroOfferta As Long
        ' The header code comes from the locte Numero column. A code that does not parse as a Long
        ' ends the method before any query runs, so that header gets no lines.
        If Not Long.TryParse(CodiceOffertaTestata, NumeroOfferta) Then Return
        Dim dtbOfferteDettaglio As DataTable
        ' Both values are numeric, so they go into the SQL unquoted. For example, year Y and code
        ' "15" produce "bannoc = Y AND bnumer = 15".
        dtbOfferteDettaglio = OleDBArc.GetDataTable(
            String.Format("SELECT * FROM locmo WHERE bannoc = {0} AND bnumer = {1}",
                          AnnoOffertaTestata,
                          NumeroOfferta),
            _RaltanixDBConn,
            Nothing, Nothing)
        ' IDArtCC receives the ID that objArtCodiciCassa.GetItemIDArt returns for the normalised
        ' barcode. Despite the name, that ID becomes the detail's entity ID.
        Dim IDArtCC As Integer
        Dim CodArtCC As String
        Using objArtCodiciCassa As New ArtCodiciCassa(_DBParams)
            Dim dtrArtCC As DataRow
            Dim uStrutOfferta As Offerte.OfferteDettaglio.OffertaDettaglio
            Using objOfferta As New Offerte.OfferteDettaglio(_DBParams)
                uStrutOfferta = New Offerte.OfferteDettaglio.OffertaDettaglio
                For Each dtrArtCC In dtbOfferteDettaglio.Rows
                    ' SetDefault resets the single reused structure, so values from the previous
                    ' line do not leak into this one when no stored row is found.
                    uStrutOfferta.SetDefault()
                    ' The barcode is normalised before lookup: leading zeros are stripped, and a
                    ' one-zero prefix is restored only for 10- or 11-digit results. For example,
                    ' "0012345678901" becomes "12345678901" (11 digits) and then "012345678901". A
                    ' 13-digit value with no leading zero stays unchanged.
                    CodArtCC = dtrArtCC("eanrig").ToString().Trim.TrimStart("0"c)
                    If CodArtCC.Length.Equals(10) OrElse CodArtCC.Length.Equals(11) Then
                        CodArtCC = String.Concat("0", CodArtCC)
                    End If
                    IDArtCC = objArtCodiciCassa.GetItemIDArt(CodArtCC)
                    If Not IDArtCC = -1 Then
                        ' Cerca item
                        uStrutOfferta.IDOffertaTestata = IDOffertaTestata
                        uStrutOfferta.IDEntitaAnag = IDArtCC
                        uStrutOfferta.CodTipoEntitaAnag = OffertaDettaglio_CodTipoEntitaAnag.ArtCodCassa
                        ' A detail row is identified by header ID, entity type and entity ID
                        ' together. Re-importing the same offer therefore updates the existing row
                        ' instead of adding another.
                        uStrutOfferta.ID = objOfferta.GetItemID(
                            uStrutOfferta.IDOffertaTestata,
                            uStrutOfferta.CodTipoEntitaAnag,
                            uStrutOfferta.IDEntitaAnag
                        )
                        If Not uStrutOfferta.ID = -1 Then
                            ' The stored row replaces the working structure, so its other stored
                            ' fields survive. The fields set below then overwrite the imported
                            ' ones.
                            uStrutOfferta = objOfferta.GetItem(uStrutOfferta.ID)
                        End If
                        ' Imposta info
                        uStrutOfferta.CodTipo = OffertaDettaglio_Tipo.Base
                        ' Every imported line is forced to the same rule: base type, active, a
                        ' multiplier activation value of 1 with step 1, and a reward equal to the
                        ' przpub price.
                        uStrutOfferta.CodStato = OffertaDettaglio_CodStato.Attivo
                        uStrutOfferta.CodTipoValAtt = OffertaDettaglio_CodTipoValoreAttivazione.Moltiplicatore
                        uStrutOfferta.ValAtt = 1D
                        uStrutOfferta.ValAttStep = 1
                        uStrutOfferta.ValRicompensa = CDec(dtrArtCC("przpub"))
                        ' Aggiungi/aggiorna
                        If uStrutOfferta.ID = -1 Then
                            ' The branch is chosen by the ID found above: -1 adds a new detail,
                            ' and anything else updates the loaded one.
                            objOfferta.AddItem(uStrutOfferta)
                        Else
                            objOfferta.UpdItem(uStrutOfferta)
                        End If
                    End If
                Next
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Imports offer headers from locte. Each header is located by its Numero code, rewritten only
    ''' when it is new or still waiting for activation, and then followed by a call to
    ''' Raltanix_OfferteDettaglio for its lines, using the row's anno column as the year.
    ''' </summary>
    Private Sub Raltanix_OfferteTestata()
        Dim CRS As DataTable
        Dim IDCP As Integer
        Dim IDPV As Integer
        Dim uStrutOfferta As Offerte.OfferteTestata.OffertaTestata
        ' The filter is strictly greater than today's date, so offers whose Data1 is today or
        ' earlier are never read. The date is written as an Access #yyyy-MM-dd# literal.
        CRS = OleDBArc.GetDataTable(String.Format("SELECT * FROM locte WHERE Data1 > #{0:yyyy-MM-dd}#", Now.Date),
                                    _RaltanixDBConn, Nothing, Nothing)
        ' Both IDs are read once, from parameterless GetItemID calls, and the same price cluster
        ' and point of sale are applied to every header written in this run.
        IDCP = New ClusterPrezzi(_DBParams).GetItemID()
        IDPV = New PuntiVendita(_DBParams).GetItemID()
        Using objOfferta As New OfferteTestata(_DBParams)
            uStrutOfferta = New OfferteTestata.OffertaTestata()
            For Each dtr As DataRow In CRS.Rows
                uStrutOfferta.SetDefault()
                uStrutOfferta.Codice = dtr("Numero").ToString().Trim()
                ' Lookup is by Numero alone. The same Numero in two different years maps to the
                ' same header.
                uStrutOfferta.ID = objOfferta.GetItemID(uStrutOfferta.Codice)
                If Not uStrutOfferta.ID = -1 Then
                    uStrutOfferta = objOfferta.GetItem(uStrutOfferta.ID)
                End If
                ' Headers that have already moved past AttesaAttivazione are left alone, and
                ' so are their detail rows. A new header is always written.
                If uStrutOfferta.ID = -1 OrElse uStrutOfferta.CodStato = OffertaTestata_Stato.AttesaAttivazione Then
                    ' On both a new and a waiting header these fields are overwritten from the
                    ' row. The description is upper-cased, and the Data1 and Data2 columns become
                    ' the start and end dates.
                    uStrutOfferta.IDClusterPrezzi = IDCP
                    uStrutOfferta.IDPVAttivazione.Add(IDPV)
                    uStrutOfferta.CodStato = OffertaTestata_Stato.AttesaAttivazione
                    uStrutOfferta.Descrizione = dtr("Dsccliente").ToString().ToUpper().Trim()
                    uStrutOfferta.DataInizio = CDate(dtr("Data1"))
                    uStrutOfferta.DataFine = CDate(dtr("Data2"))
                    ' Aggiungi/aggiorna
                    If uStrutOfferta.ID = -1 Then
                        objOfferta.AddItem(uStrutOfferta)
                    Else
                        objOfferta.UpdItem(uStrutOfferta)
                    End If
                    ' dettaglio
                    Raltanix_OfferteDettaglio(uStrutOfferta.ID, uStrutOfferta.Codice, CShort(dtr("anno")))
                End If
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Entry point for the Raltanix feed. It expects Dati.mdb in _PathFileFlussi and runs only the
    ''' header import, which drives the detail import in turn.
    ''' </summary>
    Private Sub Raltanix()
        Dim PathDB As String
        Dim ConnStr As String
        PathDB = Path.Combine(_PathFileFlussi, "Dati.mdb")
        ConnStr = String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Persist Security Info=False;", PathDB)
        ' The helper methods read _RaltanixDBConn, so it is usable only between this open and
        ' the Close below. The ACE OLEDB 12.0 provider must be installed.
        _RaltanixDBConn = OleDBArc.OpenDBConn(ConnStr)
        Try
            ' OleDB
            Raltanix_OfferteTestata()
        Finally
            ' The Finally block closes, disposes and clears the connection field even when the
            ' import throws, so no later call finds a stale open connection in _RaltanixDBConn.
            _RaltanixDBConn.Close()
            _RaltanixDBConn.Dispose()
            _RaltanixDBConn = Nothing
        End Try
    End Sub

#End Region

#Region " Renvivo "

    ''' <summary>
    ''' Returns the date part of every A*.txt name in the top level of _PathFileFlussi, in the order
    ''' Directory.GetFiles returns them. These are the strings the Renvivo_* methods take as
    ''' DataFlusso.
    ''' </summary>
    Private Function Renvivo_GetDateFlusso() As String()
        Dim Files As String()
        Dim arrDateFlusso() As String
        Files = IO.Directory.GetFiles(_PathFileFlussi, "A*.txt", IO.SearchOption.TopDirectoryOnly)
        ' ReDim to -1 creates an empty array, so a folder with no A files returns zero elements
        ' rather than Nothing.
        ReDim arrDateFlusso(-1)
        For Each ThisFile As String In Files
            ReDim Preserve arrDateFlusso(arrDateFlusso.GetUpperBound(0) + 1)
            ' Characters 1 to 8 of the name are taken, skipping the leading letter. A name shorter
            ' than nine characters before the extension makes Substring throw and ends the scan.
            arrDateFlusso(arrDateFlusso.GetUpperBound(0)) = IO.Path.GetFileNameWithoutExtension(ThisFile).Substring(1, 8)
        Next
        Return arrDateFlusso
    End Function

    ''' <summary>
    ''' T file layout: columns 0-8 hold the supplier article code, column 9 is ignored, and the
    ''' barcode runs from column 10 to the end of the line. A missing file gives an empty table
    ''' with both columns, so the lookups in Renvivo_Articoli find nothing.
    ''' </summary>
    Friend Function Renvivo_GetDataTableCodiciCassa(ByVal FileCodiciCassa As String) As DataTable
        Dim dtbCodiciCassa As New DataTable
        Dim dtrCodiciCassa As DataRow
        Dim ThisLine As String
        Dim ThisCodArtForn As String
        Dim ThisCodCassa As String
        dtbCodiciCassa.Columns.Add(New DataColumn("CodArtForn", GetType(String)))
        dtbCodiciCassa.Columns.Add(New DataColumn("CodiceCassa", GetType(String)))
        If File.Exists(FileCodiciCassa) Then
            Using sr As New StreamReader(FileCodiciCassa)
                Do
                    ' leggi riga
                    ThisLine = sr.ReadLine()
                    If ThisLine Is Nothing Then
                        Exit Do
                    Else
                        If Not String.IsNullOrEmpty(ThisLine) Then
                            ' A line must be at least 18 characters long, so the barcode part
                            ' starting at column 10 holds at least 8 characters before trimming.
                            If ThisLine.Length >= 18 Then
                                ' Estrai info
                                ThisCodArtForn = ThisLine.Substring(0, 9).Trim()
                                ' Column 9 is never read. Everything from column 10 to the end is
                                ' trimmed and taken as the barcode.
                                ThisCodCassa = ThisLine.Substring(10, ThisLine.Length - 10).Trim()
                                ' Verifica validita' ean
                                If Not eBarCode.IsUpcEanOK(ThisCodCassa) Then
                                    ' A barcode that fails the check is blanked here, so the
                                    ' empty-string test below drops the line. Only codes that pass
                                    ' both that check and IsNumeric reach the table, and duplicate
                                    ' lines are kept.
                                    ThisCodCassa = String.Empty
                                End If
                                If Not String.IsNullOrEmpty(ThisCodCassa) Then
                                    If IsNumeric(ThisCodCassa) Then
                                        dtrCodiciCassa = dtbCodiciCassa.NewRow()
                                        dtrCodiciCassa("CodArtForn") = ThisCodArtForn
                                        dtrCodiciCassa("CodiceCassa") = ThisCodCassa
                                        dtbCodiciCassa.Rows.Add(dtrCodiciCassa)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Loop
            End Using
        End If
        Return dtbCodiciCassa
    End Function

    ''' <summary>
    ''' Imports till departments from R{date}.txt. Each line starts with a 3-digit department code,
    ''' and the rest of the line is the description.
    ''' </summary>
    Private Sub Renvivo_Reparti(ByVal DataFlusso As String)
        Dim FileReparti As String
        FileReparti = Path.Combine(_PathFileFlussi, String.Format("R{0}.txt", DataFlusso))
        If File.Exists(FileReparti) Then
            ' When the departments are not taken from this feed, the file is deleted unread so it
            ' is not picked up again.
            If Not _UsaRepCassaCeDi Then
                File.Delete(FileReparti)
            Else
                ' Write log importazione anagrafiche ceDi
                Log.WriteLog(Log.LevelType.Info, Log.LoggerType.AppLog, "Inizio importazione flusso 'R'", Nothing, Nothing)
                Dim ThisLine As String
                Dim uStrutRepartoCassa As RepartiCassa.RepartoCassa
                uStrutRepartoCassa = New RepartiCassa.RepartoCassa()
                Using sr As New StreamReader(FileReparti, Encoding.Default)
                    Do
                        ThisLine = sr.ReadLine()
                        If ThisLine Is Nothing Then
                            Exit Do
                        Else
                            ' At least 4 characters are needed: three for the code and at least
                            ' one for the description. Shorter lines are skipped.
                            If ThisLine.Length >= 4 Then
                                uStrutRepartoCassa.SetDefault()
                                ' Integer.Parse throws on a non-numeric code, which aborts the
                                ' rest of the file. For example, "012FRUTTA" gives code 12 and
                                ' description "FRUTTA".
                                uStrutRepartoCassa.Codice = Integer.Parse(ThisLine.Substring(0, 3))
                                uStrutRepartoCassa.ID = _RepartiCassa.GetItemID(uStrutRepartoCassa.Codice)
                                If Not uStrutRepartoCassa.ID = -1 Then
                                    uStrutRepartoCassa = _RepartiCassa.GetItem(uStrutRepartoCassa.ID)
                                End If
                                ' The description is everything after the code, kept untrimmed.
                                uStrutRepartoCassa.Descrizione = ThisLine.Substring(3, ThisLine.Length - 3)
                                If uStrutRepartoCassa.ID = -1 Then
                                    _RepartiCassa.AddItem(uStrutRepartoCassa)
                                Else
                                    _RepartiCassa.UpdItem(uStrutRepartoCassa)
                                End If
                            End If
                        End If
                    Loop
                End Using
                ' Backup file R.txt
                Call New SevenZipCompress().BackupFile(FileReparti, True)
                Log.WriteLog(Log.LevelType.Info, Log.LoggerType.AppLog, "Fine importazione flusso 'R'", Nothing, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Imports a three-level category, class and subclass tree from M{date}.txt. Characters 0-1,
    ''' 2-3 and 4-5 hold the three level codes, and the description starts at character 8.
    ''' </summary>
    Private Sub Renvivo_AlberoMerceologico(ByVal DataFlusso As String)
        Dim FileAlberoMerc As String
        FileAlberoMerc = Path.Combine(_PathFileFlussi, String.Format("M{0}.txt", DataFlusso))
        If File.Exists(FileAlberoMerc) Then
            ' When the tree is not taken from this feed, the file is deleted unread.
            If Not _UsaAlberoMerc Then
                File.Delete(FileAlberoMerc)
            Else
                ' Write log importazione anagrafiche ceDi
                Log.WriteLog(Log.LevelType.Info, Log.LoggerType.AppLog, "Inizio importazione flusso 'M'", Nothing, Nothing)
                Dim ThisLine As String
                Dim CurrCodCat As String
                Dim CurrCodCla As String
                Dim CurrCodSCl As String
                Dim uStrutCategoria As Categorie.Categoria
                Dim uStrutClasse As Classi.Classe
                Dim uStrutSottoClasse As SottoClassi.SottoClasse
                uStrutCategoria = New Categorie.Categoria()
                uStrutClasse = New Classi.Classe()
                uStrutSottoClasse = New SottoClassi.SottoClasse()
                Using sr As New StreamReader(FileAlberoMerc, Encoding.Default)
                    Do
                        ThisLine = sr.ReadLine()
                        If ThisLine Is Nothing Then
                            Exit Do
                        Else
                            ' Only lines of at least 10 characters whose characters 6-7 are "00"
                            ' are processed. All other lines are ignored entirely.
                            If ThisLine.Length >= 10 AndAlso ThisLine.Substring(6, 2).Equals("00") Then
                                ' The non-"00" codes give the level. "010000" is category 01,
                                ' "010200" is class 02 under category 01, and "010203" is subclass
                                ' 03 under that class. A line with category "00" matches none of
                                ' the branches below.
                                CurrCodCat = ThisLine.Substring(0, 2).Trim()
                                CurrCodCla = ThisLine.Substring(2, 2).Trim()
                                CurrCodSCl = ThisLine.Substring(4, 2).Trim()
                                ' Categorie
                                If Not CurrCodCat = "00" AndAlso
                                    CurrCodCla = "00" AndAlso
                                    CurrCodSCl = "00" Then
                                    ' Category line: it is matched by its own code alone.
                                    uStrutCategoria.SetDefault()
                                    uStrutCategoria.Codice = CurrCodCat
                                    uStrutCategoria.ID = _Categorie.GetItemID(uStrutCategoria.Codice)
                                    If Not uStrutCategoria.ID = -1 Then
                                        uStrutCategoria = _Categorie.GetItem(uStrutCategoria.ID)
                                    End If
                                    ' The description runs from character 8 to the end of the
                                    ' line, trimmed. The same rule applies at every level.
                                    uStrutCategoria.Descrizione = ThisLine.Substring(8, ThisLine.Length - 8).Trim()
                                    If uStrutCategoria.ID = -1 Then
                                        _Categorie.AddItem(uStrutCategoria)
                                    Else
                                        _Categorie.UpdItem(uStrutCategoria)
                                    End If
                                    ' Classi
                                ElseIf Not CurrCodCat = "00" AndAlso
                                    Not CurrCodCla = "00" AndAlso
                                    CurrCodSCl = "00" Then
                                    ' Class line: the class code is unique only inside its
                                    ' category, so the parent category ID is resolved first from
                                    ' its code and used as part of the class key.
                                    uStrutClasse.SetDefault()
                                    uStrutClasse.Codice = CurrCodCla
                                    uStrutClasse.IDCategoria = _Categorie.GetItemID(CurrCodCat, True, Nothing)
                                    uStrutClasse.ID = _Classi.GetItemID(uStrutClasse.IDCategoria, uStrutClasse.Codice, False, Nothing)
                                    If Not uStrutClasse.ID = -1 Then
                                        uStrutClasse = _Classi.GetItem(uStrutClasse.ID)
                                    End If
                                    uStrutClasse.Descrizione = ThisLine.Substring(8, ThisLine.Length - 8).Trim()
                                    If uStrutClasse.ID = -1 Then
                                        _Classi.AddItem(uStrutClasse)
                                    Else
                                        _Classi.UpdItem(uStrutClasse)
                                    End If
                                    ' Sotto classi
                                ElseIf Not CurrCodCat = "00" AndAlso
                                    Not CurrCodCla = "00" AndAlso
                                    Not CurrCodSCl = "00" Then
                                    uStrutSottoClasse.SetDefault()
                                    uStrutSottoClasse.Codice = CurrCodSCl
                                    ' Subclass line: the parent class ID is resolved through the
                                    ' category code and then the class code, and the subclass is
                                    ' keyed by that class ID plus its own code.
                                    uStrutSottoClasse.IDClasse = _Classi.GetItemID(_Categorie.GetItemID(CurrCodCat, True, Nothing), CurrCodCla, True, Nothing)
                                    uStrutSottoClasse.ID = _SottoClassi.GetItemID(uStrutSottoClasse.IDClasse, uStrutSottoClasse.Codice, False, Nothing)
                                    If Not uStrutSottoClasse.ID = -1 Then
                                        uStrutSottoClasse = _SottoClassi.GetItem(uStrutSottoClasse.ID)
                                    End If
                                    uStrutSottoClasse.Descrizione = ThisLine.Substring(8, ThisLine.Length - 8).Trim()
                                    If uStrutSottoClasse.ID = -1 Then
                                        _SottoClassi.AddItem(uStrutSottoClasse)
                                    Else
                                        _SottoClassi.UpdItem(uStrutSottoClasse)
                                    End If
                                End If
                            End If
                        End If
                    Loop
                End Using
                ' Backup file M.txt
                Call New SevenZipCompress().BackupFile(FileAlberoMerc, True)
                Log.WriteLog(Log.LevelType.Info, Log.LoggerType.AppLog, "Fine importazione flusso 'M'", Nothing, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Imports articles from A{date}.txt, using T{date}.txt for barcodes. For each line it finds or
    ''' creates the article, applies the file's fields, flags the article for sending and labels
    ''' when relevant fields change, attaches barcodes, creates the supplier-article link if
    ''' missing, and sets orderability on the points of sale in _IDsPVClusterPrezzi.
    ''' </summary>
    Private Sub Renvivo_Articoli(ByVal DataFlusso As String)
        Dim FileArticoli As String
        FileArticoli = Path.Combine(_PathFileFlussi, String.Format("A{0}.txt", DataFlusso))
        If File.Exists(FileArticoli) Then
            ' Write log importazione anagrafiche ceDi
            Log.WriteLog(Log.LevelType.Info, Log.LoggerType.AppLog, "Inizio importazione flusso 'A'", Nothing, Nothing)
            Dim ThisLine As String
            Dim ThisCodArtForn As String
            Dim ThisCodCassa As String
            Dim FileCodiciCassa As String
            ' The T file shares the A file's date. If it is missing, the barcode table is empty,
            ' so articles can be found only by supplier code and no barcodes are added.
            FileCodiciCassa = Path.Combine(_PathFileFlussi, String.Format("T{0}.txt", DataFlusso))
            ' Recupera codici a barre
            Dim dtbCodiciCassa As DataTable
            Dim arrCodQuery() As DataRow
            dtbCodiciCassa = Renvivo_GetDataTableCodiciCassa(FileCodiciCassa)
            Dim dtaDataFlusso As Date
            ' ParseExact throws unless DataFlusso is exactly eight yyyyMMdd digits. The parsed
            ' date later stamps ordinability changes that disable an article.
            dtaDataFlusso = Date.ParseExact(DataFlusso, "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
            Dim uStrutArticolo As Anag.Articoli.Articoli.Articolo
            Dim uStrutArticoloOLD As Anag.Articoli.Articoli.Articolo
            Dim uStrutCodCassa As ArtCodiciCassa.ArtCodiceCassa
            Dim uStrutArticoloForn As ArticoliForn.ArticoloForn
            Dim uStrutArticoloFornPV As ArticoliFornPV.ArticoloFornPV
            uStrutArticolo = New Anag.Articoli.Articoli.Articolo
            uStrutCodCassa = New ArtCodiciCassa.ArtCodiceCassa
            uStrutArticoloForn = New ArticoliForn.ArticoloForn
            uStrutArticoloFornPV = New ArticoliFornPV.ArticoloFornPV
            ' Legge IDs standard
            _intIDRepCassaDefault = _RepartiCassa.GetDefaultItemID()
            ' These defaults, together with the department default just above, are read once per A
            ' file into class fields. They are used only for new articles or when a lookup returns
            ' -1.
            _intIDLayoutEtichettaStandard = _LayoutEtichette.GetDefaultItemID(LayoutEtichette.TipoLayout.Standard)
            _intIDLayoutEtichettaOfferta = _LayoutEtichette.GetDefaultItemID(LayoutEtichette.TipoLayout.Offerta)
            _intIDAliquotaIVADefault = _AliquoteIVA.GetDefaultItemID()
            Dim intIDFrn As Long

            Using sr As New StreamReader(FileArticoli, Encoding.Default)
                Do
                    ' leggi riga
                    ThisLine = sr.ReadLine()
                    If ThisLine Is Nothing Then
                        Exit Do
                    Else
                        ' The trimmed length must be at least 124, which covers every fixed column
                        ' read below up to the tree codes at 120-121. The orderability flag at 125
                        ' is reached through PadRight.
                        If ThisLine.Trim.Length >= 124 Then
                            ' Log record
                            Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.AppLog, "Record: " & ThisLine, Nothing, Nothing)
                            ' Decodifica codice articolo fe ed eans
                            ThisCodArtForn = ThisLine.Substring(0, 9).TrimStart("0"c).Trim
                            ' The supplier code is characters 0-8 with leading zeros stripped.
                            ' Matching is tried first by supplier code, and the barcode fallback
                            ' below runs only when that fails.
                            uStrutArticolo.ID = _ArticoliForn.GetItemIDArt(_intIDFornCeDi, ThisCodArtForn)
                            If uStrutArticolo.ID = -1 Then
                                ' prova a recuperare l'articolo dai codici a barre
                                arrCodQuery = dtbCodiciCassa.Select(String.Concat("CodArtForn = ", ThisCodArtForn))
                                ' The first T-file barcode for this supplier code that passes the
                                ' check and resolves to an article wins. Any remaining barcodes
                                ' are not examined.
                                For Each codQuery As DataRow In arrCodQuery
                                    ThisCodCassa = codQuery("CodiceCassa").ToString().Trim
                                    If eBarCode.IsUpcEanOK(ThisCodCassa) Then
                                        uStrutArticolo.ID = _ArtCodiciCassa.GetItemIDArt(ThisCodCassa)
                                        If Not uStrutArticolo.ID = -1 Then
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                            ' Recupera/Crea info articolo
                            If uStrutArticolo.ID = -1 Then
                                ' New articles start waiting for local activation, with one
                                ' standard label and one offer label on the default layouts.
                                uStrutArticolo.SetDefault()
                                uStrutArticolo.CodStato = Articolo_CodStato.AttesaAttivazioneLocale
                                uStrutArticolo.IDLayoutEtichettaStandard = _intIDLayoutEtichettaStandard
                                uStrutArticolo.NumEtichetteStandard = 1
                                uStrutArticolo.IDLayoutEtichettaOfferta = _intIDLayoutEtichettaOfferta
                                uStrutArticolo.NumEtichetteOfferta = 1
                            Else
                                uStrutArticolo = _Articoli.GetItem(uStrutArticolo.ID)
                            End If
                            uStrutArticoloOLD = uStrutArticolo
                            ' Descrizioni
                            If _UsaDescrArtCeDi OrElse uStrutArticolo.ID = -1 Then
                                ' Descriptions are overwritten only when _UsaDescrArtCeDi is set
                                ' or the article is new. The description is characters 9-43, and
                                ' the short description is the same text cut to 25 characters; a
                                ' 30-character description keeps its first 25.
                                uStrutArticolo.Descrizione = ThisLine.Substring(9, 35).Trim()
                                uStrutArticolo.DescrBreve = uStrutArticolo.Descrizione
                                If uStrutArticolo.DescrBreve.Length > 25 Then uStrutArticolo.DescrBreve = uStrutArticolo.DescrBreve.Substring(0, 25)
                            End If
                            ' Tipo Vendita
                            Select Case ThisLine.Substring(68, 2).ToUpper().Trim
                                ' The sale type comes from characters 68-69: "KG" means weight,
                                ' "LT" means volume, and anything else, including blanks, means
                                ' piece.
                                Case "KG"
                                    uStrutArticolo.CodTipoVendArt = Articolo_TipoVend.Peso
                                Case "LT"
                                    uStrutArticolo.CodTipoVendArt = Articolo_TipoVend.Volume
                                Case Else
                                    uStrutArticolo.CodTipoVendArt = Articolo_TipoVend.Pezzo
                            End Select
                            ' Aliquota Iva
                            uStrutArticolo.IDAliquotaIVA = _AliquoteIVA.GetItemID(Decimal.Parse(ThisLine.Substring(65, 3), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture) / 10D, Nothing, False)
                            ' The rate above is characters 65-67 divided by 10, so "220" gives
                            ' 22.0. A rate with no matching VAT record falls back to the default.
                            If uStrutArticolo.IDAliquotaIVA = -1 Then
                                uStrutArticolo.IDAliquotaIVA = _intIDAliquotaIVADefault
                            End If
                            ' Unità di misura conf
                            uStrutArticolo.IDUnitaMisuraConf = _UnitaMisura.GetItemIDBySigla(ThisLine.Substring(79, 2))
                            ' The unit symbol is characters 79-80. An unknown symbol falls back to
                            ' the "PZ" unit.
                            If uStrutArticolo.IDUnitaMisuraConf = -1 Then
                                uStrutArticolo.IDUnitaMisuraConf = _UnitaMisura.GetItemIDBySigla("PZ")
                            End If
                            ' Characters 81-89 carry four implied decimals, rounded to three
                            ' places with midpoints away from zero. "000015000" gives 1.5, and
                            ' "000012345" gives 1.2345, which rounds to 1.235.
                            uStrutArticolo.QtaConf = Math.Round(Decimal.Parse(ThisLine.Substring(81, 9), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture) / 10000D, 3, MidpointRounding.AwayFromZero)
                            ' Reparto Cassa
                            If _UsaRepCassaCeDi Then
                                ' With feed departments enabled, the department is characters
                                ' 113-115 on every import. Otherwise only a new article gets the
                                ' default department, and existing articles keep theirs.
                                uStrutArticolo.IDRepartoCassa = _RepartiCassa.GetItemID(Integer.Parse(ThisLine.Substring(113, 3)), True)
                            ElseIf uStrutArticolo.ID = -1 Then
                                uStrutArticolo.IDRepartoCassa = _intIDRepCassaDefault
                            End If
                            ' Categoria/Classe/Sottoclasse
                            If _UsaAlberoMerc Then
                                ' Tree codes are characters 116-117, 118-119 and 120-121. Each
                                ' level is resolved under the ID found for the level above, so the
                                ' class and subclass depend on the category lookup.
                                uStrutArticolo.IDCategoria = _Categorie.GetItemID(ThisLine.Substring(116, 2), True, Nothing)
                                uStrutArticolo.IDClasse = _Classi.GetItemID(uStrutArticolo.IDCategoria, ThisLine.Substring(118, 2), True, Nothing)
                                uStrutArticolo.IDSottoClasse = _SottoClassi.GetItemID(uStrutArticolo.IDClasse, ThisLine.Substring(120, 2), True, Nothing)
                            End If
                            ' Aggiunge/Aggiorna anagrafica articolo
                            If uStrutArticolo.ID = -1 Then
                                _Articoli.AddItem(uStrutArticolo)
                            Else
                                _Articoli.UpdItem(uStrutArticolo)
                                ' Flagging happens only on the update path, and only for articles
                                ' that are neither waiting for local activation nor replaced. The
                                ' comparisons use uStrutArticoloOLD, which was assigned before the
                                ' file's fields were applied.
                                If Not uStrutArticolo.CodStato = Articolo_CodStato.AttesaAttivazioneLocale AndAlso
                                    Not uStrutArticolo.CodStato = Articolo_CodStato.Sostituito Then
                                    ' SE il reparto cassa/descrizione/aliquota iva è cambiata imposta stato attesa invio
                                    If Not uStrutArticolo.DescrBreve = uStrutArticoloOLD.DescrBreve OrElse
                                        uStrutArticolo.IDAliquotaIVA <> uStrutArticoloOLD.IDAliquotaIVA OrElse
                                        uStrutArticolo.IDRepartoCassa <> uStrutArticoloOLD.IDRepartoCassa Then
                                        ' A change in the short description, VAT rate or till
                                        ' department marks the article as waiting to be sent.
                                        _Articoli.SetArtStatus(uStrutArticolo.ID, Articolo_CodStato.AttesaInvio, False)
                                    End If
                                    ' Etichette
                                    If uStrutArticolo.DataUltimaVenditaCasse >= _dtaSbarramentoEtichette Then
                                        ' A shelf label is queued only for articles whose last
                                        ' till sale is on or after _dtaSbarramentoEtichette, and
                                        ' only when the description, package unit or package
                                        ' quantity changed. The two booleans passed tell which of
                                        ' those changed.
                                        If Not uStrutArticolo.Descrizione = uStrutArticoloOLD.Descrizione OrElse
                                            Not uStrutArticolo.IDUnitaMisuraConf = uStrutArticoloOLD.IDUnitaMisuraConf OrElse
                                            Not uStrutArticolo.QtaConf = uStrutArticoloOLD.QtaConf Then
                                            _ArtEtichetteCodaStampa.SetFlagEtichettaScaffale(
                                                uStrutArticolo.ID,
                                                ArtEtichetteCodaStampa.TipoSetFlagStampaScaffale.Standard,
                                                False,
                                                False,
                                                (Not uStrutArticolo.Descrizione = uStrutArticoloOLD.Descrizione),
                                                (Not uStrutArticolo.IDUnitaMisuraConf = uStrutArticoloOLD.IDUnitaMisuraConf OrElse
                                                Not uStrutArticolo.QtaConf = uStrutArticoloOLD.QtaConf),
                                                False,
                                                False,
                                                False,
                                                Nothing,
                                                False
                                            )
                                        End If
                                    End If
                                End If
                            End If
                            ' Aggiunge codice a barre
                            arrCodQuery = dtbCodiciCassa.Select(String.Concat("CodArtForn = ", ThisCodArtForn))
                            ' Every valid T-file barcode for this supplier code is attached. The
                            ' filter uses the zero-stripped supplier code built above.
                            For Each dtrCodiceCassa As DataRow In arrCodQuery
                                ThisCodCassa = dtrCodiceCassa("CodiceCassa").ToString().Trim
                                If eBarCode.IsUpcEanOK(ThisCodCassa) Then
                                    uStrutCodCassa.SetDefault()
                                    uStrutCodCassa.ID = _ArtCodiciCassa.GetItemID(ThisCodCassa)
                                    ' An unknown barcode is added to this article as an EAN
                                    ' waiting for local activation. An active article is then
                                    ' marked waiting to be sent.
                                    If uStrutCodCassa.ID = -1 Then
                                        uStrutCodCassa.IDArt = uStrutArticolo.ID
                                        uStrutCodCassa.Codice = ThisCodCassa
                                        uStrutCodCassa.CodTipo = ArtCodiceCassa_Tipo.EAN
                                        uStrutCodCassa.CodStato = ArtCodiceCassa_Stato.AttesaAttivazioneLocale
                                        _ArtCodiciCassa.AddItem(uStrutCodCassa)
                                        If Not uStrutArticolo.CodStato = Articolo_CodStato.AttesaAttivazioneLocale AndAlso
                                            Not uStrutArticolo.CodStato = Articolo_CodStato.Sostituito Then
                                            ' SE è stato aggiunto un codice a barre imposta stato attesa invio
                                            _Articoli.SetArtStatus(uStrutArticolo.ID, Articolo_CodStato.AttesaInvio, False)
                                        End If
                                    Else
                                        uStrutCodCassa = _ArtCodiciCassa.GetItem(uStrutCodCassa.ID)
                                        ' A barcode already owned by another article is moved only
                                        ' when _SpostaCodiciCassa is set. The moved code is put
                                        ' back to waiting for activation. A barcode already on
                                        ' this article is left as it is.
                                        If Not uStrutCodCassa.IDArt = uStrutArticolo.ID AndAlso _SpostaCodiciCassa Then
                                            uStrutCodCassa.IDArt = uStrutArticolo.ID
                                            uStrutCodCassa.CodStato = ArtCodiceCassa_Stato.AttesaAttivazione
                                            _ArtCodiciCassa.UpdItem(uStrutCodCassa)
                                            If Not uStrutArticolo.CodStato = Articolo_CodStato.AttesaAttivazioneLocale AndAlso
                                                Not uStrutArticolo.CodStato = Articolo_CodStato.Sostituito Then
                                                ' SE è stato spostato un codice a barre da un altro articolo imposta stato attesa invio
                                                _Articoli.SetArtStatus(uStrutArticolo.ID, Articolo_CodStato.AttesaInvio, False)
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                            ' Aggiorna Articoli Fornitori
                            intIDFrn = _ArticoliForn.GetItemID(_intIDFornCeDi, ThisCodArtForn)
                            ' The supplier-article link is created only when missing. Packing data
                            ' is read only here: pieces per carton from 90-94, packages per pallet
                            ' from 103-107, packages per layer from 98-100 and layers from
                            ' 101-102. Existing links are never updated from the file.
                            If intIDFrn = -1 Then
                                uStrutArticoloForn.SetDefault()
                                uStrutArticoloForn.IDFornitore = _intIDFornCeDi
                                uStrutArticoloForn.CodArtForn = ThisCodArtForn
                                uStrutArticoloForn.IDArt = uStrutArticolo.ID
                                uStrutArticoloForn.PezziCartone = Integer.Parse(ThisLine.Substring(90, 5))
                                uStrutArticoloForn.PalletNumImballi = Short.Parse(ThisLine.Substring(103, 5))
                                uStrutArticoloForn.PalletNumImballiStrato = Short.Parse(ThisLine.Substring(98, 3))
                                uStrutArticoloForn.PalletNumStrati = Short.Parse(ThisLine.Substring(101, 2))
                                _ArticoliForn.AddItem(uStrutArticoloForn)
                                intIDFrn = uStrutArticoloForn.ID
                            End If
                            ' Aggiorna stato
                            If ThisLine.PadRight(126).Substring(125, 1).ToUpper.Trim.Equals("S") Then
                                ' attivare su tutti i PV
                                For i As Integer = 0 To _IDsPVClusterPrezzi.Count - 1
                                    ' Character 125 equal to "S" makes the article orderable on
                                    ' every listed point of sale. PadRight turns a 124- or
                                    ' 125-character line into a blank flag, which falls into the
                                    ' disable branch.
                                    _ArticoliFornPV.SetInfoOrdinabilità(intIDFrn, _IDsPVClusterPrezzi(i), True, New Date(1900, 1, 1))
                                Next
                            Else
                                ' disattivare su tutti i PV
                                For i As Integer = 0 To _IDsPVClusterPrezzi.Count - 1
                                    ' Disabling touches only points of sale where the article is
                                    ' currently orderable, and stamps them with the flow date.
                                    ' Points already not orderable keep their earlier date.
                                    uStrutArticoloFornPV = _ArticoliFornPV.GetItem(intIDFrn, _IDsPVClusterPrezzi(i))
                                    If uStrutArticoloFornPV.Ordinabile Then
                                        _ArticoliFornPV.SetInfoOrdinabilità(uStrutArticoloFornPV.IDArtForn, uStrutArticoloFornPV.IDPV, False, dtaDataFlusso)
                                    End If
                                Next
                            End If
                        End If
                    End If
                Loop
            End Using
            ' Backup file A.txt & T.txt
            Dim Compressor As New SevenZipCompress()
            ' Backups run only after the whole A file has been read. The T file is backed up
            ' together with it, since both share the same date.
            Compressor.BackupFile(FileArticoli, True)
            Compressor.BackupFile(FileCodiciCassa, True)
            Log.WriteLog(Log.LevelType.Info, Log.LoggerType.AppLog, "Fine importazione flusso 'A'", Nothing, Nothing)
        End If
    End Sub

#End Region

End Class
