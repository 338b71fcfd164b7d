Option Explicit On
Option Strict On
Option Infer Off


Imports System.IO
Imports Sydadex.DB.OleDB
Imports Sydadex.DB.SqlServer
Imports Sydadex.[Shared]


''' <summary>
''' Copies sales documents from a source SQL Server database into local receipt and sales-invoice
''' tables, with an optional second pass over an Access file of suspended documents. Every imported
''' document is tied to one store, found once in the constructor. Re-importing a document updates
''' the existing record instead of adding a new one.
''' </summary>
Public Class InterfacciamentoIlConto
    Implements IDisposable

#Region "Private Members"

    ''' <summary>
    ''' Connection settings for the destination database, passed to every table wrapper built in the
    ''' constructor and used to open _DBConn.
    ''' </summary>
    Private ReadOnly _DBParams As MSSqlServer.DBParams

    ''' <summary>
    ''' Shared query helper used for every SQL Server read, scalar query and stored-procedure call
    ''' in the class.
    ''' </summary>
    Private _MSSQLServer As MSSqlServer
    ''' <summary>
    ''' Opened in the constructor from the second parameter set and never reopened, so every read of
    ''' DocumentiTesta, DocumentiCorpo, DocumentiIVA, Clienti and Reparti depends on it staying open
    ''' until Dispose.
    ''' </summary>
    Private _DBConnIlConto As Data.SqlClient.SqlConnection = Nothing
    ''' <summary>
    ''' In the shown code, the destination connection is used only for the
    ''' uspVentilazioneScontiSubTotale call.
    ''' </summary>
    Private _DBConn As Data.SqlClient.SqlConnection = Nothing
    ''' <summary>
    ''' Stays -1 when SetInfoPuntoVendita finds no matching store; whatever value it holds becomes
    ''' IDPV on every imported header and the store key for register, operator and tender lookups.
    ''' </summary>
    Private _intIDPV As Integer = -1
    ''' <summary>
    ''' Import watermark read from the store record; the #1/1/1900# value means no date filter is
    ''' applied, so every source header is read.
    ''' </summary>
    Private _dtUltimaDataImportDocVend As Date = #1/1/1900#

    ''' <summary>
    ''' Written as IDClienteFatt on every invoice header, while the real customer's details are
    ''' copied onto the header fields themselves; it must be set before ImportDocVend is called.
    ''' </summary>
    Private _IDClienteFattGenerico As Integer
    ''' <summary>
    ''' When set, source rows of Tipo 99 get this cash code instead of a code looked up from the
    ''' article; an empty or Nothing value turns that substitution off.
    ''' </summary>
    Private _Varianti_CodArtCassaVendite As String

    ''' <summary>
    ''' Table wrappers built in the constructor on _DBParams and released in Dispose; every import
    ''' method depends on them.
    ''' </summary>
    Private _Articoli As Anag.Articoli.Articoli
    Private _ArtCodiciCassa As Anag.Articoli.ArtCodiciCassa
    Private _TendersRegistratoreCassa As Anag.TendersRegCassa
    Private _Scontrini As Doc.Scontrini
    Private _ScontriniDettaglio As Doc.ScontriniDettaglio
    Private _RegistratoriCassa As Anag.RegsCassa
    Private _OperatoriRegistratoreCassa As Anag.OperatoriRegCassa
    Private _RepartiCassa As Anag.RepartiCassa
    Private _UnitaMisura As Anag.UnitaMisura
    Private _AliquoteIVA As Anag.AliquoteIVA
    Private _PuntiVendita As Anag.PuntiVendita
    Private _SchemiPagamentoClienteFatt As Contabilita.ClienteFattSchemiPag
    Private _DocVendTestate As Doc.DocVendTestate
    Private _DocVendRighe As Doc.DocVendRighe

    ''' <summary>
    ''' Only holds an open connection while ImportDocSospesi runs; its Finally block closes it and
    ''' resets it to Nothing.
    ''' </summary>
    Private _DBConnDocSospesi As Data.OleDb.OleDbConnection = Nothing
    ''' <summary>
    ''' Reparti table from the source database, loaded by ImportDocSospesi with IDReparto passed as
    ''' the key column, which the Rows.Find call in ImportDettaglioDocSospeso depends on.
    ''' </summary>
    Private _dtReparti As DataTable = Nothing

#End Region


#Region "Properties"

    ''' <summary>
    ''' Read only through its backing field in ImportFattura, so a change after an import affects
    ''' later invoices only.
    ''' </summary>
    Public Property IDClienteFattGenerico() As Integer
        Get
            Return _IDClienteFattGenerico
        End Get
        Set(ByVal Value As Integer)
            _IDClienteFattGenerico = Value
        End Set
    End Property

    ''' <summary>
    ''' Read by both detail-import methods on each row, so it must be set before ImportDocVend or
    ''' ImportDocSospesi runs.
    ''' </summary>
    Public Property Varianti_CodArtCassaVendite() As String
        Get
            Return _Varianti_CodArtCassaVendite
        End Get
        Set(ByVal Value As String)
            _Varianti_CodArtCassaVendite = Value
        End Set
    End Property

#End Region


#Region "Private Methods"

    ''' <summary>
    ''' Runs the stored procedure on the destination connection for one receipt; the detail-import
    ''' methods call it once per discount row, only after all of that receipt's rows have been
    ''' added.
    ''' </summary>
    Private Sub VentilazioneScontiSubTotale(ByVal IDScontrino As Long)
        Dim SPParams As MSSqlServer.SqlDBStoredProc


        SPParams = New MSSqlServer.SqlDBStoredProc("uspVentilazioneScontiSubTotale", Nothing, Nothing)
        '---------------------------------------------------------
        SPParams.ParamNames = New String() {"@IDScontrino"}
        SPParams.ParamValues = New Object() {IDScontrino}
        '---------------------------------------------------------
        _MSSQLServer.ExecStoredProcedure(SPParams, _DBConn)
    End Sub

    ''' <summary>
    ''' Appends the single payment line of a receipt after its article rows; it carries no VAT,
    ''' weight, department (-1) or loyalty collection (-1).
    ''' </summary>
    Private Sub InsRigaPagamentoScontrino(ByVal IDScontrino As Long, _
                                          ByVal DescrPagamento As String, _
                                          ByVal Importo As Decimal)
        Dim Scontrino_D As Doc.ScontriniDettaglio.ScontrinoDettaglio


        Scontrino_D = New Doc.ScontriniDettaglio.ScontrinoDettaglio
        Scontrino_D.SetDefault()
        Scontrino_D.IDScontrino = IDScontrino
        Scontrino_D.CodTipo = Base.Enumerati.ScontrinoDettaglio_Tipo.Pagamento
        Scontrino_D.CodStato = Base.Enumerati.ScontrinoDettaglio_Stato.Confermato
        ' The tender's numeric ID is stored as text in the string Codice field, e.g. ID 5 becomes
        ' "5".
        Scontrino_D.Codice = CStr(_TendersRegistratoreCassa.GetItemID(DescrPagamento, _intIDPV, True))
        Scontrino_D.Descrizione = DescrPagamento
        Scontrino_D.Quantita = 1
        Scontrino_D.Importo = Importo
        Scontrino_D.AliquotaIVA = 0
        Scontrino_D.Peso = 0
        Scontrino_D.IDRepartoCassa = -1
        Scontrino_D.CodTipoInput = Base.Enumerati.ScontrinoDettaglio_TipoInput.IlConto
        Scontrino_D.CodTipoPrezzo = Base.Enumerati.ScontrinoDettaglio_TipoPrezzo.Dichiarato
        Scontrino_D.CodTipoOfferta = Base.Enumerati.OffertaDettaglio_Tipo.Nessuna
        Scontrino_D.Punti = 0
        Scontrino_D.IDRaccoltaFid = -1
        _ScontriniDettaglio.AddItem(Scontrino_D)
    End Sub

    ''' <summary>
    ''' Rebuilds a receipt's detail rows from the source body rows whose IDChiusura matches the
    ''' document. Ordering by ID makes NumRiga follow the source order.
    ''' </summary>
    Private Sub ImportDettaglioScontrino(ByVal IlContoIDDocumento As Integer, _
                                         ByVal IDScontrino As Long)
        Dim IDArt As Integer
        Dim OutPLUIDs As ObjectModel.Collection(Of Integer)
        Dim Filtro As String
        Dim Ordine As String
        Dim Scontrino_D As Doc.ScontriniDettaglio.ScontrinoDettaglio
        Dim dtDocCorpo As DataTable
        Dim dr As DataRow
        Dim NumRiga As Integer = 0
        Dim NumScontiSubTotale As Int16 = 0
        Dim i As Int16
        Dim intIDRepartoVariantiCassa As Integer


        ' One object is reused for every row and reset with SetDefault at the top of each
        ' iteration.
        Scontrino_D = New Doc.ScontriniDettaglio.ScontrinoDettaglio
        ' The INNER JOIN on Reparti drops any body row whose IDReparto has no match, and supplies
        ' IDFamiglia, which is used to find the local cash department.
        dtDocCorpo = _MSSQLServer.GetDataTable("SELECT DocumentiCorpo.*, Reparti.IDFamiglia " & _
                                               "FROM DocumentiCorpo INNER JOIN Reparti ON Reparti.IDReparto = DocumentiCorpo.IDReparto " & _
                                               String.Format("WHERE IDChiusura = {0} AND Tipo IN (0,3,7,8,10,99) ORDER BY ID", _
                                                             IlContoIDDocumento), _
                                               _DBConnIlConto)
        ' Resolved once per document: cash code to article, then article to its cash department;
        ' all variant rows of the document share this department.
        If String.IsNullOrEmpty(Varianti_CodArtCassaVendite) Then
            intIDRepartoVariantiCassa = -1
        Else
            intIDRepartoVariantiCassa = _Articoli.GetItemIDRepartoCassa(_ArtCodiciCassa.GetItemIDArt(Varianti_CodArtCassaVendite))
        End If
        For Each dr In dtDocCorpo.Rows
            Scontrino_D.SetDefault()
            Scontrino_D.IDScontrino = IDScontrino
            ' Counter starting at 1 and running across all kept rows, including discounts and
            ' returns.
            NumRiga += 1
            Scontrino_D.NumRiga = NumRiga
            ' The query only returns the six Tipo values handled here, so every row gets a
            ' CodTipo.
            Select Case CType(dr("Tipo"), Integer)
                Case 0, 3, 10, 99   'Riga, Extra, Cauzione/DAS, Variante
                    Scontrino_D.CodTipo = Base.Enumerati.ScontrinoDettaglio_Tipo.Articolo
                    Scontrino_D.CodTipoOfferta = Base.Enumerati.OffertaDettaglio_Tipo.Nessuna
                Case 7  'Sconto
                    Scontrino_D.CodTipo = Base.Enumerati.ScontrinoDettaglio_Tipo.ScontoSubTotale
                    ' Counted so the discount-spreading procedure can run once per discount row
                    ' after the loop.
                    NumScontiSubTotale += 1S
                    Scontrino_D.CodTipoOfferta = Base.Enumerati.OffertaDettaglio_Tipo.SubTotSconto
                Case 8  'Reso merce
                    Scontrino_D.CodTipo = Base.Enumerati.ScontrinoDettaglio_Tipo.Reso
                    Scontrino_D.CodTipoOfferta = Base.Enumerati.OffertaDettaglio_Tipo.NonDefinita
            End Select
            Scontrino_D.CodStato = Base.Enumerati.ScontrinoDettaglio_Stato.Confermato
            ' Ordinary rows, and every row when no variant code is configured, take a real article
            ' or department code; variant rows take the fixed variant code and department.
            If CType(dr("Tipo"), Integer) <> 99 OrElse String.IsNullOrEmpty(Varianti_CodArtCassaVendite) Then
                Scontrino_D.IDRepartoCassa = _RepartiCassa.GetItemID(CType(dr("IDFamiglia"), Integer), True)
                ' The article is matched by its own code; -1 means it was not found, and the
                ' department code is then used instead.
                IDArt = _Articoli.GetItemID(dr("Codice").ToString.Trim)
                If IDArt <> -1 Then
                    ' Keeps only the article's single-piece cash codes (NumPezzi = 1).
                    Filtro = String.Format("{0} = {1} AND {2} = 1", _
                                           Anag.Articoli.ArtCodiciCassa.FieldName.IDArt, _
                                           IDArt, _
                                           Anag.Articoli.ArtCodiciCassa.FieldName.NumPezzi)
                    ' Newest sale date first, so OutPLUIDs(0) is the code used most recently.
                    Ordine = String.Format("{0} DESC", Anag.Articoli.ArtCodiciCassa.FieldName.DataUltimaVendita)
                    ' When no single-piece code exists yet, a short PLU is generated first so the
                    ' query below can return one.
                    If _ArtCodiciCassa.Count(Filtro) = 0 Then
                        _ArtCodiciCassa.AutoGenPLUBreve(IDArt)
                    End If
                    OutPLUIDs = _ArtCodiciCassa.GetItemIDs(Filtro, Ordine, 0)
                Else
                    OutPLUIDs = Nothing
                End If
                ' Falls back to the department's cash code when the article is unknown or still
                ' has no code.
                If OutPLUIDs Is Nothing OrElse OutPLUIDs.Count = 0 Then
                    Scontrino_D.Codice = _RepartiCassa.GetItemCodiceCassa(Scontrino_D.IDRepartoCassa)
                Else
                    Scontrino_D.Codice = _ArtCodiciCassa.GetItem(OutPLUIDs(0)).Codice
                End If
            Else
                Scontrino_D.Codice = Varianti_CodArtCassaVendite
                Scontrino_D.IDRepartoCassa = intIDRepartoVariantiCassa
            End If
            Scontrino_D.Descrizione = dr("DescrizioneN").ToString.Trim
            Scontrino_D.Importo = CType(dr("ImportoPerCassa"), Decimal)
            Scontrino_D.AliquotaIVA = CType(dr("AliquotaRiga"), Decimal)
            ' Returns are always stored with quantity 1. Other rows convert Quantita with CType,
            ' which rounds a fractional value to the nearest even integer, e.g. 2.5 becomes 2.
            If Scontrino_D.CodTipo = Base.Enumerati.ScontrinoDettaglio_Tipo.Reso Then
                Scontrino_D.Quantita = 1
            Else
                Scontrino_D.Quantita = CType(dr("Quantita"), Integer)
            End If
            Scontrino_D.Peso = 0
            Scontrino_D.CodTipoInput = Base.Enumerati.ScontrinoDettaglio_TipoInput.IlConto
            Scontrino_D.CodTipoPrezzo = Base.Enumerati.ScontrinoDettaglio_TipoPrezzo.Dichiarato
            _ScontriniDettaglio.AddItem(Scontrino_D)
        Next

        ' The loop body does not run when there are no discount rows (1 To 0); with two discount
        ' rows the procedure runs twice on the same receipt.
        For i = 1 To NumScontiSubTotale
            VentilazioneScontiSubTotale(IDScontrino)
        Next
    End Sub

    ''' <summary>
    ''' Inserts or updates a receipt header keyed by store, register, transaction number and start
    ''' time, then rebuilds its detail rows and its payment row. ImportDocVend calls it for both
    ''' TipoDocumento 1 and 10.
    ''' </summary>
    Private Sub ImportScontrino(ByVal IlContoIDDocumento As Integer, _
                                ByVal Numero As Integer, _
                                ByVal Data As Date, _
                                ByVal DescrPagamento As String, _
                                ByVal ImportoPagamento As Decimal, _
                                ByVal CodRegCassa As String, _
                                ByVal CodOperatore As String, _
                                ByVal Totale As Decimal, _
                                ByVal Resto As Decimal, _
                                ByVal NumPezzi As Integer)
        Dim Scontrino As Doc.Scontrini.Scontrino


        Scontrino = New Doc.Scontrini.Scontrino
        Scontrino.SetDefault()

        ' The key fields are filled in before the lookup below because GetItemID matches on them.
        Scontrino.IDPV = _intIDPV
        Scontrino.IDRegCassa = _RegistratoriCassa.GetItemID(CodRegCassa, _intIDPV, True)
        Scontrino.NumTransazione = Numero
        ' The source document number serves as both transaction and fiscal number; start and end
        ' share the same timestamp.
        Scontrino.NumFiscale = Numero
        Scontrino.Inizio = Data
        Scontrino.Fine = Data

        'Controlla inoltre se lo scontrino è già stato importato (se sì lo aggiorna)
        Scontrino.ID = _Scontrini.GetItemID(Scontrino.IDPV, Scontrino.IDRegCassa, Scontrino.NumTransazione, Scontrino.Inizio)

        ' An existing receipt is reloaded so that fields not assigned below keep their stored
        ' values.
        If Scontrino.ID <> -1 Then
            Scontrino = _Scontrini.GetItem(Scontrino.ID)
        End If

        ' Set to Fiscale on every call, including for source documents of TipoDocumento 10.
        Scontrino.CodTipo = Base.Enumerati.Scontrini_Tipo.Fiscale
        Scontrino.CodStato = Base.Enumerati.Scontrini_Stato.Confermato
        Scontrino.IDOperatoreRegCassa = _OperatoriRegistratoreCassa.GetItemID(CodOperatore, _intIDPV, True)
        Scontrino.Totale = Totale
        Scontrino.Resto = Resto
        Scontrino.NumPezzi = NumPezzi
        ' Reset on every import, including updates, so a re-imported receipt is marked as not yet
        ' processed again.
        Scontrino.Elaborato = False

        ' For a new receipt, the Scontrino.ID passed to the detail import just after this point is
        ' read once AddItem has run.
        If Scontrino.ID = -1 Then
            _Scontrini.AddItem(Scontrino)
        Else
            ' The old detail rows are removed before the update, so re-importing does not
            ' duplicate lines or payments.
            _ScontriniDettaglio.ClearAllRows(Scontrino.ID)
            _Scontrini.UpdItem(Scontrino)
        End If

        'Dettaglio scontrino
        ImportDettaglioScontrino(IlContoIDDocumento, Scontrino.ID)
        'Pagamento scontrino
        InsRigaPagamentoScontrino(Scontrino.ID, DescrPagamento, ImportoPagamento)
    End Sub

    ''' <summary>
    ''' Adds Key to each character code and returns the shifted string; a negative Key shifts down.
    ''' E.g. with Key 2, "A" (65) becomes "C" (67). Asc returns a code in the current ANSI code page
    ''' and ChrW reads it as a Unicode code point; the two agree for ASCII characters. An empty
    ''' input returns an empty string.
    ''' </summary>
    Private Function DecryptString(ByVal CryptedString As String, _
                                   ByVal Key As Integer) As String
        Dim StrChars() As Char


        StrChars = CryptedString.ToCharArray()

        For i As Integer = 0 To StrChars.GetUpperBound(0)
            StrChars(i) = CChar(ChrW(Asc(StrChars(i)) + Key))
        Next

        Return New String(StrChars)
    End Function


    ''' <summary>
    ''' Adds up the document's discount rows (Tipo 7) and returns the absolute value; e.g. rows of
    ''' -2.00 and -3.50 give 5.50. When there are no rows, SUM returns NULL and the result is 0.
    ''' </summary>
    Private Function ComputeScontoSubTotaleFattura(ByVal IlContoIDDocumento As Integer) As Decimal
        Dim RetVal As Object


        RetVal = _MSSQLServer.ExecuteScalar(String.Format("SELECT SUM(ImportoPerCassa) FROM " & _
                                                          "DocumentiCorpo WHERE IDChiusura = {0} AND Tipo = 7", _
                                                          IlContoIDDocumento), _
                                            _DBConnIlConto)
        If RetVal Is Nothing OrElse IsDBNull(RetVal) Then
            Return 0
        Else
            Return Math.Abs(CType(RetVal, Decimal))
        End If
    End Function


    ''' <summary>
    ''' Taxable total of the document from the VAT summary table, as an absolute value; 0 when the
    ''' document has no VAT rows.
    ''' </summary>
    Private Function ComputeImponibileFattura(ByVal IlContoIDDocumento As Integer) As Decimal
        Dim RetVal As Object


        RetVal = _MSSQLServer.ExecuteScalar(String.Format("SELECT SUM(Imponibile) FROM " & _
                                                          "DocumentiIVA WHERE IDChiusura = {0}", _
                                                          IlContoIDDocumento), _
                                            _DBConnIlConto)
        If RetVal Is Nothing OrElse IsDBNull(RetVal) Then
            Return 0
        Else
            Return Math.Abs(CType(RetVal, Decimal))
        End If
    End Function


    ''' <summary>
    ''' Tax total of the document from the same VAT summary table, as an absolute value; 0 when
    ''' there are no rows.
    ''' </summary>
    Private Function ComputeImpostaFattura(ByVal IlContoIDDocumento As Integer) As Decimal
        Dim RetVal As Object


        RetVal = _MSSQLServer.ExecuteScalar(String.Format("SELECT SUM(Imposta) FROM " & _
                                                          "DocumentiIVA WHERE IDChiusura = {0}", _
                                                          IlContoIDDocumento), _
                                            _DBConnIlConto)
        If RetVal Is Nothing OrElse IsDBNull(RetVal) Then
            Return 0
        Else
            Return Math.Abs(CType(RetVal, Decimal))
        End If
    End Function

    ''' <summary>
    ''' Builds the invoice lines from the document's Tipo 0 body rows only, so discounts, returns
    ''' and variants are not copied as lines; they reach the header only through the totals.
    ''' </summary>
    Private Sub ImportDettaglioFattura(ByVal IlContoIDDocumento As Integer, _
                                       ByVal IDDocVendTestata As Long)
        Dim DocVend_R As Doc.DocVendRighe.DocVendRiga
        Dim Articolo As Anag.Articoli.Articoli.Articolo
        Dim dtDocCorpo As DataTable
        Dim dr As DataRow
        Dim NumRiga As Integer = 0
        Dim Prezzo As Decimal


        DocVend_R = New Doc.DocVendRighe.DocVendRiga
        Articolo = New Anag.Articoli.Articoli.Articolo
        ' Filtering on Tipo = 0 means the Case Else below is never reached.
        dtDocCorpo = _MSSQLServer.GetDataTable("SELECT DocumentiCorpo.*, Reparti.IDFamiglia " & _
                                               "FROM DocumentiCorpo INNER JOIN Reparti ON Reparti.IDReparto = DocumentiCorpo.IDReparto " & _
                                               String.Format("WHERE IDChiusura = {0} AND Tipo = 0 ORDER BY ID", _
                                                             IlContoIDDocumento), _
                                               _DBConnIlConto)
        For Each dr In dtDocCorpo.Rows
            DocVend_R.SetDefault()
            DocVend_R.IDDocVendTestata = IDDocVendTestata
            NumRiga += 1
            DocVend_R.NumRiga = NumRiga
            Select Case CType(dr("Tipo"), Integer)
                Case 0  'Articolo
                    DocVend_R.CodTipo = Base.Enumerati.DocVendRiga_Tipo.Articolo
                Case Else
                    'ND
            End Select
            'Codice e descrizione riga
            Articolo.SetDefault()
            ' Invoice lines find the article through the cash-code table, whereas receipt rows
            ' look the article up by its own code.
            Articolo.ID = _ArtCodiciCassa.GetItemIDArt(dr("Codice").ToString.Trim)
            If Articolo.ID <> -1 Then
                Articolo = _Articoli.GetItem(Articolo.ID)
            End If
            DocVend_R.IDArt = Articolo.ID
            DocVend_R.Descrizione = dr("DescrizioneN").ToString.Trim
            'UM
            Select Case Articolo.CodTipoVendArt
                Case Base.Enumerati.Articolo_TipoVend.AlPezzo
                    DocVend_R.IDUnitaMisura = _UnitaMisura.GetItemIDBySigla("PZ")

                Case Base.Enumerati.Articolo_TipoVend.InMetri
                    DocVend_R.IDUnitaMisura = _UnitaMisura.GetItemIDBySigla("MT")

                Case Base.Enumerati.Articolo_TipoVend.aKilogrammi
                    DocVend_R.IDUnitaMisura = _UnitaMisura.GetItemIDBySigla("KG")

                Case Base.Enumerati.Articolo_TipoVend.InLitri
                    DocVend_R.IDUnitaMisura = _UnitaMisura.GetItemIDBySigla("LT")
            End Select
            'AliquotaIVA
            DocVend_R.AliquotaIVA = CType(dr("AliquotaRiga"), Decimal)
            ' The VAT code is found by matching the rate percentage to a VAT record.
            DocVend_R.CodAliquotaIVA = _AliquoteIVA.GetItem(_AliquoteIVA.GetItemID(DocVend_R.AliquotaIVA)).Codice
            'Quantità
            DocVend_R.QtaMisura = CType(dr("Quantita"), Decimal)
            If (DocVend_R.QtaMisura - Math.Truncate(DocVend_R.QtaMisura)) > 0 Then
                DocVend_R.Quantita = 1
            Else
                DocVend_R.Quantita = CType(dr("Quantita"), Integer)
                DocVend_R.QtaMisura = 0
            End If
            'Importo
            Prezzo = CType(dr("ImportoPerCassa"), Decimal)
            ' Unit price is the line total divided by Quantita and rounded to two decimals, e.g.
            ' 10.00 over 3 gives 3.33; for fractional quantities Quantita is 1, so the price
            ' equals the line total.
            DocVend_R.Prezzo = Math.Round(Prezzo / DocVend_R.Quantita, 2)
            DocVend_R.PrezzoNetto = DocVend_R.Prezzo
            ' The taxable amount comes from the gross line total, and the tax is taken as the
            ' remainder, so taxable plus tax always equals the gross amount whatever rounding
            ' MenoIVA applies.
            DocVend_R.Imponibile = MathFunctions.MenoIVA(Prezzo, _
                                                         DocVend_R.AliquotaIVA, _
                                                         2)
            DocVend_R.Imposta = Prezzo - DocVend_R.Imponibile
            '---------------------------------------------------------
            _DocVendRighe.AddItem(DocVend_R)
        Next
    End Sub

    ''' <summary>
    ''' Inserts or updates a sales-invoice header keyed by store, type, number, suffix and calendar
    ''' date, copies the customer data onto it, takes its totals from the source tables and rebuilds
    ''' its lines. The caller passes the source Postazione as the suffix.
    ''' </summary>
    Private Sub ImportFattura(ByVal IlContoIDDocumento As Integer, _
                              ByVal Numero As Integer, _
                              ByVal Suffisso As String, _
                              ByVal Data As Date, _
                              ByVal DescrPagamento As String, _
                              ByVal Nominativo As String, _
                              ByVal PartitaIVA As String, _
                              ByVal CodiceFiscale As String, _
                              ByVal Indirizzo As String, _
                              ByVal Citta As String, _
                              ByVal Provincia As String, _
                              ByVal CAP As String, _
                              ByVal IndirizzoEMail As String, _
                              ByVal Telefono As String, _
                              ByVal CodiceSDI As String, _
                              ByVal IndirizzoPEC As String, _
                              ByVal ApplicazioneIVA As Integer)
        Dim DocVend_T As Doc.DocVendTestate.DocVendTestata


        DocVend_T = New Doc.DocVendTestate.DocVendTestata
        DocVend_T.SetDefault()

        DocVend_T.IDPV = _intIDPV
        DocVend_T.CodTipo = Base.Enumerati.DocVendTestata_Tipo.FatturaVendita
        DocVend_T.Numero = Numero
        DocVend_T.Suffisso = Suffisso
        ' The time is dropped so the duplicate lookup matches on the day only.
        DocVend_T.Data = Data.Date

        'Controlla inoltre se il documento è già stato importato (se sì lo aggiorna)
        DocVend_T.ID = _DocVendTestate.GetItemID(DocVend_T.IDPV, DocVend_T.CodTipo, _
                                                 DocVend_T.Numero, DocVend_T.Suffisso, DocVend_T.Data)

        ' A header that was already imported is reloaded so fields not assigned below keep their
        ' stored values.
        If DocVend_T.ID <> -1 Then DocVend_T = _DocVendTestate.GetItem(DocVend_T.ID)

        DocVend_T.IDClienteFatt = _IDClienteFattGenerico
        DocVend_T.IDSchemaPagClienteFatt = _SchemiPagamentoClienteFatt.GetItemID(DescrPagamento, True)
        ' Each encoded customer field is decoded with its own shift value, as passed here;
        ' province, postcode, e-mail and SDI code are stored as received.
        DocVend_T.Cliente_Nominativo = DecryptString(Nominativo, 12)
        DocVend_T.Cliente_PartitaIVA = DecryptString(PartitaIVA, 2)
        DocVend_T.Cliente_CodiceFiscale = DecryptString(CodiceFiscale, 4)
        DocVend_T.Cliente_Indirizzo = DecryptString(Indirizzo, 9)
        DocVend_T.Cliente_Citta = DecryptString(Citta, 21)
        DocVend_T.Cliente_Provincia = Provincia
        DocVend_T.Cliente_CAP = CAP
        DocVend_T.Cliente_IDNazione = 114   'Italia
        DocVend_T.Cliente_IndirizzoEMail = IndirizzoEMail
        DocVend_T.Cliente_Telefono = DecryptString(Telefono, -7)
        DocVend_T.Cliente_FatturaPA_CodTipo = Base.Enumerati.ClienteFatt_FatturaPA_Tipo.SoggettoConPartitaIVA
        DocVend_T.Cliente_FatturaPA_IDNazione = 114
        DocVend_T.Cliente_FatturaPA_Codice = CodiceSDI
        ' 0, which is also what the caller passes when the customer column is NULL, gives
        ' immediate VAT; any other value gives deferred VAT.
        If ApplicazioneIVA = 0 Then
            DocVend_T.Cliente_FatturaPA_CodEsigibilitaIVA = Base.Enumerati.ClienteFatt_FatturaPA_EsigibilitaIVA.Immediata
        Else
            DocVend_T.Cliente_FatturaPA_CodEsigibilitaIVA = Base.Enumerati.ClienteFatt_FatturaPA_EsigibilitaIVA.Differita
        End If
        ' The caller upper-cases the encoded text before the shift is applied; the decoded address
        ' is then lower-cased and trimmed.
        DocVend_T.Cliente_FatturaPA_IndirizzoPEC = DecryptString(IndirizzoPEC, -5).ToLower.Trim
        ' Assigned again because the header may have been replaced by the stored record above.
        DocVend_T.CodTipo = Base.Enumerati.DocVendTestata_Tipo.FatturaVendita
        DocVend_T.CodAspettoBeni = Base.Enumerati.DocVendTestata_AspettoBeni.Pacchi
        DocVend_T.CodTipoPorto = Base.Enumerati.DocVendTestata_Porto.Assegnato
        DocVend_T.CodTipoTrasporto = Base.Enumerati.DocVendTestata_TipoTrasporto.NonDefinito
        DocVend_T.DataTrasporto = DocVend_T.Data
        DocVend_T.DataCons = DocVend_T.Data
        DocVend_T.CodStato = Base.Enumerati.DocVendTestata_Stato.Confermato

        ' Header totals come straight from the source body and VAT tables, not from the lines
        ' built below, so they keep the source rounding.
        DocVend_T.SubTotScontoVal = ComputeScontoSubTotaleFattura(IlContoIDDocumento)
        DocVend_T.Imponibile = ComputeImponibileFattura(IlContoIDDocumento)
        DocVend_T.Imposta = ComputeImpostaFattura(IlContoIDDocumento)

        If DocVend_T.ID = -1 Then
            _DocVendTestate.AddItem(DocVend_T)
        Else
            ' The existing lines are cleared before the update so re-importing does not duplicate
            ' them.
            _DocVendRighe.ClearAllRows(DocVend_T.ID)
            _DocVendTestate.UpdItem(DocVend_T)
        End If

        'Dettaglio documento di vendita
        ImportDettaglioFattura(IlContoIDDocumento, DocVend_T.ID)
    End Sub

    ''' <summary>
    ''' Mirrors ImportDettaglioScontrino but reads the Access file through _DBConnDocSospesi. It
    ''' finds departments through _dtReparti instead of a join, keeps the family department for
    ''' variant rows and sets every row's offer type to Nessuna.
    ''' </summary>
    Private Sub ImportDettaglioDocSospeso(ByVal IlContoIDDocumento As Integer, _
                                          ByVal IDScontrino As Long)
        Dim IDArt As Integer
        Dim OutPLUIDs As ObjectModel.Collection(Of Integer)
        Dim Filtro As String
        Dim Ordine As String
        Dim Scontrino_D As Doc.ScontriniDettaglio.ScontrinoDettaglio
        Dim dtDocCorpo As DataTable
        Dim dr As DataRow
        Dim NumRiga As Integer = 0
        Dim NumScontiSubTotale As Int16 = 0
        Dim i As Int16


        Scontrino_D = New Doc.ScontriniDettaglio.ScontrinoDettaglio
        ' With no join, every body row is kept; each row's IDReparto must therefore exist in
        ' _dtReparti, because Rows.Find returns Nothing otherwise and the indexing that follows
        ' fails.
        dtDocCorpo = OleDBArc.GetDataTable(String.Format("SELECT * FROM DocumentiCorpo WHERE IDChiusura = {0} " & _
                                                         "AND Tipo IN (0,3,7,8,10,99) ORDER BY ID", _
                                                         IlContoIDDocumento), _
                                           _DBConnDocSospesi)
        For Each dr In dtDocCorpo.Rows
            Scontrino_D.SetDefault()
            Scontrino_D.IDScontrino = IDScontrino
            NumRiga += 1
            Scontrino_D.NumRiga = NumRiga
            Select Case CType(dr("Tipo"), Integer)
                Case 0, 3, 10, 99   'Riga, Extra, Cauzione/DAS, Variante
                    Scontrino_D.CodTipo = Base.Enumerati.ScontrinoDettaglio_Tipo.Articolo

                Case 7  'Sconto
                    Scontrino_D.CodTipo = Base.Enumerati.ScontrinoDettaglio_Tipo.ScontoSubTotale
                    NumScontiSubTotale += 1S

                Case 8  'Reso merce
                    Scontrino_D.CodTipo = Base.Enumerati.ScontrinoDettaglio_Tipo.Reso
                    Scontrino_D.CodTipoOfferta = Base.Enumerati.OffertaDettaglio_Tipo.NonDefinita
            End Select
            Scontrino_D.CodStato = Base.Enumerati.ScontrinoDettaglio_Stato.Confermato
            ' The department comes from the row's family for every row type, variants included.
            Scontrino_D.IDRepartoCassa = _RepartiCassa.GetItemID(CType(_dtReparti.Rows.Find(CType(dr("IDReparto"), Integer))("IDFamiglia"), Integer), True)
            If CType(dr("Tipo"), Integer) <> 99 OrElse String.IsNullOrEmpty(Varianti_CodArtCassaVendite) Then
                IDArt = _Articoli.GetItemID(dr("Codice").ToString.Trim)
                If IDArt <> -1 Then
                    Filtro = String.Format("{0} = {1} AND {2} = 1", Anag.Articoli.ArtCodiciCassa.FieldName.IDArt, IDArt, Anag.Articoli.ArtCodiciCassa.FieldName.NumPezzi)
                    Ordine = String.Format("{0} DESC", Anag.Articoli.ArtCodiciCassa.FieldName.DataUltimaVendita)
                    If _ArtCodiciCassa.Count(Filtro) = 0 Then
                        _ArtCodiciCassa.AutoGenPLUBreve(IDArt)
                    End If
                    OutPLUIDs = _ArtCodiciCassa.GetItemIDs(Filtro, Ordine, 0)
                Else
                    OutPLUIDs = Nothing
                End If
                If OutPLUIDs Is Nothing OrElse OutPLUIDs.Count = 0 Then
                    Scontrino_D.Codice = _RepartiCassa.GetItemCodiceCassa(Scontrino_D.IDRepartoCassa)
                Else
                    Scontrino_D.Codice = _ArtCodiciCassa.GetItem(OutPLUIDs(0)).Codice
                End If
            Else
                ' Only the code is replaced for variant rows; the department set above stays.
                Scontrino_D.Codice = Varianti_CodArtCassaVendite
            End If
            Scontrino_D.Descrizione = dr("DescrizioneN").ToString.Trim
            Scontrino_D.Importo = CType(dr("ImportoPerCassa"), Decimal)
            Scontrino_D.AliquotaIVA = CType(dr("AliquotaRiga"), Decimal)
            If Scontrino_D.CodTipo = Base.Enumerati.ScontrinoDettaglio_Tipo.Reso Then
                Scontrino_D.Quantita = 1
            Else
                Scontrino_D.Quantita = CType(dr("Quantita"), Integer)
            End If
            Scontrino_D.Peso = 0
            Scontrino_D.CodTipoInput = Base.Enumerati.ScontrinoDettaglio_TipoInput.IlConto
            Scontrino_D.CodTipoPrezzo = Base.Enumerati.ScontrinoDettaglio_TipoPrezzo.Dichiarato
            ' Overwrites the NonDefinita value set for returns, so every suspended-document row
            ' ends with Nessuna.
            Scontrino_D.CodTipoOfferta = Base.Enumerati.OffertaDettaglio_Tipo.Nessuna
            _ScontriniDettaglio.AddItem(Scontrino_D)
        Next

        ' One procedure run per discount row, as in the receipt path.
        For i = 1 To NumScontiSubTotale
            VentilazioneScontiSubTotale(IDScontrino)
        Next
    End Sub

    ''' <summary>
    ''' Same upsert as ImportScontrino, using the same lookup key, but it marks the header as a
    ''' suspended document and builds the detail from the Access file.
    ''' </summary>
    Private Sub ImportDocSospeso(ByVal IlContoIDDocumento As Integer, _
                                 ByVal Numero As Integer, _
                                 ByVal Data As Date, _
                                 ByVal DescrPagamento As String, _
                                 ByVal ImportoPagamento As Decimal, _
                                 ByVal CodRegCassa As String, _
                                 ByVal CodOperatore As String, _
                                 ByVal Totale As Decimal, _
                                 ByVal Resto As Decimal, _
                                 ByVal NumPezzi As Integer)
        Dim Scontrino As Doc.Scontrini.Scontrino


        Scontrino = New Doc.Scontrini.Scontrino
        Scontrino.SetDefault()

        Scontrino.IDPV = _intIDPV
        Scontrino.IDRegCassa = _RegistratoriCassa.GetItemID(CodRegCassa, _intIDPV, True)
        Scontrino.NumTransazione = Numero
        Scontrino.NumFiscale = Numero
        Scontrino.Inizio = Data
        Scontrino.Fine = Data

        'Controlla inoltre se lo scontrino è già stato importato (se sì lo aggiorna)
        Scontrino.ID = _Scontrini.GetItemID(Scontrino.IDPV, Scontrino.IDRegCassa, Scontrino.NumTransazione, Scontrino.Inizio)

        If Scontrino.ID <> -1 Then
            Scontrino = _Scontrini.GetItem(Scontrino.ID)
        End If

        Scontrino.CodTipo = Base.Enumerati.Scontrini_Tipo.DocSospeso
        Scontrino.CodStato = Base.Enumerati.Scontrini_Stato.Confermato
        Scontrino.IDOperatoreRegCassa = _OperatoriRegistratoreCassa.GetItemID(CodOperatore, _intIDPV, True)
        Scontrino.Totale = Totale
        Scontrino.Resto = Resto
        Scontrino.NumPezzi = NumPezzi
        Scontrino.Elaborato = False

        If Scontrino.ID = -1 Then
            _Scontrini.AddItem(Scontrino)
        Else
            _ScontriniDettaglio.ClearAllRows(Scontrino.ID)
            _Scontrini.UpdItem(Scontrino)
        End If

        'Dettaglio scontrino
        ImportDettaglioDocSospeso(IlContoIDDocumento, Scontrino.ID)
        'Pagamento scontrino
        InsRigaPagamentoScontrino(Scontrino.ID, DescrPagamento, ImportoPagamento)
    End Sub

    ''' <summary>
    ''' Takes the first store whose CodModelloCasse equals the given enum member and loads its
    ''' import watermark; when none matches, both fields keep their initial values (-1 and
    ''' #1/1/1900#).
    ''' </summary>
    Private Sub SetInfoPuntoVendita()
        Dim Filtro As String
        Dim PuntiVenditaIDs As ObjectModel.Collection(Of Integer)


        ' The D format writes the enum as its integer value, e.g. a member with value 3 gives
        ' "CodModelloCasse = 3".
        Filtro = String.Format("{0} = {1:D}", _
                               Anag.PuntiVendita.FieldName.CodModelloCasse, _
                               Base.Enumerati.PuntoVendita_CodModelloCasse.Senaf)
        PuntiVenditaIDs = _PuntiVendita.GetItemIDs(Filtro, Nothing, 0)

        If Not (PuntiVenditaIDs Is Nothing OrElse PuntiVenditaIDs.Count = 0) Then
            _intIDPV = PuntiVenditaIDs(0)
            _dtUltimaDataImportDocVend = _PuntiVendita.GetUltimaDataImportDocVend(_intIDPV)
        End If
    End Sub

#End Region


#Region "Public Methods"

    ''' <summary>
    ''' Imports TipoDocumento 4 headers from an Access file opened with the given password, then
    ''' closes the file. It does nothing when the path is empty or the file does not exist. It reads
    ''' the watermark but never advances it; ImportDocVend does, so calling ImportDocVend first
    ''' changes which suspended documents are read here.
    ''' </summary>
    Public Sub ImportDocSospesi(ByVal DBFullFileName As String, ByVal DBPwd As String)
        Dim Sql As String
        Dim dr As DataRow


        If Not String.IsNullOrEmpty(DBFullFileName) AndAlso File.Exists(DBFullFileName) Then
            ' Loaded before the Access file is opened, because ImportDettaglioDocSospeso looks
            ' departments up in it for every row.
            _dtReparti = _MSSQLServer.GetDataTable("SELECT * FROM Reparti", _DBConnIlConto, "IDReparto", 360, Nothing)
            _DBConnDocSospesi = OleDBArc.OpenDBConn(DBFullFileName, _
                                                    "Microsoft.ACE.OLEDB.12.0", _
                                                    "Jet OLEDB:Database Password=" & DBPwd & ";")
            Try
            Sql = "SELECT * FROM DocumentiTesta WHERE TipoDocumento = 4 "
            'Condizione
            If _dtUltimaDataImportDocVend <> #1/1/1900# Then
                ' Access date literal with no time part, so the filter compares against midnight
                ' of the watermark's day and any document later that day is read again; the upsert
                ' then updates it instead of duplicating it.
                Sql &= String.Format(" AND Data > #{0:MM/dd/yyyy}#", _dtUltimaDataImportDocVend)
            End If
            Sql &= " ORDER BY Data"
            ' Item count is passed as 0 for every suspended document.
            For Each dr In OleDBArc.GetDataTable(Sql, _DBConnDocSospesi, Nothing, Nothing).Rows
                ImportDocSospeso(CType(dr("IDChiusura"), Integer), _
                                 CType(dr("NumeroDocumento"), Integer), _
                                 CType(dr("Data"), Date), _
                                 dr("Pagamento").ToString.Trim, _
                                 CType(dr("ImportoPagamento"), Decimal), _
                                 dr("Postazione").ToString, _
                                 dr("IDOperatoreChiusura").ToString.Trim, _
                                 CType(dr("ImportoDocumento"), Decimal), _
                                 CType(dr("SaldoContante"), Decimal), _
                                 0)
            Next
            Finally
            ' Runs even when a document fails; documents already imported before the failure stay
            ' saved.
            _DBConnDocSospesi.Close()
            _DBConnDocSospesi.Dispose()
            _DBConnDocSospesi = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Reads every source header newer than the watermark, together with its customer data, sends
    ''' each one to the receipt or invoice import by TipoDocumento, and then advances the watermark.
    ''' </summary>
    Public Sub ImportDocVend()
        Dim Sql As String
        Dim dtDocVend As DataTable
        Dim dr As DataRow


        Sql = "SELECT DocumentiTesta.*, Clienti.PIVA, Clienti.CF, Clienti.Indirizzo, Clienti.Citta, " & _
              "Clienti.Provincia, Clienti.Cap, Clienti.Email, Clienti.Telefono, " & _
              "Clienti.CodiceDestinatario, Clienti.EMailPEC, Clienti.SplitP AS ApplicazioneIVA " & _
              "FROM DocumentiTesta LEFT JOIN Clienti ON Clienti.CodiceCliente = DocumentiTesta.IDCliente"
        'Condizione
        If _dtUltimaDataImportDocVend <> #1/1/1900# Then
            ' SQL Server literal that keeps milliseconds, so the strict > skips exactly the last
            ' document already imported.
            Sql &= String.Format(" WHERE Data > '{0:yyyyMMdd HH:mm:ss.fff}'", _dtUltimaDataImportDocVend)
        End If
        Sql &= " ORDER BY Data"
        dtDocVend = _MSSQLServer.GetDataTable(Sql, _DBConnIlConto, Nothing, 360, Nothing)
        For Each dr In dtDocVend.Rows
            ' Types other than 1, 3 and 10 are skipped, but they still count toward the new
            ' watermark below.
            Select Case CType(dr("TipoDocumento"), Integer)
                Case 1  'Scontrino fiscale
                    ImportScontrino(CType(dr("IDChiusura"), Integer), _
                                    CType(dr("NumeroDocumento"), Integer), _
                                    CType(dr("Data"), Date), _
                                    dr("Pagamento").ToString.Trim, _
                                    CType(dr("ImportoPagamento"), Decimal), _
                                    dr("Postazione").ToString, _
                                    dr("IDOperatoreChiusura").ToString.Trim, _
                                    CType(dr("ImportoDocumento"), Decimal), _
                                    CType(dr("SaldoContante"), Decimal), _
                                    0)
                Case 3  'Fattura
                    ' With the LEFT JOIN, an unmatched customer gives NULL columns; ToString turns
                    ' them into empty strings, which decode to empty strings, and the NULL
                    ' ApplicazioneIVA becomes 0.
                    ImportFattura(CType(dr("IDChiusura"), Integer), _
                                  CType(dr("NumeroDocumento"), Integer), _
                                  dr("Postazione").ToString, _
                                  CType(dr("Data"), Date), _
                                  dr("Pagamento").ToString.Trim, _
                                  dr("Cliente").ToString.ToUpper.Trim, _
                                  dr("PIVA").ToString.Trim, _
                                  dr("CF").ToString.Trim, _
                                  dr("Indirizzo").ToString.ToUpper.Trim, _
                                  dr("Citta").ToString.ToUpper.Trim, _
                                  dr("Provincia").ToString.ToUpper.Trim, _
                                  dr("Cap").ToString.ToUpper.Trim, _
                                  dr("Email").ToString.ToUpper.Trim, _
                                  dr("Telefono").ToString.ToUpper.Trim, _
                                  dr("CodiceDestinatario").ToString.ToUpper.Trim, _
                                  dr("EMailPEC").ToString.ToUpper.Trim, _
                                  If(IsDBNull(dr("ApplicazioneIVA")), 0, CType(dr("ApplicazioneIVA"), Integer)))
                Case 10  'Scontrino non fiscale
                    ImportScontrino(CType(dr("IDChiusura"), Integer), _
                                    CType(dr("NumeroDocumento"), Integer), _
                                    CType(dr("Data"), Date), _
                                    dr("Pagamento").ToString.Trim, _
                                    CType(dr("ImportoPagamento"), Decimal), _
                                    dr("Postazione").ToString, _
                                    dr("IDOperatoreChiusura").ToString.Trim, _
                                    CType(dr("ImportoDocumento"), Decimal), _
                                    CType(dr("SaldoContante"), Decimal), _
                                    0)
                Case Else
                    'ND
            End Select
        Next

        ' An empty result leaves the watermark unchanged. Otherwise it moves to the latest Data of
        ' all rows read. An exception earlier in the loop skips this step, so the next run reads
        ' the same documents again and updates them.
        If dtDocVend.Rows.Count > 0 Then
            _PuntiVendita.SetUltimaDataImportDocVend(_intIDPV, CType(dtDocVend.Compute("MAX(Data)", Nothing), Date))
        End If
    End Sub

#End Region


#Region "Constructors"

    ''' <summary>
    ''' Opens both connections, then builds the table wrappers on the destination settings. Imports
    ''' can only run once the constructor has finished.
    ''' </summary>
    Public Sub New(ByVal DBParams As MSSqlServer.DBParams, ByVal DBParamsIlConto As MSSqlServer.DBParams)
        _DBParams = DBParams
        _MSSQLServer = New MSSqlServer

        _DBConnIlConto = _MSSQLServer.OpenDBConn(DBParamsIlConto, 400, 120)
        _DBConn = _MSSQLServer.OpenDBConn(_DBParams, 400, 120)

        _PuntiVendita = New Anag.PuntiVendita(_DBParams)
        ' Must come after _PuntiVendita is created, because that wrapper is the only one it uses;
        ' every later import depends on the store ID and watermark it sets.
        SetInfoPuntoVendita()
        _RepartiCassa = New Anag.RepartiCassa(_DBParams)
        _OperatoriRegistratoreCassa = New Anag.OperatoriRegCassa(_DBParams)
        _RegistratoriCassa = New Anag.RegsCassa(_DBParams)
        _UnitaMisura = New Anag.UnitaMisura(_DBParams)
        _AliquoteIVA = New Anag.AliquoteIVA(_DBParams)
        _TendersRegistratoreCassa = New Anag.TendersRegCassa(_DBParams)
        _Articoli = New Anag.Articoli.Articoli(_DBParams)
        _ArtCodiciCassa = New Anag.Articoli.ArtCodiciCassa(_DBParams)
        _Scontrini = New Doc.Scontrini(_DBParams)
        _ScontriniDettaglio = New Doc.ScontriniDettaglio(_DBParams)
        _SchemiPagamentoClienteFatt = New Contabilita.ClienteFattSchemiPag(_DBParams)
        _DocVendTestate = New Doc.DocVendTestate(_DBParams)
        _DocVendRighe = New Doc.DocVendRighe(_DBParams)

    End Sub

#End Region


#Region "Dispose Pattern"

    ''' <summary>
    ''' Makes a second Dispose call do nothing.
    ''' </summary>
    Private disposedValue As Boolean = False        ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Each connection is closed, disposed and cleared only when its state is Open.
                If _DBConnIlConto.State = ConnectionState.Open Then
                    _DBConnIlConto.Close()
                    _DBConnIlConto.Dispose()
                    _DBConnIlConto = Nothing
                End If
                If _DBConn.State = ConnectionState.Open Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    _DBConn = Nothing
                End If
                If Not _PuntiVendita Is Nothing Then
                    _PuntiVendita.Dispose()
                    _PuntiVendita = Nothing
                End If
                If Not _RepartiCassa Is Nothing Then
                    _RepartiCassa.Dispose()
                    _RepartiCassa = Nothing
                End If
                If Not _OperatoriRegistratoreCassa Is Nothing Then
                    _OperatoriRegistratoreCassa.Dispose()
                    _OperatoriRegistratoreCassa = Nothing
                End If
                If Not _RegistratoriCassa Is Nothing Then
                    _RegistratoriCassa.Dispose()
                    _RegistratoriCassa = Nothing
                End If
                If Not _UnitaMisura Is Nothing Then
                    _UnitaMisura.Dispose()
                    _UnitaMisura = Nothing
                End If
                If Not _AliquoteIVA Is Nothing Then
                    _AliquoteIVA.Dispose()
                    _AliquoteIVA = Nothing
                End If
                If Not _TendersRegistratoreCassa Is Nothing Then
                    _TendersRegistratoreCassa.Dispose()
                    _TendersRegistratoreCassa = Nothing
                End If
                If Not _Articoli Is Nothing Then
                    _Articoli.Dispose()
                    _Articoli = Nothing
                End If
                If Not _ArtCodiciCassa Is Nothing Then
                    _ArtCodiciCassa.Dispose()
                    _ArtCodiciCassa = Nothing
                End If
                If Not _Scontrini Is Nothing Then
                    _Scontrini.Dispose()
                    _Scontrini = Nothing
                End If
                If Not _ScontriniDettaglio Is Nothing Then
                    _ScontriniDettaglio.Dispose()
                    _ScontriniDettaglio = Nothing
                End If
                If Not _SchemiPagamentoClienteFatt Is Nothing Then
                    _SchemiPagamentoClienteFatt.Dispose()
                    _SchemiPagamentoClienteFatt = Nothing
                End If
                If Not _DocVendTestate Is Nothing Then
                    _DocVendTestate.Dispose()
                    _DocVendTestate = Nothing
                End If
                If Not _DocVendRighe Is Nothing Then
                    _DocVendRighe.Dispose()
                    _DocVendRighe = Nothing
                End If
            End If
        End If
        ' Set whether or not disposing is True.
        Me.disposedValue = True
    End Sub

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(ByVal disposing As Boolean).
        Dispose(True)
        ' Finalization is suppressed because Dispose(True) has already released everything.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
