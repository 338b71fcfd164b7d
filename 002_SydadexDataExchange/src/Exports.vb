Imports Sydadex.DB.SqlServer
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports Sydadex.Anag.PuntiVendita
Imports Sydadex.Base
Imports Sydadex.Base.Enumerati

''' <summary>
''' Exports pulls sales, product and stock data through stored procedures on one SQL Server
''' connection. InfoScan and Nielsen turn the results into fixed-width text records in files under
''' PathExport. VendArtMargine and ValorizzazioneMagazzino pass their results to
''' Sydadex.Excel.Export, which writes a workbook. The connection is opened in the constructor and
''' closed in Dispose, so an instance should be used inside a Using block.
''' </summary>
Public Class Exports
    Implements IDisposable
    ''' <summary>
    ''' Every query method reads this connection. It is assigned once in New and set to Nothing in
    ''' Dispose, so a query after disposal has no open connection to run on.
    ''' </summary>
    Private _DBConn As SqlClient.SqlConnection = Nothing
    ''' <summary>
    ''' Only the constructor reads these parameters, to open _DBConn.
    ''' </summary>
    Private _DBParams As DBParams

    Private _PathExport As String
    ''' <summary>
    ''' InfoScan and Nielsen use this folder for INFO.TXT and NIELSEN.TXT, so it must be set before
    ''' either is called. The Excel exports ignore it and take a full file name instead.
    ''' </summary>
    Public Property PathExport As String
        Get
            Return _PathExport
        End Get
        Set(ByVal value As String)
            _PathExport = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the store's sales rows for the period. InfoScan reads NumGGApertura from the first
    ''' row and, from every row, Descrizione, CodTipoOfferta, CodCassa, CodArt, SiglaUM, Quantita,
    ''' Valore and PrezzoVend, so the procedure must return those columns.
    ''' </summary>
    Private Function GetInfoVendInfoScan(ByVal IDPV As Integer, ByVal DataInizio As Date, ByVal DataFine As Date) As DataTable
        Dim _SqlDBSP As SqlDBStoredProc = New SqlDBStoredProc("uspGetDatiVendExportInfoScan")
        With _SqlDBSP
            .ParamNames = {"@IDPV", "@DataInizio", "@DataFine"}
            ' Dates are passed as yyyyMMdd strings, not as date values.
            .ParamValues = {IDPV, DataInizio.ToString("yyyyMMdd"), DataFine.ToString("yyyyMMdd")}
        End With

        Return New MSSqlServer().GetDataTable(_SqlDBSP, _DBConn)
    End Function

    ''' <summary>
    ''' Returns the daily sales rows for Nielsen. Nielsen needs the columns Codice, Data, QtaVend,
    ''' ValVend, QtaVendOff and ValVendOff.
    ''' </summary>
    Private Function GetInfoVendNielsen(ByVal IDPV As Integer, ByVal DataInizio As Date, ByVal DataFine As Date) As DataTable
        Dim _SqlDBSP As SqlDBStoredProc = New SqlDBStoredProc("uspGetDatiVendExportNielsen")
        With _SqlDBSP
            .ParamNames = {"@IDPV", "@DataInizio", "@DataFine"}
            .ParamValues = {IDPV, DataInizio.ToString("yyyyMMdd"), DataFine.ToString("yyyyMMdd")}
        End With

        Return New MSSqlServer().GetDataTable(_SqlDBSP, _DBConn, , , True)
    End Function
    ''' <summary>
    ''' Returns the product rows that follow the sales records in NIELSEN.TXT, with codes,
    ''' descriptions and the department, category, class and subclass columns. Nielsen calls it only
    ''' after the sales query has returned rows.
    ''' </summary>
    Private Function GetInfoAnagNielsen(ByVal IDPV As Integer, ByVal DataInizio As Date, ByVal DataFine As Date) As DataTable
        Dim _SqlDBSP As SqlDBStoredProc = New SqlDBStoredProc("uspGetDatiAnagExportNielsen")
        With _SqlDBSP
            .ParamNames = {"@IDPV", "@DataInizio", "@DataFine"}
            .ParamValues = {IDPV, DataInizio.ToString("yyyyMMdd"), DataFine.ToString("yyyyMMdd")}
        End With

        Return New MSSqlServer().GetDataTable(_SqlDBSP, _DBConn, , , True)
    End Function

    ''' <summary>
    ''' Writes nothing when the query returns no rows. Otherwise it appends one header record
    ''' followed by one record per sales row.
    ''' </summary>
    Public Sub InfoScan(ByVal PuntoVendita As PuntoVendita, ByVal DataInizio As Date, ByVal DataFine As Date)
        ' The query runs before any folder or file work. An empty result therefore creates neither
        ' the folder nor the file.
        Dim _DTVend As DataTable = GetInfoVendInfoScan(PuntoVendita.ID, DataInizio, DataFine)
        If _DTVend.Rows.Count <> 0 Then
            Dim PathFileExp As String
            If Not IO.Directory.Exists(_PathExport) Then
                IO.Directory.CreateDirectory(_PathExport)
            End If
            ' The file name is fixed. Calls for several stores add their blocks, one after
            ' another, to the same INFO.TXT.
            PathFileExp = IO.Path.Combine(_PathExport, "INFO.TXT")

            ' The file is opened in append mode, so each run adds another header and its detail
            ' records to any INFO.TXT already in the folder.
            Using FileWriterExp As New IO.StreamWriter(PathFileExp, True, New System.Text.UTF8Encoding(False))
                'testata
                Dim DescrPV As String = PuntoVendita.Descrizione.Trim
                Dim IndirizzoPV As String = PuntoVendita.Indirizzo.Trim
                ' The city is not trimmed, unlike the name and address. Leading or trailing spaces
                ' count toward its 20-character width.
                Dim CittaPV As String = PuntoVendita.Citta
                ' Each header field is cut to its fixed width and then padded back to it. This
                ' keeps every record the same length.
                If DescrPV.Length > 14 Then DescrPV = DescrPV.Substring(0, 14)
                If IndirizzoPV.Length > 22 Then IndirizzoPV = IndirizzoPV.Substring(0, 22)
                If CittaPV.Length > 20 Then CittaPV = CittaPV.Substring(0, 20)
                ' Header layout: "0RM", start and end dates as ddMMyyyy, store code 6, name 14,
                ' address 22, CAP 5, city 20, province 2, opening-days value, then 8 spaces.
                ' PadLeft and PadRight only add characters, so a code, CAP or province longer than
                ' its width stretches the record. The days value comes from the first row only and
                ' is not padded: 6 days gives "60", 12 gives "120".
                Dim Riga As String = "0RM" & DataInizio.ToString("ddMMyyyy") &
                                  DataFine.ToString("ddMMyyyy") & _
                                  PuntoVendita.Codice.PadLeft(6, "0"c) &
                                  DescrPV.PadRight(14) & _
                                  IndirizzoPV.PadRight(22) & _
                                  PuntoVendita.CAP.PadRight(5, "0"c) & _
                                  CittaPV.PadRight(20) & _
                                  PuntoVendita.Provincia.PadRight(2) & _
                                  (CType(_DTVend.Rows(0)("NumGGApertura"), Byte) * 10).ToString & _
                                  Space(8)
                FileWriterExp.WriteLine(Riga)

                Dim CodTipoPromo As String
                ' One detail record is written per sales row, in the order the procedure returns
                ' them.
                For Each DRow As DataRow In _DTVend.Rows
                    ' DescrPV is reused here for the article description, which has a 40-character
                    ' width.
                    DescrPV = DRow("Descrizione").ToString.Trim
                    If DescrPV.Length > 40 Then DescrPV = DescrPV.Substring(0, 40)

                    ' Any offer type not listed here leaves the two-character promo field blank.
                    Select Case CType(DRow("CodTipoOfferta"), OffertaDettaglio_Tipo)
                        ' CodTipoOfferta is cast straight to the enum. A DBNull in that column
                        ' throws InvalidCastException and stops the export partway through the
                        ' file.
                        Case OffertaDettaglio_Tipo.MultiPunto
                            CodTipoPromo = "MN"
                        Case OffertaDettaglio_Tipo.Prezzo
                            CodTipoPromo = "TP"
                        Case OffertaDettaglio_Tipo.Sconti, OffertaDettaglio_Tipo.ScontiFisso
                            CodTipoPromo = "SC"
                        Case Else
                            CodTipoPromo = Space(2)
                    End Select
                    ' Detail layout: "2", till code 13, article code 9, description 40, unit 2,
                    ' quantity 9, value 8, price 6, promo 2, then 8 spaces. Amounts use
                    ' Math.Round's default to-even rounding, then are scaled by 100. For example,
                    ' a quantity of 1.245 becomes 1.24, then 124, then "000000124". A negative
                    ' amount gains a leading "-", which widens its field by one.
                    Riga = "2" &
                        DRow("CodCassa").ToString.Trim.PadRight(13) & _
                        DRow("CodArt").ToString.Trim.PadRight(9) & _
                        DescrPV.PadRight(40) & _
                        DRow("SiglaUM").ToString.Trim.PadRight(2) & _
                        Fix(Math.Round(CType(DRow("Quantita"), Decimal), 2) * 100).ToString("000000000") & _
                        Fix(Math.Round(CType(DRow("Valore"), Decimal), 2) * 100).ToString("00000000") & _
                        Fix(Math.Round(CType(DRow("PrezzoVend"), Decimal), 2) * 100).ToString("000000") & _
                        CodTipoPromo & Space(8)
                    ' Nielsen rounds away from zero instead. The same amount can therefore end in
                    ' a different last digit in the two files.
                    FileWriterExp.WriteLine(Riga)
                Next
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Writes one header record, then one record per sales row, then one record per product row,
    ''' all into NIELSEN.TXT through a single writer. The file is written only when the sales query
    ''' returns rows.
    ''' </summary>
    Public Sub Nielsen(ByVal PuntoVendita As PuntoVendita, ByVal DataInizio As Date, ByVal DataFine As Date)
        Dim _DTVend As DataTable = GetInfoVendNielsen(PuntoVendita.ID, DataInizio, DataFine)
        If _DTVend.Rows.Count <> 0 Then
            Dim PathFileExp As String
            If Not IO.Directory.Exists(_PathExport) Then
                IO.Directory.CreateDirectory(_PathExport)
            End If
            ' As with INFO.TXT, runs for different stores add to the same file.
            PathFileExp = IO.Path.Combine(_PathExport, "NIELSEN.TXT")

            ' Opened in append mode, like INFO.TXT, so repeated runs accumulate in NIELSEN.TXT.
            Using FileWriterExp As New IO.StreamWriter(PathFileExp, True)
                'testata
                Dim CodPV As String = PuntoVendita.Codice.Trim
                Dim IndirizzoPV As String = PuntoVendita.Indirizzo.Trim
                ' As in InfoScan, the city is used untrimmed before the 30-character cut.
                Dim CittaPV As String = PuntoVendita.Citta
                ' Only the last three characters of the store code are kept, for example "00123"
                ' becomes "123". A shorter code is right-aligned with spaces.
                If CodPV.Length > 3 Then CodPV = CodPV.Substring(CodPV.Length - 3, 3)
                ' CodPV is set once here and reused in every sales record. All of that store's
                ' records share the same 3-character code, for example " 12" for "12".
                CodPV = CodPV.PadLeft(3)
                If IndirizzoPV.Length > 30 Then IndirizzoPV = IndirizzoPV.Substring(0, 30)
                If CittaPV.Length > 30 Then CittaPV = CittaPV.Substring(0, 30)
                ' Header layout: "00", store code 3, 20 spaces, address 30, city 30, CAP 5 padded
                ' with spaces rather than zeros, province 2, activation date as ddMMyy, then 6
                ' spaces. A date equal to 1/1/1900 is treated as no date and written as six
                ' spaces.
                Dim Riga As String = "00" &
                                    CodPV & _
                                    Space(20) &
                                    IndirizzoPV.PadRight(30) & _
                                    CittaPV.PadRight(30) & _
                                    PuntoVendita.CAP.PadRight(5) & _
                                    PuntoVendita.Provincia.PadRight(2) & _
                                    IIf(PuntoVendita.DataAttivazione <> #1/1/1900#, _
                                        PuntoVendita.DataAttivazione.ToString("ddMMyy"), _
                                        Space(6)).ToString & _
                                    Space(6)
                FileWriterExp.WriteLine(Riga)

                Dim CodArt As String
                For Each DRow As DataRow In _DTVend.Rows
                    ' The code is normalized the same way in the product loop below. Records for
                    ' the same article must end up with matching 13-character codes in both
                    ' sections.
                    CodArt = DRow("Codice").ToString.Trim
                    ' Codes that start with "2" and are 6 or 7 characters long are zero-filled on
                    ' the right to 13 characters, for example "2123456" becomes "2123456000000".
                    ' All other codes are right-aligned in 13 characters with leading spaces.
                    If CodArt.StartsWith("2") Then
                        Select Case CodArt.Length
                            Case 6, 7
                                CodArt = CodArt.PadRight(13, "0"c)
                        End Select
                    End If
                    ' After the zero fill, a code of 13 characters is unchanged, and a longer code
                    ' is not cut.
                    CodArt = CodArt.PadLeft(13)

                    ' Sales layout: "00", store code 3, day as ddMMyy, article 13, quantity 9,
                    ' value 10, one space, promo flag, promo quantity 9, promo value 10, then 19
                    ' spaces. The flag is "1" whenever ValVendOff is non-zero. For example,
                    ' QtaVend 2.345 rounds away from zero to 2.35 and is written as "000000235".
                    Riga = "00" &
                        CodPV & _
                        CType(DRow("Data"), Date).ToString("ddMMyy") & _
                        CodArt & _
                        Fix(Math.Round(CType(DRow("QtaVend"), Decimal), 2, MidpointRounding.AwayFromZero) * 100).ToString("000000000") & _
                        Fix(Math.Round(CType(DRow("ValVend"), Decimal), 2, MidpointRounding.AwayFromZero) * 100).ToString("0000000000") & _
                        Space(1) & _
                        IIf(CType(DRow("ValVendOff"), Decimal) <> 0, "1", "0").ToString & _
                        Fix(Math.Round(CType(DRow("QtaVendOff"), Decimal), 2, MidpointRounding.AwayFromZero) * 100).ToString("000000000") & _
                        Fix(Math.Round(CType(DRow("ValVendOff"), Decimal), 2, MidpointRounding.AwayFromZero) * 100).ToString("0000000000") & _
                        Space(19)
                    FileWriterExp.WriteLine(Riga)
                Next

                ' Product records go into the same file after the sales records, inside the same
                ' writer, and use the same "00" prefix.
                Dim _DTAnagArt As DataTable = GetInfoAnagNielsen(PuntoVendita.ID, DataInizio, DataFine)

                ' The product query runs only now, inside the open writer. If it fails, the header
                ' and sales records already written stay in the file.
                Dim RepCassa, Categoria, Classe, SottoClasse, DescrArt, DescrBreveArt, DescrFornPrim, Confezione As String
                ' One record is written per product row. Nothing links these rows to the sales
                ' rows except the article code.
                For Each DRow As DataRow In _DTAnagArt.Rows
                    CodArt = DRow("Codice").ToString.Trim
                    If CodArt.StartsWith("2") Then
                        Select Case CodArt.Length
                            Case 6, 7
                                CodArt = CodArt.PadRight(13, "0"c)
                        End Select
                    End If
                    CodArt = CodArt.PadLeft(13)

                    ' Each description follows the same steps: trim, cut to its width, trim again,
                    ' then pad with spaces back to the width.
                    RepCassa = DRow("DescrRepCassa").ToString.Trim
                    ' Each field is trimmed again after truncation, then padded back to its width,
                    ' so a cut never leaves stray text past the field.
                    If RepCassa.Length > 30 Then RepCassa = (RepCassa.Substring(0, 30)).Trim
                    RepCassa = RepCassa.PadRight(30)
                    Categoria = DRow("DescrCategoria").ToString.Trim
                    If Categoria.Length > 30 Then Categoria = (Categoria.Substring(0, 30)).Trim
                    Categoria = Categoria.PadRight(30)
                    Classe = DRow("DescrClasse").ToString.Trim
                    If Classe.Length > 30 Then Classe = (Classe.Substring(0, 30)).Trim
                    Classe = Classe.PadRight(30)
                    SottoClasse = DRow("DescrSottoClasse").ToString.Trim
                    If SottoClasse.Length > 30 Then SottoClasse = (SottoClasse.Substring(0, 30)).Trim
                    SottoClasse = SottoClasse.PadRight(30)
                    DescrFornPrim = DRow("DescrFornPrimario").ToString.Trim
                    If DescrFornPrim.Length > 30 Then DescrFornPrim = (DescrFornPrim.Substring(0, 30)).Trim
                    DescrFornPrim = DescrFornPrim.PadRight(30)
                    DescrBreveArt = DRow("DescrBreve").ToString.Trim
                    ' The short description has its own width of 21, not 30.
                    If DescrBreveArt.Length > 21 Then DescrBreveArt = (DescrBreveArt.Substring(0, 21)).Trim
                    DescrBreveArt = DescrBreveArt.PadRight(21)
                    Confezione = DRow("Confezione").ToString.Trim
                    ' A pack description longer than 12 characters is left blank instead of being
                    ' truncated.
                    If Confezione.Length > 12 Then Confezione = String.Empty
                    ' An empty or blanked pack description becomes 12 spaces, so the description
                    ' after it still starts at the same position.
                    Confezione = Confezione.PadRight(12)
                    DescrArt = DRow("Descrizione").ToString.Trim
                    If DescrArt.Length > 30 Then DescrArt = (DescrArt.Substring(0, 30)).Trim
                    DescrArt = DescrArt.PadRight(30)

                    ' Product layout: "00", article 13, 2 spaces, a literal "0" plus the
                    ' department code in two digits (5 gives "005"), category, class and subclass
                    ' codes 3 each right-aligned, five 30-character descriptions, short
                    ' description 21, pack 12, description 30. A department code above 99 yields
                    ' three digits and shifts every later field.
                    Riga = "00" & _
                            CodArt & _
                            Space(2) & _
                            "0" & CType(DRow("CodRepCassa"), Integer).ToString("00") & _
                            DRow("CodCategoria").ToString.Trim.PadLeft(3) & _
                            DRow("CodClasse").ToString.Trim.PadLeft(3) & _
                            DRow("CodSottoClasse").ToString.Trim.PadLeft(3) & _
                            RepCassa & _
                            Categoria & _
                            Classe & _
                            SottoClasse & _
                            DescrFornPrim & _
                            DescrBreveArt & _
                            Confezione & _
                            DescrArt
                    ' Product records have no trailing filler, unlike the header and sales
                    ' records.
                    FileWriterExp.WriteLine(Riga)
                Next
            End Using
        End If
    End Sub

#Region " Vend Art. Margine "
    ''' <summary>
    ''' Runs the margin query for one store, one supplier and a set of till departments over the
    ''' period, then writes the rows to FullFileName as an Excel sheet. No row count is checked
    ''' before the Excel export is called.
    ''' </summary>
    Public Sub VendArtMargine(ByVal IDPV As Integer, ByVal IDFornitore As Integer, ByVal IDRepCassa As ObjectModel.Collection(Of Integer), _
                ByVal DataInizio As Date, ByVal DataFine As Date, FullFileName As String)
        Dim _SqlDBSP As New SqlDBStoredProc("uspGetDatiExportVenditeArtMargine")
        With _SqlDBSP
            .ParamNames = {"@IDPV", "@IDFornitore", "@IDRepartiCassa", "@DataInizio", "@DataFine"}
            ' Department IDs are passed as one comma-separated string, for example {3, 7} becomes
            ' "3,7". An empty collection sends an empty string.
            .ParamValues = {IDPV, IDFornitore, String.Join(",", IDRepCassa.ToArray), DataInizio.ToString("yyyyMMdd"), DataFine.ToString("yyyyMMdd")}
        End With
        ' The result is used as returned. Each name in ColDataNames below must be a column of this
        ' table.
        Dim _DTVendMarg As DataTable = New MSSqlServer().GetDataTable(_SqlDBSP, _DBConn, , , True)

        ' These names select and order the result columns written to the sheet. Columns not listed
        ' here are left out.
        Dim ColDataNames() As String = {"CodRepartoCassa",
            "DescrFornitore",
            "CodArtForn",
            "Descrizione",
            "QuantitaVend",
            "ValVend",
            "Costo",
            "PrezzoVend",
            "ValoreMargine",
            "PercMargine",
            "QuantitaVendOff",
            "ValVendOff",
            "CostoOff",
            "ValoreMargineOff",
            "PercMargineOff"}
        ' The widths, data names and headers are parallel arrays. They must stay the same length
        ' and in the same order.
        Dim ColWidths() As Short = {80, 150, 100, 200, 100, 100, 100, 100, 100, 100, 100, 100, 100, 100, 100}
        Dim ColHeaders() As String = {"Rep.",
            "Forn.",
            "Cod.Art.Forn.",
            "Descrizione",
            "Q.tà Vend",
            "Valore Vend.",
            "Costo",
            "Pr.Casse",
            "Margine",
            "Margine %",
            "Q.tàVend.Off.",
            "Val.Vend.Off.",
            "Costo Off.",
            "Margine Off.",
            "Margine % Off"}

        ' The sheet title and the three column arrays are the only layout passed. Widths are in
        ' whatever unit Export expects.
        Dim Expo As New Sydadex.Excel.Export
        Expo.DataTable(_DTVendMarg, FullFileName, "Vendite Articolo con Margine", ColDataNames, ColWidths, ColHeaders)
    End Sub
#End Region

#Region " Valorizzazione Magazzino "
    ''' <summary>
    ''' Values the stock of one store at the given date for the listed till departments and writes
    ''' the rows to FullFileName as an Excel sheet.
    ''' </summary>
    Public Sub ValorizzazioneMagazzino(ByVal IDPV As Integer, ByVal IDRepCassa As ObjectModel.Collection(Of Integer), _
                    ByVal DataValorizzazione As Date, FullFileName As String)
        Dim _SqlDBSP As New SqlDBStoredProc("uspRptValorizzazioneMagazzinoUltimoCosto")
        With _SqlDBSP
            ' This procedure names the store parameter @IDPuntiVendita, not @IDPV as the other
            ' queries do.
            .ParamNames = {"@IDPuntiVendita", "@IDRepartiCassa", "@DataValorizzazione", "@CodTipoValorizzazione"}
            ' Valuation always uses the last-purchase-price type, whatever the caller needs.
            .ParamValues = {IDPV, String.Join(",", IDRepCassa.ToArray), DataValorizzazione.ToString("yyyyMMdd"), CInt(Enumerati.TipoValorizzazioneMagazzino.UltimoPrezzoAcq)}
        End With
        Dim _DTValMagg As DataTable = New MSSqlServer().GetDataTable(_SqlDBSP, _DBConn, , , True)

        ' The column names must match those returned by the valuation procedure. Headers
        ' containing vbCrLf are split onto two lines in the header cell.
        Dim ColDataNames() As String = {
            "DescrPV",
            "CodArt",
            "DescrArt",
            "QtaGiacenza",
            "QtaMisuraGiacenza",
            "UltimoPrezzoAcq",
            "PrezzoVendIvato",
            "DescrForn",
            "DescrRepartoCassa",
            "ValGiacenzaUltimoPrezzoAcq",
            "ValGiacenzaPrezzoVend"}
        ' As in VendArtMargine, the widths, names and headers are parallel arrays and must stay
        ' the same length and order.
        Dim ColWidths() As Short = {200, 120, 300, 100, 100, 100, 100, 200, 200, 100, 100}
        Dim ColHeaders() As String = {
            "Descr. PV",
            "Cod. Art.",
            "Descr. Art.",
            "Q.tà Giacenza",
            "Q.tà Misura" & vbCrLf & "Giacenza",
            "Ultimo" & vbCrLf & "Prezzo Acq.",
            "Prezzo Vend." & vbCrLf & "Ivato",
            "Fornitore",
            "Reparto Cassa",
            "Val. Giacenza" & vbCrLf & "Ultimo Prezzo Acq.",
            "Val. Giacenza" & vbCrLf & "Prezzo Vend. Ivato"}
        Dim Footer() As String = {"Data Valorizzazione: " & DataValorizzazione.ToShortDateString}

        Dim Expo As New Sydadex.Excel.Export
        ' The valuation date appears only in the query parameters, not in the arguments passed to
        ' the sheet export.
        Expo.DataTable(_DTValMagg, FullFileName, "Valorizzazione di Magazzino", ColDataNames, ColWidths, ColHeaders)
    End Sub
#End Region

#Region " Constructor & Dispose "
    ''' <summary>
    ''' Opening the connection here means a connection failure surfaces at construction, before any
    ''' export method can be called.
    ''' </summary>
    Public Sub New(ByVal DBParams As DBParams)
        _DBParams = DBParams

        ' The connection is opened here and kept for the whole life of the object. Every query
        ' method uses it, so the instance must be disposed.
        _DBConn = New MSSqlServer().OpenDBConn(_DBParams)
    End Sub

    ''' <summary>
    ''' Set by the first Dispose call of either kind. Any later call skips the cleanup.
    ''' </summary>
    Private disposedValue As Boolean
    ''' <summary>
    ''' Standard dispose pattern. Only managed cleanup of the connection happens here, and only when
    ''' called with disposing set to True.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' The connection is closed and released only if it is still open.
                If _DBConn.State = ConnectionState.Open Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    _DBConn = Nothing
                End If
            End If
        End If
        ' The flag is set even when disposing is False, so a later Dispose(True) does nothing.
        Me.disposedValue = True
    End Sub
    ''' <summary>
    ''' Callers should dispose each instance, ideally with Using, so the connection opened in New is
    ''' closed once the exports are done.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        System.GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
