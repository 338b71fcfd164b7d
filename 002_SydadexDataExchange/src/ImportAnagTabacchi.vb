' Imports a tobacco product master from a compressed archive into the article tables. Execute
' reads the import settings, creates the data-access objects, resolves the fixed IDs the import
' needs, and then runs ImportZucchetti when the configured type is Zucchetti. ImportZucchetti
' unpacks the archive into a Temp folder and rejects it if its date is earlier than the last
' imported one. It then walks every row of the Access table Articoli, either flagging a retired
' article or upserting the article with its per-store HoReCa rows, cluster price and price
' history, barcodes and supplier link. It finishes by storing the archive date and renaming the
' archive. ImportZucchetti reads only fields that Execute sets, so it must run through Execute.
Imports System.Globalization
Imports System.Data.OleDb
Imports System.IO
Imports Sydadex.Anag
Imports Sydadex.Anag.Articoli
Imports Sydadex.Anag.Articoli.ArtStoricoPrezziVend
Imports Sydadex.Anag.Articoli.Articoli
Imports Sydadex.Anag.Articoli.ArtCodiciCassa
Imports Sydadex.Anag.Articoli.ArtPrezziVendCluster
Imports Sydadex.Base.Enumerati
Imports Sydadex.DB.OleDB
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports Sydadex.Settings
Imports Sydadex.Settings.Configurazioni
Imports Sydadex.Shared
Imports Sydadex.Shared.MathFunctions

Public Class ImportAnagTabacchi

#Region "Enum"
    ''' <summary>
    ''' Read from configuration in Execute. Only Zucchetti starts an import; None (0) and any other
    ''' value do nothing.
    ''' </summary>
    Public Enum TipoAnag As Short
        None
        Zucchetti
    End Enum
#End Region

#Region "Var"
    Private _Tipo As TipoAnag
    Private _strPath As String
    Private _decPercAgio As Decimal
    Private _blnUsaDescrArt As Boolean
    Private _blnUsaMerceologico As Boolean
    Private _blnUsaRepHoReCa As Boolean
    Private _blnAssociaForn As Boolean
    ''' <summary>
    ''' Date of the last archive imported. An archive dated earlier than this is refused.
    ''' </summary>
    Private _dtaUltimaAnagImp As Date
    Private _DBParams As DBParams
    Private _Configurazioni As Configurazioni
    Private _Categorie As Anag.Categorie
    Private _Articoli As Articoli ' Anag.Articoli.Articoli
    Private _ArticoloCodiciCassa As ArtCodiciCassa
    Private _ArtPrezziVendCluster As ArtPrezziVendCluster ' Anag.Articoli.ArtPrezziVendCluster
    Private _ArticoloStoricoPrezziVend As ArtStoricoPrezziVend 'Anag.Articoli.ArtStoricoPrezziVend
    Private _ArtPVHoReCa As ArtPVHoReCa 'Anag.Articoli.ArtPVHoReCa
    Private _HoReCaReparti As Anag.HoReCaReparti
    Private _ArticoliForn As ArticoliForn 'Anag.Articoli.ArticoliForn
    ''' <summary>
    ''' IDs of the stores whose FLMagEsterno and FLDeposito are both 0. Each imported article gets
    ''' one HoReCa row per ID in this list.
    ''' </summary>
    Private _IDsPV As ObjectModel.Collection(Of Integer)
    Private _intIDRepCassaTabacchi As Integer
    ''' <summary>
    ''' Holds -1 when _blnUsaMerceologico is on, because the category then comes from each row's
    ''' Gruppo column.
    ''' </summary>
    Private _intIDCatTabacchi As Integer
    ''' <summary>
    ''' Holds -1 unless supplier association is enabled, in which case it is never used.
    ''' </summary>
    Private _intIDFornGenericoTabacchi As Integer
    Private _intIDAliquotaIVA As Integer
    Private _intIDUnitaMisuraConf As Integer
    Private _intIDClusterPrezzi As Integer
#End Region

#Region "Sub"
    ''' <summary>
    ''' Uses the settings and lookup objects prepared by Execute. Any exception here propagates to
    ''' Execute's Catch, which leaves the archive unrenamed and the stored date unchanged.
    ''' </summary>
    Private Sub ImportZucchetti()
        Log.WriteLog(Log.LevelType.DBG_INFO, Log.LoggerType.Sydadex, "Anagrafica Tabacchi Zucchetti", Nothing, Nothing)

        Dim strFileVed As String = Path.Combine(_strPath, "tabacchi.zip")

        If Not File.Exists(strFileVed) Then
            Log.WriteLog(Log.LevelType.DBG_INFO, Log.LoggerType.Sydadex, String.Format("File {0} NON trovato.", strFileVed), Nothing, Nothing)
            Exit Sub
        End If

        Dim strPathTemp As String = Path.Combine(Path.GetDirectoryName(strFileVed), "Temp")

        ' Clears a previous extraction, so a DataAggt.ved or Aggt.mdb left from an earlier archive
        ' cannot be read for this one.
        If Directory.Exists(strPathTemp) Then Directory.Delete(strPathTemp, True)

        'Uncompress 7Zip
        Dim objSevenZip As New SevenZipCompress
        objSevenZip.Uncompress(strFileVed, strPathTemp)

        Dim strFileData As String = Path.Combine(strPathTemp, "DataAggt.ved")
        ' The trimmed text must match yyyy-MM-dd exactly, otherwise ParseExact throws and the
        ' import ends in Execute's Catch. Without the file, today's date is used, so the archive
        ' passes the check below unless the stored date lies in the future.
        Dim dtaAggTabacchi As Date = If(File.Exists(strFileData),
                Date.ParseExact(FileIO.FileSystem.ReadAllText(strFileData).Trim, "yyyy-MM-dd", CultureInfo.InvariantCulture),
                Now.Date)

        'Verifica data anag vs data ultima anag importata
        If dtaAggTabacchi < _dtaUltimaAnagImp Then
            Log.WriteLog(Log.LevelType.DBG_WARN, Log.LoggerType.Sydadex, "Anagrafica Tabacchi Obsoleta. IMPORTAZIONE ANNULLATA.", Nothing, Nothing)

            Exit Sub
        End If

        'istanza DB Tabacchi
        Dim strFileMdb As String = Path.Combine(strPathTemp, "Aggt.mdb")
        If Not File.Exists(strFileMdb) Then
            Log.WriteLog(Log.LevelType.DBG_INFO, Log.LoggerType.Sydadex, String.Format("File {0} NON trovato.", strFileMdb), Nothing, Nothing)
            Exit Sub
        End If

        ' These objects are reused for every row and reset with SetDefault. When an existing
        ' record is found, the variable is replaced by the object GetItem returns.
        Dim Articolo As New Articoli.Articolo
        Dim CodArtCassa As New ArtCodiceCassa
        Dim PrezzoVendArt As New ArtPrezzoVendCluster
        Dim StoricoPrezzoVend As New ArtStoricoPrezzoVend
        Dim ArticoloHoReCa As New ArtPVHoReCa.ArtHoReCa
        Dim ArticoloForn As New ArticoliForn.ArticoloForn
        Dim decPrezzoVend As Decimal
        ' Both tables are loaded whole into DataTables before the loop. The Using block closes the
        ' connection and releases the tables at its end.
        Using ConnDBTabacchi As OleDbConnection = OleDBArc.OpenDBConn(strFileMdb, "Microsoft.ACE.OLEDB.12.0", Nothing),
            DtArts As DataTable = OleDBArc.GetDataTable("SELECT * FROM Articoli", ConnDBTabacchi, Nothing, Nothing),
            DtBarcodes As DataTable = OleDBArc.GetDataTable("SELECT * FROM Barcode", ConnDBTabacchi, Nothing, Nothing)

            For Each DtArt As DataRow In DtArts.Rows
                Articolo.SetDefault()

                ' A retired row only touches an article that already exists: it clears the
                ' supplier code and sets the retired flag. Prices, barcodes, HoReCa rows and
                ' supplier links are left as they are, and an unknown retired code is skipped.
                If CBool(DtArt!Radiato) Then
                    Articolo.TabacchiCodArt = DtArt!Codice.ToString.Trim
                    Articolo.ID = _Articoli.Tabacchi_GetItemID(Articolo.TabacchiCodArt)
                    If Articolo.ID <> -1 Then
                        Articolo = _Articoli.GetItem(Articolo.ID)
                        Articolo.TabacchiCodArtForn = String.Empty
                        Articolo.TabacchiRadiato = True
                        _Articoli.UpdItem(Articolo)
                    End If
                Else
                    Articolo.TabacchiCodArt = DtArt!Codice.ToString.Trim
                    Articolo.TabacchiCodArtForn = DtArt!CodFornitore.ToString.Trim
                    ' When CodFornitore is blank, OldCod serves as the supplier code, both for the
                    ' lookup and for the supplier link below.
                    If String.IsNullOrEmpty(Articolo.TabacchiCodArtForn) Then Articolo.TabacchiCodArtForn = DtArt!OldCod.ToString.Trim
                    ' -1 means no article matches both codes, so the defaults from SetDefault are
                    ' kept and a new article is added. Otherwise the stored record replaces them,
                    ' and any field not assigned below keeps its stored value.
                    Articolo.ID = _Articoli.Tabacchi_GetItemID(Articolo.TabacchiCodArt, Articolo.TabacchiCodArtForn)
                    If Articolo.ID <> -1 Then Articolo = _Articoli.GetItem(Articolo.ID)
                    Articolo.CodStato = Articolo_CodStato.Abilitato
                    Articolo.IDRepartoCassa = _intIDRepCassaTabacchi
                    Articolo.IDAliquotaIVA = _intIDAliquotaIVA
                    Articolo.IDUnitaMisuraConf = _intIDUnitaMisuraConf
                    ' An existing article keeps its description unless _blnUsaDescrArt is set.
                    ' DescrBreve, by contrast, is overwritten on every import.
                    If (Articolo.ID = -1 OrElse _blnUsaDescrArt) Then Articolo.Descrizione = DtArt!Descrizione.ToString.Trim
                    Articolo.DescrBreve = DtArt!DescB.ToString.Trim
                    ' With merceologico grouping, the category is found by the upper-cased,
                    ' trimmed Gruppo text; otherwise every article gets the single tobacco
                    ' category.
                    Articolo.IDCategoria = If(_blnUsaMerceologico, _Categorie.GetItemID_ByDescr(DtArt!Gruppo.ToString.ToUpper.Trim), _intIDCatTabacchi)
                    Articolo.TabacchiRadiato = False
                    Articolo.TabacchiInfoConf = DtArt!Confezione.ToString.ToUpper.Trim
                    ' A DBNull in any of these numeric columns makes CDec throw, which ends the
                    ' whole import with no date recorded.
                    Articolo.TabacchiRiordino = CDec(DtArt!RiordinoA)
                    Articolo.TabacchiPesoUnita = CDec(DtArt!PesoU)
                    Articolo.TabacchiPezziUnita = CDec(DtArt!PezziU)
                    ' The package quantity follows the pieces-per-unit value, for example PezziU
                    ' 20 gives QtaConf 20.
                    Articolo.QtaConf = Articolo.TabacchiPezziUnita
                    Articolo.TabacchiPrezzoKG = CDec(DtArt!PrezzoKG)
                    Articolo.HoReCaCodTipoArt = Sydadex.Base.Enumerati.Articolo_HoReCaTipoArt.Tabacchi
                    If Articolo.ID = -1 Then
                        _Articoli.AddItem(Articolo)
                    Else
                        _Articoli.UpdItem(Articolo)
                    End If
                    'ArticoloHoReCa
                    For i As Integer = 0 To _IDsPV.Count - 1
                        ArticoloHoReCa.SetDefault()
                        ArticoloHoReCa.IDPV = _IDsPV(i)
                        ArticoloHoReCa.IDArt = Articolo.ID
                        ArticoloHoReCa.ID = _ArtPVHoReCa.GetItemID(ArticoloHoReCa.IDPV, ArticoloHoReCa.IDArt)
                        If ArticoloHoReCa.ID <> -1 Then ArticoloHoReCa = _ArtPVHoReCa.GetItem(ArticoloHoReCa.ID)
                        ArticoloHoReCa.Attivo = True
                        ' The HoReCa department comes either from the Gruppo text or from the
                        ' tobacco-specific lookup. Both calls pass the tobacco till department and
                        ' the article's VAT rate.
                        If _blnUsaRepHoReCa Then
                            ArticoloHoReCa.IDHoReCaReparto = _HoReCaReparti.GetItemID(ArticoloHoReCa.IDPV, DtArt!Gruppo.ToString.ToUpper.Trim, _intIDRepCassaTabacchi, Articolo.IDAliquotaIVA, Articolo.IDAliquotaIVA)
                        Else
                            ArticoloHoReCa.IDHoReCaReparto = _HoReCaReparti.GetItemID_Tabaccchi(ArticoloHoReCa.IDPV, _intIDRepCassaTabacchi, Articolo.IDAliquotaIVA, Articolo.IDAliquotaIVA)
                        End If
                        If ArticoloHoReCa.ID = -1 Then
                            _ArtPVHoReCa.AddItem(ArticoloHoReCa)
                        Else
                            _ArtPVHoReCa.UpdItem(ArticoloHoReCa)
                        End If
                    Next

                    PrezzoVendArt.SetDefault()
                    PrezzoVendArt.IDArt = Articolo.ID
                    PrezzoVendArt.IDClusterPrezzi = _intIDClusterPrezzi
                    ' The lookup is per article and price cluster. A -1 result leaves PrezzoVend
                    ' at its SetDefault value, so a new article normally gets a history row too.
                    PrezzoVendArt.ID = _ArtPrezziVendCluster.GetItemID(PrezzoVendArt.IDArt, PrezzoVendArt.IDClusterPrezzi)
                    If PrezzoVendArt.ID <> -1 Then PrezzoVendArt = _ArtPrezziVendCluster.GetItem(PrezzoVendArt.IDArt, PrezzoVendArt.IDClusterPrezzi)
                    decPrezzoVend = CDec(DtArt!PrezzoV)
                    ' A history row is written only when the incoming price differs from the
                    ' stored one. Price levels 2 to 5 are copied unchanged from the current
                    ' cluster record.
                    If PrezzoVendArt.PrezzoVend <> decPrezzoVend Then
                        StoricoPrezzoVend.SetDefault()
                        StoricoPrezzoVend.IDClusterPrezzi = _intIDClusterPrezzi
                        StoricoPrezzoVend.IDArt = Articolo.ID
                        StoricoPrezzoVend.Data = Now
                        StoricoPrezzoVend.CodCausale = ArtStoricoPrezziVend.Causale.PrelListino
                        StoricoPrezzoVend.PrezzoVendIvato = decPrezzoVend
                        StoricoPrezzoVend.PrezzoVendIvato2 = PrezzoVendArt.PrezzoVendIvato2
                        StoricoPrezzoVend.PrezzoVendIvato3 = PrezzoVendArt.PrezzoVendIvato3
                        StoricoPrezzoVend.PrezzoVendIvato4 = PrezzoVendArt.PrezzoVendIvato4
                        StoricoPrezzoVend.PrezzoVendIvato5 = PrezzoVendArt.PrezzoVendIvato5
                        _ArticoloStoricoPrezziVend.AddItem(StoricoPrezzoVend)
                    End If
                    PrezzoVendArt.PrezzoVend = decPrezzoVend
                    ' The file price is used both as the sale price and as its VAT-inclusive
                    ' value.
                    PrezzoVendArt.PrezzoVendIvato = PrezzoVendArt.PrezzoVend
                    ' The purchase price is derived from the sale price and the configured agio
                    ' percentage through MenoPercentuale.
                    PrezzoVendArt.PrezzoAcq = MenoPercentuale(PrezzoVendArt.PrezzoVend, _decPercAgio, 3)
                    If PrezzoVendArt.ID = -1 Then
                        _ArtPrezziVendCluster.AddItem(PrezzoVendArt)
                    Else
                        _ArtPrezziVendCluster.UpdItem(PrezzoVendArt)
                    End If
                    ' Selects the Barcode rows whose Codice matches the article code. For a code
                    ' 123 the filter is "Codice = 123".
                    For Each DtBarcode As DataRow In DtBarcodes.Select(String.Format("Codice = {0}", Articolo.TabacchiCodArt))
                        CodArtCassa.SetDefault()
                        CodArtCassa.Codice = DtBarcode!Barcode.ToString.Trim
                        ' Barcodes are looked up by their own code only, so an existing barcode
                        ' attached to another article is moved to this one.
                        CodArtCassa.ID = _ArticoloCodiciCassa.GetItemID(CodArtCassa.Codice)
                        If CodArtCassa.ID <> -1 Then CodArtCassa = _ArticoloCodiciCassa.GetItem(CodArtCassa.ID)
                        CodArtCassa.IDArt = Articolo.ID
                        CodArtCassa.CodTipo = _ArticoloCodiciCassa.GetTipoArtCodiceCassa(CodArtCassa.Codice)
                        ' Quantita is the number of pieces the barcode counts for, and CShort
                        ' throws if it exceeds the Short range.
                        CodArtCassa.NumPezzi = CShort(DtBarcode!Quantita)
                        If CodArtCassa.ID = -1 Then
                            _ArticoloCodiciCassa.AddItem(CodArtCassa)
                        Else
                            _ArticoloCodiciCassa.UpdItem(CodArtCassa)
                        End If
                    Next

                    'Associazione Articoli-Fornitori
                    If _blnAssociaForn Then
                        ArticoloForn.SetDefault()
                        ArticoloForn.ID = _ArticoliForn.GetItemID(_intIDFornGenericoTabacchi, Articolo.TabacchiCodArtForn)
                        If ArticoloForn.ID <> -1 Then ArticoloForn = _ArticoliForn.GetItem(ArticoloForn.ID)
                        If ArticoloForn.ID = -1 OrElse Not ArticoloForn.IDArt = Articolo.ID Then
                            ArticoloForn.IDFornitore = _intIDFornGenericoTabacchi
                            ArticoloForn.IDArt = Articolo.ID
                            ArticoloForn.CodArtForn = Articolo.TabacchiCodArtForn
                            If ArticoloForn.ID = -1 Then
                                _ArticoliForn.AddItem(ArticoloForn)
                            Else
                                _ArticoliForn.UpdItem(ArticoloForn)
                            End If
                        End If
                    End If
                End If
            Next
        End Using

        ' Reached only after every row has been processed. Setting 3 stores the archive date as a
        ' yyyyMMdd number, and Execute reads the same setting back through GetValDate as the last
        ' import date.
        _Configurazioni.UpdNum(Configurazioni.TipoConf.ImportAnagTabacchi, 3, Long.Parse(dtaAggTabacchi.ToString("yyyyMMdd")))
        ' The archive is renamed in place to "E", a yyyyMMddHHmmss timestamp, "_" and the original
        ' name. The next run then finds no tabacchi.zip until a new one arrives. The Temp folder
        ' stays until the next run clears it.
        FileIO.FileSystem.RenameFile(strFileVed, String.Format("E{0:yyyyMMddHHmmss}_{1}", Now, Path.GetFileName(strFileVed)))
    End Sub

    ''' <summary>
    ''' Entry point. Errors are logged as fatal and not rethrown, and every data-access object is
    ''' disposed in Finally, whether the import succeeded or not.
    ''' </summary>
    Public Sub Execute()
        Try
            Log.WriteLog(Log.LevelType.DBG_INFO, Log.LoggerType.Sydadex, "Inizio Importazione Anagrafica Tabacchi", Nothing, Nothing)

            ' Must come first, because every setting and path below is read from it.
            _Configurazioni = New Configurazioni(_DBParams)
            _Tipo = CType(_Configurazioni.GetValInt16(Configurazioni.TipoConf.ImportAnagTabacchi, 4), TipoAnag)
            _strPath = Path.Combine(_Configurazioni.GetValString(Configurazioni.TipoConf.Path, 28), "Tabacchi")
            _decPercAgio = _Configurazioni.GetValDecimal(Configurazioni.TipoConf.ImportAnagTabacchi, 1, 2)
            _blnUsaDescrArt = _Configurazioni.GetValBoolean(Configurazioni.TipoConf.ImportAnagTabacchi, 5, False)
            _blnUsaMerceologico = _Configurazioni.GetValBoolean(Configurazioni.TipoConf.ImportAnagTabacchi, 6, False)
            _blnUsaRepHoReCa = _Configurazioni.GetValBoolean(Configurazioni.TipoConf.ImportAnagTabacchi, 7, False)
            _blnAssociaForn = _Configurazioni.GetValBoolean(Configurazioni.TipoConf.ImportAnagTabacchi, 8, False)
            _dtaUltimaAnagImp = _Configurazioni.GetValDate(Configurazioni.TipoConf.ImportAnagTabacchi, 3)

            ' Creates the Tabacchi folder under the configured path, so a missing archive is only
            ' logged on later runs.
            If Not Directory.Exists(_strPath) Then Directory.CreateDirectory(_strPath)

            _Categorie = New Anag.Categorie(_DBParams)
            _HoReCaReparti = New Anag.HoReCaReparti(_DBParams)
            _Articoli = New Articoli(_DBParams)
            _ArticoloCodiciCassa = New ArtCodiciCassa(_DBParams)
            _ArtPrezziVendCluster = New ArtPrezziVendCluster(_DBParams)
            _ArticoloStoricoPrezziVend = New ArtStoricoPrezziVend(_DBParams)
            _ArtPVHoReCa = New ArtPVHoReCa(_DBParams)
            _ArticoliForn = New ArticoliForn(_DBParams)

            ' The filter is built from the property names, so it reads "FLMagEsterno = 0 AND
            ' FLDeposito = 0".
            _IDsPV = New PuntiVendita(_DBParams).GetItemIDs(String.Format("{0} = 0 AND {1} = 0", NameOf(PuntiVendita.PuntoVendita.FLMagEsterno), NameOf(PuntiVendita.PuntoVendita.FLDeposito)), Nothing, 0)

            _intIDRepCassaTabacchi = New RepartiCassa(_DBParams).GetItemID_Tabacchi()
            ' Skips the category lookup when merceologico grouping is on; each row then resolves
            ' its own category.
            _intIDCatTabacchi = If(_blnUsaMerceologico, -1, _Categorie.GetItemID_Tabaccchi())

            _intIDFornGenericoTabacchi = If(_blnAssociaForn, New Fornitori(_DBParams).GetItemIDTabacchi(True), -1)
            _intIDAliquotaIVA = New AliquoteIVA(_DBParams).GetItemID(AliquoteIVA_FatturaPA_Natura.N2_2)
            _intIDUnitaMisuraConf = New UnitaMisura(_DBParams).GetItemIDBySigla("PZ")
            _intIDClusterPrezzi = New ClusterPrezzi(_DBParams).GetItemID()

            ' Any other type still logs the start and end of the import and disposes the objects,
            ' without importing anything.
            Select Case _Tipo
                Case TipoAnag.Zucchetti
                    ImportZucchetti()
            End Select

        Catch ex As Exception
            Log.WriteLog(Log.LevelType.DBG_FATAL, Log.LoggerType.Sydadex, ex.Message, Nothing, Nothing)
            Log.WriteLog(Log.LevelType.DBG_FATAL, Log.LoggerType.ErrorException, Nothing, ex, Nothing)
        Finally
            ' The null-conditional calls cover an exception thrown before some of these objects
            ' were created.
            _Configurazioni?.Dispose()
            _Categorie?.Dispose()
            _HoReCaReparti?.Dispose()
            _Articoli?.Dispose()
            _ArticoloCodiciCassa?.Dispose()
            _ArtPrezziVendCluster?.Dispose()
            _ArticoloStoricoPrezziVend?.Dispose()
            _ArtPVHoReCa?.Dispose()
            _ArticoliForn?.Dispose()
            Log.WriteLog(Log.LevelType.DBG_INFO, Log.LoggerType.Sydadex, "Fine Importazione Anagrafica Tabacchi", Nothing, Nothing)
        End Try
    End Sub
#End Region

#Region "New"
    ''' <summary>
    ''' Only stores the connection parameters. Execute rebuilds every other field on each call, so
    ''' one instance can be executed more than once.
    ''' </summary>
    Public Sub New(DBParams As DBParams)
        _DBParams = DBParams
    End Sub
#End Region
End Class
