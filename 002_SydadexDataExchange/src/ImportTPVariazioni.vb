' Imports a text file of variations into the database, one fixed-format record per line. The
' public Execute scans the root folder for matching files and hands each one to the private
' Execute. That method logs the flow and sends every line, by its two-character record type, to an
' import routine inherited from ImportTracciatiBase. It then archives the file. The constructor
' must run first because InitCollections loads the collections, such as _PuntiVendita, that the
' record handlers use. A failing record is logged and skipped, and the rest of the file is still
' imported.
Imports Sydadex.Anag
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports Sydadex.Settings
Imports Sydadex.Shared

''' <summary>
''' Gestisce l'importazione dei TPVariazioni
''' </summary>
Public Class ImportTPVariazioni
    Inherits ImportTracciatiBase

    ''' <summary>
    ''' Connection parameters passed to InitCollections and to LogFlussi for the flow log.
    ''' </summary>
    Private ReadOnly _DBParams As DBParams
    ''' <summary>
    ''' Folder scanned for input files; it is created on demand if missing.
    ''' </summary>
    Private ReadOnly _strPathRoot As String

    ''' <summary>
    ''' Processes one file end to end and is called once for each file found by the public Execute.
    ''' </summary>
    Private Sub Execute(TPVariazioniFullFileName As String)
        Log.WriteLog(Log.LevelType.Info, , "Inizio importazione file '" & TPVariazioniFullFileName & "'")

        Dim log_flusso As LogFlussi.LogFlusso
        ' The flow log entry is written before any record is read, so the file is logged even if
        ' every one of its records fails.
        Using LogFlusso = New LogFlussi(_DBParams)
            log_flusso.IDPV = -1 'Non valorizzato. Valore real time x visualizzare a quale negozio si riferisce questo flusso
            log_flusso.CodTipo = LogFlussi.Tipo.ImportTPVariazioni
            log_flusso.Data = Now()
            ' DataFlusso takes the time the file was last written, while Data takes the time the
            ' import ran.
            log_flusso.DataFlusso = New IO.FileInfo(TPVariazioniFullFileName).LastWriteTime
            LogFlusso.AddItem(log_flusso)
        End Using

        ' The point of sale is fetched once per file, and its ID and price cluster are passed to
        ' the handlers for articles, supplier articles, offers and coupons.
        Dim objPV As PuntiVendita.PuntoVendita = _PuntiVendita.GetItem(_PuntiVendita.GetItemID)

        Dim sLinea As String = String.Empty

        'Lettura file con StreamReader
        Using srFile As New IO.StreamReader(TPVariazioniFullFileName, System.Text.Encoding.UTF8)
            While True
                Try
                    'Legge una linea x volta
                    sLinea = srFile.ReadLine()

                    ' ReadLine returns Nothing only at end of file, which is the loop's only exit.
                    If sLinea Is Nothing Then Exit While

                    ' The first two characters are converted to the numeric TipoRecord value, so a
                    ' line starting with "45" maps to 45. A line shorter than two characters, or
                    ' one with a non-numeric prefix, throws and is handled by the Catch below.
                    ' Codes with no matching Case are ignored silently.
                    Select Case CType(sLinea.Substring(0, 2), TipoRecord)
                        Case TipoRecord.Articolo
                            ImportArt(sLinea, objPV.IDClusterPrezzi, False)

                        Case TipoRecord.CodiceCassa '«14 –> Codice LI
                            ImportCodArtCassa(sLinea, False)
                        Case TipoRecord.ArticoloFornitore '«20 –> Anagrafica Articolo fornitore
                            ImportArtForn(objPV.ID, sLinea, False)
                        Case TipoRecord.CodiceBilancia
                            ImportCodArtBilancia(sLinea)
                        Case TipoRecord.DiBaVend
                            ImportDiBaVend(sLinea)

                        Case TipoRecord.ArtHoReCa '«40 –> HoReCa
                            ImportArtHoReCa(sLinea)
                        Case TipoRecord.ArtHoReCaArtComposto '«HoReCa Articolo Composto 
                            ImportArtHoReCaArtComposto(sLinea)

                        Case TipoRecord.OffertaTestata '«45 –> Offerte  Offerte testata
                            ImportOffTestata(sLinea, objPV.ID, objPV.IDClusterPrezzi)
                        Case TipoRecord.OffertaDettaglio 'Offerte  Offerte dettaglio "anche
                            ImportOffDettaglio(sLinea)

                        Case TipoRecord.RepartoCassa '«55 –> Reparto Cassa
                            ImportRepCassa(sLinea)
                        Case TipoRecord.Provenienza '«57 - Provenienza
                            ImportProvenienza(sLinea)

                        Case TipoRecord.Composizione '«59 –  Composizione
                            ImportComposizione(sLinea)
                        Case TipoRecord.GruppoArticoli '«60 –  Gruppo Articolo  
                            ImportGrpArt(sLinea)
                        Case TipoRecord.Categoria '«62 –  Categoria
                            ImportCategoria(sLinea)
                        Case TipoRecord.Classe '«63 –  Classe
                            ImportClasse(sLinea)

                        Case TipoRecord.SottoClasse
                            ImportSottoClasse(sLinea)

                        Case TipoRecord.Produttore '«65 – Produttore
                            ImportProduttore(sLinea)
                        Case TipoRecord.Fornitore '«69 –  Fornitore
                            ImportForn(sLinea)
                        Case TipoRecord.LayoutEtichette '«82 – Layout Etichette
                            ImportLayoutEtichetta(sLinea)
                        Case TipoRecord.ArtFornPrzListino '85
                            ImportArtFornPrzListino(sLinea)

                        Case TipoRecord.Coupon
                            ImportCoupon(sLinea, objPV.ID)
                        Case TipoRecord.CouponMsgScontrino
                            ImportCouponMsgScontrino(sLinea)
                        Case TipoRecord.CouponSogliaSpesa
                            ImportCouponSogliaSpesa(sLinea)
                        Case TipoRecord.CouponValBenegicio
                            ImportCouponValBeneficio(sLinea)
                        Case TipoRecord.CouponArt
                            ImportCouponArt(sLinea)
                        Case TipoRecord.CouponRepCassa
                            ImportCouponRepCassa(sLinea)
                        Case TipoRecord.CouponCatTessFid
                            ImportCouponCatTessFid(sLinea)

                        Case TipoRecord.OperazioneCentralizzazione
                            EseguiOperazioneCentralizzazione(sLinea)

                        Case TipoRecord.HoReCaCentroPreparazione
                            ImportHoReCaCentroPrep(sLinea)
                        Case TipoRecord.HoReCaReparto
                            ImportHoReCaRep(sLinea)

                        Case TipoRecord.ClienteFatt
                            ImportClienteFatt(sLinea)

                        ' Record types from here down are recognised but skipped without any
                        ' processing.
                        Case TipoRecord.InfoECommerce

                        Case TipoRecord.ImgECommerce

                        Case TipoRecord.ArtPrezziVendCluster

                        Case TipoRecord.ArtPrezziVendClusterDett

                        Case TipoRecord.ClusterPrezzi

                        Case TipoRecord.ArtHoReCaProd_Materiale

                        Case TipoRecord.ArtHoReCaStatus

                        Case TipoRecord.ArtHoReCaArtComposto_Bozze

                        Case TipoRecord.ArtCaratt

                        Case TipoRecord.LayoutMappaCoupon

                        Case TipoRecord.Ricettario

                        Case TipoRecord.DCF

                        Case TipoRecord.ListinoQPE

                    End Select
                Catch ex As Exception
                    ' The raw line is logged before the exception so the failing record can be
                    ' located in the file; the loop then continues with the next line.
                    Log.WriteLog(Log.LevelType.Error, , "Errore Elaborazione Record: " & sLinea)
                    Log.WriteLog(Log.LevelType.Error, Log.LoggerType.Exception, , ex)
                End Try
            End While
        End Using

        Dim objZipFile As New SevenZipCompress()
        ' Runs after the reader has been disposed, so the file is no longer held open when it is
        ' backed up.
        objZipFile.BackupFile(TPVariazioniFullFileName, True)

        Log.WriteLog(Log.LevelType.Info, , "Fine importazione TPVariazioni.")
    End Sub

    ''' <summary>
    ''' Entry point that scans only the top level of the root folder for TPVariazioni*.txt and
    ''' imports each match in turn; an empty folder means nothing is imported.
    ''' </summary>
    Public Sub Execute()
        Dim rFiles As ObjectModel.ReadOnlyCollection(Of String)

        ' Creating the folder up front keeps GetFiles from failing on a missing path.
        If Not IO.Directory.Exists(_strPathRoot) Then
            IO.Directory.CreateDirectory(_strPathRoot)
        End If

        'Selezione singolo file
        rFiles = FileIO.FileSystem.GetFiles(
            _strPathRoot, FileIO.SearchOption.SearchTopLevelOnly, "TPVariazioni*.txt")

        'Scansione e processamento su tutti i file trovati
        For Each strFile In rFiles
            Execute(strFile)
        Next
    End Sub

    ''' <summary>
    ''' Fields are set before InitCollections so that it receives the connection parameters.
    ''' </summary>
    Public Sub New(DBParams As DBParams, PathRoot As String)
        MyBase.New()
        _strPathRoot = PathRoot
        _DBParams = DBParams
        InitCollections(_DBParams)
    End Sub

End Class
