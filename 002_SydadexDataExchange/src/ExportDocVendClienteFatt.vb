''' <summary>
''' Exports the sales documents of each billing customer that has an export layout set, writing them
''' to flat files in one of two layouts chosen per customer. The public Execute creates the data
''' helpers, then calls the private Execute for each customer. That method loads the customer and an
''' optional alternative article-code table, then calls a parameterless export method. The export
''' method opens the shared writer, selects documents not yet exported, and passes each one to an
''' overload that writes its records through that writer. After each document is written it is
''' flagged and the writer flushed, and the saved byte position lets a failure cut the file back to
''' the last complete document. The pipe-separated layout appends to a fixed per-customer file; the
''' fixed-width layout goes to a temporary file that is moved into the export folder only when it
''' has content.
''' </summary>
Public Class ExportDocVendClienteFatt
    Implements IDisposable

    ''' <summary>
    ''' Shared output writer. The parameterless export methods open it and release it, and the
    ''' per-document overloads write through it, so those overloads may only be called while it is
    ''' open.
    ''' </summary>
    Private _SW As IO.StreamWriter

    Private ReadOnly _DBParams As DB.SqlServer.MSSqlServer.DBParams

    Private _PuntiVendita As Sydadex.Anag.PuntiVendita
    ''' <summary>
    ''' Point of sale of the document being written, reloaded for each document by the fixed-width
    ''' overload.
    ''' </summary>
    Private PuntoVendita As Sydadex.Anag.PuntiVendita.PuntoVendita
    Private _ClientiFatt As Sydadex.Anag.ClientiFatt
    ''' <summary>
    ''' Customer currently being exported, set by the private Execute before either export method
    ''' runs; both export methods read its ID and export path.
    ''' </summary>
    Private _ClienteFatt As Sydadex.Anag.ClientiFatt.ClienteFatt
    Private _DocVendTestate As Sydadex.Doc.DocVendTestate
    Private _DocVendRighe As Sydadex.Doc.DocVendRighe
    Private _DocVendRiepiloghiIVA As Sydadex.Doc.DocVendRiepiloghiIVA
    Private _SchemiPagClienteFatt As Sydadex.Contabilita.ClienteFattSchemiPag
    Private _SchemaPagamentoClienteFattRate As Sydadex.Contabilita.ClienteFattSchemaPagRate
    Private _ClientiFattScadenzePagamento As Sydadex.Contabilita.ClientiFattScadenzePag

    Private _ArtCodiciAlt As Sydadex.Anag.Articoli.ArtCodiciAlt
    ''' <summary>
    ''' Alternative article codes keyed by article ID, or Nothing when the customer has no
    ''' alternative code type; when it is Nothing, the fixed-width layout prints the article's own
    ''' code.
    ''' </summary>
    Private _htArtCodiciAlt As Hashtable

    Private Sub ExportTPDocCliente(ByVal IDDocVendTestata As Long)
        ' Rows are read in NumRiga order, so the "02" records follow the document's row numbering.
        Dim dvt As Doc.DocVendTestate.DocVendTestata = Me._DocVendTestate.GetItem(IDDocVendTestata)
        Dim DVR_DT As DataTable = Me._DocVendRighe.ItemList(Nothing, String.Format("{0} = {1}", Doc.DocVendRighe.Columns.IDDocVendTestata, IDDocVendTestata), Doc.DocVendRighe.Columns.NumRiga)

        ' The transport VAT rate is reused twice: to adjust the transport amount and as the
        ' header's rate field.
        Dim ivarif As Decimal = dvt.SpeseTrasportoIVA
        Dim percStrasp As Decimal = dvt.SpeseTrasportoPerc
        Dim percStraspImp As Decimal = 0

        ' A transport percentage applies to the summed Totale of all rows except extended text
        ' rows. For example, 123.45 of goods at 3 gives 3.7035, rounded away from zero to 3.70.
        If percStrasp <> 0 Then
            Dim valMerce As Object = DVR_DT.Compute(String.Format("SUM({0})", Doc.DocVendRighe.Columns.Totale), String.Format("{0} <> {1:D}", Doc.DocVendRighe.Columns.CodTipo, Base.Enumerati.DocVendRiga_Tipo.Riga_Estesa))
            ' Compute returns DBNull when no row matches, such as a document with only text rows;
            ' in that case the base is 0.
            percStraspImp = Math.Round(If(valMerce Is Nothing OrElse IsDBNull(valMerce), 0D, CType(valMerce, Decimal)) * percStrasp / 100, 2, MidpointRounding.AwayFromZero)
        End If

        ' The fixed transport amount is added after the percentage part, and the sum then goes
        ' through MenoIVA with the transport VAT rate at 2 decimals.
        percStraspImp += dvt.SpeseTrasportoVal
        percStraspImp = [Shared].MathFunctions.MenoIVA(percStraspImp, ivarif, 2)

        Dim prezzoNetto As Decimal
        Dim aliqIVA As Decimal

        Dim L As String()
        Dim dr As DataRow

        ' Header record "01". Amounts are cut to whole hundredths rather than rounded, so 12.349
        ' becomes 1234.
        L = New String() {"01", _
         dvt.CodClienteFatt, _
         dvt.CodTipo.ToString("D"), _
         dvt.Numero.ToString, _
         dvt.Suffisso, _
         dvt.Data.ToString("yyyyMMdd"), _
         Math.Truncate(percStraspImp * 100).ToString, _
         Math.Truncate(ivarif * 100).ToString, _
         Math.Truncate(dvt.Imponibile * 100).ToString, _
         Math.Truncate(dvt.Imposta * 100).ToString _
        }
        ' Fields are joined with "|", so a field that contains a pipe would shift every later
        ' column; descriptions are cleaned below for that reason.
        Me._SW.WriteLine(String.Join("|", L))

        For i As Integer = 0 To DVR_DT.Rows.Count - 1
            dr = DVR_DT.Rows(i)
            aliqIVA = CType(dr(Sydadex.Doc.DocVendRighe.Columns.AliquotaIVA), Decimal)

            ' With PrezziNettoIVA the stored net price is used as is; otherwise it goes through
            ' MenoIVA with the row's VAT rate at 4 decimals.
            If dvt.PrezziNettoIVA Then
                prezzoNetto = CType(dr(Sydadex.Doc.DocVendRighe.Columns.PrezzoNetto), Decimal)
            Else
                prezzoNetto = [Shared].MathFunctions.MenoIVA(CType(dr(Sydadex.Doc.DocVendRighe.Columns.PrezzoNetto), Decimal), aliqIVA, 4)
            End If


            ' Row record "02". The price is in ten-thousandths, so 1.23456 becomes 12345. The
            ' measured quantity is in thousandths, and the pieces-per-pack and quantity fields are
            ' converted to Integer.
            L = New String() {"02", _
             dr(Sydadex.Doc.DocVendRighe.Columns.CodTipo).ToString, _
             dr(Sydadex.Doc.DocVendRighe.Columns.CodArt).ToString, _
             dr("UltimoCodiceCassa").ToString, _
             dr(Sydadex.Doc.DocVendRighe.Columns.Descrizione).ToString.Replace("|", Space(1)), _
             Math.Truncate(aliqIVA * 100).ToString, _
             Math.Truncate(prezzoNetto * 10000).ToString, _
             CType(dr(Sydadex.Doc.DocVendRighe.Columns.PezziImballo), Integer).ToString, _
             dr("SiglaUnitaMisura").ToString, _
             CType(dr(Sydadex.Doc.DocVendRighe.Columns.Quantita), Integer).ToString, _
             Math.Truncate(CType(dr(Sydadex.Doc.DocVendRighe.Columns.QtaMisura), Decimal) * 1000).ToString, _
             Math.Truncate(CType(dr(Sydadex.Doc.DocVendRighe.Columns.Imponibile), Decimal) * 100).ToString, _
             Math.Truncate(CType(dr(Sydadex.Doc.DocVendRighe.Columns.Imposta), Decimal) * 100).ToString, _
             dr(Sydadex.Doc.DocVendRighe.Columns.CodOmaggio).ToString _
            }
            Me._SW.WriteLine(String.Join("|", L))

        Next
    End Sub

    ''' <summary>
    ''' Appends every document of the current customer still flagged as not exported to
    ''' TPDocCliente.txt in a subfolder named after the customer code, zero-padded to 8 characters,
    ''' so code "123" gives folder "00000123".
    ''' </summary>
    Private Sub ExportTPDocCliente()
        Dim PathDest As String = IO.Path.Combine(Me._ClienteFatt.DocVendExport_Path, Me._ClienteFatt.Codice.PadLeft(8, "0"c))
        If Not IO.Directory.Exists(PathDest) Then
            IO.Directory.CreateDirectory(PathDest)
        End If
        PathDest = IO.Path.Combine(PathDest, "TPDocCliente.txt")

        ' Append mode keeps the documents from earlier runs. The UTF-8 encoding has no byte-order
        ' mark, so repeated appends never put one in the middle of the file.
        Me._SW = New IO.StreamWriter(PathDest, True, New System.Text.UTF8Encoding(False))

        Dim al As New ArrayList
        al.Add(CType(Base.Enumerati.DocVendTestata_Tipo.DDTVend, Integer).ToString("D")) '2-3-5
        al.Add(CType(Base.Enumerati.DocVendTestata_Tipo.FatturaVend, Integer).ToString("D"))
        al.Add(CType(Base.Enumerati.DocVendTestata_Tipo.NotaCreditoVend, Integer).ToString("D"))

        ' Only IDs above zero are selected, limited to this customer's delivery notes, invoices
        ' and credit notes whose FLEsportato flag is still 0.
        Dim wh As String = String.Format("{0} > 0 AND {1} = {2} AND ", Doc.DocVendTestate.Columns.IDDocVendTestata, Doc.DocVendTestate.Columns.IDClienteFatt, Me._ClienteFatt.ID) & _
                           String.Format("{0} IN ({1}) AND {2} = 0", Doc.DocVendTestate.Columns.CodTipo, String.Join(",", al.ToArray), Doc.DocVendTestate.Columns.FLEsportato)
        ' Documents are taken in point-of-sale, date, type and number order, so each document's
        ' records stay together and the file follows that sequence.
        Dim ord As String = String.Format("{0}, {1}, {2}, {3}", Doc.DocVendTestate.Columns.CodPV, Doc.DocVendTestate.Columns.Data, Doc.DocVendTestate.Columns.CodTipo, Doc.DocVendTestate.Columns.Numero)

        ' In append mode the stream starts at the end of the existing file, so this saved position
        ' protects earlier content if the first document fails.
        Dim FineUltimoDoc As Long = Me._SW.BaseStream.Position
        Try
            For Each IDDocVendTestata As Long In Me._DocVendTestate.GetItemIDs(wh, ord)
                Me.ExportTPDocCliente(IDDocVendTestata)
                ' The flag is set only after all of the document's lines are queued; if flagging
                ' throws, the Catch removes those lines, so the file and the flags stay in step.
                Me._DocVendTestate.SetFlagEsportato(IDDocVendTestata)
                Me._SW.Flush()
                ' Once flushed, this position marks the end of the last document that is both
                ' written and flagged.
                FineUltimoDoc = Me._SW.BaseStream.Position
            Next
        Catch
            Me._SW.Flush()
            ' Flush pushes out any buffered bytes first, so the truncation really removes the
            ' partial document instead of leaving buffered text to be written when the writer
            ' closes.
            Me._SW.BaseStream.SetLength(FineUltimoDoc)
            ' The exception is rethrown for the private Execute to log; documents already
            ' completed stay in the file and stay flagged.
            Throw
        Finally
            Me._SW.Close()
            Me._SW.Dispose()
            Me._SW = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes one invoice or credit note as fixed-width records: BGM heading, NAS and NAI parties,
    ''' FTX notes, PAT instalments, then DET/DES/TAXVAT with optional ALD and NAD per article row,
    ''' FTL for text rows, IVAVAT per VAT rate, and TMA totals.
    ''' </summary>
    Private Sub Export_PAM_Euritmo(ByVal IDDocVendTestata As Long)
        Dim dvt As Doc.DocVendTestate.DocVendTestata = Me._DocVendTestate.GetItem(IDDocVendTestata)
        Dim wh As String = String.Format("{0} = {1}", Doc.DocVendRighe.Columns.IDDocVendTestata, IDDocVendTestata)
        Dim DVR_DT As DataTable = Me._DocVendRighe.ItemList(Nothing, wh, Doc.DocVendRighe.Columns.NumRiga)
        ' VAT summaries are ordered by rate, which sets the order of the IVAVAT records.
        Dim RIVA_DT As DataTable = Me._DocVendRiepiloghiIVA.ItemList(Nothing, wh, Doc.DocVendRiepiloghiIVA.Columns.Aliquota)
        Dim SPC As Contabilita.ClienteFattSchemiPag.ClienteFattSchemaPag = Me._SchemiPagClienteFatt.GetItem(dvt.IDSchemaPagClienteFatt)

        wh = String.Format("{0} = {1}", Contabilita.ClientiFattScadenzePag.Columns.IDDoc, dvt.ID)
        ' The customer's due dates for this document, ordered by date; each becomes one PAT
        ' record.
        Dim CFSP_DT As DataTable = Me._ClientiFattScadenzePagamento.ItemList(Nothing, wh, Contabilita.ClientiFattScadenzePag.Columns.Data)
        Dim dr As DataRow
        Dim ctf_spr As Contabilita.ClienteFattSchemaPagRate.ClienteFattSchemaPagRata

        Me.PuntoVendita = Me._PuntiVendita.GetItem(dvt.IDPV)
        'aggiunto per Euritmo a partire dal 1/10/2020
        Dim impanag As String = "01234567890"

        ' Credit notes are labelled NOTACC; every other selected type is labelled INVOIC.
        Dim doctipo As String = If(dvt.CodTipo = Base.Enumerati.DocVendTestata_Tipo.NotaCreditoVend, "NOTACC", "INVOIC")
        Dim line As String
        'BGM - start
        line = String.Format("BGM{0,-35}ZZ  {1}{2,-35}ZZ  {3}{4}{5,-35}{6:yyyyMMdd}0000{7}", PuntoVendita.PartitaIVA, Space(14), impanag, Space(14), doctipo, dvt.Numero, dvt.Data, Space(6))
        Me._SW.WriteLine(line)
        ' Alignment such as {1,-70} pads text but never cuts it, so longer names and addresses are
        ' cut to 70 or 35 characters here to keep later fields in their columns. Province, postal
        ' code and country are not cut, so they must fit 9, 9 and 3 characters.
        Dim rs As String = If(PuntoVendita.RagioneSociale.Length > 70, PuntoVendita.RagioneSociale.Substring(0, 70).Trim, PuntoVendita.RagioneSociale)
        Dim ind As String = If(PuntoVendita.IndirizzoSede.Length > 70, PuntoVendita.IndirizzoSede.Substring(0, 70).Trim, PuntoVendita.IndirizzoSede)
        Dim loc As String = If(PuntoVendita.CittaSede.Length > 35, PuntoVendita.CittaSede.Substring(0, 35).Trim, PuntoVendita.CittaSede)
        Dim prov As String = PuntoVendita.ProvinciaSede
        Dim cap As String = PuntoVendita.CAPSede
        Dim naz As String = PuntoVendita.SiglaNazioneSede
        'NAS - start
        line = String.Format("NAS{0,-17}VA {1,-70}{2,-70}{3,-35}{4,-9}{5,-9}{6,-3}{7,-35}{8,-35}", _
            PuntoVendita.PartitaIVA, rs, ind, loc, prov, cap, naz, PuntoVendita.PartitaIVA, PuntoVendita.CittaRegistroImprese) & _
        String.Format("{0}{1,-35}{2,-35:#,##0.00}{3,-35}{4}{5}{6,-70}", Space(35), PuntoVendita.NumRegistrazioneCCIAA, PuntoVendita.CapitaleSociale, _
        PuntoVendita.CodiceFiscale, Space(35), Space(75), PuntoVendita.IndirizzoEMail.Trim)
        ' The seller record also carries the company registry city and number, the share capital
        ' with thousands grouping and two decimals, the tax code and the e-mail address.
        Me._SW.WriteLine(line)

        rs = If(dvt.Cliente_Nominativo.Length > 70, dvt.Cliente_Nominativo.Substring(0, 70).Trim, dvt.Cliente_Nominativo)
        ind = If(dvt.Cliente_Indirizzo.Length > 70, dvt.Cliente_Indirizzo.Substring(0, 70).Trim, dvt.Cliente_Indirizzo)
        loc = If(dvt.Cliente_Citta.Length > 35, dvt.Cliente_Citta.Substring(0, 35).Trim, dvt.Cliente_Citta)
        prov = dvt.Cliente_Provincia
        cap = dvt.Cliente_CAP
        naz = dvt.Cliente_SiglaNazione
        ' The buyer's VAT number is written twice, as the party identifier and again in a
        ' 35-character field, and the record is then padded with 51 blanks.
        line = String.Format("NAI{0,-17}VA {1,-70}{2,-70}{3,-35}{4,-9}{5,-9}{6,-3}{7,-35}{8}", dvt.Cliente_PartitaIVA, rs, ind, loc, prov, cap, naz, dvt.Cliente_PartitaIVA, Space(51))
        Me._SW.WriteLine(line)
        'NAS - stop

        If Not String.IsNullOrEmpty(dvt.Nota.Trim) Then
            ' Notes are split into 350-character FTX records. For an 800-character note this gives
            ' 350, then 350, then the last 100 padded to 350.
            Dim noteTMP As String = dvt.Nota.Trim
            While noteTMP.Length > 0
                If noteTMP.Length > 350 Then
                    line = String.Format("FTX{0}{1}", Space(3), noteTMP.Substring(0, 350))
                    ' Trimming after each cut drops the spaces at a split point, so a chunk can
                    ' start with text and the remaining length can shrink below the raw count.
                    noteTMP = noteTMP.Remove(0, 350).Trim
                Else
                    line = String.Format("FTX{0}{1,-350}", Space(3), noteTMP)
                    noteTMP = String.Empty
                End If
                Me._SW.WriteLine(line)
            End While
        End If
        ' A single due date is marked "10E"; two or more, or none, give "21 ".
        Dim dataScad As String = If(CFSP_DT.Rows.Count = 1, "10E", "21 ")  'nota gestione
        Dim bancadescr As String = If(SPC.DescrBanca.Length > 35, SPC.DescrBanca.Substring(0, 35).Trim, SPC.DescrBanca)
        ' The bank data is zero-padded to 5, 5 and 23 digits: ABI "1234", CAB "567" and account
        ' "89" give "01234-00567-00000000000000000000089".
        Dim bancanc As String = String.Format("{0}-{1}-{2}", SPC.BancaABI.PadLeft(5, "0"c), SPC.BancaCAB.PadLeft(5, "0"c), SPC.BancaConto.PadLeft(23, "0"c))
        For i As Integer = 0 To CFSP_DT.Rows.Count - 1
            dr = CFSP_DT.Rows(i)
            ' Each due date points to an instalment of the payment scheme, which gives its days,
            ' end-of-month flag and percentage.
            ctf_spr = Me._SchemaPagamentoClienteFattRate.GetItem(CType(dr(Contabilita.ClientiFattScadenzePag.Columns.IDSchemaPagClienteFattRata), Integer))
            '---------------
            Dim descrTipoPagamento As String = String.Format("{0} {1} GG{2}", SPC.DescrTipoPagamento, ctf_spr.Giorni, If(ctf_spr.FineMese, " FM", String.Empty))
            ' Direct remittance gets spese type "1" and every other payment type gets "35".
            Dim tipoSpese As String = If(SPC.CodTipoPagamento = Base.Enumerati.PagamentiBase_Tipo.RimessaDiretta, "1", "35")

            Dim ptm As String
            ' A payment type outside these five leaves the means code empty, and the {4,-3} field
            ' below then writes three blanks.
            Select Case SPC.CodTipoPagamento
                Case Base.Enumerati.PagamentiBase_Tipo.RimessaDiretta : ptm = "10" 'contanti
                Case Base.Enumerati.PagamentiBase_Tipo.Bonifico
                    ptm = "74" 'Bonifico bancato su c/c del beneficiario
                Case Base.Enumerati.PagamentiBase_Tipo.RiBa : ptm = "20" 'RiBa
                Case Base.Enumerati.PagamentiBase_Tipo.Assegno : ptm = "31" 'Assegno
                Case Base.Enumerati.PagamentiBase_Tipo.Carta_di_Credito : ptm = "15E" 'Carta di Credito
                Case Else
                    ptm = String.Empty
            End Select

            ' Money is written in thousandths with its sign and 15 digits. Example:
            ' 123.45 becomes +000000000123450. The instalment percentage is in ten-thousandths
            ' with 7 digits: 50 becomes 0500000.
            line = String.Format("PAT{0}{1:yyyyMMdd}5  1  D  {2,-3}", dataScad, CType(dr(Contabilita.ClientiFattScadenzePag.Columns.Data), Date), ctf_spr.Giorni) & _
                   String.Format("{0:+000000000000000;-000000000000000}EUR{1:0000000}{2,-35}", CType(dr(Contabilita.ClientiFattScadenzePag.Columns.Importo), Decimal) * 1000, ctf_spr.Percentuale * 10000, descrTipoPagamento) & _
                   String.Format("{0,-35}{1,-35}{2}{3,-3}{4,-3}", bancanc, bancadescr, Space(35), tipoSpese, ptm)
            Me._SW.WriteLine(line)
        Next
        ' These work variables are declared outside the row loop, so a value set for one article
        ' row stays until the next article row changes it.
        Dim PAM_DET1_codiceUnitaMisuraVendita As String = String.Empty
        Dim PAM_DET1_Prezzo As Decimal
        Dim PAM_DET1_Qta As Decimal
        Dim PAM_DET1_Imponibile As Decimal
        Dim PAM_DET1_AliquotaIVA As Decimal
        Dim PAM_DET1_Imposta As Decimal
        Dim PAM_DET1_DescrAliquotaIVA As String
        Dim PAM_DET1_CodArt As String
        Dim SpeseAgg As Decimal
        Dim PercCostoAgg As Decimal
        Dim ScontoVal As Decimal
        Dim ScontoPerc As String
        ' Running total of the taxable amount of article rows only; TMA uses it as its fourth
        ' amount.
        Dim PercTOTPerc_IVA As Decimal = 0
        Dim DebPerc As Decimal
        Dim EU_rif_Destinatario As String
        Dim UnitaMisuraVend As Boolean

        For i As Integer = 0 To DVR_DT.Rows.Count - 1
            dr = DVR_DT.Rows(i)
            ' Only article rows and extended text rows produce output; any other row type is
            ' skipped.
            Select Case CType(dr(Doc.DocVendRighe.Columns.CodTipo), Base.Enumerati.DocVendRiga_Tipo)
                Case Base.Enumerati.DocVendRiga_Tipo.Riga_Articolo
                    Dim PAM_DET1_codiceUnitaMisuraVenditaDmT As Base.Enumerati.Articolo_TipoVend = CType(dr(Doc.DocVendRighe.Columns.CodTipoVendArt), Base.Enumerati.Articolo_TipoVend)
                    ' Sale by QuantitaMisura uses the piece count with "PCE". The other types use
                    ' the measured quantity, with a unit code that depends on the sale type.
                    UnitaMisuraVend = CType(PAM_DET1_codiceUnitaMisuraVenditaDmT = Base.Enumerati.Articolo_TipoVend.QuantitaMisura, Boolean)

                    'PAM_DET1_2 - start
                    If UnitaMisuraVend Then
                        PAM_DET1_Qta = CType(dr(Doc.DocVendRighe.Columns.Quantita), Decimal) 'decimali
                        PAM_DET1_codiceUnitaMisuraVendita = "PCE"
                    Else
                        PAM_DET1_Qta = CType(dr(Doc.DocVendRighe.Columns.QtaMisura), Decimal) 'decimali
                        ' A sale type not listed here keeps the unit code from the previous
                        ' article row, or an empty code on the first one.
                        Select Case PAM_DET1_codiceUnitaMisuraVenditaDmT
                            Case Base.Enumerati.Articolo_TipoVend.UMeQMCollegata : PAM_DET1_codiceUnitaMisuraVendita = "MTR"
                            Case Base.Enumerati.Articolo_TipoVend.Peso : PAM_DET1_codiceUnitaMisuraVendita = "KGM"
                            Case Base.Enumerati.Articolo_TipoVend.Volume : PAM_DET1_codiceUnitaMisuraVendita = "LTR"
                        End Select
                    End If
                    PAM_DET1_Prezzo = CType(dr(Doc.DocVendRighe.Columns.Prezzo), Decimal)
                    SpeseAgg = CType(dr(Doc.DocVendRighe.Columns.CostoAggVal), Decimal)
                    PercCostoAgg = CType(dr(Doc.DocVendRighe.Columns.CostoAggPerc), Decimal)
                    ScontoVal = CType(dr(Doc.DocVendRighe.Columns.ScontoVal), Decimal)
                    ScontoPerc = dr(Doc.DocVendRighe.Columns.ScontoPerc).ToString
                    PAM_DET1_AliquotaIVA = CType(dr(Doc.DocVendRighe.Columns.AliquotaIVA), Decimal)
                    PAM_DET1_Imposta = CType(dr(Doc.DocVendRighe.Columns.Imposta), Decimal)
                    PAM_DET1_Imponibile = CType(dr(Doc.DocVendRighe.Columns.Imponibile), Decimal)
                    PAM_DET1_DescrAliquotaIVA = dr(Doc.DocVendRighe.Columns.DescrAliquotaIVA).ToString.Trim
                    PAM_DET1_DescrAliquotaIVA = If(PAM_DET1_DescrAliquotaIVA.Length > 35, PAM_DET1_DescrAliquotaIVA.Substring(0, 35).Trim, PAM_DET1_DescrAliquotaIVA)
                    PercTOTPerc_IVA += (CType(dr(Doc.DocVendRighe.Columns.Imponibile), Decimal))
                    If Me._htArtCodiciAlt Is Nothing Then
                        PAM_DET1_CodArt = dr(Doc.DocVendRighe.Columns.CodArt).ToString.Trim
                    Else
                        ' Hashtable.Item returns Nothing for a missing key, so the
                        ' null-conditional gives Nothing and the next line falls back to the row's
                        ' own code.
                        PAM_DET1_CodArt = Me._htArtCodiciAlt.Item(dr(Doc.DocVendRighe.Columns.IDArt))?.ToString
                        If String.IsNullOrEmpty(PAM_DET1_CodArt) Then PAM_DET1_CodArt = dr(Doc.DocVendRighe.Columns.CodArt).ToString.Trim
                    End If

                    ' The quantity goes in both quantity fields and the price and taxable amount
                    ' in signed thousandths; quantity 2.5 gives +000000000002500. Parts of this
                    ' record are fixed zero fields and padding.
                    line = String.Format("DET{0:000000}{1}000000{2}{3,-35}L01{4:+000000000000000;-000000000000000}{5}{6:+000000000000000;-000000000000000}", dr(Doc.DocVendRighe.Columns.NumRiga), Space(3), Space(108), PAM_DET1_CodArt, (PAM_DET1_Qta * 1000), PAM_DET1_codiceUnitaMisuraVendita, (PAM_DET1_Qta * 1000)) & _
                           String.Format("{0}{1}{2:+000000000000000;-000000000000000}AAB{3} 000000000000000{4}{5:+000000000000000;-000000000000000}EUR 000000000000000{6}", PAM_DET1_codiceUnitaMisuraVendita, Space(19), (PAM_DET1_Prezzo * 1000), PAM_DET1_codiceUnitaMisuraVendita, Space(6), (PAM_DET1_Imponibile * 1000), Space(3))
                    Me._SW.WriteLine(line)

                    ' The description is padded to 175 characters but not cut, so a longer one
                    ' makes the record longer.
                    line = String.Format("DES{0,-175}", dr(Doc.DocVendRighe.Columns.Descrizione))
                    Me._SW.WriteLine(line)

                    ' The row's VAT rate is written in ten-thousandths: 22 gives 0220000, and the
                    ' row tax follows in signed thousandths.
                    line = String.Format("TAXVAT{0,-35}S  {1:0000000}{2:+000000000000000;-000000000000000}", PAM_DET1_DescrAliquotaIVA, (PAM_DET1_AliquotaIVA * 10000), (PAM_DET1_Imposta * 1000))
                    Me._SW.WriteLine(line)
                    '---------------
                    If SpeseAgg <> 0 OrElse PercCostoAgg <> 0 OrElse ScontoVal <> 0 OrElse Not String.IsNullOrEmpty(ScontoPerc) Then
                        'lo sconto non va tolto al prezzo
                        Dim dat_rig As [Shared].MathFunctions.TotaliRiga

                        ' This runs only when the row has an extra cost or discount. The row total
                        ' is recomputed from price, quantity and VAT rate alone, without those
                        ' adjustments, so its difference from the stored taxable amount is their
                        ' combined effect.
                        If Not UnitaMisuraVend Then
                            ' In measured-unit mode, quantity 1 and the measured quantity go to
                            ' ImportoRiga; in piece mode, the piece count goes with a measured
                            ' quantity of 0 and the True flag.
                            dat_rig = [Shared].MathFunctions.ImportoRiga(PAM_DET1_Prezzo, 1, PAM_DET1_Qta, PAM_DET1_AliquotaIVA, False, False)
                        Else
                            dat_rig = [Shared].MathFunctions.ImportoRiga(PAM_DET1_Prezzo, PAM_DET1_Qta, 0, PAM_DET1_AliquotaIVA, True, False)
                        End If

                        ' Example: a recomputed total of 100.00 against a stored taxable amount of
                        ' 90.00 gives 10.00, written as "A" with +000000000010000; a negative
                        ' difference writes "C" with the absolute value.
                        DebPerc = dat_rig.Totale - PAM_DET1_Imponibile
                        If DebPerc <> 0 Then
                            'A = addebiti
                            line = String.Format("ALD{0,-3}{1}001{2}{3:+000000000000000;-000000000000000}{4}", If(DebPerc > 0, "A", "C"), Space(35), Space(6), Math.Abs(DebPerc) * 1000, Space(10))
                            Me._SW.WriteLine(line)
                        End If
                    End If
                    ' A row that comes from a delivery note adds an NAD record with the delivery
                    ' party and the note's number and date.
                    If CType(dr(Doc.DocVendRighe.Columns.DocRifCodTipo), Short) = 2 Then 'DDT
                        If CType(dr(Doc.DocVendRighe.Columns.DocRifIDClienteFattDest), Integer) = -1 Then 'Stesso cliente
                            rs = dvt.Cliente_Nominativo
                            ind = dvt.Cliente_Indirizzo
                            loc = dvt.Cliente_Citta
                            prov = dvt.Cliente_Provincia
                            cap = dvt.Cliente_CAP
                            naz = dvt.Cliente_SiglaNazione
                            ' The export info field fills the 17-character party identifier of the
                            ' NAD record.
                            EU_rif_Destinatario = dr(Doc.DocVendRighe.Columns.DocRifClienteFattInfoExport).ToString.Trim
                        Else
                            rs = dr(Doc.DocVendRighe.Columns.DocRifClienteFattDestNominativo).ToString.Trim
                            ind = dr(Doc.DocVendRighe.Columns.DocRifClienteFattDestIndirizzo).ToString.Trim
                            loc = dr(Doc.DocVendRighe.Columns.DocRifClienteFattDestCitta).ToString.Trim
                            prov = dr(Doc.DocVendRighe.Columns.DocRifClienteFattDestProv).ToString.Trim
                            cap = dr(Doc.DocVendRighe.Columns.DocRifClienteFattDestCAP).ToString.Trim
                            naz = dr(Doc.DocVendRighe.Columns.DocRifClienteFattDestSiglaNazione).ToString.Trim
                            EU_rif_Destinatario = dr(Doc.DocVendRighe.Columns.DocRifClienteFattDestInfoExport).ToString.Trim
                        End If

                        ' The same 70/70/35 cuts as the party records keep the NAD columns
                        ' aligned.
                        If rs.Length > 70 Then rs = rs.Substring(0, 70).Trim
                        If ind.Length > 70 Then ind = ind.Substring(0, 70).Trim
                        If loc.Length > 35 Then loc = loc.Substring(0, 35).Trim
                        ' The delivery note number is converted to Integer and left-aligned in 35
                        ' characters, followed by its date as yyyyMMdd.
                        line = String.Format("NAD{0,-17}92 {1,-70}{2,-70}{3,-35}{4,-9}{5,-9}{6,-3}{7,-35}", EU_rif_Destinatario, rs, ind, loc, prov, cap, naz, CType(dr(Doc.DocVendRighe.Columns.DocRifNumero), Integer)) &
                        String.Format("{0:yyyyMMdd}{1}", CType(dr(Doc.DocVendRighe.Columns.DocRifData), Date), Space(43))
                        Me._SW.WriteLine(line)
                    End If

                Case Base.Enumerati.DocVendRiga_Tipo.Riga_Estesa
                    ' Only text rows with no referenced document type (value 0) are written as FTL
                    ' free text, padded to 350 characters.
                    If CType(dr(Doc.DocVendRighe.Columns.DocRifCodTipo), Short) = 0 Then
                        line = String.Format("FTLZZZ{0,-350}", dr(Doc.DocVendRighe.Columns.Descrizione))
                        Me._SW.WriteLine(line)
                    End If
            End Select
        Next

        Dim TOTPerc_IVA As Decimal
        For i As Integer = 0 To RIVA_DT.Rows.Count - 1
            dr = RIVA_DT.Rows(i)
            ' The rate is scaled to ten-thousandths as in TAXVAT, and the taxable and tax amounts
            ' below to thousandths.
            TOTPerc_IVA = CType(dr(Doc.DocVendRiepiloghiIVA.Columns.Aliquota), Decimal) * 10000
            PAM_DET1_DescrAliquotaIVA = dr(Doc.DocVendRiepiloghiIVA.Columns.DescrAliquotaIVA).ToString.Trim
            PAM_DET1_DescrAliquotaIVA = If(PAM_DET1_DescrAliquotaIVA.Length > 35, PAM_DET1_DescrAliquotaIVA.Substring(0, 35).Trim, PAM_DET1_DescrAliquotaIVA)
            Dim PAM_IVA_Imponibile As Decimal = CType(dr(Doc.DocVendRiepiloghiIVA.Columns.Imponibile), Decimal) * 1000
            Dim PAM_IVA_Imposta As Decimal = CType(dr(Doc.DocVendRiepiloghiIVA.Columns.Imposta), Decimal) * 1000
            line = String.Format("IVAVAT{0,-35}S  {1:0000000}{2:+000000000000000;-000000000000000}{3:+000000000000000;-000000000000000}", PAM_DET1_DescrAliquotaIVA, TOTPerc_IVA, PAM_IVA_Imponibile, PAM_IVA_Imposta)

            Me._SW.WriteLine(line)

        Next
        ' The amounts are the document total (taxable plus tax), tax, taxable, and the article-row
        ' taxable sum, each in signed thousandths; the remaining fields are fixed zero fields.
        line = String.Format("TMA{0:+000000000000000;-000000000000000}{1:+000000000000000;-000000000000000}{2:+000000000000000;-000000000000000}{3:+000000000000000;-000000000000000}", (dvt.Imponibile + dvt.Imposta) * 1000, dvt.Imposta * 1000, dvt.Imponibile * 1000, PercTOTPerc_IVA * 1000) & _
               " 000000000000000 000000000000000" & _
               "EUR 000000000000000 000000000000000 000000000000000 000000000000000" & _
               " 000000000000000 000000000000000" & _
               "EUR 000000000000000"

        Me._SW.WriteLine(line)
    End Sub

    ''' <summary>
    ''' Writes all of the current customer's invoices that still need the fixed-width export into
    ''' one temporary file, then moves it into the customer's export folder under a timestamped
    ''' name.
    ''' </summary>
    Private Sub Export_PAM_Euritmo()
        Dim Py_PathDest As String = FileIO.FileSystem.GetTempFileName()
        ' A new temporary file starts empty, so the rollback position starts at 0 rather than at
        ' an existing end of file.
        Me._SW = New IO.StreamWriter(Py_PathDest, False, New System.Text.UTF8Encoding(False))
        '------------------------------------------------------------------------------

        Dim al As New ArrayList
        al.Add(CType(Base.Enumerati.DocVendTestata_Tipo.FatturaVend, Integer).ToString("D")) 'documenti di tipo Fattura
        al.Add(CType(Base.Enumerati.DocVendTestata_Tipo.FatturaAccompagnatoriaVend, Integer).ToString("D"))

        ' Selection needs invoice or accompanying-invoice type, an FLExpClienteFatt flag still at
        ' 0, and the electronic-invoice state AttesaEsportazione.
        Dim wh As String = String.Format("{0} > 0 AND {1} = {2} AND ", Doc.DocVendTestate.Columns.IDDocVendTestata, Doc.DocVendTestate.Columns.IDClienteFatt, Me._ClienteFatt.ID) & _
                           String.Format("{0} IN ({1}) AND {2} = 0 AND ", Doc.DocVendTestate.Columns.CodTipo, String.Join(",", al.ToArray), Doc.DocVendTestate.Columns.FLExpClienteFatt) & _
                           String.Format("{0} = {1:D}", Doc.DocVendTestate.Columns.FatturaPA_CodStatoTrasm, Base.Enumerati.FatturaPA_StatoTrasm.AttesaEsportazione) 'stato 998
        Dim ord As String = String.Format("{0}, {1}, {2}, {3}", Doc.DocVendTestate.Columns.CodPV, Doc.DocVendTestate.Columns.Data, Doc.DocVendTestate.Columns.CodTipo, Doc.DocVendTestate.Columns.Numero)

        Dim FineUltimaFatt As Long = 0
        Try
            For Each IDDocVendTestata As Long In Me._DocVendTestate.GetItemIDs(wh, ord)
                Me.Export_PAM_Euritmo(IDDocVendTestata)
                ' Flagging happens after the invoice is written and before the position is saved,
                ' so a failure while flagging is undone by the truncation in Catch.
                Me._DocVendTestate.SetFlagExpClienteFatt(IDDocVendTestata)
                Me._SW.Flush()
                FineUltimaFatt = Me._SW.BaseStream.Position
            Next
        Catch
            Me._SW.Flush()
            ' Truncating to the last saved position keeps only invoices that are fully written and
            ' flagged.
            Me._SW.BaseStream.SetLength(FineUltimaFatt)
            Throw
        Finally
            Me._SW.Close()
            Me._SW.Dispose()
            Me._SW = Nothing

            ' This check runs on failure too, so invoices completed before an error are still
            ' delivered, matching their flags. An empty file means nothing was exported and is
            ' deleted.
            If FileIO.FileSystem.GetFileInfo(Py_PathDest).Length > 0 Then
                Dim PathDest As String = Me._ClienteFatt.DocVendExport_Path
                If Not IO.Directory.Exists(PathDest) Then
                    IO.Directory.CreateDirectory(PathDest)
                End If

                ' The name has a one-second timestamp, and MoveFile overwrites, so two runs within
                ' the same second for the same folder would replace the first file.
                PathDest = IO.Path.Combine(PathDest, String.Format("Invoice_{0:yyyyMMddHHmmss}.txt", Now))
                FileIO.FileSystem.MoveFile(Py_PathDest, PathDest, True)
            Else
                IO.File.Delete(Py_PathDest)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Handles one customer. Exceptions are logged and not rethrown, so one customer's failure lets
    ''' the loop in the public Execute carry on with the next.
    ''' </summary>
    Private Sub Execute(ByVal IDClienteFatt As Integer)
        Try
            Me._ClienteFatt = Me._ClientiFatt.GetItem(IDClienteFatt)

            ' A code type of -1 means no alternative codes; otherwise the table for that type is
            ' loaded once and used for every row of this customer.
            Me._htArtCodiciAlt = If(Me._ClienteFatt.DocVendExport_IDArtTipoCodAlt = -1, Nothing, Me._ArtCodiciAlt.ItemHashList(Me._ClienteFatt.DocVendExport_IDArtTipoCodAlt))

            ' A customer whose layout matches neither case is loaded but nothing is written.
            Select Case Me._ClienteFatt.DocVendExport_CodTipo
                Case Base.Enumerati.ClienteFatt_TipoFileExportDocVend.TPDocCliente : Me.ExportTPDocCliente()
                Case Base.Enumerati.ClienteFatt_TipoFileExportDocVend.PAM_Euritmo : Me.Export_PAM_Euritmo()
            End Select

        Catch ex As Exception
            ' Two log entries are written: the message goes to every logger, and the full
            ' exception goes only to the file logger.
            [Shared].Log.WriteLog([Shared].Log.LevelType.ERR, [Shared].Log.LoggerType.ALL, ex.Message, Nothing, Nothing)
            [Shared].Log.WriteLog([Shared].Log.LevelType.ERR, [Shared].Log.LoggerType.FILE, Nothing, ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Entry point: exports every customer whose export layout is not Nothing, in customer-code
    ''' order.
    ''' </summary>
    Public Sub Execute()
        Try
            Me._ClientiFatt = New Anag.ClientiFatt(Me._DBParams)

            Dim wh As String = String.Format("{0} <> {1:D}", Anag.ClientiFatt.Columns.DocVendExport_CodTipo, Base.Enumerati.ClienteFatt_TipoFileExportDocVend.[Nothing])
            Dim IDs As Collections.ObjectModel.Collection(Of Integer) = Me._ClientiFatt.GetItemIDs(wh, Anag.ClientiFatt.Columns.Codice)
            ' The document and accounting helpers are created only when at least one customer
            ' needs exporting, and are shared by all of them.
            If IDs.Count > 0 Then
                Me._PuntiVendita = New Sydadex.Anag.PuntiVendita(Me._DBParams)
                Me._DocVendTestate = New Doc.DocVendTestate(Me._DBParams)
                Me._DocVendRighe = New Doc.DocVendRighe(Me._DBParams)
                Me._DocVendRiepiloghiIVA = New Doc.DocVendRiepiloghiIVA(Me._DBParams)
                Me._SchemiPagClienteFatt = New Sydadex.Contabilita.ClienteFattSchemiPag(Me._DBParams)
                Me._SchemaPagamentoClienteFattRate = New Sydadex.Contabilita.ClienteFattSchemaPagRate(Me._DBParams)
                Me._ClientiFattScadenzePagamento = New Contabilita.ClientiFattScadenzePag(Me._DBParams)

                Me._ArtCodiciAlt = New Anag.Articoli.ArtCodiciAlt(Me._DBParams)

                For i As Integer = 0 To IDs.Count - 1
                    Me.Execute(IDs(i))
                Next

                ' Helpers are released after the loop; per-customer failures are caught inside the
                ' loop, so these lines still run in that case.
                Me._ArtCodiciAlt.Dispose() : Me._ArtCodiciAlt = Nothing
                Me._ClientiFattScadenzePagamento.Dispose() : Me._ClientiFattScadenzePagamento = Nothing
                Me._SchemaPagamentoClienteFattRate.Dispose() : Me._SchemaPagamentoClienteFattRate = Nothing
                Me._SchemiPagClienteFatt.Dispose() : Me._SchemiPagClienteFatt = Nothing
                Me._DocVendRiepiloghiIVA.Dispose() : Me._DocVendRiepiloghiIVA = Nothing
                Me._DocVendRighe.Dispose() : Me._DocVendRighe = Nothing
                Me._DocVendTestate.Dispose() : Me._DocVendTestate = Nothing
                Me._PuntiVendita.Dispose() : Me._PuntiVendita = Nothing
            End If

            ' The customer helper is created before the count check, so it is released on both
            ' paths.
            Me._ClientiFatt.Dispose() : Me._ClientiFatt = Nothing

        Catch ex As Exception
            [Shared].Log.WriteLog([Shared].Log.LevelType.ERR, [Shared].Log.LoggerType.ALL, ex.Message, Nothing, Nothing)
            [Shared].Log.WriteLog([Shared].Log.LevelType.ERR, [Shared].Log.LoggerType.FILE, Nothing, ex, Nothing)
        End Try
    End Sub

    Sub New(ByVal DBParams As DB.SqlServer.MSSqlServer.DBParams)
        Me._DBParams = DBParams
    End Sub

#Region " IDisposable Support "
    Private disposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Releases any document or point-of-sale helpers still held, for example if
                ' Execute stopped before its own cleanup; each field is set to Nothing so it is
                ' not released twice.
                If Me._PuntiVendita IsNot Nothing Then Me._PuntiVendita.Dispose() : Me._PuntiVendita = Nothing
                If Me._DocVendTestate IsNot Nothing Then Me._DocVendTestate.Dispose() : Me._DocVendTestate = Nothing
                If Me._DocVendRighe IsNot Nothing Then Me._DocVendRighe.Dispose() : Me._DocVendRighe = Nothing
            End If
        End If
        ' The flag is set even when disposing is False, so later calls do no more work.
        Me.disposedValue = True
    End Sub

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
