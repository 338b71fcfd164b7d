' Imports the text record files kept in each point of sale's folder and sends every line, by its
' two-digit record type, to the matching import routine of ImportTracciatiBase. The public Execute
' walks the points of sale picked by a filter and calls the private Execute for each one. SedePV
' chooses between TPDocSede and TPDocPV files, and it is also passed to the lot, purchase-document
' and transfer importers. While a file is read, the last article ID is kept so that till-code and
' supplier-article records belonging to another article queue a pair of IDs. Each queued pair is
' merged after the file is backed up.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Text
Imports Sydadex.Shared

Public Class TPDocPV_Import

    Inherits ImportTracciatiBase

#Region "Fields"
    ''' <summary>
    ''' Holds one subfolder per point of sale, named by its code padded to eight digits.
    ''' </summary>
    Private ReadOnly _strRootPath As String
#End Region

#Region "Private Methods"

    Private Sub Execute(PuntoVendita As Anag.PuntiVendita.PuntoVendita, SedePV As Boolean)

        ' Example: code "123" gives <root>\00000123. The folder is created when missing, so a new
        ' point yields an empty file list instead of an error.
        Dim PVPath As String = Path.Combine(_strRootPath, PuntoVendita.Codice.PadLeft(8, "0"c))

        If Not (Directory.Exists(PVPath)) Then
            Directory.CreateDirectory(PVPath)
        End If

        Dim TPDocFiles As ReadOnlyCollection(Of String) = FileIO.FileSystem.GetFiles(PVPath, FileIO.SearchOption.SearchTopLevelOnly, If(SedePV, "TPDocSede*.txt", "TPDocPV*.txt"))

        ' TmpIDArt carries the ID of the last article record across lines and across the files of
        ' one point of sale, and it is -1 before the first article record.
        Dim TmpIDArt As Integer = -1, TmpItemIDArtCodiceCassa As Integer, IDArt As Integer
        Dim IDArtACodiceCassa As Integer
        Dim TmpIDArtFornitore As Long

        ' Each entry is "articleID|otherID", queued when a till code or supplier article belongs
        ' to an article other than TmpIDArt.
        Dim arrImportEsegui As String() = {}

        ' Ciclo i file trovati
        For Each txtFile As String In TPDocFiles

            Using sr As New StreamReader(txtFile, Encoding.UTF8)
                Dim rec As String = sr.ReadLine()
                Do While rec IsNot Nothing

                    Try
                        ' Leading '?' characters (code 63) are removed one at a time, and a line
                        ' made only of them becomes empty and is skipped.
                        Do While Not String.IsNullOrEmpty(rec) AndAlso Asc(rec.Chars(0)) = 63
                            rec = rec.Substring(1)
                        Loop

                        If Not String.IsNullOrEmpty(rec) Then

                            ' The first two characters are parsed as the record type. A line
                            ' shorter than two characters, a non-numeric prefix or any importer
                            ' error throws into the Catch, so one bad line is logged and reading
                            ' goes on with the next. Types not listed are ignored.
                            Select Case CType(Short.Parse(rec.Substring(0, 2)), TipoRecord)

                                Case TipoRecord.Articolo
                                    ' Cleared first: a record that throws leaves no earlier
                                    ' article for the till codes that follow it.
                                    TmpIDArt = -1
                                    TmpIDArt = ImportArt(rec, PuntoVendita.IDClusterPrezzi, True)

                                Case TipoRecord.CodiceCassa
                                    ' When ImportCodArtCassa returns -1 nothing is queued.
                                    ' Otherwise the till code's owning article is compared with
                                    ' TmpIDArt: if the article record gave 120 and the till code
                                    ' belongs to 87, "120|87" is queued.
                                    IDArtACodiceCassa = ImportCodArtCassa(rec, True)
                                    If IDArtACodiceCassa <> -1 Then
                                        TmpItemIDArtCodiceCassa = _ArticoloCodiciCassa.GetItemIDArt(IDArtACodiceCassa)
                                        If Not TmpIDArt.Equals(TmpItemIDArtCodiceCassa) Then
                                            ReDim Preserve arrImportEsegui(arrImportEsegui.GetUpperBound(0) + 1)
                                            arrImportEsegui(arrImportEsegui.GetUpperBound(0)) =
                                                String.Concat(TmpIDArt, "|", TmpItemIDArtCodiceCassa)
                                        End If
                                    End If

                                Case TipoRecord.Fornitore
                                    ImportForn(rec)

                                Case TipoRecord.ArticoloFornitore
                                    TmpIDArtFornitore = ImportArtForn(PuntoVendita.ID, rec, True)
                                    If TmpIDArtFornitore <> -1 Then
                                        ' The supplier article's owning article goes into the same
                                        ' variable used for till codes, and the same pair rule
                                        ' applies.
                                        TmpItemIDArtCodiceCassa = _ArticoliFornitore.GetItemIDArt(TmpIDArtFornitore)
                                        If Not TmpIDArt.Equals(TmpItemIDArtCodiceCassa) Then
                                            ReDim Preserve arrImportEsegui(arrImportEsegui.GetUpperBound(0) + 1)
                                            arrImportEsegui(arrImportEsegui.GetUpperBound(0)) =
                                                String.Concat(TmpIDArt, "|", TmpItemIDArtCodiceCassa)
                                        End If
                                    End If

                                Case TipoRecord.LottoArticolo
                                    ImportLottoArticolo(rec, SedePV)

                                Case TipoRecord.ArtDateScadenza
                                    ImportArtDataScadenza(rec)

                                Case TipoRecord.Inventario
                                    ImportInventario(rec)

                                Case TipoRecord.ListaInventario
                                    ImportListaInventario(rec)

                                Case TipoRecord.ArtListaInventario
                                    ImportArticoloListaInventario(rec)

                                Case TipoRecord.ChiusuraSerale
                                    ImportChiusuraSerale(rec)

                                Case TipoRecord.RiepilogoIVACasse
                                    ImportRiepilogoIVACasse(rec)

                                Case TipoRecord.TestataScontrino
                                    ImportTestataScontrino(rec)

                                Case TipoRecord.DettaglioScontrino
                                    ImportDettaglioScontrino(rec)

                                    ' Documenti acquisto
                                Case TipoRecord.DocAcqTestata
                                    ImportDocAcqTestata(rec, SedePV)

                                Case TipoRecord.DocAcqRiga
                                    ImportDocAcqRiga(rec)

                                Case TipoRecord.DocVendTestata
                                    ImportDocVendTestata(rec)

                                Case TipoRecord.DocVendRiga
                                    ImportDocVendRiga(rec)

                                Case TipoRecord.DocVendRiepilogoIVA
                                    ImportDocVendRiepilogoIVA(rec)

                                Case TipoRecord.DocVendInfoFatturaPA
                                    ImportDocVendInfoFatturaPA(rec)

                                Case TipoRecord.ClienteFatt
                                    ImportClienteFatt(rec)

                                    ' Documenti di trasferimento merci - spostamento tra magazzini
                                Case TipoRecord.DocTrasfMerciTestata
                                    ImportDocTrasfMerciTestata(rec, SedePV)

                                Case TipoRecord.DocTrasfMerciRiga
                                    ImportDocTrasfMerciRiga(rec)

                            End Select

                        End If
                    Catch ex As Exception
                        ' The failing record and the message go to the console, and the full
                        ' exception goes to the log file.
                        Log.WriteLog(Log.LevelType.Error, Log.LoggerType.Console, String.Format("Errore elaborazione record: '{0}'", rec), Nothing, Nothing)
                        Log.WriteLog(Log.LevelType.Error, Log.LoggerType.Console, ex.Message, Nothing, Nothing)
                        Log.WriteLog(Log.LevelType.Error, Log.LoggerType.File, Nothing, ex, Nothing)
                    End Try

                    rec = sr.ReadLine()

                Loop
            End Using

            ' Backup runs after the reader is closed and before the merges, so the merges still
            ' run for a file whose lines all failed.
            Dim SevenzipCompress As New [Shared].SevenZipCompress()
            SevenzipCompress.BackupFile(txtFile, True)

            ' Verifico se ci sono combinazioni di id articoli da sostituire
            For Each strImportEsegui As String In arrImportEsegui

                Dim arrIDs As String() = strImportEsegui.Split("|"c)

                Dim IDArtUnione As Integer = Integer.Parse(arrIDs(0))
                IDArt = Integer.Parse(arrIDs(1))
                ' Both IDs are checked with ItemExist before UnisciArticolo. For the pair
                ' "120|87", 120 is passed first and 87 second.
                If _Articoli.ItemExist(IDArtUnione) AndAlso _Articoli.ItemExist(IDArt) Then
                    _Articoli.UnisciArticolo(IDArtUnione, IDArt, False, False)
                End If

            Next

            ' Reset so that pairs from one file are not merged again after the next file.
            arrImportEsegui = {}

        Next
    End Sub

#End Region

#Region "Public Methods"

    Public Sub Execute(SedePV As Boolean)

        ' Selects points with FLMagEsterno = 0 or FLDeposito = 1, ordered by Codice.
        Dim strFiltroPuntiVendita As String = String.Format("{0} = 0 OR {1} = 1", "FLMagEsterno", "FLDeposito")

        For Each id As Integer In _PuntiVendita.GetItemIDs(strFiltroPuntiVendita, "Codice", 0)

            Execute(_PuntiVendita.GetItem(id), SedePV)

        Next

    End Sub

#End Region

#Region "Constructor"

    Public Sub New(DBParams As DB.SqlServer.MSSqlServer.DBParams, RootPath As String)
        MyBase.New()

        Me.InitCollections(DBParams)

        _strRootPath = RootPath
    End Sub

#End Region

End Class
