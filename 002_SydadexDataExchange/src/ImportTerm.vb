' Reads a handheld-terminal export file in one of four record layouts and turns each line into an
' InfoTerm holding a code and a quantity. The reads are then used in one of four ways: to queue
' shelf labels, to build purchase-document rows, to build order rows, or to fill an inventory
' list. Each public entry point first picks a parser with a Select on TipoFile. It then checks
' that the parser returned at least one read and passes the array to a matching fill method, which
' looks each code up in the article registry. At the end it backs the source file up through
' SevenZipCompress. Parsers and fill loops report progress through TermFileImportProgress.
' Document rows leave the class through TermDocAcqRigaImportata. Reads that match no article are
' collected in the shared _dtReportArtNotFound table. Inventario creates the _Articoli,
' _ArticoloCodiciCassa and _ArticoliListaInventario fields and disposes of them after its fill
' loop, and AggiungiArticoloListaInventario depends on them existing.
Imports System.IO

Imports Sydadex.Anag
Imports Sydadex.Anag.Articoli
Imports Sydadex.Base.Enumerati
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports Sydadex.Doc
Public Class ImportTerm
    ''' <summary>
    ''' Connection settings for the database. They are passed to every registry object this class
    ''' opens, and no method here reassigns them after the constructor.
    ''' </summary>
    Private ReadOnly _DBParams As DBParams

    ''' <summary>
    ''' Records which code a read carries. GetInfoFromTerm_TracciatoConfigurabile can set either
    ''' code kind, while the Standard, Datalogic and Maiorana parsers always set CodiceCassa.
    ''' Nessuno is the value SetDefault leaves.
    ''' </summary>
    Public Enum TipoCodArtLetto As Byte
        Nessuno = 0
        CodiceArt = 1
        CodiceArtForn = 2
        CodiceCassa = 3
    End Enum

    ''' <summary>
    ''' One parsed line of a terminal file. CodiceArt is reset by SetDefault, but no parser here
    ''' fills it.
    ''' </summary>
    Public Structure InfoTerm
        Dim CodiceArt As String
        Dim CodiceCassa As String
        Dim CodiceArtForn As String
        Dim Quantita As Decimal
        Dim TipoCodArtLetto As TipoCodArtLetto

        ''' <summary>
        ''' Needed because a structure declared as Nothing leaves its string fields as Nothing.
        ''' CheckInfoTerm calls Trim on CodiceCassa and CodiceArtForn, which would throw on Nothing,
        ''' so every parser calls this before filling an entry.
        ''' </summary>
        Sub SetDefault()
            TipoCodArtLetto = TipoCodArtLetto.Nessuno
            CodiceCassa = String.Empty
            CodiceArt = String.Empty
            CodiceArtForn = String.Empty
            Quantita = Decimal.Zero
        End Sub
    End Structure

    ''' <summary>
    ''' Record layouts the parsers understand. Etichette, DocumentiAcquisto and OrdineMF map only
    ''' the first three. Maiorana is mapped only in Inventario; for the other three entry points it
    ''' leaves the read array as Nothing.
    ''' </summary>
    Public Enum TipoFile
        Configurabile = 0
        Standard = 1
        Datalogic = 2
        Maiorana = 3
    End Enum

    ''' <summary>
    ''' The parsers send bytes consumed against the file size. The fill loops reuse the same two
    ''' arguments for the loop index and the upper bound of the read array. Every raise in this
    ''' class passes False for HideProgressbar.
    ''' </summary>
    Public Event TermFileImportProgress(ByVal Descrizione As String, ByVal byteLetti As Integer, ByVal ByteTotali As Integer, ByVal HideProgressbar As Boolean)
    ''' <summary>
    ''' Raised when parsing produced no reads the entry point can use.
    ''' </summary>
    Public Event ErrorMessage(ByVal Message As String)

    ''' <summary>
    ''' Rows describing reads that matched no article, plus neighbouring reads. The constructor
    ''' builds the table, and DocumentiAcquisto and OrdineMF rebuild it. Etichette and Inventario
    ''' only add to it, so their rows pile up on whatever the table already holds.
    ''' </summary>
    Private _dtReportArtNotFound As DataTable

    ''' <summary>
    ''' Each finished purchase-document row is handed out through this event. Both
    ''' FillDocAcqRowsFromInfoTerm overloads raise it inside a Try, so an exception from a handler
    ''' is logged and the loop moves on to the next read.
    ''' </summary>
    Public Event TermDocAcqRigaImportata(ByVal DocAcqRiga As DocAcqRighe.DocAcqRiga)

    ''' <summary>
    ''' Created and initialised by OrdineMF before parsing. The second FillDocAcqRowsFromInfoTerm
    ''' overload uses it only when its OrdineMF flag is True.
    ''' </summary>
    Private _LogicaMF As LogicaOrdineMF = Nothing

    ''' <summary>
    ''' These three registry objects exist only for the length of an Inventario call. Inventario
    ''' creates them before parsing and disposes of them and clears them after filling;
    ''' AggiungiArticoloListaInventario uses them in between.
    ''' </summary>
    Private _Articoli As Articoli
    Private _ArticoliListaInventario As InventarioListaArticoli
    Private _ArticoloCodiciCassa As ArtCodiciCassa

    ''' <summary>
    ''' A read is usable when at least one of its two lookup codes is non-blank after trimming.
    ''' CodiceArt is not considered.
    ''' </summary>
    Private Function CheckInfoTerm(ByVal DocAcqInfoTerm As InfoTerm) As Boolean
        If DocAcqInfoTerm.CodiceCassa.Trim.Equals(String.Empty) AndAlso DocAcqInfoTerm.CodiceArtForn.Trim.Equals(String.Empty) Then
            ' Non c'è nessuna informazione su cui puntare
            Return False

        Else
            Return True
        End If
    End Function


    ''' <summary>
    ''' Replaces the report table with a new, empty one, so rows collected by earlier calls are
    ''' dropped.
    ''' </summary>
    Private Sub InitReportArtNotFoundTable()

        _dtReportArtNotFound = New DataTable("ArtNotFound")
        _dtReportArtNotFound.Columns.Add(New DataColumn("CodArt", GetType(String)))
        _dtReportArtNotFound.Columns.Add(New DataColumn("UltimoCodCassa", GetType(String)))
        _dtReportArtNotFound.Columns.Add(New DataColumn("CodLetturaTerm", GetType(String)))
        _dtReportArtNotFound.Columns.Add(New DataColumn("Descrizione", GetType(String)))
        _dtReportArtNotFound.Columns.Add(New DataColumn("QtaConf", GetType(Decimal)))
        _dtReportArtNotFound.Columns.Add(New DataColumn("UMConf", GetType(String)))
        _dtReportArtNotFound.Columns.Add(New DataColumn("CodRepCassa", GetType(String)))
        _dtReportArtNotFound.Columns.Add(New DataColumn("Quantita", GetType(Decimal)))

    End Sub

    ''' <summary>
    ''' Copies the article's registry fields together with the code and quantity actually read. For
    ''' a read that matched nothing, the passed Articolo holds only what SetDefault and the ID
    ''' lookup left in it.
    ''' </summary>
    Private Sub AddRowToReportArtNotFoundDataTable(ByVal Articolo As Articoli.Articolo, ByVal CodLetturaTerm As String, ByVal QtaLetturaTerm As Decimal)
        Dim ReportArtNotFoundRow As DataRow

        ReportArtNotFoundRow = _dtReportArtNotFound.NewRow
        ReportArtNotFoundRow("CodArt") = Articolo.Codice
        ReportArtNotFoundRow("UltimoCodCassa") = Articolo.UltimoCodiceCassa
        ReportArtNotFoundRow("CodLetturaTerm") = CodLetturaTerm
        ReportArtNotFoundRow("Descrizione") = Articolo.Descrizione
        ReportArtNotFoundRow("QtaConf") = Articolo.QtaConf
        ReportArtNotFoundRow("UMConf") = Articolo.SiglaUnitaMisura
        ReportArtNotFoundRow("CodRepCassa") = Articolo.CodRepartoCassa
        ReportArtNotFoundRow("Quantita") = QtaLetturaTerm

        _dtReportArtNotFound.Rows.Add(ReportArtNotFoundRow)


    End Sub

    ''' <summary>
    ''' Reads fields at fixed positions. Each Start is 1-based, and a Start of 0 or less turns that
    ''' field off. Each field has its own Try, so a bad setting for one field is logged and falls
    ''' back to a default without losing the other fields.
    ''' </summary>
    Private Function GetInfoFromTerm_TracciatoConfigurabile(ByVal Record As String, ByVal CodCassaStart As Integer, ByVal CodCassaLenght As Integer, ByVal CodArtFornStart As Integer, ByVal CodArtFornLenght As Integer, ByVal QuantitaStart As Integer, ByVal QuantitaLenght As Integer) As InfoTerm
        Dim Info As InfoTerm = Nothing
        Info.SetDefault()

        Try
            ' The code kind is set only after Substring succeeds. If the configured span runs past
            ' the end of the record, the Catch leaves the kind as Nessuno and the code empty.
            If CodCassaStart > 0 Then
                Info.CodiceCassa = Record.Substring(CodCassaStart - 1, CodCassaLenght).Trim
                ' Leading zeros are dropped only when the trimmed field is at least 8 characters
                ' long, so short internal codes keep their zeros. An all-zero field of that length
                ' becomes empty and counts as absent below.
                If Info.CodiceCassa.Length >= 8 Then Info.CodiceCassa = Info.CodiceCassa.TrimStart("0"c)
                ' Worked example: "0012345678901" trims to "12345678901" (11 characters), which is
                ' padded to "012345678901" (12 characters). Results of other lengths are kept as
                ' they are.
                If Info.CodiceCassa.Length = 11 Then Info.CodiceCassa = "0" & Info.CodiceCassa
                Info.TipoCodArtLetto = TipoCodArtLetto.CodiceCassa
            End If
        Catch ex As Exception
            [Shared].Log.WriteLog([Shared].Log.LevelType.Critical, [Shared].Log.LoggerType.Text, "Settaggi per l'acquisizione del codice di vendita nel tracciato record del file dei documenti di acquisto errati.")
            Info.CodiceCassa = String.Empty
        End Try

        Try
            ' The supplier article code is read only when no sale code came out above. In that
            ' case it overwrites the kind to CodiceArtForn. If the supplier field is turned off,
            ' the kind stays CodiceCassa with an empty code, and CheckInfoTerm later rejects the
            ' read.
            If String.IsNullOrEmpty(Info.CodiceCassa) OrElse Info.CodiceCassa.Equals(New String("0"c, 13)) Then
                If CodArtFornStart > 0 Then
                    Info.CodiceArtForn = Record.Substring(CodArtFornStart - 1, CodArtFornLenght).Trim
                    Info.TipoCodArtLetto = TipoCodArtLetto.CodiceArtForn
                End If
            End If
        Catch ex As Exception
            [Shared].Log.WriteLog([Shared].Log.LevelType.Critical, [Shared].Log.LoggerType.Text, "Settaggi per l'acquisizione del codice articolo fornitore nel tracciato record del file dei documenti di acquisto errati.")
            Info.CodiceArtForn = String.Empty
        End Try

        Try
            ' Clips the quantity field to the record's end. Example: start 20, length 6 and a
            ' 22-character record give 19 + 6 = 25 > 22, so the length becomes 22 - 19 = 3.
            If QuantitaStart - 1 + QuantitaLenght > Record.Length Then
                QuantitaLenght = Record.Length - (QuantitaStart - 1)
            End If
            ' Int32.Parse accepts whole numbers only, so a value such as "3.5" fails and falls
            ' into the Catch. With QuantitaStart left at its default of 0 the substring starts at
            ' -1, which also throws.
            Info.Quantita = New Decimal(Int32.Parse(Record.Substring(QuantitaStart - 1, QuantitaLenght).Trim))


        Catch ex As Exception
            [Shared].Log.WriteLog([Shared].Log.LevelType.Critical, [Shared].Log.LoggerType.Text, "Settaggi per l'acquisizione della quantità nel tracciato record del file dei documenti di acquisto errati.")
            ' Any failure to read the quantity counts the read as a single unit.
            Info.Quantita = Decimal.One
        End Try

        Return Info

    End Function

    ''' <summary>
    ''' Every line, blank ones included, becomes one entry, so the returned array has exactly one
    ''' item per line read.
    ''' </summary>
    Private Function Configurabile(ByVal TermFullFileName As String, ByVal CodCassaStart As Integer, ByVal CodCassaLenght As Integer, ByVal CodArtFornStart As Integer, ByVal CodArtFornLenght As Integer, ByVal QuantitaStart As Integer, ByVal QuantitaLenght As Integer) As InfoTerm()
        ' A missing file returns Nothing rather than an empty array. The callers treat both as
        ' having no usable reads.
        If Not FileIO.FileSystem.FileExists(TermFullFileName) Then Return Nothing

        Dim ByteLetti As Integer = 0
        ' CInt overflows for files of 2 GB or more, and then no read is parsed.
        Dim ByteTotali As Integer = CInt(FileIO.FileSystem.GetFileInfo(TermFullFileName).Length)

        ' Se il file è vuoto
        If ByteTotali = 0 Then
            [Shared].Log.WriteLog([Shared].Log.LevelType.Warning, [Shared].Log.LoggerType.Text, "File scarico terminale vuoto.")

            ' An empty file is deleted here, so all four parsers consume a zero-byte export
            ' without producing reads.
            FileIO.FileSystem.DeleteFile(TermFullFileName)
            Return Nothing
        End If

        ' An empty array has upper bound -1, so the first ReDim Preserve below creates index 0.
        Dim Labels As InfoTerm() = {}

        ' Avviso l'utente che sto per caricare le etichette da terminalino
        Dim Message As String = "Importazione letture esportate da terminalino."
        RaiseEvent TermFileImportProgress(Message, ByteLetti, ByteTotali, False)

        Dim Record As String

        Using Stream As New StreamReader(TermFullFileName)
            Do
                Record = Stream.ReadLine

                If Record Is Nothing Then Exit Do

                ' The array grows by one slot per stored entry, and the new entry is written at
                ' the new upper bound.
                ReDim Preserve Labels(Labels.GetUpperBound(0) + 1)

                Labels(Labels.GetUpperBound(0)) = GetInfoFromTerm_TracciatoConfigurabile(Record, CodCassaStart, CodCassaLenght, CodArtFornStart, CodArtFornLenght, QuantitaStart, QuantitaLenght)

                ' Adds two bytes per line for the line ending. The total matches the file size
                ' when lines end in CR LF and each character takes one byte.
                ByteLetti += Record.Length + 2

                RaiseEvent TermFileImportProgress(Message, ByteLetti, ByteTotali, False)

            Loop
        End Using

        Return Labels

    End Function

    ''' <summary>
    ''' Parses comma-separated "code,quantity" lines. Lines that do not split into exactly two
    ''' fields are skipped silently, but they still advance the progress count.
    ''' </summary>
    Private Function Standard(ByVal TermFullFileName As String) As InfoTerm()
        If Not FileIO.FileSystem.FileExists(TermFullFileName) Then Return Nothing

        Dim ByteLetti As Integer = 0
        Dim ByteTotali As Integer = CInt(FileIO.FileSystem.GetFileInfo(TermFullFileName).Length)

        ' Se il file è vuoto
        If ByteTotali = 0 Then
            [Shared].Log.WriteLog([Shared].Log.LevelType.Warning, [Shared].Log.LoggerType.Text, "File scarico terminale vuoto.")

            FileIO.FileSystem.DeleteFile(TermFullFileName)
            Return Nothing
        End If

        Dim Labels As InfoTerm() = {}

        ' Avviso l'utente che sto per caricare le etichette da terminalino
        Dim Message As String = "Importazione letture esportate da terminalino."
        RaiseEvent TermFileImportProgress(Message, ByteLetti, ByteTotali, False)

        Dim Record As String

        Using Stream As New StreamReader(TermFullFileName)
            Do
                Record = Stream.ReadLine

                If Record Is Nothing Then Exit Do

                Dim ArrStrRecord() As String = Record.Split({","c}, StringSplitOptions.None)
                Select Case ArrStrRecord.Length
                    Case 2
                        ReDim Preserve Labels(Labels.GetUpperBound(0) + 1)
                        With Labels(Labels.GetUpperBound(0))
                            .SetDefault()
                            ' Unlike the configurable layout, all leading zeros are removed
                            ' whatever the length, and only an 11-character result is padded back
                            ' to 12.
                            .CodiceCassa = ArrStrRecord(0).Trim.TrimStart("0"c)
                            Select Case .CodiceCassa.Length
                                Case 11
                                    .CodiceCassa = "0" & .CodiceCassa
                            End Select
                            ' The invariant culture makes "." the decimal separator, so "2.5"
                            ' parses as 2.5. A malformed quantity throws out of this method,
                            ' because nothing here catches it.
                            .Quantita = Decimal.Parse(ArrStrRecord(1).Trim, Globalization.CultureInfo.InvariantCulture)
                            .TipoCodArtLetto = TipoCodArtLetto.CodiceCassa
                        End With
                End Select

                ByteLetti += Record.Length + 2

                RaiseEvent TermFileImportProgress(Message, ByteLetti, ByteTotali, False)

            Loop
        End Using

        Return Labels

    End Function

    ''' <summary>
    ''' Parses pipe-separated lines and keeps only those with at least five fields. The code is
    ''' field 2 and the quantity is field 3, counting from 0.
    ''' </summary>
    Private Function Datalogic(ByVal TermFullFileName As String) As InfoTerm()
        If Not FileIO.FileSystem.FileExists(TermFullFileName) Then Return Nothing

        Dim ByteLetti As Integer = 0
        Dim ByteTotali As Integer = CInt(FileIO.FileSystem.GetFileInfo(TermFullFileName).Length)

        ' Se il file è vuoto
        If ByteTotali = 0 Then
            [Shared].Log.WriteLog([Shared].Log.LevelType.Warning, [Shared].Log.LoggerType.Text, "File scarico terminale vuoto.")

            FileIO.FileSystem.DeleteFile(TermFullFileName)
            Return Nothing
        End If

        Dim Labels As InfoTerm() = {}

        ' Avviso l'utente che sto per caricare le etichette da terminalino
        Dim Message As String = "Importazione letture esportate da terminalino."
        RaiseEvent TermFileImportProgress(Message, ByteLetti, ByteTotali, False)

        Dim Record As String

        Using Stream As New StreamReader(TermFullFileName)
            Do
                Record = Stream.ReadLine

                If Record Is Nothing Then Exit Do

                Dim ArrStrRecord() As String = Record.Split({"|"c}, StringSplitOptions.None)
                If ArrStrRecord.Length > 4 Then
                    ReDim Preserve Labels(Labels.GetUpperBound(0) + 1)
                    With Labels(Labels.GetUpperBound(0))
                        .SetDefault()
                        ' This code is taken as-is, trimmed but not zero-stripped or padded,
                        ' unlike in the other layouts.
                        .CodiceCassa = ArrStrRecord(2).Trim
                        ArrStrRecord(3) = ArrStrRecord(3).Trim
                        ' AllowDecimalPoint alone rejects signs, thousands separators and
                        ' surrounding spaces, so the field is trimmed first. "12.5" parses to
                        ' 12.5, and a failure throws out of the method.
                        .Quantita = Decimal.Parse(ArrStrRecord(3), Globalization.NumberStyles.AllowDecimalPoint, Globalization.CultureInfo.InvariantCulture)
                        .TipoCodArtLetto = TipoCodArtLetto.CodiceCassa
                    End With
                End If

                ByteLetti += Record.Length + 2

                RaiseEvent TermFileImportProgress(Message, ByteLetti, ByteTotali, False)

            Loop
        End Using

        Return Labels

    End Function

    ''' <summary>
    ''' Fixed-width layout, offered only by Inventario. The code sits at 0-based offset 36 and is 13
    ''' characters long. The quantity is the 16 characters from offset 49, in hundredths.
    ''' </summary>
    Private Function Maiorana(ByVal TermFullFileName As String) As InfoTerm()
        If Not FileIO.FileSystem.FileExists(TermFullFileName) Then Return Nothing

        Dim ByteLetti As Integer = 0
        Dim ByteTotali As Integer = CInt(FileIO.FileSystem.GetFileInfo(TermFullFileName).Length)

        ' Se il file è vuoto
        If ByteTotali = 0 Then
            [Shared].Log.WriteLog([Shared].Log.LevelType.Warning, [Shared].Log.LoggerType.Text, "File scarico terminale vuoto.")

            FileIO.FileSystem.DeleteFile(TermFullFileName)
            Return Nothing
        End If

        Dim Labels As InfoTerm() = {}

        ' Avviso l'utente che sto per caricare le etichette da terminalino
        Dim Message As String = "Importazione letture esportate da terminalino."
        RaiseEvent TermFileImportProgress(Message, ByteLetti, ByteTotali, False)

        Dim Record As String

        Using Stream As New StreamReader(TermFullFileName)
            Do
                Record = Stream.ReadLine

                If Record Is Nothing Then Exit Do

                ' Blank lines are skipped. A non-blank line shorter than 65 characters makes
                ' Substring throw, and nothing here catches it.
                If Not String.IsNullOrEmpty(Record) Then
                    ReDim Preserve Labels(Labels.GetUpperBound(0) + 1)
                    With Labels(Labels.GetUpperBound(0))
                        .SetDefault()
                        ' Leading zeros are removed, and results of 10 or 11 characters get one
                        ' zero back. Example: "0012345678901" becomes "12345678901" and then
                        ' "012345678901".
                        .CodiceCassa = Record.Substring(36, 13).TrimStart("0"c)
                        Select Case .CodiceCassa.Length
                            Case 11, 10
                                .CodiceCassa = "0" & .CodiceCassa
                        End Select
                        ' The field is an integer count of hundredths. Example: "0000000000000250"
                        ' parses to 250, which is divided by 100 to give 2.50.
                        .Quantita = Decimal.Divide(Decimal.Parse(Record.Substring(49, 16), Globalization.NumberStyles.AllowDecimalPoint, Globalization.CultureInfo.InvariantCulture), 100)
                        .TipoCodArtLetto = TipoCodArtLetto.CodiceCassa
                    End With
                End If

                ByteLetti += Record.Length + 2

                RaiseEvent TermFileImportProgress(Message, ByteLetti, ByteTotali, False)

            Loop
        End Using

        Return Labels

    End Function

    ''' <summary>
    ''' Queues one shelf label for each read whose sale code matches an article. It also adds rows
    ''' to the not-found report for each unmatched read, together with the matched read just before
    ''' it and the matched read just after it.
    ''' </summary>
    Private Sub FillLabelFromInfoTerm(ByVal LabelsInfoTerm As InfoTerm())
        Dim LastArticolo As Articoli.Articolo = Nothing

        Dim LastCodLetturaTerm As String = String.Empty
        Dim LastQtaLetturaTerm As Decimal = Decimal.Zero

        Dim PreviousArtNotFound As Boolean = False

        Dim Articolo As Articoli.Articolo = Nothing

        Using ArticoliCodCassa As New ArtCodiciCassa(_DBParams)

            Using EtichetteCodaStampa As New ArtEtichetteCodaStampa(_DBParams)
                Dim LabelInfoTerm As InfoTerm

                ' Tracing reads A (found), X (missing), B (found), C (found): the report gets A,
                ' X, B in that order, and labels are queued for A, B and C. After reporting B the
                ' tracker stays cleared, so C is only remembered as the last read, and its label
                ' is still queued.
                For i As Integer = 0 To LabelsInfoTerm.GetUpperBound(0)
                    LabelInfoTerm = LabelsInfoTerm(i)

                    Articolo.SetDefault()

                    ' Only the ID is fetched here, and the article record is not loaded. All other
                    ' Articolo fields keep their SetDefault values, both in the report rows and in
                    ' the log line below.
                    Articolo.ID = ArticoliCodCassa.GetItemIDArt(LabelInfoTerm.CodiceCassa)
                    ' An ID of -1 means no article carries this sale code.
                    If Articolo.ID = -1 Then
                        ' L'articolo letto non esiste nell'anagrafica
                        PreviousArtNotFound = True

                        ' Se esiste un articolo precedente lo mando al report
                        If Not String.IsNullOrEmpty(LastCodLetturaTerm) Then
                            ' Compilo la riga del report per l'ultimo articolo letto
                            AddRowToReportArtNotFoundDataTable(LastArticolo, LastCodLetturaTerm, LastQtaLetturaTerm)
                        End If


                        ' Compilo la riga per l'articolo attuale senza aggiungerlo alla lista delle etichette
                        AddRowToReportArtNotFoundDataTable(Articolo, LabelInfoTerm.CodiceCassa, LabelInfoTerm.Quantita)

                        LastArticolo.SetDefault()
                        LastCodLetturaTerm = String.Empty
                        LastQtaLetturaTerm = Decimal.Zero

                    Else
                        ' Set only by an earlier miss, so this found read is reported as the one
                        ' that follows the unmatched read. It is not kept as the last read.
                        If PreviousArtNotFound Then
                            ' Se sono arrivato fin qui vuol dire che seguito
                            ' all'ultima articolo non trovato ho trovato
                            ' nuovamente un'articolo valido:
                            ' aggiungo la coppia al report
                            AddRowToReportArtNotFoundDataTable(Articolo, LabelInfoTerm.CodiceCassa, LabelInfoTerm.Quantita)

                            PreviousArtNotFound = False

                        Else
                            ' Se sono arrivato fin qui vuol dire che
                            ' l'articolo è valido, non resta altro che 
                            ' salvarmi i dati per il prossimo articolo
                            LastArticolo = Articolo
                            LastCodLetturaTerm = LabelInfoTerm.CodiceCassa
                            LastQtaLetturaTerm = LabelInfoTerm.Quantita
                        End If

                        ' The queue call below converts the quantity with Convert.ToByte. That
                        ' rounds to the nearest whole number, halves going to the even neighbour,
                        ' and throws OverflowException outside 0 to 255, which ends the whole
                        ' loop.
                        [Shared].Log.WriteLog([Shared].Log.LevelType.Success, [Shared].Log.LoggerType.Text, "Accodata etichetta articolo '" & Articolo.Codice & "' da flusso terminale.")

                        ' Inserisco la coda di stampa
                        EtichetteCodaStampa.SetFlagEtichettaScaffale(Articolo.ID, Convert.ToByte(LabelInfoTerm.Quantita), False, False, False, False, False, False, True, "T", False)

                    End If

                Next

            End Using

        End Using



    End Sub

    ''' <summary>
    ''' Importa le etichette dal flusso proveniente da terminalino
    ''' </summary>
    Public Sub Etichette(
        ByVal FullFileName As String,
        ByVal CodTipoFile As TipoFile,
        Optional ByVal CodCassaStart As Integer = Nothing,
        Optional ByVal CodCassaLenght As Integer = Nothing,
        Optional ByVal CodArtFornStart As Integer = Nothing,
        Optional ByVal CodArtFornLenght As Integer = Nothing,
        Optional ByVal QuantitaStart As Integer = Nothing,
        Optional ByVal QuantitaLenght As Integer = Nothing)

        ' Creating the folder ensures the folder for the export exists even when there is no file
        ' to import yet.
        If Not Directory.Exists(Path.GetDirectoryName(FullFileName)) Then Directory.CreateDirectory(Path.GetDirectoryName(FullFileName))
        ' With no file the method returns before parsing, and no backup is attempted.
        If Not File.Exists(FullFileName) Then
            Return

        End If

        ' Carico le etichette nel database
        Dim LabelsInfoTerm As InfoTerm() = Nothing

        ' TipoFile.Maiorana has no case here, so it leaves LabelsInfoTerm as Nothing and leads to
        ' the error message below.
        Select Case CodTipoFile
            Case TipoFile.Configurabile : LabelsInfoTerm = Configurabile(FullFileName, CodCassaStart, CodCassaLenght, CodArtFornStart, CodArtFornLenght, QuantitaStart, QuantitaLenght)
            Case TipoFile.Standard : LabelsInfoTerm = Standard(FullFileName)
            Case TipoFile.Datalogic : LabelsInfoTerm = Datalogic(FullFileName)

        End Select

        ' Nothing covers a missing file, an empty file and an unmapped layout. An empty array is
        ' also reported the same way.
        If LabelsInfoTerm Is Nothing OrElse LabelsInfoTerm.Length = 0 Then
            RaiseEvent ErrorMessage("Nessuna lettura valida presente nel file esportato da terminalino.")

        Else
            FillLabelFromInfoTerm(LabelsInfoTerm)

        End If

        ' Backup del file
        Dim Sevenzip As New [Shared].SevenZipCompress
        ' The backup runs whether or not any labels were queued.
        Sevenzip.BackupFile(FullFileName, True)
        Sevenzip = Nothing

    End Sub

    ''' <summary>
    ''' Chooses where a purchase row's cost comes from: the cluster's last purchase price or the
    ''' supplier's price list valid today.
    ''' </summary>
    Public Enum TipoValorizzazioneRigaDocAcq As Short
        UltimoPrezzoAcquisto = 1
        PrezzoListinoValido = 2
    End Enum

    ''' <summary>
    ''' Builds one purchase-document row per read, in file order. Each row is filled from the
    ''' article, the store's price cluster, the supplier link for IDFornitore and, when given, the
    ''' central-warehouse supplier IDFornitoreCeDi. Rows go out only through
    ''' TermDocAcqRigaImportata. Callers must pass a non-empty array, because Count is its upper
    ''' bound.
    ''' </summary>
    Private Sub FillDocAcqRowsFromInfoTerm(ByVal IDDocAcqTestata As Long,
                                           ByVal TipoDoc As DocAcqTestata_Tipo,
                                           ByVal IDFornitore As Integer,
                                           ByVal IDPV As Integer,
                                           ByVal IDClusterPrezzi As Integer,
                                           ByVal CodTipoValorizzazione As TipoValorizzazioneRigaDocAcq,
                                           ByVal arrDocAcqInfoTerm() As InfoTerm,
                                           ByRef dtRptArtNotFound As DataTable,
                                           ByVal IDFornitoreCeDi As Integer
                                           )
        [Shared].Log.WriteLog([Shared].Log.LevelType.Success, [Shared].Log.LoggerType.Text, "Inizio procedura FillDocAcqRowsFromInfoTerm")

        Dim DocAcqRiga As DocAcqRighe.DocAcqRiga = Nothing
        Dim Articolo As Articoli.Articolo = Nothing
        Dim ArtCodiceCassa As ArtCodiciCassa.ArtCodiceCassa = Nothing
        Dim ArticoloPrezzoVendCluster As ArtPrezziVendCluster.ArtPrezzoVendCluster = Nothing
        Dim ArticoloForn_x_DDT As ArticoliForn.ArticoloForn = Nothing
        Dim ArticoloForn_Preferenziale As ArticoliForn.ArticoloForn = Nothing
        Dim ArticoloFornPV As ArticoliFornPV.ArticoloFornPV = Nothing
        Dim ArticoloFornPrezzoListino As ArtFornPrezziListino.ArtFornPrezzoListino = Nothing
        Dim IDFornListinoPrezzoValido As Long

        Dim DocAcqInfoTerm As InfoTerm

        ' Count is the upper bound, not the length. With 10 reads the loop runs from 0 to 9, and
        ' progress is reported out of 9.
        Dim Count As Integer = arrDocAcqInfoTerm.GetUpperBound(0)

        RaiseEvent TermFileImportProgress("Popolamento documento da letture terminalino.", 0, Count, False)

        Dim IDUnitaMisuraAcq As Integer

        Using UM As New UnitaMisura(_DBParams)
            ' Rows of a BollaCedi document are bought by the unit with sigla "CT", and every other
            ' document type uses "PZ". The lookup is done once for the whole file.
            Select Case TipoDoc
                Case DocAcqTestata_Tipo.BollaCedi : IDUnitaMisuraAcq = UM.GetItemIDBySigla("CT")
                Case Else : IDUnitaMisuraAcq = UM.GetItemIDBySigla("PZ")
            End Select
        End Using ' UM

        Using DocAcqRighe As New DocAcqRighe(_DBParams)
            Using Articoli As New Articoli(_DBParams)
                Using ArtCodiciCassa As New ArtCodiciCassa(_DBParams)
                    Using ArtPrezziVendCluster As New ArtPrezziVendCluster(_DBParams)
                        Using ArticoliForn As New ArticoliForn(_DBParams)
                            Using ArticoliFornPV As New ArticoliFornPV(_DBParams)
                                Using ArticoliFornPrezziListino As New ArtFornPrezziListino(_DBParams)
                                    Dim LastArticolo As Articoli.Articolo

                                    LastArticolo.SetDefault()

                                    Dim CodLetturaTerm As String = String.Empty
                                    Dim LastCodLetturaTerm As String = String.Empty

                                    ' LastCodLetturaTerm lives outside the loop. When
                                    ' CheckInfoTerm rejects a read, the value from the previous
                                    ' read is written into this row's CodLetturaTerm.
                                    For i As Integer = 0 To Count
                                        DocAcqInfoTerm = arrDocAcqInfoTerm(i)

                                        ' Every lookup structure is reset on each pass, so a read
                                        ' that resolves nothing cannot inherit article, supplier
                                        ' or price data from the read before it.
                                        Articolo.SetDefault()
                                        ArtCodiceCassa.SetDefault()
                                        ArticoloPrezzoVendCluster.SetDefault()
                                        ArticoloForn_x_DDT.SetDefault()
                                        ArticoloFornPV.SetDefault()
                                        ArticoloFornPrezzoListino.SetDefault()
                                        DocAcqRiga.SetDefault()

                                        If CheckInfoTerm(DocAcqInfoTerm) Then
                                            ' Code path: sale code, then article, then cluster
                                            ' price. The supplier-article link is the last one for
                                            ' this store, supplier and article, and the per-store
                                            ' settings come from that link.
                                            If DocAcqInfoTerm.TipoCodArtLetto = TipoCodArtLetto.CodiceCassa Then
                                                ' Se ho un codice cassa associo articolo - fornitore
                                                ArtCodiceCassa = ArtCodiciCassa.GetItem(DocAcqInfoTerm.CodiceCassa)
                                                Articolo = Articoli.GetItem(ArtCodiceCassa.IDArt)
                                                ArticoloPrezzoVendCluster = ArtPrezziVendCluster.GetItem(Articolo.ID, IDClusterPrezzi)
                                                ArticoloForn_x_DDT = ArticoliForn.GetItem(ArticoliForn.GetLastItemID(IDPV,
                                                                                                              IDFornitore,
                                                                                                              Articolo.ID))
                                                ArticoloFornPV = ArticoliFornPV.GetItem(ArticoloForn_x_DDT.ID, IDPV)
                                                DocAcqRiga.CodVendita = DocAcqInfoTerm.CodiceCassa
                                                LastCodLetturaTerm = DocAcqInfoTerm.CodiceCassa
                                            ElseIf DocAcqInfoTerm.TipoCodArtLetto = TipoCodArtLetto.CodiceArtForn Then
                                                ' Se ho il codice articolo fornitore associo
                                                ' articolo - fornitore e vado a recuperare il codice cassa
                                                ArticoloForn_x_DDT = ArticoliForn.GetItem(ArticoliForn.GetItemID(IDFornitore, DocAcqInfoTerm.CodiceArtForn))
                                                ' Supplier-code path: it resolves the supplier
                                                ' article first and then the article. The sale code
                                                ' written on the row is the article's last
                                                ' registered sale code, when it has one.
                                                Articolo = Articoli.GetItem(ArticoloForn_x_DDT.IDArt)
                                                ArtCodiceCassa = ArtCodiciCassa.GetItem(ArtCodiciCassa.GetLastItemID(Articolo.ID))
                                                ArticoloPrezzoVendCluster = ArtPrezziVendCluster.GetItem(Articolo.ID, IDClusterPrezzi)
                                                ArticoloFornPV = ArticoliFornPV.GetItem(ArticoloForn_x_DDT.ID, IDPV)
                                                ' ID -1 means the article has no sale code. In that
                                                ' case CodVendita keeps its SetDefault value.
                                                If Not ArtCodiceCassa.ID = -1 Then
                                                    DocAcqRiga.CodVendita = ArtCodiceCassa.Codice
                                                End If
                                                LastCodLetturaTerm = DocAcqInfoTerm.CodiceArtForn
                                            Else
                                                ' Non c'è nessuna informazione su cui puntare
                                                DocAcqRiga.CodVendita = String.Empty
                                                LastCodLetturaTerm = String.Empty
                                            End If

                                        End If

                                        ' With no central-warehouse supplier, or no article, the
                                        ' valid list price is searched on the document supplier's
                                        ' article link for today's date. Otherwise the preferred
                                        ' link of the central-warehouse supplier is used, and that
                                        ' link's code goes into CodArtFornCeDi.
                                        If Articolo.ID = -1 OrElse IDFornitoreCeDi = -1 Then
                                            ' L'articolo letto non esiste nell'anagrafica  OR
                                            ' il documento non ha un fornitore di riferimento (Ordinazione)
                                            ArticoloForn_Preferenziale.SetDefault()
                                            IDFornListinoPrezzoValido = ArticoliFornPrezziListino.GetValidItemID(
                                            ArticoloForn_x_DDT.ID,
                                            IDClusterPrezzi,
                                            Now.Date)

                                        Else
                                            ' The -1 first argument is passed in the position
                                            ' where the code path above passes the store ID.
                                            ArticoloForn_Preferenziale = ArticoliForn.GetItem(
                                                ArticoliForn.GetLastItemID(-1, IDFornitoreCeDi, Articolo.ID))

                                            IDFornListinoPrezzoValido = ArticoliFornPrezziListino.GetValidItemID(
                                               ArticoloForn_Preferenziale.ID,
                                               IDClusterPrezzi,
                                               Now.Date)

                                        End If

                                        ' When no list price is valid today,
                                        ' ArticoloFornPrezzoListino keeps its SetDefault values,
                                        ' and those are what the PrezzoListinoValido case copies
                                        ' into the row.
                                        If Not IDFornListinoPrezzoValido = -1 Then
                                            ArticoloFornPrezzoListino = ArticoliFornPrezziListino.GetItem(IDFornListinoPrezzoValido)
                                        End If

                                        DocAcqRiga.IDDocAcqTestata = IDDocAcqTestata
                                        ' NumRiga -1 and IDDeposito -1 are written as they are. No
                                        ' row number or deposit is chosen in this method.
                                        DocAcqRiga.NumRiga = -1
                                        DocAcqRiga.CodTipo = DocAcqRiga_Tipo.Articolo
                                        DocAcqRiga.IDArt = Articolo.ID
                                        DocAcqRiga.CodArt = Articolo.Codice

                                        DocAcqRiga.IDFornitore = IDFornitore
                                        DocAcqRiga.IDDeposito = -1
                                        DocAcqRiga.CodArtForn = ArticoloForn_x_DDT.CodArtForn
                                        DocAcqRiga.CodArtFornCeDi = ArticoloForn_Preferenziale.CodArtForn

                                        DocAcqRiga.CodLetturaTerm = LastCodLetturaTerm

                                        DocAcqRiga.QtaConf = Articolo.QtaConf
                                        DocAcqRiga.Descrizione = Articolo.Descrizione
                                        DocAcqRiga.IDUnitaMisura = Articolo.IDUnitaMisuraConf

                                        DocAcqRiga.PezziCartone = ArticoloForn_x_DDT.PezziCartone

                                        DocAcqRiga.AliquotaIVA = Articolo.AliquotaIVA
                                        DocAcqRiga.IDRepartoCassa = Articolo.IDRepartoCassa
                                        DocAcqRiga.IDCategoria = Articolo.IDCategoria
                                        DocAcqRiga.IDClasse = Articolo.IDClasse
                                        DocAcqRiga.IDSottoClasse = Articolo.IDSottoClasse
                                        DocAcqRiga.IDProduttore = Articolo.IDProduttore

                                        ' Any article state other than A is written on the row as
                                        ' N.
                                        If Articolo.CodStato = Articolo_CodStato.A Then
                                            DocAcqRiga.CodStatoArt = Articolo.CodStato
                                        Else
                                            DocAcqRiga.CodStatoArt = Articolo_CodStato.N
                                        End If

                                        DocAcqRiga.Ordinabile = ArticoloFornPV.Ordinabile

                                        ' A value outside the two enum members matches neither
                                        ' case, and the cost fields keep their SetDefault values.
                                        Select Case CodTipoValorizzazione
                                            ' The net cost comes from the list price adjusted by
                                            ' the list's surcharge value and percentage and its
                                            ' discount value and percentage, using the
                                            ' PrzMinoriSconti formula. ScontoPerc is held as text.
                                            Case TipoValorizzazioneRigaDocAcq.PrezzoListinoValido
                                                DocAcqRiga.CodTipoPrezzo = DocAcqRiga_TipoPrezzo.ListinoFornFisso
                                                DocAcqRiga.Costo = ArticoloFornPrezzoListino.Prezzo
                                                DocAcqRiga.CostoAggVal = ArticoloFornPrezzoListino.CostoAggVal
                                                DocAcqRiga.CostoAggPerc = ArticoloFornPrezzoListino.CostoAggPerc
                                                DocAcqRiga.ScontoVal = ArticoloFornPrezzoListino.ScontoVal
                                                DocAcqRiga.ScontoPerc = ArticoloFornPrezzoListino.ScontoPerc
                                                DocAcqRiga.CostoNettoSconti = [Shared].MathFunctions.ImportoNetto(
                                                ArticoloFornPrezzoListino.Prezzo,
                                                ArticoloFornPrezzoListino.CostoAggVal,
                                                ArticoloFornPrezzoListino.CostoAggPerc,
                                                ArticoloFornPrezzoListino.ScontoVal,
                                                ArticoloFornPrezzoListino.ScontoPerc,
                                                String.Empty,
                                                0,
                                                [Shared].MathFunctions.TipoFormula.PrzMinoriSconti)

                                            ' Cost and net cost are both the cluster's purchase
                                            ' price. Surcharges and discounts are zeroed, and the
                                            ' percentage discount is set to an empty string.
                                            Case TipoValorizzazioneRigaDocAcq.UltimoPrezzoAcquisto
                                                DocAcqRiga.CodTipoPrezzo = DocAcqRiga_TipoPrezzo.UltimoAcquisto
                                                DocAcqRiga.Costo = ArticoloPrezzoVendCluster.PrezzoAcq
                                                DocAcqRiga.CostoAggVal = Decimal.Zero
                                                DocAcqRiga.CostoAggPerc = Decimal.Zero
                                                DocAcqRiga.ScontoVal = Decimal.Zero
                                                DocAcqRiga.ScontoPerc = String.Empty
                                                DocAcqRiga.CostoNettoSconti = ArticoloPrezzoVendCluster.PrezzoAcq

                                        End Select

                                        DocAcqRiga.IDUnitaMisuraAcq = IDUnitaMisuraAcq

                                        ' For sale type A the read is a whole count: 3.7 becomes
                                        ' Quantita 3 and QtaMisura 0. For any other type Quantita
                                        ' is 0 and the full value goes to QtaMisura.
                                        If Articolo.CodTipoVendArt = Articolo_TipoVend.A Then
                                            DocAcqRiga.Quantita = CInt(Math.Truncate(DocAcqInfoTerm.Quantita))
                                            DocAcqRiga.QtaMisura = Decimal.Zero
                                        Else
                                            DocAcqRiga.Quantita = 0
                                            DocAcqRiga.QtaMisura = DocAcqInfoTerm.Quantita
                                        End If

                                        DocAcqRiga.Esportato = False
                                        DocAcqRiga.Nota = String.Empty

                                        DocAcqRiga.InfoExport = String.Empty
                                        ' RaiseEvent calls the handlers synchronously, so a
                                        ' handler exception lands in this Catch. It is logged with
                                        ' both codes of the read, and the next read is still
                                        ' processed.
                                        Try
                                            RaiseEvent TermDocAcqRigaImportata(DocAcqRiga)
                                        Catch ex As Exception
                                            [Shared].Log.WriteLog([Shared].Log.LevelType.Critical,
                                                                     [Shared].Log.LoggerType.Text,
                                                                     $"Errore Import {DocAcqInfoTerm.CodiceCassa} - {DocAcqInfoTerm.CodiceArtForn}")
                                            [Shared].Log.WriteLog([Shared].Log.LevelType.Critical, [Shared].Log.LoggerType.Attach, Nothing, ex)
                                        End Try

                                        RaiseEvent TermFileImportProgress("Popolamento documento da letture terminalino.", i, Count, False)
                                    Next i

                                End Using ' ArticoliFornPrezziListino
                            End Using ' ArticoliFornPV
                        End Using ' ArticoliForn
                    End Using ' ArtPrezziVendCluster
                End Using ' ArtCodiciCassa
            End Using ' Articoli
        End Using ' DocAcqRighe

        [Shared].Log.WriteLog([Shared].Log.LevelType.Success, [Shared].Log.LoggerType.Text, "Fine procedura FillDocAcqRowsFromInfoTerm")

    End Sub

    ''' <summary>
    ''' Entry point for purchase documents. It resets the not-found report, parses the file with the
    ''' chosen layout and builds the rows. The file is backed up only after rows were built.
    ''' </summary>
    Public Sub DocumentiAcquisto(
        ByVal FullFileName As String,
        ByVal IDDocAcqTestata As Long,
        ByVal TipoDoc As DocAcqTestata_Tipo,
        ByVal Fornitore As Anag.Fornitori.Fornitore,
        ByVal PuntoVendita As Anag.PuntiVendita.PuntoVendita,
        ByVal CodTipo As TipoFile,
        ByVal CodTipoValorizzazione As TipoValorizzazioneRigaDocAcq,
        Optional ByVal CodCassaStart As Integer = Nothing,
        Optional ByVal CodCassaLenght As Integer = Nothing,
        Optional ByVal CodArtFornStart As Integer = Nothing,
        Optional ByVal CodArtFornLenght As Integer = Nothing,
        Optional ByVal QuantitaStart As Integer = Nothing,
        Optional ByVal QuantitaLenght As Integer = Nothing,
        Optional IDFornitoreCeDi As Integer = -1)

        [Shared].Log.WriteLog([Shared].Log.LevelType.Info, [Shared].Log.LoggerType.Text, "ImportTerm.DocumentiAcquisto: Inizio.")

        ' Reset here, so after this call the report describes only this file.
        InitReportArtNotFoundTable()

        Dim LabelsInfoTerm As InfoTerm() = Nothing

        Select Case CodTipo
            Case TipoFile.Configurabile : LabelsInfoTerm = Configurabile(FullFileName, CodCassaStart, CodCassaLenght, CodArtFornStart, CodArtFornLenght, QuantitaStart, QuantitaLenght)
            Case TipoFile.Standard : LabelsInfoTerm = Standard(FullFileName)
            Case TipoFile.Datalogic : LabelsInfoTerm = Datalogic(FullFileName)

        End Select

        ' A Nothing result, meaning a missing or empty file or the Maiorana layout, ends the call
        ' without an error message, without the closing log line and without a backup.
        If LabelsInfoTerm IsNot Nothing Then
            ' An empty array raises the error and exits before any backup.
            If LabelsInfoTerm.Length = 0 Then
                RaiseEvent ErrorMessage("Nessuna lettura valida presente nel file esportato da terminalino.")
                Exit Sub
            Else
                ' The supplier and store IDs and the store's price cluster are taken from the
                ' passed records. IDFornitoreCeDi is passed through unchanged, and -1 is its
                ' default.
                FillDocAcqRowsFromInfoTerm(IDDocAcqTestata, TipoDoc, Fornitore.ID, PuntoVendita.ID, PuntoVendita.IDClusterPrezzi, CodTipoValorizzazione, LabelsInfoTerm, _dtReportArtNotFound, IDFornitoreCeDi)

                ' Backup del file
                Dim Sevenzip As New [Shared].SevenZipCompress
                Sevenzip.BackupFile(FullFileName, True)
                Sevenzip = Nothing

                [Shared].Log.WriteLog([Shared].Log.LevelType.Info, [Shared].Log.LoggerType.Text, "ImportTerm.DocumentiAcquisto: Fine.")

            End If

        End If

    End Sub

    ''' <summary>
    ''' Lighter row builder used by OrdineMF. It always uses the "CT" unit, resolves articles only
    ''' from sale codes, and fills no supplier or cost data. Count is the upper bound of the array,
    ''' as in the other overload.
    ''' </summary>
    Private Sub FillDocAcqRowsFromInfoTerm(ByVal IDDocAcqTestata As Long, ByVal arrDocAcqInfoTerm() As InfoTerm, Optional ByVal OrdineMF As Boolean = False)
        [Shared].Log.WriteLog([Shared].Log.LevelType.Success, [Shared].Log.LoggerType.Text, "Inizio procedura FillDocAcqRowsFromInfoTerm")

        Dim DocAcqRiga As DocAcqRighe.DocAcqRiga = Nothing
        Dim Articolo As Articoli.Articolo = Nothing
        Dim ArtCodiceCassa As ArtCodiciCassa.ArtCodiceCassa = Nothing

        Dim DocAcqInfoTerm As InfoTerm

        ' With 10 reads the loop runs from 0 to 9.
        Dim Count As Integer = arrDocAcqInfoTerm.GetUpperBound(0)

        RaiseEvent TermFileImportProgress("Popolamento documento da letture terminalino.", 0, Count, False)

        Dim IDUnitaMisuraAcq As Integer

        Using UM As New UnitaMisura(_DBParams)
            ' Unlike the other overload, the unit does not depend on the document type.
            IDUnitaMisuraAcq = UM.GetItemIDBySigla("CT")
        End Using ' UM

        Using DocAcqRighe As New DocAcqRighe(_DBParams)
            Using Articoli As New Articoli(_DBParams)
                Using ArtCodiciCassa As New ArtCodiciCassa(_DBParams)
                    Using ArtPrezziVendCluster As New ArtPrezziVendCluster(_DBParams)
                        Dim LastCodLetturaTerm As String = String.Empty

                        For i As Integer = 0 To Count
                            DocAcqInfoTerm = arrDocAcqInfoTerm(i)

                            Articolo.SetDefault()
                            ArtCodiceCassa.SetDefault()
                            DocAcqRiga.SetDefault()

                            If CheckInfoTerm(DocAcqInfoTerm) Then
                                ' A read carrying only a supplier code gets an empty sale code and
                                ' reading code. Its Articolo stays at SetDefault values, because
                                ' this overload has no supplier lookup.
                                If DocAcqInfoTerm.TipoCodArtLetto = TipoCodArtLetto.CodiceCassa Then
                                    ' Se ho un codice cassa associo articolo - fornitore
                                    ArtCodiceCassa = ArtCodiciCassa.GetItem(DocAcqInfoTerm.CodiceCassa)
                                    Articolo = Articoli.GetItem(ArtCodiceCassa.IDArt)
                                    DocAcqRiga.CodVendita = DocAcqInfoTerm.CodiceCassa
                                    LastCodLetturaTerm = DocAcqInfoTerm.CodiceCassa
                                ElseIf DocAcqInfoTerm.TipoCodArtLetto = TipoCodArtLetto.CodiceArtForn Then
                                    ' Non c'è nessuna informazione su cui puntare
                                    DocAcqRiga.CodVendita = String.Empty
                                    LastCodLetturaTerm = String.Empty
                                End If
                            End If

                            DocAcqRiga.IDDocAcqTestata = IDDocAcqTestata
                            DocAcqRiga.NumRiga = -1
                            DocAcqRiga.CodTipo = DocAcqRiga_Tipo.Articolo
                            DocAcqRiga.IDArt = Articolo.ID
                            DocAcqRiga.CodArt = Articolo.Codice

                            DocAcqRiga.CodLetturaTerm = LastCodLetturaTerm

                            DocAcqRiga.QtaConf = Articolo.QtaConf
                            DocAcqRiga.Descrizione = Articolo.Descrizione
                            DocAcqRiga.IDUnitaMisura = Articolo.IDUnitaMisuraConf

                            DocAcqRiga.AliquotaIVA = Articolo.AliquotaIVA
                            DocAcqRiga.IDRepartoCassa = Articolo.IDRepartoCassa
                            DocAcqRiga.IDCategoria = Articolo.IDCategoria
                            DocAcqRiga.IDClasse = Articolo.IDClasse
                            DocAcqRiga.IDSottoClasse = Articolo.IDSottoClasse
                            DocAcqRiga.IDProduttore = Articolo.IDProduttore

                            If Articolo.CodStato = Articolo_CodStato.A Then
                                DocAcqRiga.CodStatoArt = Articolo.CodStato
                            Else
                                DocAcqRiga.CodStatoArt = Articolo_CodStato.N
                            End If

                            DocAcqRiga.IDUnitaMisuraAcq = IDUnitaMisuraAcq

                            If Articolo.CodTipoVendArt = Articolo_TipoVend.A Then
                                DocAcqRiga.Quantita = CInt(Math.Truncate(DocAcqInfoTerm.Quantita))
                                DocAcqRiga.QtaMisura = Decimal.Zero
                            Else
                                DocAcqRiga.Quantita = 0
                                DocAcqRiga.QtaMisura = DocAcqInfoTerm.Quantita
                            End If

                            DocAcqRiga.Esportato = False
                            DocAcqRiga.Nota = String.Empty

                            DocAcqRiga.InfoExport = String.Empty
                            Try
                                ' AssignRow2Forn runs only when the flag is True, and it needs
                                ' _LogicaMF to have been created and initialised, as OrdineMF does
                                ' before parsing. An exception from it skips the event for this
                                ' row and is logged like a handler failure.
                                If OrdineMF Then
                                    _LogicaMF.AssignRow2Forn(DocAcqRiga)
                                End If
                                RaiseEvent TermDocAcqRigaImportata(DocAcqRiga)
                            Catch ex As Exception
                                [Shared].Log.WriteLog([Shared].Log.LevelType.Critical,
                                                         [Shared].Log.LoggerType.Text,
                                                         $"Errore Import {DocAcqInfoTerm.CodiceCassa} - {DocAcqInfoTerm.CodiceArtForn}")
                                [Shared].Log.WriteLog([Shared].Log.LevelType.Critical, [Shared].Log.LoggerType.Attach, Nothing, ex)
                            End Try

                            RaiseEvent TermFileImportProgress("Popolamento documento da letture terminalino.", i, Count, False)
                        Next i

                    End Using ' ArtPrezziVendCluster
                End Using ' ArtCodiciCassa
            End Using ' Articoli
        End Using ' DocAcqRighe

        [Shared].Log.WriteLog([Shared].Log.LevelType.Success, [Shared].Log.LoggerType.Text, "Fine procedura FillDocAcqRowsFromInfoTerm")

    End Sub

    ''' <summary>
    ''' Entry point for order rows. It prepares _LogicaMF for the store, resets the not-found
    ''' report, parses the file and builds rows through the lighter overload.
    ''' </summary>
    Public Sub OrdineMF(
        ByVal FullFileName As String,
        ByVal IDDocAcqTestata As Long,
        ByVal PuntoVendita As Anag.PuntiVendita.PuntoVendita,
        ByVal CodTipo As TipoFile,
        Optional ByVal CodCassaStart As Integer = Nothing,
        Optional ByVal CodCassaLenght As Integer = Nothing,
        Optional ByVal CodArtFornStart As Integer = Nothing,
        Optional ByVal CodArtFornLenght As Integer = Nothing,
        Optional ByVal QuantitaStart As Integer = Nothing,
        Optional ByVal QuantitaLenght As Integer = Nothing)

        [Shared].Log.WriteLog([Shared].Log.LevelType.Info, [Shared].Log.LoggerType.Text, "ImportTerm.OrdineMF: Inizio.")

        ' Init runs before parsing, so it runs even when the file turns out to hold no usable
        ' reads.
        _LogicaMF = New LogicaOrdineMF(_DBParams)
        _LogicaMF.Init(PuntoVendita)

        InitReportArtNotFoundTable()

        Dim LabelsInfoTerm As InfoTerm() = Nothing

        Select Case CodTipo
            Case TipoFile.Configurabile : LabelsInfoTerm = Configurabile(FullFileName, CodCassaStart, CodCassaLenght, CodArtFornStart, CodArtFornLenght, QuantitaStart, QuantitaLenght)
            Case TipoFile.Standard : LabelsInfoTerm = Standard(FullFileName)
            Case TipoFile.Datalogic : LabelsInfoTerm = Datalogic(FullFileName)

        End Select

        ' As in DocumentiAcquisto, a Nothing result ends silently and an empty array ends with the
        ' error message. Neither path backs up the file.
        If LabelsInfoTerm IsNot Nothing Then
            If LabelsInfoTerm.Length = 0 Then
                RaiseEvent ErrorMessage("Nessuna lettura valida presente nel file esportato da terminalino.")
                Exit Sub
            Else
                FillDocAcqRowsFromInfoTerm(IDDocAcqTestata, LabelsInfoTerm)

                ' Backup del file
                Dim Sevenzip As New [Shared].SevenZipCompress
                Sevenzip.BackupFile(FullFileName, True)
                Sevenzip = Nothing

                ' _LogicaMF is disposed only here, after the rows have been produced and the file
                ' backed up.
                _LogicaMF.Dispose()

                [Shared].Log.WriteLog([Shared].Log.LevelType.Info, [Shared].Log.LoggerType.Text, "ImportTerm.OrdineMF: Fine.")

            End If

        End If

    End Sub

    ''' <summary>
    ''' Adds one article line to inventory list IDListaInv for a single read. An unmatched code adds
    ''' a report row instead. The method depends on the three registry fields that Inventario opens.
    ''' </summary>
    Private Sub AggiungiArticoloListaInventario(ByVal IDListaInv As Long, ByVal CodLetturaTerm As String, ByVal QtaLetturaTerm As Decimal)

        ' Unlike the loop in FillLabelFromInfoTerm, these trackers start fresh on every call. A
        ' miss therefore reports only the current read, and a hit always takes the branch that
        ' stores it as the last read.
        Dim LastArticolo As Articoli.Articolo = Nothing
        Dim LastCodLetturaTerm As String = String.Empty
        Dim LastQtaLetturaTerm As Decimal = Decimal.Zero
        Dim PreviousArtNotFound As Boolean = False

        Dim Articolo As Articoli.Articolo = Nothing

        'cerco articolo su codice letto terminale
        Articolo.SetDefault()

        ' The code is matched as a sale code, which is what all four parsers put in CodiceCassa.
        Articolo.ID = _ArticoloCodiciCassa.GetItemIDArt(CodLetturaTerm)
        If Articolo.ID = -1 Then
            ' L'articolo letto non esiste nell'anagrafica
            PreviousArtNotFound = True

            ' Se esiste un articolo precedente lo mando al report
            If Not String.IsNullOrEmpty(LastCodLetturaTerm) Then
                ' Compilo la riga del report per l'ultimo articolo letto
                AddRowToReportArtNotFoundDataTable(LastArticolo, LastCodLetturaTerm, LastQtaLetturaTerm)
            End If

            ' Compilo la riga per l'articolo attuale senza aggiungerlo alla lista delle etichette
            AddRowToReportArtNotFoundDataTable(Articolo, CodLetturaTerm, QtaLetturaTerm)

            LastArticolo.SetDefault()
            LastCodLetturaTerm = String.Empty
            LastQtaLetturaTerm = Decimal.Zero
            ' An unmatched read adds nothing to the inventory list.
            Exit Sub
        Else
            ' Recupero tutti i dati dell'articolo dal database
            Articolo = _Articoli.GetItem(Articolo.ID)

            ' The ID lookup is followed by a full article load, so the list line below carries the
            ' article's quantity per pack, unit, description and VAT rate.
            If PreviousArtNotFound Then
                ' Se sono arrivato fin qui vuol dire che seguito
                ' all'ultima articolo non trovato ho trovato
                ' nuovamente un'articolo valido:
                ' aggiungo la coppia al report
                AddRowToReportArtNotFoundDataTable(Articolo, CodLetturaTerm, QtaLetturaTerm)

                PreviousArtNotFound = False

            Else
                ' Se sono arrivato fin qui vuol dire che
                ' l'articolo è valido, non resta altro che 
                ' salvarmi i dati per il prossimo articolo
                LastArticolo = Articolo
                LastCodLetturaTerm = CodLetturaTerm
                LastQtaLetturaTerm = QtaLetturaTerm

            End If
        End If
        
        ' The line stores the code read as its sale code, leaves the reading-code field empty and
        ' takes the quantity exactly as parsed, decimals included.
        Dim ArticoliListaInventario As InventarioListaArticoli.InventarioListaArticolo
        ArticoliListaInventario.SetDefault()
        ArticoliListaInventario.IDListaInv = IDListaInv
        ArticoliListaInventario.IDArt = Articolo.ID
        ArticoliListaInventario.CodCassa = CodLetturaTerm
        ArticoliListaInventario.CodLetturaTerm = String.Empty
        ArticoliListaInventario.QtaConf = Articolo.QtaConf
        ArticoliListaInventario.IDUnitaMisuraConf = Articolo.IDUnitaMisuraConf
        ArticoliListaInventario.Descrizione = Articolo.Descrizione
        ArticoliListaInventario.AliquotaIVA = Articolo.AliquotaIVA
        ArticoliListaInventario.Quantita = QtaLetturaTerm
        ArticoliListaInventario.Nota = String.Empty
        _ArticoliListaInventario.AddItem(ArticoliListaInventario)

    End Sub

    ''' <summary>
    ''' Feeds each read's sale code and quantity, in file order, to the per-read method. Callers
    ''' must pass a non-empty array, because the loop runs to the upper bound.
    ''' </summary>
    Private Sub FillInvFromInfoTerm(ByVal IDListaInv As Long, ByVal InvInfoTerm() As InfoTerm)
        Dim Count As Integer = InvInfoTerm.GetUpperBound(0)
        Dim DocAcqInfoTerm As InfoTerm
        For cnt As Integer = 0 To Count
            DocAcqInfoTerm = InvInfoTerm(cnt)
            AggiungiArticoloListaInventario(IDListaInv, DocAcqInfoTerm.CodiceCassa, DocAcqInfoTerm.Quantita)
        Next
    End Sub

    ''' <summary>
    ''' Entry point for inventory. It adds a new list to inventory IDInventario, opens the registry
    ''' objects the per-read method needs, parses the file and adds one line per matched read. Only
    ''' this entry point offers the Maiorana layout.
    ''' </summary>
    Public Sub Inventario(
        ByVal IDInventario As Long,
        ByVal FullFileName As String,
        ByVal CodTipoFile As TipoFile,
        Optional ByVal CodCassaStart As Integer = Nothing,
        Optional ByVal CodCassaLenght As Integer = Nothing,
        Optional ByVal CodArtFornStart As Integer = Nothing,
        Optional ByVal CodArtFornLenght As Integer = Nothing,
        Optional ByVal QuantitaStart As Integer = Nothing,
        Optional ByVal QuantitaLenght As Integer = Nothing)

        ' The folder is created first; a missing file or a zero-length file then ends the call
        ' before any list is added. The empty file is not deleted here, unlike in the parsers.
        If Not Directory.Exists(Path.GetDirectoryName(FullFileName)) Then Directory.CreateDirectory(Path.GetDirectoryName(FullFileName))
        If Not File.Exists(FullFileName) Then Exit Sub

        If FileIO.FileSystem.GetFileInfo(FullFileName).Length = 0 Then Exit Sub

        Using InventarioListe As New InventarioListe(_DBParams)

            Dim ListaInventario As InventarioListe.InventarioLista

            ListaInventario.SetDefault()
            ListaInventario.IDInventario = IDInventario
            ' The list header is added before parsing, so a file with no usable reads still leaves
            ' a new, empty list on the inventory.
            InventarioListe.AddItem(ListaInventario)

            ' These three fields must be set before FillInvFromInfoTerm runs, because
            ' AggiungiArticoloListaInventario reads them.
            _ArticoliListaInventario = New InventarioListaArticoli(_DBParams)

            _ArticoloCodiciCassa = New ArtCodiciCassa(_DBParams)

            _Articoli = New Articoli(_DBParams)

            ' Carico le etichette nel database
            Dim LabelsInfoTerm As InfoTerm() = Nothing

            Select Case CodTipoFile
                Case TipoFile.Configurabile : LabelsInfoTerm = Configurabile(FullFileName, CodCassaStart, CodCassaLenght, CodArtFornStart, CodArtFornLenght, QuantitaStart, QuantitaLenght)
                Case TipoFile.Standard : LabelsInfoTerm = Standard(FullFileName)
                Case TipoFile.Datalogic : LabelsInfoTerm = Datalogic(FullFileName)
                ' Maiorana is accepted here and in no other entry point.
                Case TipoFile.Maiorana : LabelsInfoTerm = Maiorana(FullFileName)

            End Select

            ' No usable reads raises the error but still goes on to the disposals and the backup
            ' below.
            If LabelsInfoTerm Is Nothing OrElse LabelsInfoTerm.Length = 0 Then
                RaiseEvent ErrorMessage("Nessuna lettura valida presente nel file esportato da terminalino.")

            Else
                FillInvFromInfoTerm(ListaInventario.ID, LabelsInfoTerm)

            End If

            ' Each field is disposed and then cleared, so no other method finds an already
            ' disposed object in it.
            _Articoli.Dispose()
            _Articoli = Nothing

            _ArticoloCodiciCassa.Dispose()
            _ArticoloCodiciCassa = Nothing

            _ArticoliListaInventario.Dispose()
            _ArticoliListaInventario = Nothing

        End Using
        
        ' Backup del file
        Dim Sevenzip As New [Shared].SevenZipCompress
        ' The backup runs after the list work whether or not any lines were added.
        Sevenzip.BackupFile(FullFileName, True)
        Sevenzip = Nothing

    End Sub

    ''' <summary>
    ''' The report table is built here so that Etichette and Inventario, which never reset it,
    ''' always have a table to add rows to.
    ''' </summary>
    Public Sub New(ByVal DBParams As DBParams)
        _DBParams = DBParams

        InitReportArtNotFoundTable()

    End Sub

End Class
