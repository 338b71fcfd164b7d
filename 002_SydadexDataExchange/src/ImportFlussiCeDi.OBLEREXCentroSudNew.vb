' Reads fixed-width text feeds and writes them into the article, till-code, cluster sale price,
' supplier article, supplier list price and offer tables. The cluster-level entry points loop over
' every price cluster and pick a feed folder for each one. With a single cluster that folder is
' the root folder; otherwise it is a subfolder named "C" plus the cluster code. The matching files
' in that folder go to the per-file routines. The article routine fills the shared _dtCodiciCassa
' from the file's "E" records before it reads the "A" records, because those records depend on
' that table. Each article or offer file is handed to BackupFile once it has been fully read.
Imports System.IO
Imports System.Net.Mail
Imports Sydadex.Anag
Imports Sydadex.Anag.Articoli
Imports Sydadex.Anag.ClusterPrezzi
Imports Sydadex.Base.Enumerati
Imports Sydadex.Offerte
Imports Sydadex.Shared
Imports Sydadex.Shared.MathFunctions

Partial Public Class ImportFlussiCeDi

  ''' <summary>
  ''' For each price cluster it loads the active points of sale into _IDsPVClusterPrezzi and makes
  ''' sure the cluster folder exists. It then unpacks every VAR*.ZIP into a Temp folder beside the
  ''' archive and hands each extracted NWV file to GALROTEC_Variazioni. GALROTEC_AnagTerm runs once
  ''' per cluster, after all of that cluster's archives.
  ''' </summary>
  Private Sub GrandiMagazziniTalsano()
    Log.WriteLog(Log.LevelType.Info, Log.LoggerType.FileLog, "Inizio importazione flussi GALROTEC")

    Dim collIDClusterPrezzi As Collections.ObjectModel.Collection(Of Integer) = _ClusterPrezzi.GetItemIDs()
    ' One cluster means the feed files sit directly in the root folder instead of a per-cluster
    ' subfolder.
    Dim isMonoCluster As Boolean = collIDClusterPrezzi.Count = 1

    Log.WriteLog(Log.LevelType.Info, Log.LoggerType.FileLog, If(isMonoCluster, "Elaborazione flussi mono Cluster Prezzi", "Elaborazione flussi multi Cluster Prezzi"))

    For ii As Integer = 0 To collIDClusterPrezzi.Count - 1
      Dim itmClusterPrezzi As Anag.ClusterPrezzi.ClusterPrezzi = _ClusterPrezzi.GetItem(collIDClusterPrezzi(ii))

      Log.WriteLog(Log.LevelType.Info, Log.LoggerType.FileLog, String.Format("Importazione flussi cluster ID: {0} Codice: {1}", itmClusterPrezzi.ID, itmClusterPrezzi.Codice))

      ' The filter keeps points of sale of this cluster with FLMagEsterno = 0 and
      ' DataDisattivazione still at '19000101'. Codice is passed as the second argument to
      ' GetItemIDs.
      Dim sSQL As String = String.Format("{0} = {1} AND {2} = 0 AND {3} = '19000101'", "IDClusterPrezzi", itmClusterPrezzi.ID, "FLMagEsterno", "DataDisattivazione")
      _IDsPVClusterPrezzi = _PuntiVendita.GetItemIDs(sSQL, "Codice")

      ' Example: cluster code "7" gives subfolder "C007". Codes of three or more characters are
      ' used unchanged.
      _PathFileFlussi = If(isMonoCluster, _RootPathFileFlussi, Path.Combine(_RootPathFileFlussi, String.Format("C{0}", itmClusterPrezzi.Codice.PadLeft(3, "0"c))))

      If IO.Directory.Exists(_PathFileFlussi) = False Then
        IO.Directory.CreateDirectory(_PathFileFlussi)
      End If

      Log.WriteLog(Log.LevelType.Info, Log.LoggerType.FileLog, String.Format("Path flussi {0}", _PathFileFlussi))

      For Each itmFilePuntoVendita As String In FileIO.FileSystem.GetFiles(PathFileFlussi, FileIO.SearchOption.SearchTopLevelOnly, "VAR*.ZIP")

        ' Temp is built inside the same folder as the archive being processed.
        Dim sTempFullPath As String = Path.Combine(Path.GetDirectoryName(itmFilePuntoVendita), "Temp")
        If IO.Directory.Exists(sTempFullPath) Then
          IO.Directory.Delete(sTempFullPath, True)
        Else
          IO.Directory.CreateDirectory(sTempFullPath)
        End If

        ' The NWV files are processed only when extraction reports success. The archive is renamed
        ' below either way.
        If New SevenZipCompress().Uncompress(itmFilePuntoVendita, sTempFullPath) Then
          For Each sFileItemNoaz004 As String In FileIO.FileSystem.GetFiles(sTempFullPath, FileIO.SearchOption.SearchTopLevelOnly, "NWV*.")
            GALROTEC_Variazioni(sFileItemNoaz004, itmClusterPrezzi.ID, Nothing, True)
          Next
        End If

        ' The new name is "E", the current time as yyyyMMddHHmmss, an underscore and the old name.
        ' That name no longer matches VAR*.ZIP, so the archive is not picked up on the next run.
        FileIO.FileSystem.RenameFile(itmFilePuntoVendita, String.Format("E{0:yyyyMMddHHmmss}_{1}", Now, Path.GetFileName(itmFilePuntoVendita)))
      Next

      GALROTEC_AnagTerm()
    Next

    Log.WriteLog(Log.LevelType.Info, Log.LoggerType.FileLog, "Fine importazione flussi GALROTEC")
  End Sub

#Region " ANAGRAFICA ARTICOLI "

  ''' <summary>
  ''' Builds a lookup of till barcode to supplier article code from the "E" records. Characters 1-13
  ''' hold the supplier code, and 14-character barcode slots follow from position 14. The primary
  ''' key on CodArtCassa keeps each barcode once. A barcode repeated under another supplier code
  ''' ends up with the last supplier code read.
  ''' </summary>
  Private Function OBLEREXCentroSudNew_FillDataTabeleCodArtCassa(ByVal FullFileName As String) As DataTable
    Dim dt As New DataTable
    dt.Columns.Add("CodArtForn", GetType(String))
    dt.Columns.Add("CodArtCassa", GetType(String))
    dt.PrimaryKey = New DataColumn() {dt.Columns("CodArtCassa")}

    Using sr As New StreamReader(FullFileName)
      Do
        Dim sRec As String = sr.ReadLine
        ' End of file returns the finished table, and the Using block still disposes the reader.
        If sRec Is Nothing Then Return dt
        If sRec.StartsWith("E").Equals(False) Then Continue Do

        Dim sCodArtForn As String = sRec.Substring(1, 13)
        ' Slots are read at positions 14, 28, 42 and so on, up to the end of the record.
        For I As Integer = 14 To sRec.Length - 1 Step 14
          ' Leading zeros are stripped after trimming. Example: "00000080012345" becomes
          ' "80012345".
          Dim sCodArtCassa As String = sRec.Substring(I, 14).Trim.TrimStart("0"c)

          ' Codes of 10 or 11 digits get one zero back, giving 11 or 12 digits. Example:
          ' "12345678901" becomes "012345678901".
          If sCodArtCassa.Length = 10 OrElse sCodArtCassa.Length = 11 Then
            sCodArtCassa = "0" & sCodArtCassa
          End If

          ' Codes that do not start with "2" must pass the UPC/EAN check or they are discarded.
          If sCodArtCassa.StartsWith("2").Equals(False) AndAlso eBarCode.IsUpcEanOK(sCodArtCassa).Equals(False) Then
            sCodArtCassa = String.Empty
          End If

          ' A 13-digit code starting with "2" is kept only when its last six digits are zeros, and
          ' then it is cut to its first seven characters. Example: "2123456000000" becomes
          ' "2123456", while "2123456012345" is dropped. Other lengths must pass the UPC/EAN
          ' check.
          If sCodArtCassa.StartsWith("2") Then
            If sCodArtCassa.Length = 13 Then
              sCodArtCassa = If(sCodArtCassa.EndsWith("000000"), sCodArtCassa.Substring(0, 7), String.Empty)
            ElseIf eBarCode.IsUpcEanOK(sCodArtCassa).Equals(False) Then
              sCodArtCassa = String.Empty
            End If
          End If

          ' Slots emptied by the checks above add nothing to the table.
          If String.IsNullOrWhiteSpace(sCodArtCassa) Then Continue For

          Dim itm As DataRow = dt.Rows.Find(sCodArtCassa)
          If itm Is Nothing Then
            dt.Rows.Add(sCodArtForn, sCodArtCassa)
          Else
            itm.Item("CodArtForn") = sCodArtForn
          End If
        Next
      Loop
    End Using

    Return dt
  End Function

  ''' <summary>
  ''' For each "A" record it finds or creates the article, then records its till codes, its cluster
  ''' sale price, its link to the _intIDFornCeDi supplier and a list price. Missing files are
  ''' ignored.
  ''' </summary>
  Private Sub OBLEREXCentroSudNew_Articoli(ByVal FullFileName As String, ByVal IDClusterPrezzi As Integer)
    If File.Exists(FullFileName).Equals(False) Then Exit Sub

    Log.WriteLog(Log.LevelType.Info, Log.LoggerType.FileLog, "Inizio importazione anagrafica articoli OBLEREX")
    Log.WriteLog(Log.LevelType.Info, Log.LoggerType.FileLog, String.Format("Elaborazione File {0}", FullFileName))

    ' The table comes from the same file and goes into the shared field, so the till codes of
    ' every record are known before the "A" lines are read.
    _dtCodiciCassa = OBLEREXCentroSudNew_FillDataTabeleCodArtCassa(FullFileName)

    ' These objects are reused across records; each is reset with SetDefault or replaced by
    ' GetItem before use.
    Dim itmArt As New Articoli.Articolo
    Dim OldArt As New Articoli.Articolo
    Dim itmArtCodCassa As New ArtCodiciCassa.ArtCodiceCassa
    Dim itmArtPVCluster As New ArtPrezziVendCluster.ArtPrezzoVendCluster
    Dim itmArticoloForn As New ArticoliForn.ArticoloForn
    Dim itmArtFornPrezziListino As New ArtFornPrezziListino.ArtFornPrezzoListino

    Using sr As New StreamReader(FullFileName)
      Do
        Dim sRec As String = sr.ReadLine
        If sRec Is Nothing Then Exit Do
        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.FileLog, String.Format("Elaborazione Record: {0}", sRec))
        ' Only "A" lines are article records; "E" lines were already read by the table builder.
        If Not sRec.Substring(0, 1) = "A" Then Continue Do

        Dim sCodArtForn As String = sRec.Substring(1, 13).Trim
        itmArt.SetDefault()
        ' -1 means no article is yet linked to this supplier code for the _intIDFornCeDi supplier.
        itmArt.ID = _ArticoliForn.GetItemIDArt(_intIDFornCeDi, sCodArtForn)

        If itmArt.ID = -1 Then
          'Provo a verificare se l'articolo è stato già importato dal presidio automatico del settimo aggiornamento.
          'In caso positivo aggancio il fornitore senza aggiornare la descrizione.
          Dim rowsCodCassa As DataRow() = _dtCodiciCassa.Select(String.Format("CodArtForn = '{0}'", sCodArtForn.Replace("'", "''")))
          ' The first till code of this supplier code that already belongs to an article decides
          ' the article ID.
          For j As Integer = 0 To rowsCodCassa.Length - 1
            Dim sCodArtCassa As String = rowsCodCassa(j).Item("CodArtCassa").ToString.Trim
            itmArt.ID = _ArtCodiciCassa.GetItemIDArt(sCodArtCassa)
            If Not itmArt.ID = -1 Then Exit For
          Next
        End If

        ' A new article starts in DaValorizzare state, with the default standard and offer label
        ' layouts and one label of each kind.
        If itmArt.ID = -1 Then
          itmArt.CodStato = Base.Enumerati.Articolo_CodStato.DaValorizzare
          itmArt.IDLayoutEtichettaStandard = _intIDLayoutEtichettaStandard
          itmArt.NumEtichetteStandard = 1
          itmArt.IDLayoutEtichettaOfferta = _intIDLayoutEtichettaOfferta
          itmArt.NumEtichetteOfferta = 1
        Else
          itmArt = _Articoli.GetItem(itmArt.ID)
        End If
        OldArt = itmArt

        ' An existing article keeps its description unless _UsaDescrArtCeDi is set. The
        ' description is characters 14-43, and the short description is its first 25 characters.
        If _UsaDescrArtCeDi OrElse itmArt.ID = -1 Then
          itmArt.Descrizione = sRec.Substring(14, 30).Trim
          itmArt.DescrBreve = If(itmArt.Descrizione.Length > 25, itmArt.Descrizione.Substring(0, 25), itmArt.Descrizione)
        End If

        ' Characters 158-159 equal to "KG" make it sold by weight; any other value makes it sold
        ' by the piece.
        Select Case sRec.Substring(158, 2)
          Case "KG"
            itmArt.CodTipoVendArt = Base.Enumerati.Articolo_TipoVend.aPeso
          Case Else
            itmArt.CodTipoVendArt = Base.Enumerati.Articolo_TipoVend.aPezzo
        End Select

        ' The VAT rate comes from characters 318-319, so "22" gives 22. If parsing fails, the
        ' default rate is used. If the rate is unknown to _AliquoteIVA, both the rate and its ID
        ' go back to the defaults, so the two stay consistent.
        If Not Decimal.TryParse(sRec.Substring(318, 2), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, itmArt.AliquotaIVA) Then
          itmArt.AliquotaIVA = _decAliquotaIVADefault
        End If
        itmArt.IDAliquotaIVA = _AliquoteIVA.GetItemID(itmArt.AliquotaIVA)
        If itmArt.IDAliquotaIVA = -1 Then
          itmArt.AliquotaIVA = _decAliquotaIVADefault
          itmArt.IDAliquotaIVA = _intIDAliquotaIVADefault
        End If

        itmArt.IDUnitaMisuraConf = _intIDUnitaMisuraPZ
        itmArt.QtaConf = System.Decimal.One

        ' With _UsaRepCassaCeDi set, the till department comes from characters 64-66;
        ' Integer.Parse throws on non-numeric text there. With it off, existing articles keep
        ' their department and new ones get the default.
        If _UsaRepCassaCeDi Then
          itmArt.IDRepartoCassa = _RepartiCassa.GetItemID(Integer.Parse(sRec.Substring(64, 3)), True)
        ElseIf itmArt.ID = -1 Then
          itmArt.IDRepartoCassa = _intIDRepCassaDefault
        End If

        If itmArt.ID = -1 Then
          _Articoli.AddItem(itmArt)
        Else
          _Articoli.UpdItem(itmArt)
          ' Only articles not in DaValorizzare or ToDel state are checked for label work. Label
          ' queue flags are also set only when the last till sale is on or after
          ' _dtaSbarramentoEtichette.
          If Not itmArt.CodStato = Base.Enumerati.Articolo_CodStato.DaValorizzare AndAlso Not itmArt.CodStato = Base.Enumerati.Articolo_CodStato.ToDel Then
            If Not itmArt.DescrBreve = OldArt.DescrBreve OrElse Not itmArt.IDAliquotaIVA = OldArt.IDAliquotaIVA OrElse Not itmArt.IDRepartoCassa = OldArt.IDRepartoCassa Then
              _Articoli.SetArtStatus(itmArt.ID, Base.Enumerati.Articolo_CodStato.DaEtichettare)
            End If

            If itmArt.DataUltimaVenditaCasse >= _dtaSbarramentoEtichette Then
              If Not itmArt.Descrizione = OldArt.Descrizione OrElse Not itmArt.IDUnitaMisuraConf = OldArt.IDUnitaMisuraConf OrElse Not itmArt.QtaConf = OldArt.QtaConf Then
                _ArtEtichetteCodaStampa.SetFlagEtichettaScaffale(itmArt.ID, 0, False, False, Not itmArt.Descrizione = OldArt.Descrizione, Not itmArt.IDUnitaMisuraConf = OldArt.IDUnitaMisuraConf OrElse Not itmArt.QtaConf = OldArt.QtaConf)
              End If
            End If
          End If
        End If

        'Carico eventuali codici a barre nella tabella ARTCODICIBARRE
        Dim Rows() As DataRow = _dtCodiciCassa.Select(String.Format("CodArtForn = '{0}'", sCodArtForn.Replace("'", "''")))
        ' A till code not yet stored is added for this article with state Errati. A code already
        ' owned by another article moves here, with state OK, only when _SpostaCodiciCassa is set.
        For jj As Integer = 0 To Rows.Length - 1
          Dim sCodArtCassa As String = Rows(jj).Item("CodArtCassa").ToString.Trim
          itmArtCodCassa.SetDefault()
          itmArtCodCassa.ID = _ArtCodiciCassa.GetItemID(sCodArtCassa)
          If itmArtCodCassa.ID = -1 Then
            itmArtCodCassa.IDArt = itmArt.ID
            itmArtCodCassa.Codice = sCodArtCassa
            itmArtCodCassa.CodTipo = _ArtCodiciCassa.GetTipoArtCodiceCassa(sCodArtCassa)
            itmArtCodCassa.CodStato = Base.Enumerati.ArtCodiceCassa_Stato.Errati
            _ArtCodiciCassa.AddItem(itmArtCodCassa)
          Else
            itmArtCodCassa = _ArtCodiciCassa.GetItem(itmArtCodCassa.ID)
            If Not itmArtCodCassa.IDArt = itmArt.ID AndAlso _SpostaCodiciCassa Then
              itmArtCodCassa.IDArt = itmArt.ID
              itmArtCodCassa.CodStato = Base.Enumerati.ArtCodiceCassa_Stato.OK
              _ArtCodiciCassa.UpdItem(itmArtCodCassa)
            End If
          End If
        Next

        'Carico il prezzo vendita di tipo nazionale sulla tabella ARTPREZZIVEND e se non presente su ARTPREZZIVENDSTORICO
        Dim decPrezzoVendIvato As Decimal = Decimal.Parse(sRec.Substring(126, 10), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture) / 1000
        If Not decPrezzoVendIvato = 0 Then
          itmArtPVCluster.IDArt = itmArt.ID
          itmArtPVCluster.IDClusterPrezzi = IDClusterPrezzi
          ' The row is fetched by article and cluster. A PrezzoVendIvato of 0 is treated as having
          ' no price yet.
          itmArtPVCluster = _ArtPrezziVendCluster.GetItem(itmArtPVCluster.IDArt, itmArtPVCluster.IDClusterPrezzi)
          ' A first price becomes both the current and the suggested price, marked Ceduta, and a
          ' shelf label is queued.
          If itmArtPVCluster.PrezzoVendIvato = 0 Then
            itmArtPVCluster.PrezzoVendIvato = decPrezzoVendIvato
            itmArtPVCluster.PrezzoVend = MenoIVA(decPrezzoVendIvato, itmArtPVCluster.AliquotaIVA)
            itmArtPVCluster.PrezzoVendConsigliato = decPrezzoVendIvato
            itmArtPVCluster.PrezzoVendConsigliatoData = Now.Date
            itmArtPVCluster.PrezzoVendConsigliatoCodApplicazione = ArtPrezziVendCluster.PrezzoVendConsigliatoCodApplicazione.Ceduta
            _ArtPrezziVendCluster.AddItem(itmArtPVCluster)
            _ArtEtichetteCodaStampa.SetFlagEtichettaScaffale(itmArtPVCluster.IDArt, 0, False, False, False, False, False, True)
          ElseIf _UsaPrzVendCons AndAlso Not itmArtPVCluster.PrezzoVendIvato = decPrezzoVendIvato Then
            Dim bIsMin As Boolean = (itmArtPVCluster.PrezzoVendIvato > decPrezzoVendIvato)
            Dim bIsMax As Boolean = (itmArtPVCluster.PrezzoVendIvato < decPrezzoVendIvato)

            itmArtPVCluster.PrezzoVendIvato = decPrezzoVendIvato
            itmArtPVCluster.PrezzoVend = MenoIVA(decPrezzoVendIvato, itmArtPVCluster.AliquotaIVA)
            itmArtPVCluster.PrezzoVendConsigliato = decPrezzoVendIvato
            itmArtPVCluster.PrezzoVendConsigliatoData = Now.Date
            itmArtPVCluster.PrezzoVendConsigliatoCodApplicazione = ArtPrezziVendCluster.PrezzoVendConsigliatoCodApplicazione.Ceduta
            _ArtEtichetteCodaStampa.SetFlagEtichettaScaffale(itmArtPVCluster.IDArt, 0, False, False, False, False, bIsMin, bIsMax)
            _ArtPrezziVendCluster.AddItem(itmArtPVCluster)
          ElseIf itmArtPVCluster.PrezzoVendConsigliatoData < Now.Date AndAlso Not itmArtPVCluster.PrezzoVendConsigliato = decPrezzoVendIvato Then
            itmArtPVCluster.PrezzoVendConsigliato = decPrezzoVendIvato
            itmArtPVCluster.PrezzoVendConsigliatoData = Now.Date
            itmArtPVCluster.PrezzoVendConsigliatoCodApplicazione = ArtPrezziVendCluster.PrezzoVendConsigliatoCodApplicazione.DaApplicare
            _ArtPrezziVendCluster.AddItem(itmArtPVCluster)
          End If
        End If

        'Se esiste già l'associazione tra il prodotto e questo fornitore, non faccio nulla
        itmArticoloForn.SetDefault()
        ' The supplier link is created only when absent. Pieces per carton come from characters
        ' 194-196, falling back to 1 when they are not an integer.
        itmArticoloForn.ID = _ArticoliForn.GetItemID(_intIDFornCeDi, sCodArtForn)
        If itmArticoloForn.ID = -1 Then
          itmArticoloForn.IDFornitore = _intIDFornCeDi
          itmArticoloForn.CodArtForn = sCodArtForn
          itmArticoloForn.IDArt = itmArt.ID
          If Not Integer.TryParse(sRec.Substring(194, 3), itmArticoloForn.PezziCartone) Then
            itmArticoloForn.PezziCartone = 1
          End If
          _ArticoliForn.AddItem(itmArticoloForn)
        End If

        itmArtFornPrezziListino.SetDefault()
        itmArtFornPrezziListino.IDArtForn = itmArticoloForn.ID
        itmArtFornPrezziListino.IDClusterPrezzi = IDClusterPrezzi
        ' The start date is characters 206-211 as yyMMdd. The end date is characters 112-117,
        ' where "000000" means no end and becomes 1900-01-01.
        itmArtFornPrezziListino.DataInizioValidita = Date.ParseExact(sRec.Substring(206, 6), "yyMMdd", Globalization.CultureInfo.InvariantCulture)
        Dim sDataFine As String = sRec.Substring(112, 6)
        itmArtFornPrezziListino.DataFineValidita = If(sDataFine = "000000", New Date(1900, 1, 1), Date.ParseExact(sDataFine, "yyMMdd", Globalization.CultureInfo.InvariantCulture))
        ' No end date makes the row Inserimento; any real end date makes it Promo.
        itmArtFornPrezziListino.Tipo = If(itmArtFornPrezziListino.DataFineValidita = New Date(1900, 1, 1), Base.Enumerati.ArtFornPrezzoListino_Tipo.Inserimento, Base.Enumerati.ArtFornPrezzoListino_Tipo.Promo)
        ' Rows are matched on supplier article, cluster, type and both dates. Only a missing row
        ' is inserted, with its price from characters 184-193 in thousandths, so an existing row
        ' keeps its price.
        itmArtFornPrezziListino.ID = _ArtFornPrezziListino.GetItemID(itmArtFornPrezziListino.IDArtForn, itmArtFornPrezziListino.IDClusterPrezzi, itmArtFornPrezziListino.Tipo, itmArtFornPrezziListino.DataInizioValidita, itmArtFornPrezziListino.DataFineValidita)
        If itmArtFornPrezziListino.ID = -1 Then
          itmArtFornPrezziListino.Prezzo = Decimal.Parse(sRec.Substring(184, 10), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture) / 1000
          _ArtFornPrezziListino.AddItem(itmArtFornPrezziListino)
        End If
      Loop
    End Using

    ' The backup happens after the Using block, once the reader has been disposed.
    Call New SevenZipCompress().BackupFile(FullFileName, True)

    Log.WriteLog(Log.LevelType.Info, Log.LoggerType.FileLog, "Fine importazione anagrafica articoli OBLEREX")
  End Sub

  ''' <summary>
  ''' Per cluster folder, each NOR*.TXT file is imported under that cluster's ID. Unlike
  ''' GrandiMagazziniTalsano, this does not reload _IDsPVClusterPrezzi.
  ''' </summary>
  Private Sub OBLEREXCentroSudNew_Articoli()
    Dim collIDClusterPrezzi As Collections.ObjectModel.Collection(Of Integer) = _ClusterPrezzi.GetItemIDs()
    Dim isMonoCluster As Boolean = collIDClusterPrezzi.Count = 1

    Log.WriteLog(Log.LevelType.Info, Log.LoggerType.FileLog, If(isMonoCluster, "Elaborazione flussi mono Cluster Prezzi", "Elaborazione flussi multi Cluster Prezzi"))

    For ii As Integer = 0 To collIDClusterPrezzi.Count - 1
      Dim itmClusterPrezzi As Anag.ClusterPrezzi.ClusterPrezzi = _ClusterPrezzi.GetItem(collIDClusterPrezzi(ii))

      Log.WriteLog(Log.LevelType.Info, Log.LoggerType.FileLog, String.Format("Importazione flussi cluster ID: {0} Codice: {1}", itmClusterPrezzi.ID, itmClusterPrezzi.Codice))

      _PathFileFlussi = If(isMonoCluster, _RootPathFileFlussi, Path.Combine(_RootPathFileFlussi, String.Format("C{0}", itmClusterPrezzi.Codice.PadLeft(3, "0"c))))

      If IO.Directory.Exists(_PathFileFlussi) = False Then
        IO.Directory.CreateDirectory(_PathFileFlussi)
      End If

      Log.WriteLog(Log.LevelType.Info, Log.LoggerType.FileLog, String.Format("Path flussi {0}", _PathFileFlussi))

      For Each itmFilePuntoVendita As String In FileIO.FileSystem.GetFiles(PathFileFlussi, FileIO.SearchOption.SearchTopLevelOnly, "NOR*.TXT")
        OBLEREXCentroSudNew_Articoli(itmFilePuntoVendita, itmClusterPrezzi.ID)
      Next
    Next

  End Sub

  ''' <summary>
  ''' Each line yields an offer code and dates, reuses or creates the offer header, then inserts,
  ''' updates or deletes the article's detail row. A failing line is logged and the next line is
  ''' read.
  ''' </summary>
  Private Sub OBLEREXCentroSudNew_Offerte(ByVal FullFileName As String)

    Dim sCurrentRow As String = Nothing

    Dim sCodOfferta As String
    Dim dDataInizio As Date
    Dim dDataFine As Date
    Dim sSQL As String
    Dim bToSave As Boolean

    Dim itmOffertaTestata As New OfferteTestata.OffertaTestata
    Dim itmOffertaDettaglio As New OfferteDettaglio.OffertaDettaglio

    itmOffertaTestata.SetDefault()

    Log.WriteLog(Log.LevelType.Info, Log.LoggerType.FileLog, String.Format("Inizio importazione file '{0}'.", FullFileName))
    Using sr As New StreamReader(FullFileName)
      Do
        Try
          sCurrentRow = sr.ReadLine

          If sCurrentRow Is Nothing Then Exit Do

          Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.FileLog, String.Concat("Elaborazione Record:", sCurrentRow))

          ' The code is characters 90-92, "-", trimmed characters 18-21, then the 16 characters
          ' from 44, which hold both yyyyMMdd dates. So lines with another date range go to a
          ' different header.
          sCodOfferta = sCurrentRow.Substring(90, 3) & "-" & sCurrentRow.Substring(18, 4).Trim & sCurrentRow.Substring(44, 16)

          dDataInizio = Date.ParseExact(sCurrentRow.Substring(44, 8), "yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
          dDataFine = Date.ParseExact(sCurrentRow.Substring(52, 8), "yyyyMMdd", Globalization.CultureInfo.InvariantCulture)

          ' A new header covers every point of sale of the default cluster. Its description is
          ' characters 22-41 in upper case.
          If itmOffertaTestata.ID = -1 OrElse itmOffertaTestata.Codice <> sCodOfferta Then ' la testata dell'offerta è una sola per ogni file
            itmOffertaTestata.ID = _OfferteTestata.GetItemID(sCodOfferta)
            If itmOffertaTestata.ID = -1 Then
              itmOffertaTestata.SetDefault()
              itmOffertaTestata.Codice = sCodOfferta
              itmOffertaTestata.DataInizio = dDataInizio
              itmOffertaTestata.DataFine = dDataFine
              itmOffertaTestata.IDClusterPrezzi = _intIDClusterPrezziDefault

              sSQL = String.Format("{0} = {1}", "IDClusterPrezzi", _intIDClusterPrezziDefault)
              itmOffertaTestata.IDPVAttivazione = _PuntiVendita.GetItemIDs(sSQL)

              itmOffertaTestata.Descrizione = sCurrentRow.Substring(22, 20).ToUpper.Trim
              itmOffertaTestata.Nota = String.Empty
              _OfferteTestata.AddItem(itmOffertaTestata)
            Else
              itmOffertaTestata = _OfferteTestata.GetItem(itmOffertaTestata.ID)
            End If
          End If

          ' Lines for a header whose CodStato is not 0 are skipped.
          If itmOffertaTestata.CodStato <> 0 Then

            Log.WriteLog(Log.LevelType.Warning, Log.LoggerType.FileLog, String.Format("Stato Offerta NON CORRETTO Record NON elaborato: {0}", sCurrentRow))
            Continue Do
          End If

          itmOffertaDettaglio.SetDefault()

          ' The article is found through the supplier code in characters 5-17.
          itmOffertaDettaglio.IDEntitaAnag = _ArticoliForn.GetItemIDArt(_intIDFornCeDi, sCurrentRow.Substring(5, 13).Trim)


          If itmOffertaDettaglio.IDEntitaAnag = -1 Then
            Log.WriteLog(Log.LevelType.Error, Log.LoggerType.FileLog, String.Format("Articolo non identificato. Record scartato: {0}", sCurrentRow))
            Continue Do
          End If

          itmOffertaDettaglio.IDOffertaTestata = itmOffertaTestata.ID

          itmOffertaDettaglio.CodTipoEntitaAnag = OffertaDettaglio_CodTipoEntitaAnag.Art
          ' An existing detail for the same header and article is loaded, so it is updated rather
          ' than duplicated.
          itmOffertaDettaglio.ID = _OfferteDettaglio.GetItemID(itmOffertaDettaglio.IDOffertaTestata, itmOffertaDettaglio.CodTipoEntitaAnag, itmOffertaDettaglio.IDEntitaAnag)
          If Not itmOffertaDettaglio.ID = -1 Then
            itmOffertaDettaglio = _OfferteDettaglio.GetItem(itmOffertaDettaglio.ID)
          End If

          ' "0" inserts or updates the detail, "1" deletes it, and any other first character
          ' leaves it alone.
          If sCurrentRow.Substring(0, 1).Equals("0") Then

            ' in alcuni casi serve distinguere il Tipo per differenziare l'offerta 
            Dim sTipo As String = sCurrentRow.Substring(42, 2)

            Select Case sTipo
              ' Characters 83-84 give the pieces needed, and the reward is that number minus
              ' characters 85-86. Example: "03" and "02" give 3 pieces and a reward of 1. The
              ' price is characters 60-68 in hundredths, so "000000199" gives 1.99.
              Case "01"
                itmOffertaDettaglio.CodTipo = OffertaDettaglio_Tipo.YPaghL_XOmaggioS_INVW_RCOM
                itmOffertaDettaglio.CodTipoValAtt = OffertaDettaglio_CodTipoValoreAttivazione.NumeroPezzi
                itmOffertaDettaglio.ValAtt = Decimal.Parse(sCurrentRow.Substring(83, 2))

                itmOffertaDettaglio.ValAttStep = itmOffertaDettaglio.ValAtt

                itmOffertaDettaglio.ValRicompensa = itmOffertaDettaglio.ValAtt - Decimal.Parse(sCurrentRow.Substring(85, 2))
                itmOffertaDettaglio.PrezzoVend = Decimal.Parse(sCurrentRow.Substring(60, 9)) / 100
                bToSave = True

              Case "02"
                ' The per-piece cashback is characters 78-82 in hundredths; type "04" reads it
                ' from characters 69-77 instead.
                itmOffertaDettaglio.CodTipo = OffertaDettaglio_Tipo.CashBack
                itmOffertaDettaglio.CodTipoValAtt = OffertaDettaglio_CodTipoValoreAttivazione.NumeroPezzi
                itmOffertaDettaglio.ValAtt = 1
                itmOffertaDettaglio.ValAttStep = 1
                itmOffertaDettaglio.ValRicompensa = Decimal.Parse(sCurrentRow.Substring(78, 5)) / 100
                itmOffertaDettaglio.PrezzoVend = Decimal.Parse(sCurrentRow.Substring(60, 9)) / 100
                bToSave = True

              Case "03"
                ' For the Omaggio type the price field becomes the reward and the sale price is
                ' zero.
                itmOffertaDettaglio.CodTipo = OffertaDettaglio_Tipo.Omaggio
                itmOffertaDettaglio.CodTipoValAtt = OffertaDettaglio_CodTipoValoreAttivazione.NumeroPezzi
                itmOffertaDettaglio.ValAtt = 1
                itmOffertaDettaglio.ValAttStep = 1
                itmOffertaDettaglio.ValRicompensa = Decimal.Parse(sCurrentRow.Substring(60, 9)) / 100
                itmOffertaDettaglio.PrezzoVend = 0
                bToSave = True

              Case "04"
                itmOffertaDettaglio.CodTipo = OffertaDettaglio_Tipo.CashBack
                itmOffertaDettaglio.CodTipoValAtt = OffertaDettaglio_CodTipoValoreAttivazione.NumeroPezzi
                itmOffertaDettaglio.ValAtt = 1
                itmOffertaDettaglio.ValAttStep = 1
                itmOffertaDettaglio.ValRicompensa = Decimal.Parse(sCurrentRow.Substring(69, 9)) / 100
                itmOffertaDettaglio.PrezzoVend = Decimal.Parse(sCurrentRow.Substring(60, 9)) / 100
                bToSave = True

              Case Else
                Log.WriteLog(Log.LevelType.Error, Log.LoggerType.FileLog, String.Concat("Tipo offerta NON gestito:", sCurrentRow))
                bToSave = False
            End Select

            ' These are set for every type, but the detail is stored only when bToSave is true.
            itmOffertaDettaglio.CodStato = OffertaDettaglio_CodStato.DaImportare
            itmOffertaDettaglio.SogliaAtt = 0
            itmOffertaDettaglio.SogliaSubtotale = 0

            If bToSave Then
              If itmOffertaDettaglio.ID = -1 Then
                _OfferteDettaglio.AddItem(itmOffertaDettaglio)
              Else
                _OfferteDettaglio.UpdItem(itmOffertaDettaglio)
              End If
            End If

          ElseIf sCurrentRow.Substring(0, 1).Equals("1") Then
            ' Cancellazione
            _OfferteDettaglio.DelItem(itmOffertaDettaglio)
          End If
        Catch ex As Exception
          ' sCurrentRow still holds the failing line; the exception goes to the event log and
          ' reading continues.
          Log.WriteLog(Log.LevelType.Error, Log.LoggerType.FileLog, String.Format("Errore Elaborazione Record: {0}", sCurrentRow))
          Log.WriteLog(Log.LevelType.Error, Log.LoggerType.EventLog, Nothing, ex)
        End Try
      Loop
    End Using

    ' Runs after the reader is disposed, whatever individual lines failed.
    Call New SevenZipCompress().BackupFile(FullFileName, True)

    Log.WriteLog(Log.LevelType.Info, Log.LoggerType.FileLog, String.Format("Fine importazione file '{0}'.", FullFileName))

  End Sub

  ''' <summary>
  ''' OFFCED files run first, then GAZZETTA, then PROMO, all in whatever folder _PathFileFlussi was
  ''' last set to.
  ''' </summary>
  Private Sub OBLEREXCentroSudNew_Offerte()
    Log.WriteLog(Log.LevelType.Info, Log.LoggerType.FileLog, "Inizio importazione Offerte.")

    For Each sFullFileName As String In Directory.GetFiles(_PathFileFlussi, "OFFCED*.TXT")
      OBLEREXCentroSudNew_Offerte(sFullFileName)
    Next
    For Each sFullFileName As String In Directory.GetFiles(_PathFileFlussi, "GAZZETTA*.TXT")
      OBLEREXCentroSudNew_Offerte(sFullFileName)
    Next
    For Each sFullFileName As String In Directory.GetFiles(_PathFileFlussi, "PROMO*.TXT")
      OBLEREXCentroSudNew_Offerte(sFullFileName)
    Next

    Log.WriteLog(Log.LevelType.Info, Log.LoggerType.FileLog, "Fine importazione Offerte.")

  End Sub

#End Region

End Class
