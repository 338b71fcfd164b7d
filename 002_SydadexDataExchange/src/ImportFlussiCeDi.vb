' Imports supply data for the current shop from flow files in _PathFileFlussi.
' InitCollectionClasses creates database-bound collection objects that the import methods use, and
' DisposeCollectionClasses releases them, so every import must run between those two calls. Helper
' DataTables keyed on a single column hold per-supply data in memory so that repeated keys update
' a row instead of duplicating it. The "Elrilin_" methods read the dated assortment file names,
' delete offers and price lists that start after a given flow date, and upsert the merchandise
' tree, cash departments and warehouses from semicolon-separated text files. Each text file is
' archived with SevenZipCompress after it has been read.
Imports System.IO
Imports System.Collections.ObjectModel
Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared
Imports Sydadex.Anag.Articoli
Imports Sydadex.Base
Imports Sydadex.Fidelity
Imports Sydadex.Settings
Imports Sydadex.Offerte
Imports Sydadex.Anag

Partial Public Class ImportFlussiCeDi
    Public Property GGUltimaVendArtEtichette As Integer

    Public Property RootPathFileFlussi As String
    Public Property PathFileFlussi As String
    Public Property CeDi As TipoCeDi
    Public Property UsaDescrArtCeDi As Boolean
    Public Property UsaRepCassaCeDi As Boolean
    Public Property UsaAlberoMerc As Boolean
    Public Property UsaPrzVendCons As Boolean
    Public Property SpostaCodiciCassa As Boolean
    Public Property PLUBilImportEnabled As Boolean
    Public Property PLUBilIngredientiImportEnabled As Boolean
    Public Property PLUBilBanchi As String()
    Public Property PLUBilBanchiConv As String()
    Public Property PLUBilCodCassaPrefix As String
    Public Property PLUBilAddCodBanco As Boolean
    Public Property PLUBilLenght As Short
    ''' <summary>
    ''' Connection parameters passed to every collection built in InitCollectionClasses, and to the
    ''' short-lived Configurazioni, OfferteTestata and ArtFornPrezziListino instances that the
    ''' deletion methods open in their own Using blocks.
    ''' </summary>
    Private ReadOnly _DBParams As MSSqlServer.DBParams

    Private _PuntiVendita As PuntiVendita
    Private _ClusterPrezzi As ClusterPrezzi
    Private _Categorie As Categorie
    Private _Classi As Classi
    Private _SottoClassi As SottoClassi
    Private _RepartiCassa As RepartiCassa
    Private _AliquoteIVA As AliquoteIVA
    Private _UnitaMisura As UnitaMisura
    Private _BanchiBilancia As BanchiBilancia
    Private _LayoutEtichette As LayoutEtichette
    Private _Articoli As Sydadex.Anag.Articoli.Articoli
    Private _ArtCodiciCassa As ArtCodiciCassa
    Private _ArtCodiciBilancia As ArtCodiciBilancia
    Private _ArtPrezziVendCluster As ArtPrezziVendCluster
    Private _ArtStoricoPrezziVend As ArtStoricoPrezziVend
    Private _ArtEtichetteCodaStampa As ArtEtichetteCodaStampa
    Private _CategorieTessFid As CategorieTessFid
    Private _OfferteTestata As OfferteTestata
    Private _OfferteDettaglio As OfferteDettaglio
    Private _Fornitori As Fornitori
    Private _FornDepositi As FornDepositi
    Private _FornitorePuntiVendita As FornPuntiVendita
    Private _ArticoliForn As ArticoliForn
    Private _ArticoliFornPV As ArticoliFornPV
    Private _ArtFornPrezziListino As ArtFornPrezziListino
    Private _RaccolteFid As RaccolteFid

    ' Variabili di comodo

    Private _PuntoVendita As PuntiVendita.PuntoVendita
    Private _dtCodiciCassa As DataTable
    Private _dtPrezzi As DataTable
    Private _dtInfoBilancia As DataTable
    Private _dtInfoLabels As DataTable
    Private _dtArtInOfferta As DataTable
    Private _IDsPVClusterPrezzi As Collection(Of Integer)
    Private _intIDRepCassaDefault As Integer

    ' Variabili configurazioni utility
    Private _intIDLayoutEtichettaStandard As Integer

    Private _intIDLayoutEtichettaOfferta As Integer
    Private _intIDAliquotaIVADefault As Integer
    Private _decAliquotaIVADefault As Decimal
    Private _intIDClusterPrezziDefault As Integer
    Private _intIDUnitaMisuraPZ As Integer
    Private _intIDUnitaMisuraKG As Integer
    Private _RaltanixDBConn As OleDb.OleDbConnection
    Private _IDsClusterPrezzi As Collection(Of Integer)
    Private _IDsPV As Collection(Of Integer)

#Region "Collection classes"

    ''' <summary>
    ''' Creates every collection field the import methods read (for example _Categorie,
    ''' _RepartiCassa, _FornDepositi), so it must run before any of them; each collection gets its
    ''' own object bound to _DBParams.
    ''' </summary>
    Private Sub InitCollectionClasses()
        _PuntiVendita = New PuntiVendita(_DBParams)
        _ClusterPrezzi = New ClusterPrezzi(_DBParams)
        _Categorie = New Categorie(_DBParams)
        _Classi = New Classi(_DBParams)
        _SottoClassi = New SottoClassi(_DBParams)
        _RepartiCassa = New RepartiCassa(_DBParams)
        _AliquoteIVA = New AliquoteIVA(_DBParams)
        _UnitaMisura = New UnitaMisura(_DBParams)
        _BanchiBilancia = New BanchiBilancia(_DBParams)
        _LayoutEtichette = New LayoutEtichette(_DBParams)
        _Articoli = New Sydadex.Anag.Articoli.Articoli(_DBParams)
        _ArtCodiciCassa = New ArtCodiciCassa(_DBParams)
        _ArtCodiciBilancia = New ArtCodiciBilancia(_DBParams)
        _ArtPrezziVendCluster = New ArtPrezziVendCluster(_DBParams)
        _ArtStoricoPrezziVend = New ArtStoricoPrezziVend(_DBParams)
        _ArtEtichetteCodaStampa = New ArtEtichetteCodaStampa(_DBParams)
        _CategorieTessFid = New CategorieTessFid(_DBParams)
        _OfferteTestata = New OfferteTestata(_DBParams)
        _OfferteDettaglio = New OfferteDettaglio(_DBParams)
        _Fornitori = New Fornitori(_DBParams)
        _FornDepositi = New FornDepositi(_DBParams)
        _FornitorePuntiVendita = New FornPuntiVendita(_DBParams)
        _ArticoliForn = New ArticoliForn(_DBParams)
        _ArticoliFornPV = New ArticoliFornPV(_DBParams)
        _ArtFornPrezziListino = New ArtFornPrezziListino(_DBParams)
        _RaccolteFid = New RaccolteFid(_DBParams)
    End Sub

    ''' <summary>
    ''' Must run only after InitCollectionClasses: if a field is still Nothing, its Dispose call
    ''' throws NullReferenceException and the collections after it are never disposed. Clearing each
    ''' field afterwards means any later use fails with a null reference rather than reaching a
    ''' disposed object.
    ''' </summary>
    Private Sub DisposeCollectionClasses()
        ' Devo eseguire il Dispose prima di settare a Nothing, in quanto contengono DB connection
        _ArtFornPrezziListino.Dispose() : _ArtFornPrezziListino = Nothing
        _ArticoliFornPV.Dispose() : _ArticoliFornPV = Nothing
        _ArticoliForn.Dispose() : _ArticoliForn = Nothing
        _FornDepositi.Dispose() : _FornDepositi = Nothing
        _FornitorePuntiVendita.Dispose() : _FornitorePuntiVendita = Nothing
        _Fornitori.Dispose() : _Fornitori = Nothing
        _ArtEtichetteCodaStampa.Dispose() : _ArtEtichetteCodaStampa = Nothing
        _ArtStoricoPrezziVend.Dispose() : _ArtStoricoPrezziVend = Nothing
        _ArtPrezziVendCluster.Dispose() : _ArtPrezziVendCluster = Nothing
        _ArtCodiciBilancia.Dispose() : _ArtCodiciBilancia = Nothing
        _ArtCodiciCassa.Dispose() : _ArtCodiciCassa = Nothing
        _Articoli.Dispose() : _Articoli = Nothing
        _CategorieTessFid.Dispose() : _CategorieTessFid = Nothing
        _OfferteTestata.Dispose() : _OfferteTestata = Nothing
        _OfferteDettaglio.Dispose() : _OfferteDettaglio = Nothing
        _LayoutEtichette.Dispose() : _LayoutEtichette = Nothing
        _BanchiBilancia.Dispose() : _BanchiBilancia = Nothing
        _UnitaMisura.Dispose() : _UnitaMisura = Nothing
        _AliquoteIVA.Dispose() : _AliquoteIVA = Nothing
        _RepartiCassa.Dispose() : _RepartiCassa = Nothing
        _SottoClassi.Dispose() : _SottoClassi = Nothing
        _Classi.Dispose() : _Classi = Nothing
        _Categorie.Dispose() : _Categorie = Nothing
        _ClusterPrezzi.Dispose() : _ClusterPrezzi = Nothing
        _PuntiVendita.Dispose() : _PuntiVendita = Nothing
        _RaccolteFid.Dispose() : _RaccolteFid = Nothing
    End Sub

#End Region

#Region "DataTables"

    ''' <summary>
    ''' Rows are keyed on CodiceCassa, so a cash code can belong to only one supplier article code,
    ''' while one CodArtForn may appear on several rows; adding a duplicate cash code raises
    ''' ConstraintException.
    ''' </summary>
    Private Sub InitDataTableCodiciCassa()
        ' Creo la collezione dei codici cassa dell'articolo
        _dtCodiciCassa = New DataTable

        ' - Colonne
        _dtCodiciCassa.Columns.Add(New DataColumn("CodArtForn", GetType(String)))
        _dtCodiciCassa.Columns.Add(New DataColumn("CodiceCassa", GetType(String)))
        _dtCodiciCassa.PrimaryKey = New DataColumn() {
            _dtCodiciCassa.Columns("CodiceCassa")
        }
    End Sub

    ''' <summary>
    ''' One row per article ID; Elrilin_AddInfoBilancia relies on this key for Rows.Find.
    ''' </summary>
    Private Sub Elrilin_InitTableInfoBilancia()
        ' Creo la collezione delle info Bilancia
        _dtInfoBilancia = New DataTable

        ' - Colonne
        _dtInfoBilancia.Columns.Add("IDArt", GetType(Integer))
        _dtInfoBilancia.Columns.Add("Descr1", GetType(String))
        _dtInfoBilancia.Columns.Add("Descr2", GetType(String))
        _dtInfoBilancia.Columns.Add("Descr3", GetType(String))
        _dtInfoBilancia.Columns.Add("Descr4", GetType(String))
        _dtInfoBilancia.Columns.Add("Descr5", GetType(String))
        _dtInfoBilancia.Columns.Add("GGConserv", GetType(Integer))
        _dtInfoBilancia.Columns.Add("Tara", GetType(Decimal))
        _dtInfoBilancia.PrimaryKey = New DataColumn() {
            _dtInfoBilancia.Columns("IDArt")
        }
    End Sub

    ''' <summary>
    ''' Upserts an article's scale data. Nothing is stored when all five descriptions are null or
    ''' empty and both GGConserv and Tara are zero. Descrizioni must hold at least five elements,
    ''' otherwise indexing throws IndexOutOfRangeException before anything is written.
    ''' </summary>
    Private Sub Elrilin_AddInfoBilancia(ByVal IDArt As Integer, ByVal Descrizioni As String(), ByVal GGConserv As Short, ByVal Tara As Decimal)
        If Not String.IsNullOrEmpty(Descrizioni(0)) OrElse Not String.IsNullOrEmpty(Descrizioni(1)) OrElse Not String.IsNullOrEmpty(Descrizioni(2)) OrElse
           Not String.IsNullOrEmpty(Descrizioni(3)) OrElse Not String.IsNullOrEmpty(Descrizioni(4)) OrElse GGConserv <> 0 OrElse Tara <> 0 Then
            ' An existing row for the same IDArt is overwritten in place, so a second call for
            ' article 10 replaces the first call's values instead of adding a row.
            Dim dr As DataRow = _dtInfoBilancia.Rows.Find(IDArt)
            If dr Is Nothing Then
                dr = _dtInfoBilancia.NewRow
            End If

            dr("IDArt") = IDArt
            dr("Descr1") = Descrizioni(0)
            dr("Descr2") = Descrizioni(1)
            dr("Descr3") = Descrizioni(2)
            dr("Descr4") = Descrizioni(3)
            dr("Descr5") = Descrizioni(4)
            dr("GGConserv") = GGConserv
            dr("Tara") = Tara

            ' Only a row created by NewRow is still Detached; a row found by Rows.Find is already
            ' in the table, and adding it again would throw.
            If dr.RowState = DataRowState.Detached Then _dtInfoBilancia.Rows.Add(dr)
        End If
    End Sub

    ''' <summary>
    ''' Keyed on IDArt, so each article keeps a single Inizio/Fine window for the current supply.
    ''' </summary>
    Private Sub Elrilin_InitTableArtInOferta()
        ' Creo la collezione degli articoli in offerta - questa tabella serve a memorizzare gli articoli che sono in offerta nella fornitura corrente.
        ' Utilizzati successivamente x calcolare l'ultimo arrivo dell'articolo
        _dtArtInOfferta = New DataTable

        ' - Colonne
        _dtArtInOfferta.Columns.Add("IDArt", GetType(Integer))
        _dtArtInOfferta.Columns.Add("Inizio", GetType(Date))
        _dtArtInOfferta.Columns.Add("Fine", GetType(Date))
        _dtArtInOfferta.PrimaryKey = New DataColumn() {
            _dtArtInOfferta.Columns("IDArt")
        }
    End Sub

    ''' <summary>
    ''' Returns the 8-character token that follows the shop code in each assortment file name for
    ''' the current shop, in the order Directory.GetFiles yields them. With no matching files the
    ''' result is an empty array. _PuntoVendita must already be set.
    ''' </summary>
    Private Function Elrilin_GetDateFlusso() As String()
        ' Recupero le date dei flussi nella cartella
        Dim arrPath As String() = Directory.GetFiles(_PathFileFlussi, $"ASSORT_NEG_{_PuntoVendita.Codice}_*.txt", SearchOption.TopDirectoryOnly)
        Dim arrDateFlussi As String() = New String() {}
        For Each ff As String In arrPath
            ' The array grows by one slot per file; GetUpperBound(0) is -1 on the empty starting
            ' array, so the first ReDim creates index 0.
            ReDim Preserve arrDateFlussi(arrDateFlussi.GetUpperBound(0) + 1)
            ' Offset 15 is the length of ASSORT_NEG_ (11) plus a three-character shop code plus
            ' the underscore, so ASSORT_NEG_ABC_12345678 yields 12345678. A longer code shifts the
            ' window, and a name shorter than 23 characters throws ArgumentOutOfRangeException.
            arrDateFlussi.SetValue(Path.GetFileNameWithoutExtension(ff).Substring(15, 8), arrDateFlussi.GetUpperBound(0))
        Next

        Return arrDateFlussi
    End Function

    ''' <summary>
    ''' Deletes transmitted offers whose start is after DataFlusso, limited to codes below IDNumPV
    ''' times 100000000. DataFlusso is embedded as a quoted literal, so it must be a string the
    ''' database compares as a date.
    ''' </summary>
    Private Sub Elrilin_DelOfferteFuture(ByVal DataFlusso As String)
        Dim IDNumPV As Long
        Using oConf = New Configurazioni(_DBParams)
            IDNumPV = oConf.GetValInt64(Configurazioni.TipoConf.NumProgressivoPV, 2)
        End Using

        Using OfferteT As New OfferteTestata(_DBParams)
            ' Elimino le offerte con data inizio superiore rispetto a quella dei flussi
            Dim offT As OfferteTestata.OffertaTestata
            offT = Nothing

            ' ToString("D") writes the enum's numeric value, which is how CodStato is compared.
            ' With IDNumPV = 3 the bound is 300000000, so only offers coded below that are
            ' candidates.
            Dim sqlWhere As String = $"CodStato = {Enumerati.OffertaTestata_Stato.Trasmessa.ToString("D")} AND Codice < {IDNumPV * 100000000} AND DataInizio > '{DataFlusso}'"
            Dim OffertaTestaIDs As Collection(Of Long) = OfferteT.GetItemIDs(sqlWhere, Nothing)

            ' Each offer is loaded in full before DelItem, which takes the item rather than its
            ' ID.
            For Each OffertaID As Long In OffertaTestaIDs
                offT = OfferteT.GetItem(OffertaID)
                OfferteT.DelItem(offT)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Deletes the CeDi supplier's (_intIDFornCeDi) price-list rows whose validity starts after
    ''' DataFlusso, using the same string-literal date comparison as Elrilin_DelOfferteFuture.
    ''' </summary>
    Private Sub Elrilin_DelListiniFuturi(ByVal DataFlusso As String)
        Using oListini As New ArtFornPrezziListino(_DBParams)
            Dim Listino As ArtFornPrezziListino.ArtFornPrezzoListino

            Dim sqlWhere As String = $"IDFornitore = {_intIDFornCeDi} AND DataInizioValidita > '{DataFlusso}'"
            Dim ArtFornPrListinoFutIDs As Collection(Of Long) = oListini.GetItemIDs(sqlWhere, Nothing)

            For Each ArtFornPrListinoFutID As Long In ArtFornPrListinoFutIDs
                Listino = oListini.GetItem(ArtFornPrListinoFutID)
                oListini.DelItem(Listino)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Reads Merceologico.txt, where each line holds at least eight semicolon fields, and upserts
    ''' category, class and subclass in that order, because each level's ID becomes the parent key
    ''' of the next. Without the file nothing happens; a short line throws IndexOutOfRangeException
    ''' and the backup is skipped.
    ''' </summary>
    Private Sub Elrilin_AlberoMerceologico()
        Dim FilePath As String = Path.Combine(_PathFileFlussi, "Merceologico.txt")

        If File.Exists(FilePath) Then

            Dim Riga As String
            Dim rElems As String()

            ' Propriet‡ Categorie
            Dim Cat As Categorie.Categoria
            ' Cat, Cla and SCla are assigned Nothing and then used field by field, so they are
            ' value types. They are reused across lines, so a new item (ID -1) carries over from
            ' the previous line any field this loop does not set.
            Cat = Nothing

            ' Propriet‡ Classi
            Dim Cla As Classi.Classe
            Cla = Nothing

            ' Propriet‡ SottoClassi
            Dim SCla As SottoClassi.SottoClasse
            SCla = Nothing

            ' Leggo e imposto i dati 
            Using FileRead = New StreamReader(FilePath, True)
                Do
                    Riga = FileRead.ReadLine
                    If Riga Is Nothing Then Exit Do

                    rElems = Riga.Split({";"c}, StringSplitOptions.None)

                    ' Popolamento Categoria
                    Cat.Codice = rElems(0).Trim & "" & rElems(2).Trim
                    ' GetItemID returns -1 for an unknown code. For a known code the stored item
                    ' is loaded first, so fields not set here keep their database values.
                    Cat.ID = _Categorie.GetItemID(Cat.Codice)
                    If Cat.ID <> -1 Then Cat = _Categorie.GetItem(Cat.ID)
                    Cat.Descrizione = rElems(1).Trim & " - " & rElems(3).Trim
                    Cat.Nota = String.Empty
                    If Cat.ID = -1 Then
                        _Categorie.AddItem(Cat)
                    Else
                        _Categorie.UpdItem(Cat)
                    End If

                    ' Popolamento Classi
                    Cla.IDCategoria = Cat.ID
                    Cla.Codice = rElems(4).Trim
                    Cla.ID = _Classi.GetItemID(Cla.IDCategoria, Cla.Codice, False, Nothing)
                    If Cla.ID <> -1 Then Cla = _Classi.GetItem(Cla.ID)
                    Cla.Descrizione = rElems(5).Trim
                    ' The class's cash department is reset to -1 on every import, existing classes
                    ' included.
                    Cla.IDRepartoCassa = -1
                    Cla.Nota = String.Empty
                    If Cla.ID = -1 Then
                        _Classi.AddItem(Cla)
                    Else
                        _Classi.UpdItem(Cla)
                    End If

                    ' Popolamento SottoClassi
                    SCla.IDClasse = Cla.ID
                    SCla.Codice = rElems(6).Trim
                    SCla.ID = _SottoClassi.GetItemID(SCla.IDClasse, SCla.Codice, False, Nothing)
                    If SCla.ID <> -1 Then SCla = _SottoClassi.GetItem(SCla.ID)
                    SCla.Descrizione = rElems(7).Trim
                    SCla.Nota = String.Empty
                    If SCla.ID = -1 Then
                        _SottoClassi.AddItem(SCla)
                    Else
                        _SottoClassi.UpdItem(SCla)
                    End If
                Loop
            End Using

            ' Backup del file
            Dim Comp As New SevenZipCompress
            Comp.BackupFile(FilePath, True)
        End If
    End Sub

    ''' <summary>
    ''' Upserts cash departments from RepartiCassa.txt. Field 0 must be an integer code:
    ''' Integer.Parse throws FormatException on anything else and stops the import before the
    ''' backup. AliquotaIVA and PercMargine are zeroed on every line, existing departments included.
    ''' </summary>
    Private Sub Elrilin_RepartiCassa()
        Dim FilePath As String = Path.Combine(_PathFileFlussi, "RepartiCassa.txt")

        If File.Exists(FilePath) Then

            Dim Riga As String
            Dim rElems As String()

            ' Propriet‡ RepartoCassa
            Dim RepCas As RepartiCassa.RepartoCassa
            RepCas = Nothing

            ' Leggo e imposto i dati 
            Using FileRead = New StreamReader(FilePath, True)
                Do
                    Riga = FileRead.ReadLine
                    If Riga Is Nothing Then Exit Do

                    rElems = Riga.Split({";"c}, StringSplitOptions.None)

                    ' Popolamento RepartoCassa
                    RepCas.Codice = Integer.Parse(rElems(0).Trim)
                    RepCas.ID = _RepartiCassa.GetItemID(RepCas.Codice)
                    If RepCas.ID <> -1 Then RepCas = _RepartiCassa.GetItem(RepCas.ID)
                    RepCas.Descrizione = rElems(1).Trim
                    RepCas.AliquotaIVA = 0
                    RepCas.PercMargine = 0
                    If RepCas.ID = -1 Then
                        _RepartiCassa.AddItem(RepCas)
                    Else
                        _RepartiCassa.UpdItem(RepCas)
                    End If
                Loop
            End Using

            ' Backup del file
            Dim Comp As New SevenZipCompress
            Comp.BackupFile(FilePath, True)
        End If
    End Sub

    ''' <summary>
    ''' Upserts the CeDi supplier's warehouses from Magazzini.txt, matching on the supplier plus the
    ''' code in field 0 and taking the description from field 2; field 1 is not read.
    ''' </summary>
    Private Sub Elrilin_Magazzini()
        Dim FilePath As String = Path.Combine(_PathFileFlussi, "Magazzini.txt")

        If File.Exists(FilePath) Then

            Dim Riga As String
            Dim rElems As String()

            ' Propriet‡ Magazzino
            Dim Dep As FornDepositi.FornDeposito
            Dep = Nothing

            ' Leggo e imposto i dati 
            Using FileRead = New StreamReader(FilePath, True)
                Do
                    Riga = FileRead.ReadLine
                    If Riga Is Nothing Then Exit Do

                    rElems = Riga.Split({";"c}, StringSplitOptions.None)

                    ' Popolamento Magazzino
                    Dep.SetDefault()
                    Dep.Codice = rElems(0).Trim
                    Dep.IDFornitore = _intIDFornCeDi
                    Dep.ID = _FornDepositi.GetItemID(Dep.IDFornitore, Dep.Codice, False)
                    If Dep.ID <> -1 Then Dep = _FornDepositi.GetItem(Dep.ID)
                    Dep.Descrizione = rElems(2).Trim
                    If Dep.ID = -1 Then
                        _FornDepositi.AddItem(Dep)
                    Else
                        _FornDepositi.UpdItem(Dep)
                    End If
                Loop
            End Using

            ' Backup del file
            Dim Comp As New SevenZipCompress
            Comp.BackupFile(FilePath, True)
        End If
    End Sub

#End Region

End Class
