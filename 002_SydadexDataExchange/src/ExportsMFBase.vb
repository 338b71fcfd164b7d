' Base for store-specific exporters. Callers set the point of sale, offers, article variations and
' coupons, then call the Applica methods each subclass implements, passing tables such as VAT
' rates, till departments and billing customers. The protected helpers read cluster price rows and
' use the first row whose IDClusterPrezzi equals PuntoVendita.IDClusterPrezzi to derive assortment
' status, till descriptions, purchase prices and sale prices. PuntoVendita must be set before any
' price or assortment helper runs. Offerte must be set before GetCodiciOfferteQta, since that
' method reads the copy the setter makes.
Imports Sydadex.DB.SqlServer
Imports Sydadex.Settings
Imports Sydadex.Anag
Imports Sydadex.Shared
Imports Sydadex.Doc
Imports Sydadex.Doc.Base
Imports Sydadex.Base

Public MustInherit Class ExportsMFBase

#Region "Proprieta'"

    ''' <summary>
    ''' Copy of the offers, taken whenever Offerte is set to a non-null value; setting Offerte to
    ''' Nothing keeps the previous copy.
    ''' </summary>
    Private _dsOfferteLink As DataSet
    Protected _dsVarArt As DataSet
    Protected _dsOfferte As DataSet
    Protected _dsCoupons As DataSet
    Protected _EnableAlternativePrices As Boolean = False
    ''' <summary>
    ''' Defaults to an Agg folder under the application's base directory until PathExport replaces
    ''' it.
    ''' </summary>
    Protected _PathExport As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Agg")

    Public Property VarArt As DataSet
        Get
            Return _dsVarArt
        End Get
        Set(value As DataSet)
            _dsVarArt = value
        End Set
    End Property
    Public Property Offerte As DataSet
        Set(value As DataSet)
            _dsOfferte = value
            If _dsOfferte IsNot Nothing Then
                _dsOfferteLink = New DataSet
                ' DataSet.Copy duplicates structure and data, so GetCodiciOfferteQta reads a
                ' snapshot that later edits to the caller's DataSet do not touch.
                _dsOfferteLink = _dsOfferte.Copy
            End If
        End Set
        Get
            Return _dsOfferte
        End Get
    End Property
    Public Property Coupons As DataSet
        Get
            Return _dsCoupons
        End Get
        Set(value As DataSet)
            _dsCoupons = value
        End Set
    End Property

    Public Property PuntoVendita As PuntiVendita.PuntoVendita

    Public Property EnableAlternativePrices As Boolean
        Get
            Return _EnableAlternativePrices
        End Get
        Set(value As Boolean)
            _EnableAlternativePrices = value
        End Set
    End Property

    Public Property PathExport As String
        Get
            Return _PathExport
        End Get
        Set(value As String)
            _PathExport = value
        End Set
    End Property

#End Region

    Public MustOverride Sub ApplicaAliquoteIVA(AliquoteIVA As DataTable)
    Public MustOverride Sub ApplicaRepartiCassa(RepartiCassa As DataTable)
    Public MustOverride Sub ApplicaClientiFatt(ClientiFatturazione As DataTable)
    Public MustOverride Sub ApplicaHoReCaCentriPreparazione(HoReCaCentriPreparazione As DataTable)
    Public MustOverride Sub ApplicaHoReCaReparti(HoReCaReparti As DataTable)
    Public MustOverride Sub ApplicaVarArt()
    Public MustOverride Sub ApplicaInfoFidelity(InfoFidelity As DataSet)

#Region "Function protected"

    ''' <summary>
    ''' True only when the first row for the point of sale's cluster has CodStatoAssortimento 1; if
    ''' no row matches, the result is False.
    ''' </summary>
    Protected Function InAssortimento(PrezziVenditaCluster() As DataRow) As Boolean
        Dim InAssort As Boolean = False
        For Each drv As DataRow In PrezziVenditaCluster
            If CInt(drv("IDClusterPrezzi")) = PuntoVendita.IDClusterPrezzi Then
                InAssort = CShort(drv("CodStatoAssortimento")).Equals(1S)
                Exit For
            End If
        Next
        Return InAssort
    End Function

    ''' <summary>
    ''' Uses the till-code description first, then the short one, then the full one, skipping null
    ''' or empty values. The price-cut asterisk is added before truncation, so with MaxLenght 10 and
    ''' "Pasta corta 500" the result is "*Pasta cor".
    ''' </summary>
    Protected Function GetDescrArtBreve(DescrCodiceCassa As String, DescrArt As String, DescrBreveArt As String, MaxLenght As Integer, TaglioPrezzo As Boolean) As String
        Dim Descr As String = DescrCodiceCassa
        If String.IsNullOrEmpty(Descr) Then Descr = DescrBreveArt
        If String.IsNullOrEmpty(Descr) Then Descr = DescrArt
        If TaglioPrezzo Then Descr = "*" & Descr
        If Descr.Length > MaxLenght Then Descr = Descr.Substring(0, MaxLenght)
        Return Descr
    End Function

    ''' <summary>
    ''' Purchase price from the first cluster row for the point of sale; 0 when no row matches.
    ''' </summary>
    Friend Function GetPrezzoAcq(PrezziVendCluster() As DataRow) As Decimal
        Dim PrezzoAcq As Decimal = 0
        For Each drv As DataRow In PrezziVendCluster
            If CInt(drv("IDClusterPrezzi")) = PuntoVendita.IDClusterPrezzi Then
                PrezzoAcq = CDec(drv("PrezzoAcq"))
                Exit For
            End If
        Next
        Return PrezzoAcq
    End Function

    ''' <summary>
    ''' CodPrezzo 1 to 5 selects PrezzoVendIvato through PrezzoVendIvato5. Any other code, or a zero
    ''' alternative price, falls back to PrezzoVendIvato. For example, code 3 with PrezzoVendIvato3
    ''' = 0 and PrezzoVendIvato = 2.50 gives 2.50.
    ''' </summary>
    Private Function GetPrezzoVendArt(PrezziVendCluster() As DataRow, CodPrezzo As Byte) As Decimal
        Dim PrezzoArt As Decimal = 0
        For Each drv As DataRow In PrezziVendCluster
            If CInt(drv("IDClusterPrezzi")) = PuntoVendita.IDClusterPrezzi Then
                Select Case CodPrezzo
                    Case 1
                        PrezzoArt = CDec(drv("PrezzoVendIvato"))
                    Case 2
                        PrezzoArt = CDec(drv("PrezzoVendIvato2"))
                    Case 3
                        PrezzoArt = CDec(drv("PrezzoVendIvato3"))
                    Case 4
                        PrezzoArt = CDec(drv("PrezzoVendIvato4"))
                    Case 5
                        PrezzoArt = CDec(drv("PrezzoVendIvato5"))
                End Select
                If PrezzoArt = 0 Then PrezzoArt = CDec(drv("PrezzoVendIvato"))
                Exit For
            End If
        Next
        Return PrezzoArt
    End Function

    ''' <summary>
    ''' A positive offer price wins: it is multiplied by the piece count when that count is above 1,
    ''' and no till-code discounts apply. Otherwise a positive till-code price is discounted but not
    ''' multiplied. Otherwise the cluster list price is multiplied by the pieces and then
    ''' discounted. For example, an offer of 1.20 with 3 pieces gives 3.60.
    ''' </summary>
    Protected Function GetPrzVend(PrezziVendCluster() As DataRow, PrezzoVendCodCassa As Decimal, ScontoValCodCassa As Decimal, ScontoPercCodCassa As Decimal,
                                  NumPezziCodCassa As Integer, PrezzoVendOff As Decimal, CodPrezzo As Byte) As Decimal

        Dim PrezzoVend As Decimal
        If PrezzoVendOff > 0 Then
            If NumPezziCodCassa > 1 Then PrezzoVendOff *= NumPezziCodCassa
            PrezzoVend = PrezzoVendOff
        Else
            If PrezzoVendCodCassa > 0 Then
                ' The percentage is passed as text with commas turned into dots, so a culture that
                ' writes 12,5 still passes 12.5.
                PrezzoVend = MathFunctions.ImportoNetto(PrezzoVendCodCassa, 0, 0, ScontoValCodCassa, ScontoPercCodCassa.ToString.Replace(",", "."))
            Else
                PrezzoVend = GetPrezzoVendArt(PrezziVendCluster, CodPrezzo)
                If NumPezziCodCassa > 1 Then PrezzoVend *= NumPezziCodCassa
                PrezzoVend = MathFunctions.ImportoNetto(PrezzoVend, 0, 0, ScontoValCodCassa, ScontoPercCodCassa.ToString.Replace(",", "."))
            End If
        End If
        'RITORNA IL PREZZO DI VENDITA DELL'ARTICOLO
        Return PrezzoVend
    End Function

    ''' <summary>
    ''' The till codes (CodOffertaCassa) of the offer lines that hold the article, from the copy
    ''' of the offers the Offerte setter keeps: its Articolo rows hang on their OffertaDettaglio
    ''' line. Empty when no offers were set.
    ''' </summary>
    Protected Function GetCodiciOfferteQta(IDArt As Integer) As String()
        Dim Codici As New List(Of String)
        ' Without the relation between offer lines and articles, the result is an empty array
        ' rather than an error.
        If _dsOfferteLink IsNot Nothing AndAlso _dsOfferteLink.Relations.Contains("TableRelName_DettaglioOff_Articoli") Then
            For Each drArt As DataRow In _dsOfferteLink.Tables("Articolo").Select($"IDArt = {IDArt}")
                Dim Codice As String = drArt.GetParentRow("TableRelName_DettaglioOff_Articoli")("CodOffertaCassa").ToString()
                ' Several Articolo rows under the same offer line yield the code once, kept in
                ' order of first appearance.
                If Not Codici.Contains(Codice) Then Codici.Add(Codice)
            Next
        End If
        Return Codici.ToArray()
    End Function

    ''' <summary>
    ''' Maps the offer line type to a fixed label; any type not listed becomes "Offerta".
    ''' </summary>
    Protected Function GetDescOffertaDettaglio(CodTipoOfferta As Enumerati.OffertaDettaglio_Tipo) As String
        Dim DescrOfferta As String
        Select Case CodTipoOfferta
            Case Enumerati.OffertaDettaglio_Tipo.Offerta_MixAndMatch
                DescrOfferta = "Mix-Match"
            Case Enumerati.OffertaDettaglio_Tipo.OffertaSconto_Val
                DescrOfferta = "Sconto Val."
            Case Enumerati.OffertaDettaglio_Tipo.OffertaSconto_Perc
                DescrOfferta = "Sconto Perc."
            Case Enumerati.OffertaDettaglio_Tipo.OffertaSconto_ValSubTot
                DescrOfferta = "Sconto Val. SubTot"
            Case Else
                DescrOfferta = "Offerta"
        End Select
        Return DescrOfferta
    End Function

#End Region

End Class
