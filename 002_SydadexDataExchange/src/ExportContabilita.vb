' Turns sales receipts stored in SQL Server into accounting export files, one text layout per
' TipiContabilita member, and Execute runs the single private writer that matches TipoContabilita.
' Most writers follow the same path. They pick the stores, make a folder under RootPath named by
' the store code left-padded with zeros to eight characters, and fetch rows through stored
' procedures or the Scontrini and ScontriniDettaglio list classes. They then format fixed-width or
' delimited records, write them, and call an export-flag method for what was written. The GMF_ and
' EvbeRex_ record builders read class-level tables (_dtArtCodCassa, _dtArtForn, _dtScontrinoDett,
' _dtRigheAggSct, _dtRigheAgg) that their callers fill first. Callers construct the object with
' connection parameters, set RootPath and TipoContabilita, call Execute, then Dispose.
Imports System.IO
Imports System.Text
Imports System.Collections.ObjectModel
Imports Sydadex.Base
Imports Sydadex.Doc
Imports Sydadex.Doc.ScontriniDettaglio
Imports Sydadex.Base.Enumerati
Imports Sydadex.Anag
Imports Sydadex.Anag.Articoli
Imports System.Globalization
Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared.Log
Imports Sydadex.Shared.MathFunctions

Partial Public Class ExportContabilita
    Implements IDisposable

    ''' <summary>
    ''' Each instance holds one open connection. Execute writes the chosen client's layout, per
    ''' store, for stores with FLMagEsterno = 0 and FLDeposito = 0. SollaRio is the exception
    ''' and writes a single invoice file in the root folder.
    ''' </summary>
    Private _DBConn As SqlClient.SqlConnection
    ''' <summary>
    ''' Kept for the list classes (PuntiVendita, Scontrini, ScontriniDettaglio and the others), each
    ''' created in a Using block inside a writer; stored procedures and GetDataTable calls go
    ''' through _DBConn instead.
    ''' </summary>
    Private _DBParams As MSSqlServer.DBParams
    ''' <summary>
    ''' Starts at 0, which matches no TipiContabilita member, so Execute writes nothing until the
    ''' property has been set.
    ''' </summary>
    Private _TipoContabilita As TipiContabilita
    ''' <summary>
    ''' Base folder for every output path: each per-store writer combines it with the store code,
    ''' and SollaRio writes straight into it. Path.Combine throws ArgumentNullException if it is
    ''' still Nothing when Execute runs.
    ''' </summary>
    Private _RootPath As String

    ''' <summary>
    ''' Replaced for every date in the per-store GrandiMagazziniTalsano, then read again for the
    ''' DATIGIOR total and receipt count, so those figures cover the date just written.
    ''' </summary>
    Private _dtScontrini As DataTable 'Tabella che conterrà la lista degli scontrini
    ''' <summary>
    ''' Replaced for every receipt inside the same loop; GMF_CkeckCodOfferta searches it, so its
    ''' answer refers to whichever receipt was loaded last.
    ''' </summary>
    Private _dtScontrinoDett As DataTable 'Tabella che conterrà la lista degli scontrini dettaglio 
    ''' <summary>
    ''' _dtArtForn and _dtArtCodCassa are reloaded for each store by GrandiMagazziniTalsano and
    ''' EvbeRex. The record builders read them, so they must be loaded before any record is
    ''' built.
    ''' </summary>
    Private _dtArtForn As DataTable 'Tabella contenente l'associazione tra IDArt e CodArtForn
    ''' <summary>
    ''' Searched with Rows.Find by till code in GMF_GetRecRigaVend, GMF_GetRecRigaOfferta and
    ''' AggregaRigheVend, so the table returned by ItemList has to carry a primary key on that code;
    ''' DataRowCollection.Find throws MissingPrimaryKeyException on a table without one.
    ''' </summary>
    Private _dtArtCodCassa As DataTable 'Tabelle contenente l'associazione tra IDArt e CodArtCassa
    ''' <summary>
    ''' Per-receipt aggregate keyed on Codice, created by AggregaRigheVend on its first call and
    ''' emptied at the start of every later call; EvbeRex reads it right after each call to write
    ''' one 02 record per code.
    ''' </summary>
    Private _dtRigheAggSct As DataTable
    ''' <summary>
    ''' Per-day aggregate keyed on Codice plus FLOfferta. AggregaRigheVend only adds to it, and
    ''' EvbeRex empties it after writing a date's 05 records, so totals from one date do not carry
    ''' into the next.
    ''' </summary>
    Private _dtRigheAgg As DataTable

    ''' <summary>
    ''' Execute maps each member to one private writer; ObberexDistribuzione is routed to the method
    ''' spelled ObberexDistribuzioni. A value outside 1 to 8 passes through Execute without effect.
    ''' </summary>
    Public Enum TipiContabilita
        EvnoLin = 1
        ElrilinTirreno = 2
        ObberexDistribuzione = 3
        SollaRio = 4
        CalraNoCMD = 5
        GrandiMagazziniTalsano = 6
        EvbeRex = 7
        JalvaLin = 8
    End Enum

    Public Property TipoContabilita As TipiContabilita
        Get
            Return _TipoContabilita
        End Get
        Set(value As TipiContabilita)
            _TipoContabilita = value
        End Set
    End Property

    ''' <summary>
    ''' Read by every writer when it builds folder names, so it has to be assigned before Execute.
    ''' </summary>
    Public Property RootPath As String
        Get
            Return _RootPath
        End Get
        Set(value As String)
            _RootPath = value
        End Set
    End Property

    Private Sub EvnoLin()
        Using PV As New PuntiVendita(_DBParams)
            Dim WHERE As String = String.Format("{0} = 0 AND {1} = 0", _
                                                PuntiVendita.Columns.FLMagEsterno, _
                                                PuntiVendita.Columns.FLDeposito)
            Using Scontrini As New Scontrini(_DBParams)
                For Each dr As DataRow In PV.ItemList(Nothing, WHERE, PuntiVendita.Columns.Codice, Nothing, Nothing).Rows
                    ' Folder name is the store code left-padded with zeros to eight characters:
                    ' code 12 gives 00000012. A code longer than eight characters is used
                    ' unchanged, because PadLeft never truncates.
                    Dim FilePath As String = Path.Combine(_RootPath, dr(PuntiVendita.Columns.Codice).ToString.PadLeft(8, "0"c))
                    If Not Directory.Exists(FilePath) Then
                        Directory.CreateDirectory(FilePath)
                    End If
                    ' The same file name is used on every run and the writer below appends, so
                    ' successive exports accumulate in one Moviment.txt per store.
                    FilePath = Path.Combine(FilePath, "Moviment.txt")

                    Dim sp As New MSSqlServer.SqlDBStoredProc("uspExportCorrispettiviContabilitaTipo1", Nothing, Nothing) With {
                        .ParamNames = New String() {"@IDPV"},
                        .ParamValues = New Object() {CInt(dr(PuntiVendita.Columns.IDPV))}}
                    Dim dr1 As SqlClient.SqlDataReader = New MSSqlServer().ExecStoredProcedure(sp, _DBConn, MSSqlServer.ReturnValueType.DataReader, 360)
                    Dim dt As New DataTable
                    ' DataTable.Load consumes the whole reader, so all rows are in memory before
                    ' the file is opened.
                    dt.Load(dr1)

                    ' Without an explicit encoding StreamWriter writes UTF-8, unlike the
                    ' Encoding.Default passed in ElrilinTirreno and ObberexDistribuzioni.
                    Using sw As New StreamWriter(FilePath, True)
                        For Each dr2 As DataRow In dt.Rows
                            Dim ImportoRiga As Decimal = CDec(dr2.Item("Importo"))
                            Dim Quantita As Integer = CInt(dr2.Item("Quantita"))
                            ' A zero quantity would make the unit price a division by zero, so
                            ' such rows produce no line; they still reach the flag call below.
                            If Quantita <> 0 Then
                                ' Unit price from the line amount: 10.00 over 3 pieces is 3.333…
                                ' and rounds to 3.33. AwayFromZero sends a midpoint such as 2.005
                                ' to 2.01 rather than 2.00, and a negative amount with a positive
                                ' quantity gives a negative price.
                                Dim ImportoUnitarioNetto As Decimal = Math.Round(ImportoRiga / Quantita, 2, MidpointRounding.AwayFromZero)

                                Dim str As String
                                Dim Descr As String = dr2.Item("DescrArt").ToString.Trim
                                ' Cut to 30 characters before the PadRight(30) below, so this
                                ' field is always exactly 30 wide.
                                If Descr.Length > 30 Then Descr = Descr.Substring(0, 30)

                                ' The empty first and last elements make String.Join put a pipe at
                                ' both ends of the line. The second field packs receipt and row as
                                ' IDScontrino × 1000 + NumRiga: receipt 4521, row 7 gives 4521007,
                                ' distinct per row only while NumRiga stays below 1000. PadRight
                                ' sets minimum widths only, so longer values widen their field.
                                ' The time 14:05 is written 14.05, and the VAT rate is rounded to
                                ' two digits, 4 becoming 04.
                                Dim Righe As String() = {String.Empty,
                            (CLng(dr2.Item("IDScontrino")) * 1000 + CInt(dr2.Item("NumRiga"))).ToString.PadRight(8),
                            CDate(dr2.Item("Inizio")).ToString("dd/MM/yyyy"),
                            "CVEND",
                            dr2.Item("Codice").ToString.Trim.PadRight(30),
                            dr2.Item("CodArt").ToString.Trim.PadRight(30),
                            Descr.PadRight(30),
                            Quantita.ToString.PadRight(8),
                            ImportoUnitarioNetto.ToString("##0.00", CultureInfo.InvariantCulture).PadRight(8),
                            ImportoRiga.ToString("##0.00", CultureInfo.InvariantCulture).PadRight(8),
                            Math.Abs(CDec(dr2.Item("ImportoSconto"))).ToString("##0.00", CultureInfo.InvariantCulture).PadRight(8),
                            dr2.Item("CodRepartoCassa").ToString.Trim.PadRight(8),
                            dr2.Item("CodCategoria").ToString.Trim.PadRight(5),
                            CDec(dr2.Item("AliquotaIVA")).ToString("00").Trim.PadRight(4),
                            CInt(dr2.Item("NumFiscale")).ToString.PadRight(8),
                            CDate(dr2.Item("Inizio")).ToString("HH:mm").Replace(":", "."),
                            CDec(dr2.Item("PrezzoVendIvato")).ToString("##0.00", CultureInfo.InvariantCulture).PadRight(8),
                            "1".PadRight(8),
                            Space(5),
                            "N",
                            String.Empty}
                                str = String.Join("|", Righe)
                                sw.WriteLine(str)
                            End If
                            ' Runs once per row rather than once per receipt, so a receipt
                            ' spanning several rows receives the same flag call several times.
                            Scontrini.SetExportFlag(CLng(dr2.Item("IDScontrino")))
                        Next

                    End Using

                Next
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Writes three semicolon-delimited files per store: article lines, per-VAT totals and
    ''' per-department customer counts. Dates come from Scontrini.DateToExport as strings. For each
    ''' date uspExportCorrispettiviContabilitaTipo2 supplies the article rows, the VAT totals are
    ''' computed in memory from those same rows, and uspExportCorrispettiviContabilitaTipo2Bis
    ''' supplies the counts. Each date is flagged whether or not rows came back.
    ''' </summary>
    Private Sub ElrilinTirreno()
        Dim MSSqlServer As New MSSqlServer
        Dim dr1 As SqlClient.SqlDataReader
        Dim sp As MSSqlServer.SqlDBStoredProc
        Dim dt As DataTable
        Using PV As New PuntiVendita(_DBParams)
            Using Scontrini As New Scontrini(_DBParams)
                Using AliqIVA As New AliquoteIVA(_DBParams)
                    ' VAT rate IDs are fetched once and reused for every store and date; only IDs
                    ' in this list can produce a totals line.
                    Dim AliqIVAIDs As Collection(Of Integer) = AliqIVA.GetItemIDs(Nothing, Nothing, 0)
                    Dim WHERE As String = String.Format("{0} = 0 AND {1} = 0", _
                                                        PuntiVendita.Columns.FLMagEsterno, _
                                                        PuntiVendita.Columns.FLDeposito)
                    For Each dr As DataRow In PV.ItemList(Nothing, WHERE, PuntiVendita.Columns.Codice, Nothing, Nothing).Rows
                        Dim FilePath As String = Path.Combine(_RootPath, dr(PuntiVendita.Columns.Codice).ToString.PadLeft(8, "0"c))
                        If Not Directory.Exists(FilePath) Then
                            Directory.CreateDirectory(FilePath)
                        End If

                        Dim IDPV As Integer = dr(PuntiVendita.Columns.IDPV)
                        ' The trimmed code goes into file names and into every record, while the
                        ' folder uses the zero-padded form.
                        Dim CodPV As String = dr(PuntiVendita.Columns.Codice).ToString.Trim

                        ' File names carry today's day of year in three digits (the 32nd day gives
                        ' 032), not the exported date. The writers below append, so every date
                        ' exported for a store in one run, or in later runs on the same day, lands
                        ' in the same three files.
                        Dim fileNameArt As String = Path.Combine(FilePath, String.Format("venduto_art_{0}_{1:000}.TXT", CodPV, Now.Date.DayOfYear))
                        Dim fileNameCorr As String = Path.Combine(FilePath, String.Format("venduto_corrispettivi_{0}_{1:000}.TXT", CodPV, Now.Date.DayOfYear))
                        Dim fileNameRece As String = Path.Combine(FilePath, String.Format("venduto_scontrini_{0}_{1:000}.TXT", CodPV, Now.Date.DayOfYear))

                        Dim TotImponibile As Decimal = 0


                        ' The three writers share one Using block, so they are opened together per
                        ' store and closed together after the last date; all append and use
                        ' Encoding.Default.
                        Using sw As New StreamWriter(fileNameArt, True, Encoding.Default),
                          swCorr As New StreamWriter(fileNameCorr, True, Encoding.Default),
                          swScontr As New StreamWriter(fileNameRece, True, Encoding.Default)
                            ' Each string has to be in yyyyMMdd form: it is passed as @Data and
                            ' later parsed with exactly that pattern when the date is flagged.
                            Dim ArrDateToExport As String() = Scontrini.DateToExport(IDPV)
                            For Each strData As String In ArrDateToExport
                                WriteLog(LevelType.Trace, LoggerType.File, "Export vendite Elrilin " & strData, Nothing, Nothing)
                                sp = New MSSqlServer.SqlDBStoredProc("uspExportCorrispettiviContabilitaTipo2", Nothing, Nothing) With {
                                    .ParamNames = New String() {"@IDPV", "@Data"},
                                    .ParamValues = New Object() {IDPV, strData}}
                                dr1 = MSSqlServer.ExecStoredProcedure(sp, _DBConn, MSSqlServer.ReturnValueType.DataReader, 360)
                                dt = New DataTable
                                dt.Load(dr1)
                                ' With no rows nothing is written for the date, but the flag call
                                ' after this block still runs.
                                If dt.Rows.Count > 0 Then
                                    'Calcola e scrive il dettaglio degli articoli 
                                    ' in basso
                                    For Each drArt As DataRow In dt.Rows
                                        Dim strDescrArt As String
                                        ' Semicolons inside the description become spaces because
                                        ' the semicolon separates fields. After cutting to 30 the
                                        ' text is trimmed again, so it can end up shorter before
                                        ' PadRight(30) restores the width.
                                        strDescrArt = drArt("Descrizione").ToString.Replace(";", Space(1)).Trim
                                        If strDescrArt.Length > 30 Then strDescrArt = strDescrArt.Substring(0, 30).Trim

                                        ' Numeric fields become scaled integers truncated toward
                                        ' zero by Fix: QtaMisura 1.2345 gives 1234 (thousandths),
                                        ' ValVend 12.349 gives 1234 (cents), and -1.999 gives
                                        ' -199. The flag field is P when FLInOfferta is true,
                                        ' otherwise S. The write below adds one more semicolon
                                        ' after the last field.
                                        Dim riga As String() = {strData,
                                        CodPV,
                                        drArt("CodArt").ToString.Trim.PadRight(9),
                                        drArt("CodArtForn").ToString.Trim.PadRight(9), 'codice interno
                                        CInt(drArt("quantita")).ToString.Trim.PadLeft(6), 'quantita
                                        Fix(CDec(drArt("QtaMisura")) * 1000).ToString.PadLeft(10),
                                        Fix(CDec(drArt("ValVend")) * 100).ToString.PadLeft(9),
                                        Fix(CDec(drArt("Imposta")) * 100).ToString.PadLeft(9),
                                        IIf(CBool(drArt("FLInOfferta")), "P", "S").ToString, ' Prezzo pieno/scontato
                                        strDescrArt.PadRight(30),
                                        drArt("CodRepartoCassa").ToString.Trim.PadRight(3)}

                                        sw.WriteLine(String.Join(";", riga) & ";") 'Scrive gli articoli

                                        TotImponibile = TotImponibile + CDec(drArt("ValVend"))

                                    Next

                                    'Calcola e scrive i raggruppamenti dei corrispettivi 
                                    'in alto
                                    Dim dTot As Object
                                    ' Totals are recomputed per rate from the rows already in dt.
                                    ' DataTable.Compute returns DBNull when no row has that
                                    ' IDAliquotaIVA, which becomes 0, and a zero total is skipped.
                                    ' A rate whose rows cancel out therefore writes no line
                                    ' either.
                                    For Each IDAliq As Integer In AliqIVAIDs
                                        dTot = dt.Compute("SUM(ValVend)", "IDAliquotaIVA = " & IDAliq)
                                        Dim TotAliq As Decimal
                                        If dTot Is Nothing OrElse IsDBNull(dTot) Then
                                            TotAliq = 0
                                        Else
                                            TotAliq = CDec(dTot)
                                        End If
                                        If TotAliq = 0 Then Continue For
                                        ' Rate details are read per ID, and only for rates with a
                                        ' nonzero total.
                                        Dim AliquotaIVA As AliquoteIVA.AliquotaIVA = AliqIVA.GetItem(IDAliq)
                                        ' Rate printed with ##0 and padded to 3, so 22 becomes a
                                        ' space followed by 22. The total is in truncated cents
                                        ' padded to 10: 1234.567 becomes 123456.
                                        Dim riga As String() = {strData,
                                                                CodPV,
                                                                AliquotaIVA.Codice.Trim.PadRight(3),
                                                                AliquotaIVA.Aliquota.ToString("##0").PadLeft(3),
                                                                Fix(TotAliq * 100).ToString.PadLeft(10)}
                                        swCorr.WriteLine(String.Join(";", riga) & ";")
                                    Next

                                    ' dt is reused for the second result set; the article rows are
                                    ' no longer needed once the totals loop has finished.
                                    sp = New MSSqlServer.SqlDBStoredProc("uspExportCorrispettiviContabilitaTipo2Bis", Nothing, Nothing) With {
                                        .ParamNames = New String() {"@IDPV", "@Data"},
                                        .ParamValues = New Object() {IDPV, strData}}
                                    dr1 = MSSqlServer.ExecStoredProcedure(sp, _DBConn, MSSqlServer.ReturnValueType.DataReader, 360)
                                    dt = New DataTable
                                    dt.Load(dr1)
                                    ' Select with no filter returns every row, sorted ascending by
                                    ' CodRepCassa whatever order the procedure used.
                                    For Each drPresta As DataRow In dt.Select(Nothing, "CodRepCassa")
                                        Dim riga As String() = {strData,
                                        CodPV,
                                        drPresta("CodRepCassa").ToString.Trim.PadRight(3),
                                        CInt(drPresta("NumClienti")).ToString.PadLeft(5)}
                                        swScontr.WriteLine(String.Join(";", riga) & ";")
                                    Next

                                End If

                                ' Sits outside the row-count test, so dates without rows are
                                ' flagged too. ParseExact throws FormatException for any string
                                ' not exactly yyyyMMdd; the exception leaves the Using blocks,
                                ' closing the files, and the date stays unflagged.
                                Scontrini.SetExportFlag(Date.ParseExact(strData, "yyyyMMdd", CultureInfo.InvariantCulture))
                            Next
                        End Using
                    Next
                End Using
            End Using
        End Using


    End Sub

    ''' <summary>
    ''' Appends to STOREDAT.TXT in each store folder one fixed-width record, with no separators, per
    ''' row returned by uspExportCorrispettiviContabilitaTipo3. It does this for each date given by
    ''' Scontrini.DateToExport and flags every such date after its rows, including dates with none.
    ''' </summary>
    Private Sub ObberexDistribuzioni()
        Dim MSSqlServer As New MSSqlServer
        Dim dt As DataTable
        Using PV As New PuntiVendita(_DBParams)
            Using Scontrini As New Scontrini(_DBParams)
                Dim WHEREPV As String = String.Format("{0} = 0 AND {1} = 0", _
                                                    PuntiVendita.Columns.FLMagEsterno, _
                                                    PuntiVendita.Columns.FLDeposito)
                For Each dr As DataRow In PV.ItemList(Nothing, WHEREPV, PuntiVendita.Columns.Codice, Nothing, Nothing).Rows
                    Dim FilePath As String = Path.Combine(_RootPath, dr(PuntiVendita.Columns.Codice).ToString.PadLeft(8, "0"c))
                    If Not Directory.Exists(FilePath) Then
                        Directory.CreateDirectory(FilePath)
                    End If

                    Dim IDPV As Integer = dr(PuntiVendita.Columns.IDPV)
                    ' Opened once per store in append mode with Encoding.Default, and kept open
                    ' for all of that store's dates.
                    Using sw As New StreamWriter(Path.Combine(FilePath, "STOREDAT.TXT"), True, Encoding.Default)
                        Dim ArrDateToExport As String() = Scontrini.DateToExport(IDPV)
                        For Each strData As String In ArrDateToExport
                            WriteLog(LevelType.Trace, LoggerType.File, "Export vendite Obberex Distribuzione " & strData, Nothing, Nothing)
                            Dim sp As New MSSqlServer.SqlDBStoredProc("uspExportCorrispettiviContabilitaTipo3", Nothing, Nothing) With {
                                .ParamNames = New String() {"@IDPV", "@Data"},
                                .ParamValues = New Object() {IDPV, strData}}
                            dt = New DataTable
                            ' The reader from ExecStoredProcedure is consumed directly by Load, so
                            ' all rows are in memory before formatting starts.
                            dt.Load(MSSqlServer.ExecStoredProcedure(sp, _DBConn, MSSqlServer.ReturnValueType.DataReader, 360))
                            If dt.Rows.Count > 0 Then
                                For Each dr2 As DataRow In dt.Rows
                                    ' Each record opens with thirteen zeros. Codes are zero-padded
                                    ' on the left (CodArt to 10, CodPV to 5, CodOffertaTestata to
                                    ' 10) and text is space-padded. Amounts are scaled and
                                    ' truncated: ValVend 12.349 becomes 1234 and prints as
                                    ' 0000001234; QtaVend 1.5 becomes 1500. Data is copied
                                    ' trimmed, as returned. Padding never truncates, so a
                                    ' description over 50 characters lengthens the record.
                                    Dim Righe As String() = {"0000000000000",
                                        dr2.Item("CodArt").ToString.Trim.PadLeft(10, "0"c),
                                        dr2.Item("DescrArt").ToString.Trim.PadRight(50),
                                        dr2.Item("CodRepartoCassa").ToString.Trim.PadLeft(5),
                                        dr2.Item("Data").ToString.Trim,
                                        dr2.Item("CodPV").ToString.Trim.PadLeft(5, "0"c),
                                        Fix(CDec(dr2.Item("ValVend")) * 100).ToString("0000000000"),
                                        Fix(CDec(dr2.Item("QtaVend")) * 1000).ToString("0000000000"),
                                        dr2.Item("CodOffertaTestata").ToString.PadLeft(10, "0"c),
                                    Fix(CDec(dr2.Item("ValVendFid")) * 100).ToString("0000000000"),
                                    Fix(CDec(dr2.Item("ValVendOff")) * 100).ToString("0000000000")}
                                    'Scrive le righe in STOREDAT.TXT
                                    sw.WriteLine(String.Join(String.Empty, Righe))
                                Next
                            End If
                            ' Flags the date even when the procedure returned nothing for it.
                            Scontrini.SetExportFlag(Date.ParseExact(strData, "yyyyMMdd", CultureInfo.InvariantCulture))
                        Next
                    End Using
                Next
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Builds one fixed-width invoice record per document from
    ''' uspExportCorrispettiviContabilitaTipo4, which takes no parameters, so the procedure alone
    ''' decides which invoices are included. Rows are grouped by IDDocVendTestata in the in-memory
    ''' table dt2, and each further row of the same invoice adds a VAT group. The table is then
    ''' written to Fatture.txt, and every invoice in it is flagged through
    ''' DocVendTestate.SetFlagEsportato.
    ''' </summary>
    Private Sub SollaRio()
        'ATTENZIONEEE!! 
        'IMPOSTARE NELLE STORED PROCEDURE IL DB CORRETTO!
        Dim sp As New MSSqlServer.SqlDBStoredProc("uspExportCorrispettiviContabilitaTipo4", Nothing, Nothing) With {
            .ParamNames = New String() {},
            .ParamValues = New Object() {}}

        ' Read forward-only with Read(). The grouping below relies only on Rows.Find, so the rows
        ' of one invoice need not be adjacent.
        Dim dr As SqlClient.SqlDataReader = New MSSqlServer().ExecStoredProcedure(sp, _DBConn, MSSqlServer.ReturnValueType.DataReader, 360)

        ''Scrittura del File Fatture (FILE TXT)
        Dim dt2 As New DataTable
        ' dt2 mirrors the output fields one to one. Everything except the key is stored as
        ' already-formatted text, so the write loop only pads.
        dt2.Columns.Add(New DataColumn("IDDOCVEND", GetType(Long)))
        dt2.Columns.Add(New DataColumn("PCLICO", GetType(String)))
        dt2.Columns.Add(New DataColumn("PRAGCL", GetType(String)))
        dt2.Columns.Add(New DataColumn("PINDCL", GetType(String)))
        dt2.Columns.Add(New DataColumn("PLOCCL", GetType(String)))
        dt2.Columns.Add(New DataColumn("PPROCL", GetType(String)))
        dt2.Columns.Add(New DataColumn("PCAPCL", GetType(String)))
        dt2.Columns.Add(New DataColumn("PIVACL", GetType(String)))
        dt2.Columns.Add(New DataColumn("PCFICL", GetType(String)))
        dt2.Columns.Add(New DataColumn("PESECL", GetType(String)))
        dt2.Columns.Add(New DataColumn("PNUMFA", GetType(String)))
        dt2.Columns.Add(New DataColumn("PDATFA", GetType(String)))
        dt2.Columns.Add(New DataColumn("PNUMSC", GetType(String)))
        dt2.Columns.Add(New DataColumn("PDATSC", GetType(String)))
        dt2.Columns.Add(New DataColumn("PNUMCA", GetType(String)))
        dt2.Columns.Add(New DataColumn("PMATCA", GetType(String)))
        dt2.Columns.Add(New DataColumn("PAL1", GetType(String)))
        dt2.Columns.Add(New DataColumn("PIMP1", GetType(String)))
        dt2.Columns.Add(New DataColumn("PIVA1", GetType(String)))
        dt2.Columns.Add(New DataColumn("PAL2", GetType(String)))
        dt2.Columns.Add(New DataColumn("PIMP2", GetType(String)))
        dt2.Columns.Add(New DataColumn("PIVA2", GetType(String)))
        dt2.Columns.Add(New DataColumn("PAL3", GetType(String)))
        dt2.Columns.Add(New DataColumn("PIMP3", GetType(String)))
        dt2.Columns.Add(New DataColumn("PIVA3", GetType(String)))
        dt2.Columns.Add(New DataColumn("PAL4", GetType(String)))
        dt2.Columns.Add(New DataColumn("PIMP4", GetType(String)))
        dt2.Columns.Add(New DataColumn("PIVA4", GetType(String)))
        dt2.Columns.Add(New DataColumn("PAL5", GetType(String)))
        dt2.Columns.Add(New DataColumn("PIMP5", GetType(String)))
        dt2.Columns.Add(New DataColumn("PIVA5", GetType(String)))
        dt2.Columns.Add(New DataColumn("PAL6", GetType(String)))
        dt2.Columns.Add(New DataColumn("PIMP6", GetType(String)))
        dt2.Columns.Add(New DataColumn("PIVA6", GetType(String)))
        dt2.Columns.Add(New DataColumn("PSCOFA", GetType(String)))
        dt2.Columns.Add(New DataColumn("PTOTFA", GetType(String)))
        dt2.Columns.Add(New DataColumn("PNUMPV", GetType(String)))
        dt2.Columns.Add(New DataColumn("PADISP", GetType(String)))
        dt2.Columns.Add(New DataColumn("PESTRA", GetType(String)))
        dt2.Columns.Add(New DataColumn("PTAPPO", GetType(String)))
        ' Keying on IDDOCVEND lets Rows.Find decide whether a row opens a new invoice or adds to
        ' one already started.
        dt2.PrimaryKey = New DataColumn() {dt2.Columns("IDDOCVEND")}

        Dim dr2 As DataRow
        While dr.Read()
            'Scrive la fattura Direttamente nella DataTable dt2
            dr2 = dt2.Rows.Find(CLng(dr("IDDocVendTestata")))
            ' Header fields come only from the first row of an invoice; the same fields on later
            ' rows are ignored, and only their VAT data is used.
            If dr2 Is Nothing Then 'Se il record non esiste ancora lo crea, altrimenti scrive normalmente
                dr2 = dt2.NewRow
                dr2("IDDOCVEND") = dr("IDDocVendTestata")
                Dim strTemp As String
                strTemp = dr("CodClienteFatt").ToString.Trim
                If strTemp.Length > 6 Then
                    ' Keeps the last six characters of longer codes: C0012345 becomes 012345.
                    dr2("PCLICO") = strTemp.Remove(0, strTemp.Length - 6)
                Else
                    dr2("PCLICO") = strTemp
                End If

                strTemp = dr("Cliente_Nominativo").ToString.Trim
                ' Name, address and city are cut to 35, 35 and 25 characters to match the widths
                ' used when writing. Province and postal code are copied without being shortened.
                If strTemp.Length > 35 Then
                    dr2("PRAGCL") = strTemp.Substring(0, 35)
                Else
                    dr2("PRAGCL") = strTemp
                End If

                strTemp = dr("Cliente_Indirizzo").ToString.Trim
                If strTemp.Length > 35 Then
                    dr2("PINDCL") = strTemp.Substring(0, 35)
                Else
                    dr2("PINDCL") = strTemp
                End If

                strTemp = dr("Cliente_Citta").ToString.Trim
                If strTemp.Length > 25 Then
                    dr2("PLOCCL") = strTemp.Substring(0, 25)
                Else
                    dr2("PLOCCL") = strTemp
                End If

                dr2("PPROCL") = dr("Cliente_Provincia").ToString.Trim
                dr2("PCAPCL") = dr("Cliente_CAP").ToString.Trim

                strTemp = dr("Cliente_PartitaIVA").ToString.Trim
                ' VAT number limited to 11 characters; the tax code that follows is limited to 16.
                If strTemp.Length > 11 Then
                    dr2("PIVACL") = strTemp.Substring(0, 11)
                Else
                    dr2("PIVACL") = strTemp
                End If

                strTemp = dr("Cliente_CodiceFiscale").ToString.Trim
                If strTemp.Length > 16 Then
                    dr2("PCFICL") = strTemp.Substring(0, 16)
                Else
                    dr2("PCFICL") = strTemp
                End If

                dr2("PESECL") = String.Empty

                dr2("PNUMFA") = dr("Numero").ToString.Trim
                ' Invoice and receipt dates are stored as yyyyMMdd, eight characters each.
                dr2("PDATFA") = CDate(dr("data")).ToString("yyyyMMdd").Trim

                dr2("PNUMSC") = dr("ScontrinoNumFiscale").ToString.Trim
                dr2("PDATSC") = CDate(dr("ScontrinoInizio")).ToString("yyyyMMdd").Trim

                dr2("PNUMCA") = dr("ScontrinoCodRegCassa").ToString.Trim
                dr2("PMATCA") = String.Empty

                ' The first row fills VAT group 1: rate 22 gives 22, rate 4 gives 04. Taxable
                ' amount and tax become truncated cents in 13 digits, so 123.456 gives
                ' 0000000012345.
                dr2("PAL1") = CDec(dr("AliquotaIVA")).ToString("00")
                dr2("PIMP1") = Fix(CDec(dr("Imponibile")) * 100).ToString("0000000000000")
                dr2("PIVA1") = Fix(CDec(dr("Imposta")) * 100).ToString("0000000000000")

                ' Groups 2 to 6 start empty because the Else branch treats an empty group as free;
                ' filling them here would stop later rows from being stored.
                dr2("PAL2") = String.Empty
                dr2("PIMP2") = String.Empty
                dr2("PIVA2") = String.Empty
                dr2("PAL3") = String.Empty
                dr2("PIMP3") = String.Empty
                dr2("PIVA3") = String.Empty
                dr2("PAL4") = String.Empty
                dr2("PIMP4") = String.Empty
                dr2("PIVA4") = String.Empty
                dr2("PAL5") = String.Empty
                dr2("PIMP5") = String.Empty
                dr2("PIVA5") = String.Empty
                dr2("PAL6") = String.Empty
                dr2("PIMP6") = String.Empty
                dr2("PIVA6") = String.Empty
                ' Discount and invoice total also come from the first row. The total is taxable
                ' plus tax in truncated cents: 100.00 + 22.00 gives 0000000012200.
                dr2("PSCOFA") = Fix(CDec(dr("SubTotScontoVal")) * 100).ToString("0000000000000")
                dr2("PTOTFA") = Fix((CDec(dr("TotImponibile")) + CDec(dr("TotImposta"))) * 100).ToString("0000000000000").Trim

                dr2("PNUMPV") = dr("CodPV").ToString.Trim
                dr2("PADISP") = String.Empty
                dr2("PESTRA") = String.Empty
                ' Every record ends with this single character.
                dr2("PTAPPO") = "*"

                dt2.Rows.Add(dr2)

            Else
                ' Later rows fill the first empty group, in order 2 to 6. With all six used, a
                ' further row matches no branch and leaves the invoice unchanged.
                If String.IsNullOrEmpty(dr2("PAL2").ToString.Trim) Then
                    dr2("PAL2") = CDec(dr("AliquotaIVA")).ToString("00")
                    dr2("PIMP2") = Fix(CDec(dr("Imponibile")) * 100).ToString("0000000000000")
                    dr2("PIVA2") = Fix(CDec(dr("Imposta")) * 100).ToString("0000000000000")
                ElseIf String.IsNullOrEmpty(dr2("PAL3").ToString.Trim) Then
                    dr2("PAL3") = CDec(dr("AliquotaIVA")).ToString("00")
                    dr2("PIMP3") = Fix(CDec(dr("Imponibile")) * 100).ToString("0000000000000")
                    dr2("PIVA3") = Fix(CDec(dr("Imposta")) * 100).ToString("0000000000000")
                ElseIf String.IsNullOrEmpty(dr2("PAL4").ToString.Trim) Then
                    dr2("PAL4") = CDec(dr("AliquotaIVA")).ToString("00")
                    dr2("PIMP4") = Fix(CDec(dr("Imponibile")) * 100).ToString("0000000000000")
                    dr2("PIVA4") = Fix(CDec(dr("Imposta")) * 100).ToString("0000000000000")
                ElseIf String.IsNullOrEmpty(dr2("PAL5").ToString.Trim) Then
                    dr2("PAL5") = CDec(dr("AliquotaIVA")).ToString("00")
                    dr2("PIMP5") = Fix(CDec(dr("Imponibile")) * 100).ToString("0000000000000")
                    dr2("PIVA5") = Fix(CDec(dr("Imposta")) * 100).ToString("0000000000000")
                ElseIf String.IsNullOrEmpty(dr2("PAL6").ToString.Trim) Then
                    dr2("PAL6") = CDec(dr("AliquotaIVA")).ToString("00")
                    dr2("PIMP6") = Fix(CDec(dr("Imponibile")) * 100).ToString("0000000000000")
                    dr2("PIVA6") = Fix(CDec(dr("Imposta")) * 100).ToString("0000000000000")
                End If

            End If
        End While

        ' Combine with a single element returns the root folder itself, so Fatture.txt sits
        ' directly under RootPath.
        Dim FilePath As String = Path.Combine({_RootPath})
        If Not Directory.Exists(FilePath) Then
            Directory.CreateDirectory(FilePath)
        End If
        FilePath = Path.Combine(FilePath, "Fatture.txt")
        ' Append mode: each run adds its invoices to the existing file, in the order dt2 received
        ' them.
        Using sw As New StreamWriter(FilePath, True)
            For Each dr2 In dt2.Rows
                ' Field widths follow the dt2 column order, and unused VAT groups become spaces.
                ' When every value fits, a record is 513 characters:
                ' 6+35+35+25+2+5+11+16+1+6+8+4+8+3+10, then six groups of 2+13+13, then
                ' 13+13+6+136+1+1. PadLeft and PadRight only extend, so a longer value such as a
                ' province over two characters shifts every later field.
                Dim Righe As String() = {dr2("PCLICO").ToString.PadLeft(6, "0"c), _
                                dr2("PRAGCL").ToString.PadRight(35), _
                                    dr2("PINDCL").ToString.PadRight(35), _
                                    dr2("PLOCCL").ToString.PadRight(25), _
                                    dr2("PPROCL").ToString.PadRight(2), _
                                    dr2("PCAPCL").ToString.PadRight(5), _
                                    dr2("PIVACL").ToString.PadRight(11), _
                                    dr2("PCFICL").ToString.PadRight(16), _
                                    dr2("PESECL").ToString.PadRight(1), _
                                    dr2("PNUMFA").ToString.PadLeft(6, "0"c), _
                                    dr2("PDATFA").ToString, _
                                    dr2("PNUMSC").ToString.PadLeft(4, "0"c), _
                                    dr2("PDATSC").ToString.PadRight(8), _
                                    dr2("PNUMCA").ToString.PadLeft(3, "0"c), _
                                    dr2("PMATCA").ToString.PadRight(10), _
                                    dr2("PAL1").ToString.PadLeft(2), _
                                    dr2("PIMP1").ToString.PadLeft(13), _
                                    dr2("PIVA1").ToString.PadLeft(13), _
                                    dr2("PAL2").ToString.PadLeft(2), _
                                    dr2("PIMP2").ToString.PadLeft(13), _
                                    dr2("PIVA2").ToString.PadLeft(13), _
                                    dr2("PAL3").ToString.PadLeft(2), _
                                    dr2("PIMP3").ToString.PadLeft(13), _
                                    dr2("PIVA3").ToString.PadLeft(13), _
                                    dr2("PAL4").ToString.PadLeft(2), _
                                    dr2("PIMP4").ToString.PadLeft(13), _
                                    dr2("PIVA4").ToString.PadLeft(13), _
                                    dr2("PAL5").ToString.PadLeft(2), _
                                    dr2("PIMP5").ToString.PadLeft(13), _
                                    dr2("PIVA5").ToString.PadLeft(13), _
                                    dr2("PAL6").ToString.PadLeft(2), _
                                    dr2("PIMP6").ToString.PadLeft(13), _
                                    dr2("PIVA6").ToString.PadLeft(13), _
                                    dr2("PSCOFA").ToString.PadLeft(13, "0"c), _
                                    dr2("PTOTFA").ToString.PadLeft(13, "0"c), _
                                    dr2("PNUMPV").ToString.PadLeft(6, "0"c), _
                                    dr2("PADISP").ToString.PadRight(136), _
                                    dr2("PESTRA").ToString.PadRight(1), _
                                    dr2("PTAPPO").ToString.PadRight(1)}
                sw.WriteLine(String.Join(String.Empty, Righe))
            Next
        End Using

        ' Flags are set only after the file has been written and closed, so an error while writing
        ' leaves every invoice unflagged.
        Using DocVendTestate As New DocVendTestate(_DBParams)
            'Aggiorna i Flag per le Fatture esportate
            For Each dr2 In dt2.Rows
                ' dt2 has one row per invoice, so each document is flagged exactly once.
                DocVendTestate.SetFlagEsportato(CLng(dr2("IDDOCVEND")))
            Next
        End Using

    End Sub

    ''' <summary>
    ''' Writes a new semicolon-delimited CSV per store from uspExportCorrispettiviContabilitaTipo5,
    ''' covering a fixed window that ends today. No export flag is set, so each run reads the whole
    ''' window again and writes it to a fresh file.
    ''' </summary>
    Private Sub CalraNoCMD()
        'Questi dati arriveranno da impostazioni esterne
        Dim CodForn As String = "7100002397"
        Dim GLN As String = "4000000000065"
        Dim codRuntaDistribCMD As String = "Z016"

        Dim Diff As Decimal, _
            TotDocumento As Decimal, _
            Aliquota As Decimal

        ' Inizio is 29 days before today and Fine is today, both at midnight, a 30-day span
        ' including today; both are passed to the procedure as yyyyMMdd strings.
        Dim Inizio As Date = Now.Date.AddDays(-29)
        Dim Fine As Date = Now.Date
        Dim riga As String()
        Using PV As New PuntiVendita(_DBParams)
            Dim WHEREPV As String = String.Format("{0} = 0 AND {1} = 0", _
                                                PuntiVendita.Columns.FLMagEsterno, _
                                                PuntiVendita.Columns.FLDeposito)
            For Each dr As DataRow In PV.ItemList(Nothing, WHEREPV, PuntiVendita.Columns.Codice, Nothing, Nothing).Rows
                Dim sp As New MSSqlServer.SqlDBStoredProc("uspExportCorrispettiviContabilitaTipo5", Nothing, Nothing) With {
                    .ParamNames = New String() {"@IDPV", "@DataInizio", "@DataFine"},
                    .ParamValues = New Object() {CInt(dr(PuntiVendita.Columns.IDPV)), Inizio.ToString("yyyyMMdd"), Fine.ToString("yyyyMMdd")}}
                Dim SqlDataReader As SqlClient.SqlDataReader = New MSSqlServer().ExecStoredProcedure(sp, _DBConn, MSSqlServer.ReturnValueType.DataReader, 360)
                Dim dt As New DataTable
                dt.Load(SqlDataReader)

                Dim FilePath As String = Path.Combine(_RootPath, dr(PuntiVendita.Columns.Codice).ToString.PadLeft(8, "0"c))
                If Not Directory.Exists(FilePath) Then
                    Directory.CreateDirectory(FilePath)
                End If
                ' The name carries the run time as yyMMddHHmmss and the writer overwrites, so each
                ' run normally produces a new file per store.
                FilePath = Path.Combine(FilePath, String.Format("CalraNo_{0:yyMMddHHmmss}.csv", Now))

                Using sw As New StreamWriter(FilePath, False)
                    For Each dr2 As DataRow In dt.Rows
                        Aliquota = CDec(dr2("AliquotaIVA"))
                        TotDocumento = CDec(dr2("TotaleLordo"))
                        ' The fourth field is the result of MenoIVA on the gross total at the
                        ' row's VAT rate, with 2 as the last argument; the gross total itself is
                        ' the fifth field.
                        Diff = MenoIVA(TotDocumento, Aliquota, 2)

                        ' Amounts use the invariant culture, so the decimal mark is always a
                        ' point, as in 1234.50. The sixth field is always empty, and the last is
                        ' the receipt count.
                        riga = {CodForn,
                            GLN,
                            CDate(dr2("Data")).ToString("yyyy-MM-dd"),
                            Diff.ToString("##0.00", CultureInfo.InvariantCulture),
                            TotDocumento.ToString("##0.00", CultureInfo.InvariantCulture),
                            String.Empty, 'Occupazione suolo
                            codRuntaDistribCMD,
                            CInt(dr2("NumScontrini")).ToString}

                        sw.WriteLine(String.Join(";", riga))

                    Next
                End Using

            Next
        End Using

    End Sub

    ''' <summary>
    ''' Returns True when any TipoDR row of the receipt held in _dtScontrinoDett has Codice as the
    ''' first '|'-separated piece of InfoDC. It reads the class field rather than a parameter, so
    ''' its answer is meaningful only after the caller has loaded that receipt's rows.
    ''' </summary>
    Private Function GMF_CkeckCodOfferta(ByVal Codice As String) As Boolean
        Dim Esito As Boolean = False
        ' The filter compares CodTipo with the numeric value of TipoDR, produced by the :D format.
        For Each dr As DataRow In _dtScontrinoDett.Select(String.Format("{0} = {1:D}", _
                                                                        ScontrinoDettaglio.Columns.CodTipo, _
                                                                        ScontrinoDettaglio_Tipo.TipoDR))
            Dim infoDC As String = dr("InfoDC").ToString
            ' An empty InfoDC gives Nothing and the row is skipped. Split always returns at least
            ' one element, so Length > 0 holds whenever infos is set.
            Dim infos() As String = If(String.IsNullOrEmpty(infoDC), Nothing, infoDC.Split("|"c))

            If Not infos Is Nothing AndAlso infos.Length > 0 AndAlso infos(0) = Codice Then
                Esito = True
                Exit For
            End If
        Next
        Return Esito
    End Function

    ''' <summary>
    ''' Builds the 100 header record: fixed prefix, 33 blanks, till code zero-padded to 16, 8
    ''' blanks, start date, 34 blanks, and the fiscal number in five digits with a trailing pipe.
    ''' Till 3 becomes 0000000000000003, and fiscal number 42 becomes 00042.
    ''' </summary>
    Private Function GMF_GetRecTestata(ByVal Scontrino As DataRow) As String
        'tracciato record = "#CO.ge#nnnnnnn#ggmmaa#cccccccc#ppppp#hhmmss#tt#ssssss#ppppp#qqqqqqqq#ppppppppp#pppppppppppp#ZZZZZZZZZZ#bb#cc#LL#pppppppppp"
        Dim blanks As String
        Dim dt As Date
        'Inizializza la lunghezza dello StringBuilder
        Dim sb As New StringBuilder(400)

        'Compone il Record Testata
        '"#100#" Tipo Record
        '"V"
        '"001" -> Uso default 001, da verificare se può essere diverso si è ricevuto istruzione
        sb.Append("|100|V|001|")

        'Autorizzazione (33 c)
        blanks = Space(33)
        sb.Append(blanks & "|")

        'Registratore di Cassa
        sb.Append(Scontrino("CodRegCassa").ToString.PadLeft(16, "0"c) & "|")

        'Magazziniere
        sb.Append(Space(8) & "|")

        'Data 
        dt = CDate(Scontrino("Inizio"))
        ' The pipes are literal characters inside the custom date format, so day, month and
        ' two-digit year each end with '|'.
        sb.Append(dt.ToString("dd|MM|yy|"))

        'Filler + Flag documento aggiunto
        sb.Append(Space(34) & "|")

        'Numero documento
        sb.Append(CInt(Scontrino("NumFiscale")).ToString("00000|"))

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Produces the 014 card record only when CodTessera is not blank; the caller writes nothing
    ''' when the result is empty. Card 123 gives |014|V|0000000000000123|.
    ''' </summary>
    Private Function GMF_GetRecTesseraFid(ByVal Scontrino As DataRow) As String
        Dim sb As StringBuilder = Nothing

        Dim NumTessera As String = Scontrino("CodTessera").ToString.Trim

        If Not String.IsNullOrEmpty(NumTessera) Then
            'Compone il Record Tessera
            '"#014#" Tipo Record
            '"V"
            'Numero Tessera Fid
            sb = New StringBuilder(400)
            sb.Append("|014|V|")
            sb.Append(NumTessera.PadLeft(16, "0"c) & "|")

        End If

        ' Returns String.Empty rather than Nothing, so the caller's IsNullOrEmpty test covers the
        ' no-card case.
        If Not sb Is Nothing Then
            Return sb.ToString
        Else
            Return String.Empty
        End If

    End Function

    ''' <summary>
    ''' Sale row (RF/RC/RP/RS) as the 002 record: "|001|V|", the CEDI supplier code (else the till
    ''' code) in 16, description in 20, department in 3, unit price, VAT rate, signed amount and
    ''' quantity (the weight for weighed rows).
    ''' </summary>
    Private Function GMF_GetRecRigaVend(ByVal ScontrinoDett As DataRow) As String
        Dim sb As New StringBuilder(400)
        sb.Append("|001|V|")

        Dim Codice As String = ScontrinoDett("Codice").ToString
        ' The till code resolves to an article through _dtArtCodCassa, then to a supplier code
        ' through _dtArtForn. When either lookup fails, the till code itself is written; when
        ' several supplier rows match, the first wins. Leading zeros are stripped before
        ' right-aligning in 16: 000123 is written as 13 spaces followed by 123.
        Dim drArtCodCassa As DataRow = _dtArtCodCassa.Rows.Find(Codice)
        Dim drArtForn() As DataRow = If(drArtCodCassa Is Nothing, New DataRow() {}, _
            _dtArtForn.Select(String.Format("{0} = {1}", ArticoliForn.Columns.IDArt, drArtCodCassa(ArtCodiciCassa.Columns.IDArt))))
        sb.Append(If(drArtForn.Length = 0, Codice, drArtForn(0)(ArticoliForn.Columns.CodArtForn).ToString.TrimStart("0"c).Trim).PadLeft(16) & "|")

        Dim Descr As String = ScontrinoDett("Descrizione").ToString.ToUpper.Trim
        ' Upper-cased and forced to exactly 20 characters, either cut or space-padded.
        sb.Append(If(Descr.Length < 20, Descr.PadRight(20), Descr.Substring(0, 20)) & "|")
        ' Department zero-padded to 3: 7 becomes 007.
        sb.Append(ScontrinoDett("CodRepartoCassa").ToString.PadLeft(3, "0"c) & "|")

        Dim Importo As Decimal = CDec(ScontrinoDett("Importo"))
        ' A nonzero weight replaces the piece count, so weighed rows are priced per unit of
        ' weight: 3.90 for 1.3 gives 3.00. With both weight and count zero, the whole amount
        ' becomes the price.
        Dim Qta As Decimal = If(CDec(ScontrinoDett("Peso")) <> 0, CDec(ScontrinoDett("Peso")), CDec(ScontrinoDett("Quantita")))
        Dim Prezzo As Decimal = If(Qta = 0, Importo, Math.Round(Importo / Qta, 2, MidpointRounding.AwayFromZero))
        ' The pipe is part of the numeric format, so PadLeft(14) right-aligns value and pipe
        ' together. The unit price is written unsigned while the amount keeps its sign: a return
        ' of -2.50 for one piece gives price 2.50| and amount -2.50|.
        sb.Append(Math.Abs(Prezzo).ToString("########0.00|", CultureInfo.InvariantCulture).PadLeft(14))
        ' Rate in invariant 00.00 form: 22 gives 22.00| and 4 gives 04.00|.
        sb.Append(CDec(ScontrinoDett("AliquotaIVA")).ToString("00.00|", CultureInfo.InvariantCulture))
        sb.Append(Importo.ToString("########0.00|", CultureInfo.InvariantCulture).PadLeft(14))
        ' Quantity is unsigned, with up to three decimals and no trailing zeros: 1.250 gives 1.25
        ' and 2 gives 2. It is padded to 9, then closed by a pipe.
        sb.Append(Math.Abs(Qta).ToString("0.###", CultureInfo.InvariantCulture).PadLeft(9) & "|")

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Formats one TipoDR offer row. Rows with CodTipoInput 2 become a 002 record whose code and
    ''' description come from a fixed table of three offer types. All other rows become a 005
    ''' record. Its extra fields are taken from the '|'-separated InfoDC when present, or otherwise
    ''' filled with defaults and a code chosen from the offer type.
    ''' </summary>
    Private Function GMF_GetRecRigaOfferta(ByVal ScontrinoDett As DataRow) As String
        Dim infoDC As String
        Dim infos() As String
        Dim sb As New StringBuilder(400)

        Dim CodTipoOfferta As OffertaDettaglio_Tipo

        'Compone una riga Offerta con codice a barre (come tipoInput = tasto funzione)
        If CShort(ScontrinoDett("CodTipoInput")) = 2 Then
            sb.Append("|002|V|")

            ' Offer types other than the three below leave code and description empty.
            Dim Codice As String = String.Empty
            Dim Descr As String = String.Empty
            ' The Short read from the row is assigned to the enum without checking that it names a
            ' member.
            CodTipoOfferta = CShort(ScontrinoDett("CodTipoOfferta"))
            Select Case CodTipoOfferta
                Case OffertaDettaglio_Tipo.Fid_Sconto_percentuale
                    Codice = "12"
                    Descr = "SCONTO"
                Case OffertaDettaglio_Tipo.Fid_Sconto_a_valore
                    Codice = "11"
                    Descr = "SCONTO"
                Case OffertaDettaglio_Tipo.Off_Pagamento_supplementare
                    Codice = "2"
                    Descr = "SUPPLEMENTO"
            End Select

            ' The same code is used twice: right-aligned in 16 here, and zero-padded to 3 in the
            ' department slot, so 12 yields 012 there.
            sb.Append(Codice.PadLeft(16) & "|")

            ' PadLeft right-aligns the description, unlike the left-aligned description of the 001
            ' record.
            sb.Append(Descr.PadLeft(20) & "|")

            sb.Append(Codice.PadLeft(3, "0"c) & "|")

            ' As in the 001 record, the price slot holds the absolute amount and the amount slot
            ' keeps the sign; the quantity written is always 1.
            sb.Append(Math.Abs(CDec(ScontrinoDett("Importo"))).ToString("########0.00|", CultureInfo.InvariantCulture).PadLeft(14))

            sb.Append(CDec(ScontrinoDett("AliquotaIVA")).ToString("00.00|", CultureInfo.InvariantCulture))

            sb.Append(CDec(ScontrinoDett("Importo")).ToString("########0.00|", CultureInfo.InvariantCulture).PadLeft(14))

            sb.Append(("1").PadLeft(9) & "|")

        Else
            ' A non-empty InfoDC is read by position: piece 0 the five-digit code, 1 the
            ' four-digit code, 2 copied as is, 3 zero-padded to five, 4 the barcode. Because
            ' indices up to 4 are read, it needs at least five pieces; with fewer,
            ' IndexOutOfRangeException is thrown.
            infoDC = ScontrinoDett("InfoDC").ToString
            infos = If(String.IsNullOrEmpty(infoDC), Nothing, infoDC.Split("|"c))

            sb.Append("|005|V|")
            'Codice da GM
            sb.Append((If(infos Is Nothing, "00000", infos(0).PadLeft(5, "0"c)) & "|"))

            'Descrizione per offerte (20 caratteri)
            Dim Descr As String = ScontrinoDett("Descrizione").ToString.ToUpper.Trim
            ' Upper-cased and forced to exactly 20 characters, left-aligned.
            Descr = If(Descr.Length < 20, Descr.PadRight(20), Descr.Substring(0, 20))
            sb.Append(Descr & "|")

            'Compone il Record Riga Offerta
            '"#006#" Tipo Record
            '"V"
            'Numero Tessera Fid 16 o 11/13 caratteri
            '"ssssss"-> Codice Necessita di Matching Sydadex - GM
            '"bbbbbbbbb"-> barcode da cercare eventualmente dall'anagrafica"
            '"pppppppppp" Importo di Riga

            'Inserisce l'importo partico solo nel caso che NON 
            'si tratti di una Offerta valore o  prezzo/X
            Select Case CShort(ScontrinoDett("CodTipoOfferta"))
                ' For these four types the amount slot holds the negated points instead of the
                ' amount: Punti 150 gives -150.00| right-aligned in 14.
                Case OffertaDettaglio_Tipo.Off_Prezzo_per_X,
                     OffertaDettaglio_Tipo.Fid_Punto_a_rapporto,
                     OffertaDettaglio_Tipo.Fid_Sconto_a_Valore_su_reparto,
                     OffertaDettaglio_Tipo.Fid_Punto_a_Valore
                    'Nel caso di punto a valore  o sconto a valore riscrive l'importo -punti per compatibilità
                    sb.Append((-1 * CDec(ScontrinoDett("Punti"))).ToString("########0.00|", CultureInfo.InvariantCulture).PadLeft(14))
                Case Else
                    ' All other types write the signed amount.
                    sb.Append(CDec(ScontrinoDett("Importo")).ToString("########0.00|", CultureInfo.InvariantCulture).PadLeft(14))
            End Select

            'IVA dipendente dal codice raparto classe  "AA,TT"
            '"AA" % Aliquota IVA
            sb.Append(CDec(ScontrinoDett("AliquotaIVA")).ToString("00.00|", CultureInfo.InvariantCulture))

            ' Without InfoDC the four-digit code is chosen from the offer type, and types not
            ' listed fall back to 0000; the codes are written as they stand.
            If infos Is Nothing Then
                Dim codRDR As String
                'Cerca di dedurre il Tipo Offerta 
                Select Case CShort(ScontrinoDett("CodTipoOfferta"))
                    Case OffertaDettaglio_Tipo.Sct_Perc_su_reparto
                        codRDR = "0031"
                    Case OffertaDettaglio_Tipo.Omaggio_prodotto_generico
                        codRDR = "0002"
                    Case OffertaDettaglio_Tipo.Fid_Sconto_percentuale
                        codRDR = "0004"
                    Case OffertaDettaglio_Tipo.Off_Prezzo_a_valore
                        codRDR = "0005"
                    Case OffertaDettaglio_Tipo.Off_Prezzo_per_X, OffertaDettaglio_Tipo.Fid_Punto_a_rapporto
                        codRDR = "1000"
                    Case OffertaDettaglio_Tipo.Omaggio_combinazione_prodotto_omaggio
                        codRDR = "0001"
                    Case OffertaDettaglio_Tipo.Fid_Sconto_a_valore
                        codRDR = "0003"
                    Case OffertaDettaglio_Tipo.Off_1X_2X
                        codRDR = "0008"
                    Case OffertaDettaglio_Tipo.Off_Quantita_limite_scontata
                        codRDR = "0010"
                    Case OffertaDettaglio_Tipo.Off_Applicazioni_periodiche_prezzo_bloccato
                        codRDR = "0011"
                    Case OffertaDettaglio_Tipo.Fid_Sconto_a_Valore_su_reparto, OffertaDettaglio_Tipo.Fid_Punto_a_Valore
                        codRDR = "0007"
                    Case Else
                        codRDR = "0000"
                End Select
                sb.Append(codRDR & "|")

            Else
                'Viene indicata dal 4 campo
                sb.Append(infos(1).PadLeft(4, "0"c) & "|")
            End If

            'Zona Disponibile 60bytes
            sb.Append(Space(60) & "|")

            'Non sa da analizzare
            sb.Append((If(infos Is Nothing, "1", infos(2)) & "|"))

            'Barcode se non è fornita la codifica GM
            sb.Append((If(infos Is Nothing, "00001", infos(3).PadLeft(5, "0"c)) & "|"))

            'Prende il valore del Barcode
            If infos Is Nothing OrElse String.IsNullOrEmpty(infos(4)) Then
                ' The barcode fallback uses the same two-step lookup as GMF_GetRecRigaVend: till
                ' code to article, then article to the first supplier code with leading zeros
                ' removed, else the till code, always right-aligned in 16.
                Dim Codice As String = ScontrinoDett("Codice").ToString
                Dim drArtCodCassa As DataRow = _dtArtCodCassa.Rows.Find(Codice)
                If drArtCodCassa Is Nothing Then
                    sb.Append(Codice.PadLeft(16) & "|")
                Else
                    Dim drArtForn() As DataRow = _dtArtForn.Select(String.Format("{0} = {1}", _
                                                                                 ArticoliForn.Columns.IDArt, _
                                                                                 drArtCodCassa(ArtCodiciCassa.Columns.IDArt)))
                    If drArtForn.Length = 0 Then
                        sb.Append(Codice.PadLeft(16) & "|")
                    Else
                        sb.Append(drArtForn(0)(ArticoliForn.Columns.CodArtForn).ToString.TrimStart("0"c).Trim.PadLeft(16) & "|")
                    End If
                End If
            Else
                ' An explicit barcode in piece 4 takes precedence and is only right-aligned.
                sb.Append((infos(4).PadLeft(16) & "|"))

            End If
        End If

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Closes a receipt with its end time and total. Each date and time part ends with a literal
    ''' pipe from the format, and the total uses ten integer digits and two decimals: 12.5 gives
    ''' 0000000012.50|.
    ''' </summary>
    Private Function GMF_GetRecFineScontrino(ByVal Scontrino As DataRow) As String
        'Compone il Record Fine Scontrino
        '"#200#" Tipo Record
        '"V"
        '"AAAAAAAAAAAAA"
        'Ora scontrino
        'Totlae Imponibile Documento
        Dim sb As New StringBuilder(400)
        sb.Append("|200|V|")
        Dim dt As Date = CDate(Scontrino("Fine"))
        sb.Append(dt.ToString("dd|MM|yy|HH|mm|ss|"))
        sb.Append(CDec(Scontrino("Totale")).ToString("0000000000.00|", CultureInfo.InvariantCulture))
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Runs uspExportCorrispettiviContabilitaTipo6 through GetDataTable for one store, supplier and
    ''' day; the caller writes the VEN file only when this returns rows.
    ''' </summary>
    Private Function GetDatiVendArt(ByVal IDPV As Integer, ByVal IDFornitore As Integer, ByVal Data As Date) As DataTable
        Dim sp As New MSSqlServer.SqlDBStoredProc("uspExportCorrispettiviContabilitaTipo6", Nothing, Nothing) With {
            .ParamNames = New String() {"@IDPV", "@IDFornitore", "@Data"},
            .ParamValues = New Object() {IDPV, IDFornitore, Data}}
        Return New MSSqlServer().GetDataTable(sp, _DBConn, Nothing, Nothing, False, Nothing)
    End Function

    ''' <summary>
    ''' Exports one store for every date returned by DateToExportContabilita. For each date with
    ''' receipts it writes the DC receipt file, the VEN article file when article data exists, and a
    ''' DATIGIOR line. It then zips those files into a TRASMIS archive in the store folder and flags
    ''' the date. Dates without receipts produce no files.
    ''' </summary>
    Private Sub GrandiMagazziniTalsano(ByVal IDPV As Integer, ByVal CodPV As String)
        'Genera le destinazioni dei files
        Dim filenameScontr, filenameVendArt As String
        Dim Path_PV As String = Path.Combine(_RootPath, CodPV.PadLeft(8, "0"c))

        If Not Directory.Exists(Path_PV) Then
            Directory.CreateDirectory(Path_PV)
        End If

        'Popola le impostazioni per la codifica 
        Using Arts As New Anag.Articoli.ArtCodiciCassa(_DBParams)
            ' Only IDArt and Codice are loaded, which is all that GMF_GetRecRigaVend and
            ' GMF_GetRecRigaOfferta read from this table.
            _dtArtCodCassa = Arts.ItemList(New String() {ArtCodiciCassa.Columns.IDArt, ArtCodiciCassa.Columns.Codice}, Nothing, Nothing, Nothing, Nothing)
        End Using

        'Prepara la Tabella di Appoggio per localizzare i codici Articoli
        'relativi al Fornitore CEDI 
        Dim CodCEDI As Integer
        Using Fornitori As New Fornitori(_DBParams)
            ' The supplier ID from GetItemIDCeDi restricts _dtArtForn to that supplier's codes and
            ' is also passed to GetDatiVendArt.
            CodCEDI = Fornitori.GetItemIDCeDi(False)
            Using ArtForn As New Anag.Articoli.ArticoliForn(_DBParams)
                _dtArtForn = ArtForn.ItemList(Nothing,
                                              String.Format("{0} = {1}",
                                                  ArticoliForn.Columns.IDFornitore,
                                                  CodCEDI),
                                              Nothing, Nothing, Nothing)
            End Using
        End Using

        Using Scontrini As New Scontrini(_DBParams)
            Using ScontriniDettaglio As New ScontriniDettaglio(_DBParams)
                Dim CollDate As Collection(Of DateTime) = Scontrini.DateToExportContabilita(IDPV)
                Dim Data As Date
                Dim k As Integer
                Dim j As Integer
                Dim WHERE1, WHERE2, ORDER As String
                Dim CollFilesToZip As Collection(Of String)

                For i As Integer = 0 To CollDate.Count - 1 Step 1
                    ' A fresh list per date, so each zip holds only that date's files.
                    CollFilesToZip = New Collection(Of String)

                    Data = CollDate(i)

                    'Carica gli scontrini da esportare contabilmente 
                    'con le scorte essendo la tipologia di uscita del post vendita una 
                    'distribuzione ai punti vendita
                    WHERE1 = String.Format("{0} = {1} AND " &
                                           "{2} BETWEEN '{3:yyyyMMdd}' AND '{4:yyyyMMdd} 23:59:59' AND ",
                                           Scontrini.Columns.IDPV, IDPV,
                                           Scontrini.Columns.Inizio, Data, Data) &
                           String.Format("{0} = {1:D} AND {2} = {3:D}",
                                         Scontrini.Columns.CodTipo, Scontrini_Tipo.TipoDR,
                                         Scontrini.Columns.CodStato, Scontrini_Stato.Emesso)
                    ' The filter above spans the day from midnight to 23:59:59 and keeps TipoDR
                    ' receipts in state Emesso. Ordering by till and then start time lists each
                    ' till's receipts in sequence.
                    ORDER = String.Format("{0}, {1}", Scontrini.Columns.CodRegCassa, Scontrini.Columns.Inizio)
                    'Carica gli scontrini (DataTable dtScontrini
                    _dtScontrini = Scontrini.ItemList(Nothing, WHERE1, ORDER, Nothing, Nothing)

                    'Scrive lo scontrino in scarico
                    '"_00000"
                    filenameScontr = Path.Combine(Path_PV, String.Format("DC{0:00000}", Integer.Parse(CodPV)))
                    ' The DC file name is DC followed by the store code read as an integer in five
                    ' digits (code 12 gives DC00012); Integer.Parse throws for a non-numeric code.
                    ' The DC file is rewritten for each date, whereas the VEN and DATIGIOR files
                    ' are appended.
                    If _dtScontrini.Rows.Count > 0 Then
                        Dim drScontrino, drRiga As DataRow, Sconto As String

                        'File creation and writing with header...
                        Using sw As New StreamWriter(filenameScontr, False)
                            'compose start of depot as "|999|00000nnnnN|"
                            sw.WriteLine(String.Format("|999|{0}|", CodPV.PadLeft(9, "0"c)))

                            ' The file opens with a store line padded with zeros to nine. Each
                            ' receipt then writes its header, an optional card record, the detail
                            ' records in NumRiga order and the end record.
                            For j = 0 To _dtScontrini.Rows.Count - 1 Step 1
                                'Estrae Scontrino Testata
                                drScontrino = _dtScontrini.Rows(j)

                                sw.WriteLine(GMF_GetRecTestata(drScontrino))

                                Sconto = GMF_GetRecTesseraFid(drScontrino)
                                If Not String.IsNullOrEmpty(Sconto) Then
                                    sw.WriteLine(Sconto)
                                End If

                                'Carica tutti gli scontrini dettaglio relativi all'IDScontrino attuale
                                WHERE2 = String.Format("{0} = {1} AND {2} = {3:D} AND ",
                                                       ScontrinoDettaglio.Columns.IDScontrino, drScontrino(Scontrini.Columns.IDScontrino),
                                                       ScontrinoDettaglio.Columns.CodStato, Scontrini_Stato.Emesso) &
                                       String.Format("{0} IN ({1:D}, {2:D}, {3:D},
                                                                 {4:D},{5:D})",
                                                     ScontrinoDettaglio.Columns.CodTipo,
                                                     ScontrinoDettaglio_Tipo.TipoRF,
                                                     ScontrinoDettaglio_Tipo.TipoDR,
                                                     ScontrinoDettaglio_Tipo.TipoRC,
                                                     ScontrinoDettaglio_Tipo.TipoRP,
                                                     ScontrinoDettaglio_Tipo.TipoRS)
                                ' Detail rows are restricted to the receipt, state Emesso and the
                                ' five types handled below, and ordered by row number.
                                ORDER = ScontrinoDettaglio.Columns.NumRiga
                                'Carica gli scontrini (DataTable _dtScontrinoDett
                                _dtScontrinoDett = ScontriniDettaglio.ItemList(Nothing, WHERE2, ORDER, Nothing, Nothing)
                                ' Sale-type rows (RF, RC, RP, RS) become 001 records and TipoDR
                                ' rows become offer records; the filter lets no other type reach
                                ' this loop.
                                For k = 0 To _dtScontrinoDett.Rows.Count - 1 Step 1
                                    drRiga = _dtScontrinoDett.Rows(k)
                                    Select Case CShort(drRiga(ScontrinoDettaglio.Columns.CodTipo))
                                        Case ScontrinoDettaglio_Tipo.TipoRF, ScontrinoDettaglio_Tipo.TipoRC, ScontrinoDettaglio_Tipo.TipoRP, ScontrinoDettaglio_Tipo.TipoRS
                                            'Solo le righe fiscalizzate devono essere esportate
                                            sw.WriteLine(GMF_GetRecRigaVend(drRiga))
                                        Case ScontrinoDettaglio_Tipo.TipoDR
                                            'Prevede sempre uno scontrino dettaglio DR
                                            'per ogni riga offerta nello scontrino originale
                                            sw.WriteLine(GMF_GetRecRigaOfferta(drRiga))
                                    End Select

                                Next

                                sw.WriteLine(GMF_GetRecFineScontrino(drScontrino))
                            Next
                        End Using

                        CollFilesToZip.Add(filenameScontr)

                        Dim dtDatiVendArt As DataTable = GetDatiVendArt(IDPV, CodCEDI, Data)
                        If dtDatiVendArt.Rows.Count > 0 Then
                            ' The VEN file name is the store code zero-padded to five (VEN00012),
                            ' and the file is opened in append mode.
                            filenameVendArt = Path.Combine(Path_PV, String.Format("VEN{0}", CodPV.ToString.PadLeft(5, "0"c)))

                            Dim Str As String
                            Dim ValVend, ValVendOff, Qta, QtaOff As Decimal

                            'File creation and writing with header...
                            Using sw As New StreamWriter(filenameVendArt, True)
                                For k = 0 To dtDatiVendArt.Rows.Count - 1 Step 1
                                    drRiga = dtDatiVendArt.Rows(k)
                                    ' Generico rows count pieces, while other types use the
                                    ' measured quantity; the matching offer quantity column is
                                    ' chosen the same way.
                                    If CShort(drRiga("CodTipoVendArt")) = ArtCodiciCassa_Tipo.Generico Then
                                        Qta = CDec(drRiga("Quantita"))
                                        QtaOff = CDec(drRiga("QuantitaOff"))
                                    Else
                                        Qta = CDec(drRiga("QtaMisura"))
                                        QtaOff = CDec(drRiga("QtaMisuraOff"))
                                    End If
                                    ValVend = CDec(drRiga("ValVend"))
                                    ValVendOff = CDec(drRiga("ValVendOff"))
                                    ' Fixed 100-character record when values fit: store 9, date 8,
                                    ' department 4, supplier code 9, till code 13, 3 blanks,
                                    ' quantity in thousandths 9, a blank, literal 02, and value in
                                    ' thousandths 11. Then come the non-offer quantity and value
                                    ' in hundredths (8 and 7), the offer quantity and value (8 and
                                    ' 7), and a final blank. Qta 2 with QtaOff 0.5 prints
                                    ' 000002000, 00000150 and 00000050.
                                    Str = CodPV.ToString.PadLeft(9, "0"c) & _
                                        Data.ToString("yyyyMMdd") & _
                                        drRiga("CodRepCassa").ToString.PadLeft(4, "0"c) & _
                                        drRiga("CodArtForn").ToString.PadLeft(9, "0"c) & _
                                        drRiga("CodArtCassa").ToString.PadLeft(13, "0"c) & _
                                        Space(3) & _
                                        Fix(Qta * 1000).ToString("000000000") & _
                                        Space(1) & _
                                        "02" & _
                                        Fix(ValVend * 1000).ToString("00000000000") & _
                                        Fix((Qta - QtaOff) * 100).ToString("00000000") & _
                                        Fix((ValVend - ValVendOff) * 100).ToString("0000000") & _
                                        Fix(QtaOff * 100).ToString("00000000") & _
                                        Fix(ValVendOff * 100).ToString("0000000") & _
                                        Space(1)
                                    sw.WriteLine(Str)
                                Next
                            End Using
                            CollFilesToZip.Add(filenameVendArt)
                        End If

                        'Crea il file DATIGIOR.TXT per la conferma dell'avvenut trasmissione
                        filenameVendArt = Path.Combine(Path_PV, "DATIGIOR.TXT")
                        ' filenameVendArt is reused for the DATIGIOR.TXT path, and that path is
                        ' what gets added to the zip list.
                        Using swCont As New StreamWriter(filenameVendArt, True)
                            ' Day total in truncated cents and receipt count, from _dtScontrini,
                            ' which still holds this date's receipts: 1234.56 over 17 receipts
                            ' gives the date, then !000123456!000017!.
                            Dim Totale As Decimal = Fix(CDec(_dtScontrini.Compute(String.Format("SUM({0})", Scontrini.Columns.Totale), Nothing)) * 100)
                            swCont.WriteLine(String.Format("!{0:ddMMyyyy}!{1:000000000}!{2:000000}!", Data, Totale, _dtScontrini.Rows.Count))
                        End Using
                        CollFilesToZip.Add(filenameVendArt)

                        'Compress Files and Copy into zip
                        Dim objZip As New Sydadex.Shared.SevenZipCompress
                        ' The archive gathers the files listed for this date and is written to the
                        ' store folder as TRASMIS_ followed by the date in yyyyMMdd.
                        objZip.Compress(CollFilesToZip.ToArray(),
                                        Path.Combine(Path_PV, String.Format("TRASMIS_{0:yyyyMMdd}.zip", Data)),
                                        True,
                                        Sydadex.Shared.SevenZipCompress.CompressionLevel.Normal,
                                        Sydadex.Shared.SevenZipCompress.CompressionMethod.Deflate,
                                        Sydadex.Shared.SevenZipCompress.OutArchiveFormat.Zip,
                                        False,
                                        False)

                        ' Flagging comes last, so an exception while writing or zipping leaves the
                        ' date unflagged.
                        Scontrini.SetExportFlagContabilita(IDPV, Data)
                    End If
                Next

            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Runs the per-store export for every store ID that GetItemIDs returns with the same store
    ''' filter as the other layouts, in Codice order; each store's code is read with GetItemCode
    ''' before the call.
    ''' </summary>
    Private Sub GrandiMagazziniTalsano()
        Using PV As New PuntiVendita(_DBParams)
            Dim PVIDs As Collection(Of Integer) = PV.GetItemIDs(String.Format("{0} = 0 AND {1} = 0",
                                                                              PuntiVendita.Columns.FLMagEsterno,
                                                                              PuntiVendita.Columns.FLDeposito),
                                                                PuntiVendita.Columns.Codice,
                                                                0)

            Dim IDPV As Integer, CodPV As String
            For i As Integer = 0 To PVIDs.Count - 1 Step 1
                IDPV = PVIDs(i)
                CodPV = PV.GetItemCode(IDPV)
                GrandiMagazziniTalsano(IDPV, CodPV)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Aggregates the fiscal rows of one receipt in two stages. First, RF rows are summed per
    ''' Codice into _dtRigheAggSct, and nonzero TipoDR rows add their amount to ValoreOfferte of the
    ''' matching code. Then each aggregated code is merged into the per-day _dtRigheAgg under the
    ''' key (Codice, has-offer), adding quantity, weight and the amount including offers, and
    ''' counting one receipt. EvbeRex calls it once per receipt.
    ''' </summary>
    Private Sub AggregaRigheVend(ByVal Righe As DataTable)
        'DataTable per gli scontrini aggregati
        If _dtRigheAggSct Is Nothing Then
            ' Created on first use with its key on Codice; later calls only clear it.
            _dtRigheAggSct = New DataTable
            _dtRigheAggSct.Columns.Add(New DataColumn("NumRiga", GetType(Integer)))
            _dtRigheAggSct.Columns.Add(New DataColumn("Codice", GetType(String)))
            ' IDArt is kept as text and later inserted unquoted into a Select filter on
            ' ArticoliForn.IDArt.
            _dtRigheAggSct.Columns.Add(New DataColumn("IDArt", GetType(String)))
            _dtRigheAggSct.Columns.Add(New DataColumn("CodArt", GetType(String)))
            _dtRigheAggSct.Columns.Add(New DataColumn("DescrArt", GetType(String)))
            _dtRigheAggSct.Columns.Add(New DataColumn("Descrizione", GetType(String)))
            _dtRigheAggSct.Columns.Add(New DataColumn("Quantita", GetType(Integer)))
            _dtRigheAggSct.Columns.Add(New DataColumn("Peso", GetType(Decimal)))
            _dtRigheAggSct.Columns.Add(New DataColumn("Importo", GetType(Decimal)))
            _dtRigheAggSct.Columns.Add(New DataColumn("AliquotaIVA", GetType(Decimal)))
            _dtRigheAggSct.Columns.Add(New DataColumn("CodRepartoCassa", GetType(Integer)))
            _dtRigheAggSct.Columns.Add(New DataColumn("DescrRepartoCassa", GetType(String)))
            ' The zero default lets the TipoDR pass add to ValoreOfferte without a null check, and
            ' marks codes that had no discount.
            _dtRigheAggSct.Columns.Add(New DataColumn("ValoreOfferte", GetType(Decimal)) With {.DefaultValue = Decimal.Zero})

            _dtRigheAggSct.PrimaryKey = {_dtRigheAggSct.Columns("Codice")}
        Else
            ' Cleared on every call, so the table holds only the receipt being processed, even
            ' when Righe is empty.
            _dtRigheAggSct.Rows.Clear()
        End If

        If _dtRigheAgg Is Nothing Then
            _dtRigheAgg = New DataTable
            _dtRigheAgg.Columns.Add(New DataColumn("Codice", GetType(String)))
            _dtRigheAgg.Columns.Add(New DataColumn("FLOfferta", GetType(Boolean)))
            _dtRigheAgg.Columns.Add(New DataColumn("IDArt", GetType(String)))
            _dtRigheAgg.Columns.Add(New DataColumn("CodArt", GetType(String)))
            _dtRigheAgg.Columns.Add(New DataColumn("DescrArt", GetType(String)))
            _dtRigheAgg.Columns.Add(New DataColumn("Quantita", GetType(Integer)))
            _dtRigheAgg.Columns.Add(New DataColumn("Peso", GetType(Decimal)))
            _dtRigheAgg.Columns.Add(New DataColumn("Importo", GetType(Decimal)))
            _dtRigheAgg.Columns.Add(New DataColumn("CodRepartoCassa", GetType(Integer)))
            _dtRigheAgg.Columns.Add(New DataColumn("DescrRepartoCassa", GetType(String)))
            _dtRigheAgg.Columns.Add(New DataColumn("NumScontrini", GetType(Integer)))
            ' The composite key keeps discounted and full-price sales of one code in separate
            ' rows. Nothing in this method clears the table; it keeps growing across calls until
            ' EvbeRex empties it.
            _dtRigheAgg.PrimaryKey = {_dtRigheAgg.Columns("Codice"), _dtRigheAgg.Columns("FLOfferta")}

        End If

        ' An empty receipt leaves _dtRigheAggSct empty and _dtRigheAgg untouched.
        If Righe.Rows.Count > 0 Then
            'Aggrega le righe (le carica nel DataTable _dtRigheAggSct)
            Dim WHERE As String = String.Format("{0} = {1:D}",
                                    ScontrinoDettaglio.Columns.CodTipo, ScontrinoDettaglio_Tipo.TipoRF)
            ' RF rows come in row order, so a new aggregate row takes the lowest NumRiga and the
            ' description, VAT rate and department of the first occurrence.
            Dim Rows As DataRow() = Righe.Select(WHERE, ScontrinoDettaglio.Columns.NumRiga)

            Dim drR_Sct As DataRow, drRD As DataRow, drArt As DataRow
            For i As Integer = 0 To Rows.Count - 1 Step 1
                drR_Sct = Rows(i)

                ' Repeated codes are summed: two RF rows of code X, each 1 piece for 1.50, become
                ' one row of 2 pieces for 3.00.
                drRD = _dtRigheAggSct.Rows.Find(drR_Sct(ScontrinoDettaglio.Columns.Codice))
                If drRD Is Nothing Then
                    drRD = _dtRigheAggSct.NewRow
                    drRD("NumRiga") = drR_Sct(ScontrinoDettaglio.Columns.NumRiga)
                    drRD("Codice") = drR_Sct(ScontrinoDettaglio.Columns.Codice)
                    drRD("Descrizione") = drR_Sct(ScontrinoDettaglio.Columns.Descrizione)
                    drRD("Quantita") = drR_Sct(ScontrinoDettaglio.Columns.Quantita)
                    drRD("Peso") = drR_Sct(ScontrinoDettaglio.Columns.Peso)
                    drRD("Importo") = drR_Sct(ScontrinoDettaglio.Columns.Importo)
                    drRD("AliquotaIVA") = drR_Sct(ScontrinoDettaglio.Columns.AliquotaIVA)
                    drRD("CodRepartoCassa") = drR_Sct(ScontrinoDettaglio.Columns.CodRepartoCassa)
                    drRD("DescrRepartoCassa") = drR_Sct(ScontrinoDettaglio.Columns.DescrRepartoCassa)

                    'Estrae il legame tra il Codice a Barre e l'Articolo da tab  ArrArt
                    drArt = _dtArtCodCassa.Rows.Find({drR_Sct(ScontrinoDettaglio.Columns.Codice)})
                    If drArt Is Nothing Then
                        drRD("IDArt") = String.Empty
                        drRD("CodArt") = String.Empty
                        drRD("DescrArt") = String.Empty
                    Else
                        drRD("IDArt") = drArt(ArtCodiciCassa.Columns.IDArt)
                        drRD("CodArt") = drArt(ArtCodiciCassa.Columns.CodArt)
                        drRD("DescrArt") = drArt(ArtCodiciCassa.Columns.DescrArt)
                    End If

                    _dtRigheAggSct.Rows.Add(drRD)
                Else
                    drRD("Quantita") = CInt(drRD("Quantita")) + CInt(drR_Sct(ScontrinoDettaglio.Columns.Quantita))
                    drRD("Peso") = CDec(drRD("Peso")) + CDec(drR_Sct(ScontrinoDettaglio.Columns.Peso))
                    drRD("Importo") = CDec(drRD("Importo")) + CDec(drR_Sct(ScontrinoDettaglio.Columns.Importo))
                End If
            Next

            'Aggrega per le differenze distinguendole per tipologia reso non effettuato
            WHERE = String.Format("{0} = {1:D} AND {2} <> 0",
                                    ScontrinoDettaglio.Columns.CodTipo, ScontrinoDettaglio_Tipo.TipoDR,
                                    ScontrinoDettaglio.Columns.Importo)
            ' Only TipoDR rows with a nonzero amount count as discounts: a 3.00 sale with a -0.50
            ' discount row ends with ValoreOfferte -0.50.
            Dim Rows2 As DataRow() = Righe.Select(WHERE, ScontrinoDettaglio.Columns.NumRiga)
            For i As Integer = 0 To Rows2.Count - 1 Step 1
                drR_Sct = Rows2(i)

                drRD = _dtRigheAggSct.Rows.Find(drR_Sct(ScontrinoDettaglio.Columns.Codice))
                ' A discount row whose code has no RF row in this receipt is ignored.
                If Not drRD Is Nothing Then
                    drRD("ValoreOfferte") = CDec(drRD("ValoreOfferte")) + CDec(drR_Sct(ScontrinoDettaglio.Columns.Importo))
                End If
            Next
            _dtRigheAggSct.AcceptChanges()

            'Aggrega le righe (le carica nel DataTable _dtRigheAgg)
            Dim ValOff As Decimal
            Dim FLOfferte As Boolean

            For i As Integer = 0 To _dtRigheAggSct.Rows.Count - 1 Step 1
                drR_Sct = _dtRigheAggSct.Rows(i)
                ValOff = CDec(drR_Sct("ValoreOfferte"))
                ' A code counts as discounted when its offer total is nonzero; discounts that add
                ' up to zero put it among the full-price sales.
                FLOfferte = ValOff <> 0

                drRD = _dtRigheAgg.Rows.Find({drR_Sct(ScontrinoDettaglio.Columns.Codice), FLOfferte})
                If drRD Is Nothing Then

                    drRD = _dtRigheAgg.NewRow
                    drRD("Codice") = drR_Sct(ScontrinoDettaglio.Columns.Codice)
                    drRD("FLOfferta") = FLOfferte
                    drRD("Quantita") = drR_Sct(ScontrinoDettaglio.Columns.Quantita)
                    drRD("Peso") = drR_Sct(ScontrinoDettaglio.Columns.Peso)
                    ' The amount is stored net of discounts: 3.00 plus -0.50 gives 2.50.
                    drRD("Importo") = CDec(drR_Sct(ScontrinoDettaglio.Columns.Importo)) + ValOff
                    drRD("CodRepartoCassa") = drR_Sct(ScontrinoDettaglio.Columns.CodRepartoCassa)
                    drRD("DescrRepartoCassa") = drR_Sct(ScontrinoDettaglio.Columns.DescrRepartoCassa)
                    drRD("IDArt") = drR_Sct("IDArt")
                    drRD("CodArt") = drR_Sct("CodArt")
                    drRD("DescrArt") = drR_Sct("DescrArt")
                    ' Each call adds at most one to a given key, because _dtRigheAggSct has one
                    ' row per code, so NumScontrini counts receipts rather than rows.
                    drRD("NumScontrini") = 1

                    _dtRigheAgg.Rows.Add(drRD)
                Else
                    drRD("Quantita") = CInt(drRD("Quantita")) + CInt(drR_Sct(ScontrinoDettaglio.Columns.Quantita))
                    drRD("Peso") = CDec(drRD("Peso")) + CDec(drR_Sct(ScontrinoDettaglio.Columns.Peso))
                    drRD("Importo") = CDec(drRD("Importo")) + CDec(drR_Sct(ScontrinoDettaglio.Columns.Importo)) + ValOff
                    drRD("NumScontrini") = CInt(drRD("NumScontrini")) + 1
                End If

            Next
            _dtRigheAgg.AcceptChanges()

        End If

    End Sub

    ''' <summary>
    ''' Builds the 01 header of one receipt. The receipt identifier is the market code padded with
    ''' underscores to 10, the start date as yyMMdd, the till zero-padded to 2 and the transaction
    ''' zero-padded to 6. Market ABC, till 3, transaction 45 give ABC_______, the date, 03 and
    ''' 000045. The same identifier is rebuilt identically in the 02, 03 and 04 records.
    ''' </summary>
    Private Function EvbeRex_GetRecTestata(ByVal CodIDMercato As String,
                                                 ByVal Scontrino As DataRow) As String
        Const Separator As String = "|"

        Dim CodRegCassa As String = Scontrino(Scontrini.Columns.CodRegCassa).ToString
        Dim NumTransazione As String = CInt(Scontrino(Scontrini.Columns.NumTransazione)).ToString
        Dim InizoScontrino As Date = CDate(Scontrino(Scontrini.Columns.Inizio))

        ' Dates are formatted without a culture, so '/' in the pattern is replaced by the current
        ' culture's date separator; the Separator appended to a format string is a literal pipe.
        Dim sb As New StringBuilder(400)

        'IDTipoRecord
        sb.Append("|01|")

        'Codice Id Punto Vendita (AO36)
        sb.Append(CodIDMercato & Separator)

        'Cod Reg Cassa
        sb.Append(CodRegCassa & Separator)

        'Numero transazione
        sb.Append(NumTransazione & Separator)

        'Data Ora Transazione (con T tra data e ora)
        sb.Append(InizoScontrino.ToString("dd/MM/yyyy-HH-mm-ss" & Separator))

        ''Data Transazione
        sb.Append(InizoScontrino.ToString("dd/MM/yyyy" & Separator))

        'Numero Scontrino
        Dim IDScontrino As String = CodIDMercato.PadRight(10, "_"c) & InizoScontrino.ToString("yyMMdd") & CodRegCassa.PadLeft(2, "0"c) & NumTransazione.PadLeft(6, "0"c)
        sb.Append(IDScontrino & Separator)

        'Tipo Operazione
        sb.Append("VEN" & Separator)

        'Codice Tessera Sconto
        sb.Append(Scontrino("CodTessera").ToString & Separator)

        'Dati Carta fedeltà offuscati x privacy
        'Numero Carta Fedeltà Offuscato
        sb.Append(Separator)

        'Sesso Offuscato
        sb.Append(Separator)

        'Età Offuscata
        sb.Append(Separator)

        'Zona Geografica 
        sb.Append(Separator)

        'Codice Cassiere
        sb.Append(Scontrino("CodOperatoreRegCassa").ToString & Separator)

        'Numero Fiscale
        sb.Append(CInt(Scontrino("NumFiscale")).ToString & Separator)

        'Tasso Pressofere NO ENTRY
        sb.Append("0.0" & Separator)

        'Importo Totale 
        sb.Append(CDec(Scontrino("Totale")).ToString("##0.00" & Separator, CultureInfo.InvariantCulture))

        'Numero Pezzi Totali
        sb.Append(CInt(Scontrino("NumPezzi")).ToString & Separator)

        'Tasso Cross Border Selling = 0 => NO ENTRY
        sb.Append("0.0" & Separator)

        'Importo Negativo (ignoro)
        sb.Append("NEG" & Separator)

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Builds the 06 end-of-day record: the latest date among the closings passed in, and the sums
    ''' over all of them of takings, receipt counts, and fidelity points given and spent. On an
    ''' empty table the sums would be DBNull and the conversions would throw, so the caller invokes
    ''' it only when rows exist.
    ''' </summary>
    Private Function EvbeRex_GetRecChiusuraSerale(CodIDMercato As String, RegCassaEOD As DataTable) As String
        Dim sb As New StringBuilder(400)

        'IDTipoRecord
        sb.Append("|06|")

        'Codice Id Punto Vendita (AO36)
        sb.Append(CodIDMercato.Trim & "|")

        'Data 'Chiusura
        sb.Append(CDate(RegCassaEOD.Compute(String.Format("MAX({0})", RegistratoreCassa_EOD.Columns.Data), Nothing)).ToString("dd/MM/yyyy|"))

        'Importo Corrispettivi chiusura
        sb.Append(CDec(RegCassaEOD.Compute(String.Format("SUM({0})", RegistratoreCassa_EOD.Columns.Corrispettivo), Nothing)).ToString("##0.00|", CultureInfo.InvariantCulture))

        'Numero Scontrini di chiusura
        sb.Append(CInt(RegCassaEOD.Compute(String.Format("SUM({0})", RegistratoreCassa_EOD.Columns.NumScontrini), Nothing)).ToString("##0|", CultureInfo.InvariantCulture))

        'Saldi Fidelity
        sb.Append(CInt(RegCassaEOD.Compute(String.Format("SUM({0})", RegistratoreCassa_EOD.Columns.PuntiFidErogati), Nothing)).ToString("##0|", CultureInfo.InvariantCulture))
        sb.Append(CInt(RegCassaEOD.Compute(String.Format("SUM({0})", RegistratoreCassa_EOD.Columns.PuntiFidSpesi), Nothing)).ToString("##0|", CultureInfo.InvariantCulture))

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Builds one 02 record per aggregated code of a receipt. Riga comes from _dtRigheAggSct, so
    ''' its quantity, weight and amount are totals for that code within the receipt, and
    ''' ValoreOfferte holds the code's summed discounts.
    ''' </summary>
    Private Function EvbeRex_GetRecRigaVend(CodIDMercato As String,
                                                  Scontrino As DataRow,
                                                  Riga As DataRow) As String
        Const Separator As String = "|"
        Dim sb As New StringBuilder(400)
        Dim ValOffCart As Decimal
        Dim CodRegCassa As String = Scontrino(Scontrini.Columns.CodRegCassa).ToString
        Dim NumTransazione As String = CInt(Scontrino(Scontrini.Columns.NumTransazione)).ToString
        Dim InizoScontrino As Date = CDate(Scontrino(Scontrini.Columns.Inizio))

        'IDTipoRecord
        sb.Append("|02|")

        'Codice Id Punto Vendita (16 AO36)
        sb.Append(CodIDMercato & Separator)

        'Cod Reg Cassa
        sb.Append(CodRegCassa & Separator)

        'Numero transazione
        sb.Append(NumTransazione & Separator)

        'Data Ora Transazione (con T tra data e ora)
        sb.Append(InizoScontrino.ToString("dd/MM/yyyy-HH-mm-ss" & Separator))

        ''Data Transazione
        sb.Append(InizoScontrino.ToString("dd/MM/yyyy" & Separator))

        'Numero Scontrino
        Dim IDScontrino As String = CodIDMercato.PadRight(10, "_"c) & InizoScontrino.ToString("yyMMdd") & CodRegCassa.PadLeft(2, "0"c) & NumTransazione.PadLeft(6, "0"c)
        sb.Append(IDScontrino & Separator)

        'Num Riga Scontrino
        sb.Append(IDScontrino & CInt(Riga("NumRiga")).ToString("000000") & Separator)

        'Tipo Riga (sempre Acquisto)
        sb.Append("A" & Separator)

        'Tipo Operazione VEN
        sb.Append("VEN" & Separator)

        'Tipo Transazione Vendita - Offerta/Normale
        ValOffCart = Math.Abs(CDec(Riga("ValoreOfferte")))
        ' OFF when the code carried any discount, NOR otherwise; the absolute discount is kept for
        ' the value fields further on.
        sb.Append(If(ValOffCart <> Decimal.Zero, "OFF", "NOR") & Separator)

        'Tipo Serie
        sb.Append("CAS" & Separator)

        'Cod Articolo
        sb.Append(Riga("CodArt").ToString & Separator)

        'Cod EAN Art - Cerca il Cod Articolo del Fornitore partendo dall'IDArt
        Dim drArt() As DataRow = If(String.IsNullOrEmpty(Riga("CodArt").ToString),
                                        Nothing,
                                        _dtArtForn.Select(String.Format("{0} = {1}",
                                                              ArticoliForn.Columns.IDArt, Riga("IDArt"))))
        ' The supplier code is looked up only when the code resolved to an article. The first
        ' supplier row matching IDArt is used, and an empty field is written when none matches.
        If drArt Is Nothing OrElse drArt.Length = 0 Then
            sb.Append(Separator)
        Else
            sb.Append(drArt(0)(ArticoliForn.Columns.CodArtForn).ToString.Trim & Separator)
        End If

        'Des Art Per Metodo Scarti Solo POSizione 1 xchè è gestito in modalità monocampo
        sb.Append(Riga("DescrArt").ToString & Separator)

        'Descrizione Articolo
        sb.Append(Riga("Descrizione").ToString & Separator)

        'Quantità
        Dim Qta As Integer = CInt(Riga(ScontrinoDettaglio.Columns.Quantita))
        Dim Peso As Decimal = CDec(Riga("Peso"))
        ' Weighed rows report KG and the weight with up to four decimals; the others report PZ and
        ' the piece count.
        sb.Append((If(Peso <> Decimal.Zero, "KG", "PZ") & Separator))

        'Quantita Prodotti
        sb.Append(Separator)

        'Qtà Kg Articoli Venduti
        sb.Append((If(Peso <> Decimal.Zero, Peso.ToString("##0.####", CultureInfo.InvariantCulture), Qta.ToString("##0", CultureInfo.InvariantCulture)) & Separator))

        'Qtà Kg Articoli PullBack
        sb.Append(Separator)

        'Prezzo Artico Ivato
        Dim Importo As Decimal = CDec(Riga("Importo"))
        ' Unit price is the amount over weight or pieces, rounded only by the ##0.00 format: 5.00
        ' for 3 pieces prints 1.67. With both weight and count zero, the Decimal division throws
        ' DivideByZeroException. The field after the discount is the amount minus the absolute
        ' discount, so 3.00 with -0.50 of offers prints 2.50.
        Dim ValUnit As Decimal = If(Peso <> Decimal.Zero, Importo / Peso, Importo / Qta)
        ' Prices use the invariant culture, while the VAT rate further on is formatted with #0.##
        ' and no culture. So 22 prints 22, and 10.5 prints with the current culture's decimal
        ' mark.
        sb.Append(ValUnit.ToString("##0.00", CultureInfo.InvariantCulture) & Separator)

        'Valore Offerta Carta
        sb.Append(ValOffCart.ToString("##0.00", CultureInfo.InvariantCulture) & Separator)

        'Valore Non Assortito
        sb.Append((Importo - ValOffCart).ToString("##0.00", CultureInfo.InvariantCulture) & Separator)

        'Valore Assortito ZERO = vuoto | 12.5
        sb.Append(Separator)

        'Aliquota
        sb.Append(CDec(Riga("AliquotaIVA")).ToString("#0.##") & Separator)

        'Provincia NO ENTRY
        sb.Append(Separator)

        'Lotto RFID Utilizzabile ZERO = vuoto
        sb.Append(Separator)

        'Codice Assortimento
        sb.Append(Riga("Codice").ToString & Separator)

        'Numero di Confezioni Vendute
        sb.Append(Separator)

        'Descrizione Confezione
        sb.Append(Separator)

        'Ore 20 + Min 10
        sb.Append(Separator)

        'Numero Confezioni Vendute
        sb.Append(Separator)

        'Importo Confezione
        sb.Append(Separator)

        'Possibilmente Tasso Cross BS
        sb.Append(Separator)

        ' One more empty field after the last named one closes the record.
        sb.Append(Separator)

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Builds one 03 record per fidelity row of a receipt. The type is RAC for TipoDR, SPE for RC,
    ''' PRN for RP and CNS for RS, and the caller's filter admits only these four. The points are
    ''' written as the discount amount and again in one of the two closing fields: the first for
    ''' TipoDR, the second for the others, with 0 in the unused one.
    ''' </summary>
    Private Function EvbeRex_GetRecFidelity(CodIDMercato As String,
                                                  Scontrino As DataRow,
                                                  Riga As DataRow) As String
        Const Separator As String = "|"
        Dim sb As New StringBuilder(400)
        Dim CodRegCassa As String = Scontrino(Scontrini.Columns.CodRegCassa).ToString
        Dim NumTransazione As String = CInt(Scontrino(Scontrini.Columns.NumTransazione)).ToString
        Dim InizoScontrino As Date = CDate(Scontrino(Scontrini.Columns.Inizio))

        'IDTipoRecord
        sb.Append("|03|")

        'Codice Id Punto Vendita (16 AO36)
        sb.Append(CodIDMercato & Separator)

        'Cod Reg Cassa
        sb.Append(CodRegCassa & Separator)

        'Numero transazione
        sb.Append(NumTransazione & Separator)

        'Data Ora Transazione (con T tra data e ora)
        sb.Append(InizoScontrino.ToString("dd/MM/yyyy-HH-mm-ss" & Separator))

        ''Data Transazione
        sb.Append(InizoScontrino.ToString("dd/MM/yyyy" & Separator))

        'Numero Scontrino
        Dim IDScontrino As String = CodIDMercato.PadRight(10, "_"c) & InizoScontrino.ToString("yyMMdd") & CodRegCassa.PadLeft(2, "0"c) & NumTransazione.PadLeft(6, "0"c)
        sb.Append(IDScontrino & Separator)

        'Num Riga
        sb.Append(Riga("NumRiga").ToString & Separator)

        'Codice Tessera Sconto
        sb.Append(Scontrino("CodTessera").ToString & Separator)

        'Codice Programma Fid Sconto
        sb.Append(Riga("CodRaccoltaFidelity").ToString & Separator)

        ''Tipo Buono Sconto: RAC = Raccolta Punti, SPE = Spesa, PRN = Punti Non Validati, CNS = Consumazione
        Dim CodTipo As Enumerati.ScontrinoDettaglio_Tipo = CShort(Riga("CodTipo"))
        Select Case CodTipo
            Case Enumerati.ScontrinoDettaglio_Tipo.TipoDR
                sb.Append("RAC" & Separator)
            Case Enumerati.ScontrinoDettaglio_Tipo.TipoRC
                sb.Append("SPE" & Separator)
            Case Enumerati.ScontrinoDettaglio_Tipo.TipoRP
                sb.Append("PRN" & Separator)
            Case Enumerati.ScontrinoDettaglio_Tipo.TipoRS
                sb.Append("CNS" & Separator)

        End Select
        'Descrizione Tipo Buono
        sb.Append("0" & Separator)
        'Codice Modalita Accumulo
        sb.Append(Separator)

        'Importo Sconto
        Dim Punti As String = Riga("Punti").ToString
        ' Points use the default ToString, so their formatting follows the column's type and the
        ' current culture.
        sb.Append(Punti & Separator)
        'Importo Totale Armonizzato NO ENTRY
        sb.Append("0" & Separator)
        'Codice Prodotto Armonizzato NO ENTRY
        sb.Append(Separator)

        'In base al Codice Tipo Movimento Fidelity 
        '(RAC registrato e SCO sottratto)
        '301 Registrato (Accredito di punti) o punti sottratti
        'come punti sottratti 1 o 2 (lesquale è la giacenza 
        If CodTipo = Enumerati.ScontrinoDettaglio_Tipo.TipoDR Then
            'CAsO DI SOMMA 
            sb.Append(Punti & Separator)
            sb.Append("0" & Separator)
        Else
            sb.Append("0" & Separator)
            sb.Append(Punti & Separator)
        End If

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Builds one 04 record per tender row. The tender code is set by the first true flag in the
    ''' order electronic, meal voucher, electronic meal voucher, discount voucher; a row with none
    ''' set is reported as CON.
    ''' </summary>
    Private Function EvbeRex_GetRecInfoPagamento(CodIDMercato As String,
                                                       Scontrino As DataRow,
                                                       Riga As DataRow) As String
        Const Separator As String = "|"
        Dim sb As New StringBuilder(400)
        Dim CodRegCassa As String = Scontrino(Scontrini.Columns.CodRegCassa).ToString
        Dim NumTransazione As String = CInt(Scontrino(Scontrini.Columns.NumTransazione)).ToString
        Dim InizoScontrino As Date = CDate(Scontrino(Scontrini.Columns.Inizio))

        'IDTipoRecord
        sb.Append("|04|")

        'Codice Id Punto Vendita (16 AO36)
        sb.Append(CodIDMercato & Separator)

        'Cod Reg Cassa
        sb.Append(CodRegCassa & Separator)

        'Numero transazione
        sb.Append(NumTransazione & Separator)

        'Data Ora Transazione (con T tra data e ora)
        sb.Append(InizoScontrino.ToString("dd/MM/yyyy-HH-mm-ss" & Separator))

        ''Data Transazione
        sb.Append(InizoScontrino.ToString("dd/MM/yyyy" & Separator))

        'Numero Scontrino
        Dim IDScontrino As String = CodIDMercato.PadRight(10, "_"c) & InizoScontrino.ToString("yyMMdd") & CodRegCassa.PadLeft(2, "0"c) & NumTransazione.PadLeft(6, "0"c)
        sb.Append(IDScontrino & Separator)

        'Num Riga
        sb.Append(Riga("NumRiga").ToString & Separator)

        'Codice Tessera Sconto
        sb.Append(Scontrino("CodTessera").ToString & Separator)

        'Codice Tipologia tenderizzato
        Select Case True
            ' Select Case True tests the cases top to bottom and stops at the first that evaluates
            ' to True, so a row with several flags set gets the earliest code.
            Case CBool(Riga(ScontrinoDettaglio.Columns.FLTenderElettronico))
                sb.Append("ELE" & Separator)
            Case CBool(Riga(ScontrinoDettaglio.Columns.FLTenderBuonoPasto))
                sb.Append("TIK" & Separator)
            Case CBool(Riga(ScontrinoDettaglio.Columns.FLTenderBuonoPastoElettronico))
                sb.Append("TIE" & Separator)
            Case CBool(Riga(ScontrinoDettaglio.Columns.TenderFLBuonoSconto))
                sb.Append("BUO" & Separator)
            Case Else
                sb.Append("CON" & Separator)
        End Select

        'Descrizione Tenderizzato NO ENTRY
        sb.Append(Separator)

        'Importo Tenderizzato (pagato)
        sb.Append(CDec(Riga("Importo")).ToString("##0.00", CultureInfo.InvariantCulture) & Separator)

        'Valutazione NO ENTRY
        sb.Append(Separator)

        'Codice Stato
        sb.Append(Separator)

        'Numero Fiscale
        sb.Append(CInt(Scontrino("NumFiscale")).ToString & Separator)

        'Segno 'NO ENTRY
        sb.Append("0" & Separator)

        'Importo Scontrino
        sb.Append(CDec(Scontrino("Totale")).ToString("##0.00" & Separator, CultureInfo.InvariantCulture))

        'CRC
        sb.Append(Separator)

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Builds one 05 record per entry of the per-day aggregate _dtRigheAgg. Data comes from the
    ''' caller because the aggregate rows carry no date. The last field is NumScontrini, the number
    ''' of receipts that contributed to that code and offer flag.
    ''' </summary>
    Private Function EvbeRex_GetRecInfoVendite(CodIDMercato As String,
                                                     Data As Date,
                                                     Riga As DataRow) As String
        Const Separator As String = "|"
        Dim sb As New StringBuilder(400)

        'IDTipoRecord
        sb.Append("|05|")

        'Codice Id Punto Vendita (16 AO36)
        sb.Append(CodIDMercato & Separator)

        'Data  (dd/MM/yyyy)
        sb.Append(Data.ToString("dd/MM/yyyy" & Separator))

        'Codice Articoli (12pos)
        sb.Append(Riga("CodArt").ToString & Separator)

        'Descrizione Articolo (30pos)
        sb.Append(Riga("DescrArt").ToString & Separator)

        'Tipo Transazione (NOR - OFF)
        sb.Append(If(CBool(Riga("FLOfferta")), "OFF", "NOR") & Separator)

        'Quantità
        Dim Qta As Integer = CInt(Riga(ScontrinoDettaglio.Columns.Quantita))
        Dim Peso As Decimal = CDec(Riga("Peso"))
        ' The weight with up to four decimals when nonzero, otherwise the piece count; unlike the
        ' 02 record, there is no KG/PZ field.
        sb.Append((If(Peso <> Decimal.Zero, Peso.ToString("##0.####", CultureInfo.InvariantCulture), Qta.ToString("##0", CultureInfo.InvariantCulture)) & Separator))

        'Valore Totale
        sb.Append(CDec(Riga("Importo")).ToString("##0.00", CultureInfo.InvariantCulture) & Separator)

        'Tipo Punto di Vendita NO ENTRY
        sb.Append(Separator)

        'Iva
        sb.Append("00" & Separator)

        'Codice Stato NO ENTRY
        sb.Append(Separator)

        'Sconto NO ENTRY
        sb.Append("0" & Separator)

        'Codice Reparto
        sb.Append(Riga("CodRepartoCassa").ToString.PadLeft(2, "0"c) & Separator)

        'Descrizione Reparto Nome Pref ...
        sb.Append(Riga("DescrRepartoCassa").ToString & Separator)

        ' NO ENTRY
        sb.Append(Separator)

        'Codice Id Fornitore NO ENTRY
        sb.Append(Separator)

        'Codice Stagione NO ENTRY
        sb.Append("00" & Separator)

        'Periodo NO ENTRY
        sb.Append("00" & Separator)

        'Percentuale Sconto NO ENTRY
        sb.Append("00" & Separator)

        'Importo Sconto NO ENTRY
        sb.Append("00" & Separator)

        'Cod Art Del Supplier NO ENTRY
        sb.Append(Separator)

        'Cod Prodotto NO ENTRY
        sb.Append(Separator)

        'Descrizione Prodotto NO ENTRY
        sb.Append(Separator)

        'Sconti Fidelity
        sb.Append(CInt(Riga("NumScontrini")) & Separator)

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Writes one file per store. For each date with receipts it holds the 01 to 04 records of
    ''' every receipt, then the 05 daily aggregates, then the 06 closing record when closings exist,
    ''' and then the date is flagged. The market code obtained for the supplier and store names the
    ''' file and opens every record.
    ''' </summary>
    Private Sub EvbeRex(IDPV As Integer, CodPV As String)
        Dim PathPV As String = Path.Combine(_RootPath, CodPV.PadLeft(8, "0"c))

        'Se la directory non esiste la crea
        If Not Directory.Exists(PathPV) Then
            Directory.CreateDirectory(PathPV)
        End If

        'Carica la tab. di conversione cod. a barre
        Dim SelFields As String() = {ArtCodiciCassa.Columns.IDArtCodCassa,
                                     ArtCodiciCassa.Columns.Codice,
                                     ArtCodiciCassa.Columns.IDArt,
                                     ArtCodiciCassa.Columns.CodArt,
                                     ArtCodiciCassa.Columns.DescrArt}
        Dim CodIDMercato As String
        Using ArtCodCassa As New Anag.Articoli.ArtCodiciCassa(_DBParams)
            ' All five columns are needed: Codice as the lookup key, plus IDArt, CodArt and
            ' DescrArt, which AggregaRigheVend copies into the aggregates.
            _dtArtCodCassa = ArtCodCassa.ItemList(SelFields,
                                                  Nothing,
                                                  Nothing,
                                                  Nothing,
                                                  Nothing)
        End Using

        'Prepara la Tabella di Appoggio per localizzare i codici Articoli
        'relativi al Fornitore CEDI 
        Using Fornitori As New Fornitori(_DBParams)
            ' The same supplier ID filters _dtArtForn and, together with the store ID, fetches the
            ' market code.
            Dim CodCEDI As Integer = Fornitori.GetItemIDCeDi(False)
            Using ArtForn As New Anag.Articoli.ArticoliForn(_DBParams)
                SelFields = New String() {ArticoliForn.Columns.IDArtForn,
                                     ArticoliForn.Columns.IDArt,
                                     ArticoliForn.Columns.CodArtForn}

                _dtArtForn = ArtForn.ItemList(SelFields,
                                          String.Format("{0} = {1}",
                                                  ArticoliForn.Columns.IDFornitore,
                                                  CodCEDI),
                                          Nothing, Nothing, Nothing)

            End Using

            Using FornPV As New FornPuntiVendita(_DBParams)
                ' Used verbatim in the file name and as the second field of every record.
                CodIDMercato = FornPV.GetItemCodIDMercato(CodCEDI, IDPV)
            End Using
        End Using

        'Determina il nome del file di output usando come ID il Codice ID Mercato
        'In accordo con il supplier nome file: IDMERCATO_00017_D_<Timestamp>.TXT
        Dim FilePath As String = Path.Combine(PathPV, String.Format("{0}_00017_D_{1:yyyyMMddHHmmssff}.txt", CodIDMercato, Now))

        'Inizia il processo di esportazione V 1.0
        Using Scontrini As New Scontrini(_DBParams)
            Using ScontriniDett As New ScontriniDettaglio(_DBParams)
                Using RegsCassaEOD As New Anag.RegsCassaEOD(_DBParams)
                    Dim Righe As DataTable, RigheEOD As DataTable

                    Dim CollDate As Collection(Of DateTime) = Scontrini.DateToExportContabilita(IDPV)
                    Dim Data As Date

                    Dim WHERE, ORDER As String

                    'Tipologia di Righe
                    Dim ScDTTipiFiscali As String = String.Join(",", {ScontrinoDettaglio_Tipo.TipoRF.ToString("D"),
                                                                    ScontrinoDettaglio_Tipo.TipoDR.ToString("D")})
                    ' Enum values are formatted with D to their numbers and joined with commas for
                    ' the IN lists in the filters below.
                    Dim ScDTTipiNonFiscal As String = String.Join(",", {ScontrinoDettaglio_Tipo.TipoRC.ToString("D"),
                                                                    ScontrinoDettaglio_Tipo.TipoRP.ToString("D"),
                                                                    ScontrinoDettaglio_Tipo.TipoRS.ToString("D")})

                    ' The file name carries a timestamp to hundredths of a second, and the file is
                    ' opened without append, so it exists, possibly empty, even when there are no
                    ' dates to export.
                    Using sw As New StreamWriter(FilePath, False)
                        For i As Integer = 0 To CollDate.Count - 1 Step 1
                            Data = CollDate(i)

                            'Carica gli scontrini da esportare contabilmente 
                            'con le scorte essendo la tipologia di uscita del post vendita una 
                            'distribuzione ai punti vendita
                            WHERE = String.Format("{0} = {1} AND " &
                                                  "{2} BETWEEN '{3:yyyyMMdd}' AND '{4:yyyyMMdd} 23:59:59' AND ",
                                                Scontrini.Columns.IDPV, IDPV,
                                                Scontrini.Columns.Inizio, Data, Data) &
                            String.Format("{0} = {1:D} AND {2} = {3:D}",
                                                          Scontrini.Columns.CodTipo, Scontrini_Tipo.TipoDR,
                                                          Scontrini.Columns.CodStato, Scontrini_Stato.Emesso)
                            ' Same day window and type/state filter as GrandiMagazziniTalsano;
                            ' receipts are ordered by till and start time.
                            ORDER = String.Format("{0}, {1}", Scontrini.Columns.CodRegCassa, Scontrini.Columns.Inizio)
                            'Carica gli scontrini (DataTable dtScontrini
                            Righe = Scontrini.ItemList(Nothing, WHERE, ORDER, Nothing, Nothing)

                            'Elabora gli scontrini (testata - dettaglio )
                            If Righe.Rows.Count > 0 Then
                                ' Per receipt, always in this order: header, aggregated sale
                                ' lines, fidelity lines, tender lines.
                                For h As Integer = 0 To Righe.Rows.Count - 1 Step 1
                                    sw.WriteLine(EvbeRex_GetRecTestata(CodIDMercato, Righe.Rows(h)))

                                    'Carica le righe di tipo Prodotto Fiscale(DR)e Riga Fiscale (RF)
                                    WHERE = String.Format("{0} = {1} AND ",
                                                          ScontrinoDettaglio.Columns.IDScontrino, Righe.Rows(h)(Scontrini.Columns.IDScontrino)) &
                                            String.Format("{0} = {1:D} AND ",
                                                          ScontrinoDettaglio.Columns.CodStato, ScontrinoDettaglio_Stato.Emesso) &
                                            String.Format("{0} IN ({1})",
                                                          ScontrinoDettaglio.Columns.CodTipo, ScDTTipiFiscali)

                                    ' RF and TipoDR rows in state Emesso feed the aggregation;
                                    ' TipoDR rows contribute only their discount values.
                                    ORDER = ScontrinoDettaglio.Columns.NumRiga
                                    'Carica gli scontrini (DataTable dtScontriniDett
                                    Dim dtScontriniDett As DataTable = ScontriniDett.ItemList(Nothing, WHERE, ORDER, Nothing, Nothing)
                                    'Popola la tabella di appoggio con le somme di riga aggregate
                                    AggregaRigheVend(dtScontriniDett)

                                    ' AggregaRigheVend clears _dtRigheAggSct on each call, so this
                                    ' loop covers exactly the current receipt, one line per code.
                                    For l As Integer = 0 To _dtRigheAggSct.Rows.Count - 1 Step 1
                                        sw.WriteLine(EvbeRex_GetRecRigaVend(CodIDMercato, Righe.Rows(h), _dtRigheAggSct.Rows(l)))
                                    Next

                                    'Carica le righe di tipo Tessera Fidelity(RC, RP, RS)
                                    'Carica le righe di tipo RD (Prodotto Sconti)
                                    WHERE = String.Format("{0} = {1} AND ",
                                                            ScontrinoDettaglio.Columns.IDScontrino, Righe.Rows(h)(Scontrini.Columns.IDScontrino)) &
                                            String.Format("{0} = {1:D} AND ",
                                                            ScontrinoDettaglio.Columns.CodStato, ScontrinoDettaglio_Stato.Emesso) &
                                            String.Format("(({0} = {1:D} AND {2} <> 0) OR ",
                                                            ScontrinoDettaglio.Columns.CodTipo, ScontrinoDettaglio_Tipo.TipoDR, ScontrinoDettaglio.Columns.Punti) &
                                            String.Format("({0} IN ({1})))",
                                                            ScontrinoDettaglio.Columns.CodTipo, ScDTTipiNonFiscal)

                                    ' Fidelity rows are TipoDR rows with nonzero points plus every
                                    ' RC, RP and RS row, so EvbeRex_GetRecFidelity always receives
                                    ' one of its four mapped types.
                                    ORDER = ScontrinoDettaglio.Columns.NumRiga
                                    'Carica gli scontrini (DataTable _dtScontrinoDett
                                    Dim dtScontriniDettFid As DataTable = ScontriniDett.ItemList(Nothing, WHERE, ORDER, Nothing, Nothing)

                                    Dim RigaFid As DataRow
                                    For m As Integer = 0 To dtScontriniDettFid.Rows.Count - 1 Step 1
                                        RigaFid = dtScontriniDettFid.Rows(m)
                                        sw.WriteLine(EvbeRex_GetRecFidelity(CodIDMercato, Righe.Rows(h), RigaFid))
                                    Next

                                    'Carica le righe di tipo Tenderizzate (BO)
                                    WHERE = String.Format("{0} = {1} AND ",
                                                            ScontrinoDettaglio.Columns.IDScontrino, Righe.Rows(h)(Scontrini.Columns.IDScontrino)) &
                                            String.Format("{0} = {1:D} AND ",
                                                            ScontrinoDettaglio.Columns.CodStato, ScontrinoDettaglio_Stato.Emesso) &
                                            String.Format("{0} = {1:D}",
                                                            ScontrinoDettaglio.Columns.CodTipo, ScontrinoDettaglio_Tipo.TipoBO)

                                    ' Tender rows are the receipt's TipoBO rows, one 04 record
                                    ' each.
                                    ORDER = ScontrinoDettaglio.Columns.NumRiga
                                    'Carica gli scontrini (DataTable _dtScontrinoDett
                                    Dim dtScontriniDettBO As DataTable = ScontriniDett.ItemList(Nothing, WHERE, ORDER, Nothing, Nothing)

                                    Dim RigaBO As DataRow
                                    For m As Integer = 0 To dtScontriniDettBO.Rows.Count - 1 Step 1
                                        RigaBO = dtScontriniDettBO.Rows(m)
                                        sw.WriteLine(EvbeRex_GetRecInfoPagamento(CodIDMercato, Righe.Rows(h), RigaBO))
                                    Next

                                Next

                                'Esporta il Record 5 Vendite Aggregate
                                If Not _dtRigheAgg Is Nothing Then
                                    ' The daily aggregate is written once, after every receipt of
                                    ' the date.
                                    If _dtRigheAgg.Rows.Count > 0 Then
                                        Dim RigaRV As DataRow
                                        For n As Integer = 0 To _dtRigheAgg.Rows.Count - 1 Step 1

                                            RigaRV = _dtRigheAgg.Rows(n)
                                            sw.WriteLine(EvbeRex_GetRecInfoVendite(CodIDMercato, Data, RigaRV))
                                        Next

                                    End If
                                End If

                                'Carica il record Chiusura Seraledel POST x il giorno di esportazione corrente
                                WHERE = String.Format("{0} = {1} And " &
                                                       "{2} BETWEEN '{3:yyyyMMdd}' AND '{4:yyyyMMdd} 23:59:59'",
                                        RegistratoreCassa_EOD.Columns.IDPV, IDPV,
                                        RegistratoreCassa_EOD.Columns.Data, Data, Data)
                                ORDER = String.Format("{0}, {1}, {2}",
                                                       RegistratoreCassa_EOD.Columns.CodRegCassa,
                                                       RegistratoreCassa_EOD.Columns.Data,
                                                       RegistratoreCassa_EOD.Columns.NumChiusura)
                                ' Closings of every till for the day, ordered by till, date and
                                ' closing number; the MAX and SUM in the 06 record do not depend
                                ' on that order.
                                RigheEOD = RegsCassaEOD.ItemList(Nothing, WHERE, ORDER, Nothing, Nothing)
                                If RigheEOD.Rows.Count > 0 Then
                                    sw.WriteLine(EvbeRex_GetRecChiusuraSerale(CodIDMercato, RigheEOD))
                                End If

                                ' The date is flagged once its records have been passed to the
                                ' writer, and the daily aggregate is then emptied so the next date
                                ' starts from zero.
                                Scontrini.SetExportFlagContabilita(IDPV, Data)

                                'Svuota la tabella degli scontrini aggregati
                                _dtRigheAgg.Rows.Clear()
                            End If

                        Next

                    End Using
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Runs the per-store EvbeRex export for each store ID from GetItemIDs, in Codice order,
    ''' reading each code with GetItemCode.
    ''' </summary>
    Private Sub EvbeRex()
        Using PV As New PuntiVendita(_DBParams)
            Dim PVIDs As Collection(Of Integer) = PV.GetItemIDs(String.Format("{0} = 0 AND {1} = 0",
                                                                              PuntiVendita.Columns.FLMagEsterno,
                                                                              PuntiVendita.Columns.FLDeposito),
                                                                PuntiVendita.Columns.Codice,
                                                                0)

            Dim IDPV As Integer, CodPV As String
            For i As Integer = 0 To PVIDs.Count - 1 Step 1
                IDPV = PVIDs(i)
                CodPV = PV.GetItemCode(IDPV)
                EvbeRex(IDPV, CodPV)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Writes one DATACOL file per store and date with receipts. Receipts come from Scontrini,
    ''' while their sale rows and their fidelity and offer rows come from
    ''' uspExportCorrispettiviContabilitaTipo8 and Tipo8bis. Each procedure is called once per date
    ''' and filtered in memory by IDScontrino. The file holds an APE store header, then VEN lines,
    ''' MFD lines and an SCO total for each receipt, and ends with a CHT day total.
    ''' </summary>
    Private Sub JalvaLin(PuntoVendita As PuntiVendita.PuntoVendita)
        Dim pathPV As String = Path.Combine(_RootPath, PuntoVendita.Codice.PadLeft(8, "0"c))
        If Not Directory.Exists(pathPV) Then
            Directory.CreateDirectory(pathPV)
        End If
        Dim filepath As String
        Using Scontrini As New Scontrini(_DBParams)
            'Carica le date con i registratori di cassa aperti
            Using ScrtD As New ScontriniDettaglio(_DBParams)
                Dim Data As DateTime
                Dim COllData As Collection(Of DateTime) = Scontrini.DateToExportContabilita(PuntoVendita.ID)
                For i As Integer = 0 To COllData.Count - 1 Step 1
                    Data = COllData(i)
                    Dim drVenduto As DataTable
                    Dim queryFldsScontrini As String() = {Scontrini.Columns.IDScontrino,
                                                          Scontrini.Columns.CodRegCassa,
                                                          Scontrini.Columns.CodOperatoreRegCassa,
                                                          Scontrini.Columns.CodTessera,
                                                          Scontrini.Columns.NumFiscale,
                                                           Scontrini.Columns.Inizio,
                                                           Scontrini.Columns.Totale}

                    ' TipoDR receipts in state Emesso that started between midnight and 23:59:59
                    ' of the date.
                    Dim strWhere As String = String.Format("{0} = {1} AND {2} = {3:D} AND {4} = {5:D} AND " &
                                                           "{6} BETWEEN '{7:yyyyMMdd}' AND '{8:yyyyMMdd} 23:59:59'",
                                                           Scontrini.Columns.IDPV, PuntoVendita.ID,
                                                           Scontrini.Columns.CodTipo, Scontrini_Tipo.TipoDR,
                                                           Scontrini.Columns.CodStato, Scontrini_Stato.Emesso,
                                                           Scontrini.Columns.Inizio, Data, Data)

                    ' Ordered by till and fiscal number, so each till's receipts follow in numeric
                    ' order.
                    Dim strOrder As String = String.Format("{0},{1}", Scontrini.Columns.CodRegCassa, Scontrini.Columns.NumFiscale)
                    'Carica gli scontrini da elaborare
                    Dim drScontrino As DataTable = Scontrini.ItemList(queryFldsScontrini,
                                                                      strWhere,
                                                                      strOrder,
                                                                      Nothing,
                                                                      Nothing)

                    If drScontrino.Rows.Count > 0 Then
                        ' The store code is parsed as an integer and written in six digits,
                        ' followed by the date: code 12 gives DATACOL_000012_ and then yyyyMMdd.
                        ' Integer.Parse throws for a non-numeric code. The writer below
                        ' overwrites, so rerunning a date replaces its file.
                        filepath = Path.Combine(pathPV, String.Format("DATACOL_{0:000000}_{1:yyyyMMdd}.txt", Integer.Parse(PuntoVendita.Codice), Data))

                        'carica lo scontrinoDetaglio che contine la riga 

                        Dim sp As New MSSqlServer.SqlDBStoredProc("uspExportCorrispettiviContabilitaTipo8", Nothing, Nothing) With {
                            .ParamNames = New String() {"@IDPV", "@Data"},
                            .ParamValues = New Object() {PuntoVendita.ID, Data.ToString("yyyyMMdd")}}
                        ' Both result sets cover the whole day and are filtered per receipt with
                        ' Select, instead of querying once per receipt.
                        drVenduto = New MSSqlServer().GetDataTable(sp, _DBConn, Nothing, Nothing, False, Nothing)

                        Dim sp2 As New MSSqlServer.SqlDBStoredProc("uspExportCorrispettiviContabilitaTipo8bis", Nothing, Nothing) With {
                            .ParamNames = New String() {"@IDPV", "@Data"},
                            .ParamValues = New Object() {PuntoVendita.ID, Data.ToString("yyyyMMdd")}}
                        Dim drVendutoBIS As DataTable = New MSSqlServer().GetDataTable(sp2, _DBConn, Nothing, Nothing, False, Nothing)

                        'Header
                        Dim Num As String = String.Format("{0:000000}XX{1:yyyyMMdd}", Integer.Parse(PuntoVendita.Codice), Data)
                        ' Every record starts with the same 16-character key: the store in six
                        ' digits, the letters XX, and the date.
                        Using sw As New StreamWriter(filepath, False)
                            ' Alignment specifiers pad but never cut: {1,-30} left-aligns in at
                            ' least 30, {3,5} right-aligns the postal code and {5,2} the province.
                            ' The description is trimmed after cutting to 30; address and city are
                            ' only cut. All three stay within 30.
                            sw.WriteLine(String.Format("APE{0}{1,-30}{2,-30}{3,5}{4,-30}{5,2}",
                                                       Num,
                                                       If(PuntoVendita.Descrizione.Length > 30, PuntoVendita.Descrizione.Substring(0, 30).Trim, PuntoVendita.Descrizione.Trim),
                                                       If(PuntoVendita.Indirizzo.Length > 30, PuntoVendita.Indirizzo.Substring(0, 30), PuntoVendita.Indirizzo),
                                                       PuntoVendita.CAP,
                                                       If(PuntoVendita.Citta.Length > 30, PuntoVendita.Citta.Substring(0, 30), PuntoVendita.Citta),
                                                       PuntoVendita.Provincia))

                            Dim drScontr, drRiga As DataRow
                            Dim drRighe() As DataRow
                            Dim CodReg As Integer, NumScontrino As Integer
                            Dim NumSct As String, NumTRA As String, InizioScontrino As DateTime
                            Dim CodTessera As String
                            Dim Importo As Decimal, ImportoStr As String
                            For j As Integer = 0 To drScontrino.Rows.Count - 1 Step 1
                                drScontr = drScontrino.Rows(j)
                                CodReg = CInt(drScontr(Scontrini.Columns.CodRegCassa))
                                NumScontrino = CInt(drScontr(Scontrini.Columns.NumFiscale))
                                NumSct = NumScontrino.ToString("000000")
                                CodTessera = drScontr(Scontrini.Columns.CodTessera).ToString.Trim.PadRight(13)
                                InizioScontrino = CDate(drScontr(Scontrini.Columns.Inizio))

                                ' Transaction key: the till in three digits, the operator
                                ' left-aligned in nine, the fiscal number in six. Till 2, operator
                                ' OP1, number 57 give 002OP1, six blanks, then 000057, 18
                                ' characters in all.
                                NumTRA = String.Format("{0:000}{1,-9}{2}",
                                                       CodReg,
                                                       drScontr(Scontrini.Columns.CodOperatoreRegCassa),
                                                       NumSct)
                                'Carica le righe dello scontrino
                                strWhere = String.Format("{0} = {1}",
                                                         ScontrinoDettaglio.Columns.IDScontrino,
                                                         drScontr(Scontrini.Columns.IDScontrino))
                                ' This receipt's rows, in row order, taken from the day's result
                                ' set.
                                drRighe = drVenduto.Select(strWhere, ScontrinoDettaglio.Columns.NumRiga)
                                For k As Integer = 0 To drRighe.GetUpperBound(0) Step 1
                                    drRiga = drRighe(k)
                                    Dim Qta As Decimal = CDec(drRiga(ScontrinoDettaglio.Columns.Quantita))
                                    ' Both format sections are eight characters: 12.5 gives
                                    ' 00012.50 and -3 gives -0003.00, because the negative section
                                    ' carries its own minus and one digit less.
                                    Dim QtaStr As String = Qta.ToString("00000.00;-0000.00", CultureInfo.InvariantCulture)
                                    Importo = CDec(drRiga(ScontrinoDettaglio.Columns.Importo))
                                    ImportoStr = Importo.ToString("00000.00;-0000.00", CultureInfo.InvariantCulture)
                                    ' Unit price rounded half away from zero; a zero quantity
                                    ' makes the Decimal division throw DivideByZeroException.
                                    Dim PrezzoUnit As Decimal = Math.Round(Importo / Qta, 2, MidpointRounding.AwayFromZero)
                                    Dim PrezzoUnitstr As String = PrezzoUnit.ToString("00000.00;-0000.00", CultureInfo.InvariantCulture)
                                    Dim ImportoSconto As Decimal = CDec(drRiga("ImportoOff"))
                                    ' The discount is written unsigned: -0.50 gives 00000.50.
                                    Dim ImportoScontoStr As String = Math.Abs(ImportoSconto).ToString("00000.00", CultureInfo.InvariantCulture)
                                    Importo = Importo + ImportoSconto
                                    ' The VEN line that follows holds the row number in four
                                    ' digits, the code left-aligned in 13 and the description in
                                    ' at least 50. Then come quantity, unit price, amount, card,
                                    ' discount and this rate, the department in twenty digits, and
                                    ' KG or PZ from FLPeso.
                                    Dim AliquotaIVA As String = CDec(drRiga("AliquotaIVA")).ToString("00.00", CultureInfo.InvariantCulture)

                                    'Scrive il dettaglio
                                    sw.WriteLine(String.Format("VEN{0}{1}{2:0000}{3}{4,-13}{5}{6,-50}{7}{8}{9}{10}{11}{12}{13}{14:00000000000000000000}{15}",
                                                                Num,
                                                                NumTRA,
                                                                CInt(drRiga("NumRiga")), Space(13),
                                                                drRiga("Codice"),
                                                                Space(10),
                                                                drRiga("Descrizione"),
                                                                QtaStr, PrezzoUnitstr, ImportoStr, CodTessera, Space(4), ImportoScontoStr, AliquotaIVA,
                                                                CInt(drRiga("CodRepartoCassa")),
                                                                If(CBool(drRiga("FLPeso")), "KG", "PZ")))

                                Next
                                'Carica le righe Fidelity e le righe Offerta
                                drRighe = drVendutoBIS.Select(strWhere, ScontrinoDettaglio.Columns.NumRiga)
                                Dim strTipo As String
                                For k As Integer = 0 To drRighe.GetUpperBound(0) Step 1
                                    drRiga = drRighe(k)
                                    ' Fidelity row types map to one-character codes: TipoDR 0, RP
                                    ' 1, RS 2, RC 4; any other type gives a blank.
                                    Select Case CType(drRiga(ScontrinoDettaglio.Columns.CodTipo), ScontrinoDettaglio_Tipo)
                                        Case Is = ScontrinoDettaglio_Tipo.TipoDR
                                            strTipo = "0"
                                        Case Is = ScontrinoDettaglio_Tipo.TipoRP
                                            strTipo = "1"
                                        Case Is = ScontrinoDettaglio_Tipo.TipoRS
                                            strTipo = "2"
                                        Case Is = ScontrinoDettaglio_Tipo.TipoRC
                                            strTipo = "4"
                                        Case Else
                                            strTipo = Space(1)
                                    End Select
                                    Importo = CDec(drRiga("Importo"))
                                    ImportoStr = Importo.ToString("00000.00;-0000.00", CultureInfo.InvariantCulture)
                                    ' MFD line: collection code in at least 10, card, blanks, till
                                    ' in four digits, fiscal number, blanks, start time as HH:mm,
                                    ' absolute points in ten digits, type code, and code in at
                                    ' least 13. Then come the quantity in two digits, the amount,
                                    ' and the department in twenty digits only when the amount is
                                    ' nonzero, otherwise zero.
                                    sw.WriteLine(String.Format("MFD{0}{1,-10}{2}{3}{4:0000}{5}{6}{7:HH:mm}{8:0000000000}{9}{10,-13}{11:00}{12}{13:00000000000000000000}",
                                                                Num,
                                                                drRiga(ScrtD.Columns.CodRaccoltaFidelity),
                                                                CodTessera, Space(50),
                                                                CodReg, NumSct, Space(11),
                                                                InizioScontrino,
                                                                Math.Abs(CInt(drRiga(ScrtD.Columns.Punti))),
                                                                strTipo, drRiga(ScrtD.Columns.Codice),
                                                                CInt(drRiga(ScrtD.Columns.Quantita)), ImportoStr,
                                                                If(Importo <> Decimal.Zero, CInt(drRiga("CodRepartoCassa")), 0)))

                                Next
                                'Scrive il totale dello scontrino
                                ImportoStr = CDec(drScontr(Scontrini.Columns.Totale)).ToString("00000.00", CultureInfo.InvariantCulture)
                                ' The SCO line closes the receipt with its start time and total;
                                ' the day total follows once all receipts are written.
                                sw.WriteLine(String.Format("SCO{0}{1}{2:HH:mm}{3}",
                                                          Num,
                                                          NumTRA,
                                                          InizioScontrino,
                                                          ImportoStr))

                            Next
                            ' Sum of the receipt totals for the date; the table is non-empty here,
                            ' so Compute does not return DBNull.
                            Importo = CDec(drScontrino.Compute(String.Format("SUM({0})", Scontrini.Columns.Totale), Nothing))

                            sw.WriteLine(String.Format("CHT{0}{1}",
                                                       Num,
                                                       Importo.ToString("00000.00", CultureInfo.InvariantCulture)))
                        End Using

                    End If
                    ' This layout flags every date it received, including dates without
                    ' receipts. GrandiMagazziniTalsano and EvbeRex flag only dates that had
                    ' receipts.
                    Scontrini.SetExportFlagContabilita(PuntoVendita.ID, Data)
                Next
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Exports every store from GetItemIDs in Codice order, loading the full store object with
    ''' GetItem because the APE header needs its description and address fields.
    ''' </summary>
    Private Sub JalvaLin()
        Using PV As New PuntiVendita(_DBParams)
            Dim IDs As Collection(Of Integer) = PV.GetItemIDs(String.Format("{0} = 0 AND {1} = 0",
                                                                            PuntiVendita.Columns.FLMagEsterno,
                                                                            PuntiVendita.Columns.FLDeposito),
                                                              PuntiVendita.Columns.Codice,
                                                              0)
            For i As Integer = 0 To IDs.Count - 1 Step 1
                JalvaLin(PV.GetItem(IDs(i)))
            Next
        End Using

    End Sub

    ''' <summary>
    ''' Single entry point: runs the writer chosen by TipoContabilita on the connection opened in
    ''' the constructor. There is no error handling here, so any exception from the writer
    ''' propagates to the caller.
    ''' </summary>
    Public Sub Execute()
        Select Case _TipoContabilita
            Case TipiContabilita.EvnoLin
                EvnoLin()
            Case TipiContabilita.ElrilinTirreno
                ElrilinTirreno()
            Case TipiContabilita.ObberexDistribuzione
                ObberexDistribuzioni()
            Case TipiContabilita.SollaRio
                SollaRio()
            Case TipiContabilita.CalraNoCMD
                CalraNoCMD()
            Case TipiContabilita.GrandiMagazziniTalsano
                GrandiMagazziniTalsano()
            Case TipiContabilita.EvbeRex
                EvbeRex()
            Case TipiContabilita.JalvaLin
                JalvaLin()
        End Select
    End Sub

    ''' <summary>
    ''' The connection is opened at construction, so a failure to connect surfaces here rather than
    ''' in Execute; Dispose closes it.
    ''' </summary>
    Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
        _DBParams = DBParams
        Dim SqlDB As New MSSqlServer
        _DBConn = SqlDB.OpenDBConn(_DBParams, 400, 120)
    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' Set by the first Dispose call, so later calls do nothing.
    ''' </summary>
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Close, Dispose and clearing the field happen only while the connection is Open;
                ' disposedValue is set either way.
                If _DBConn.State = ConnectionState.Open Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    _DBConn = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
