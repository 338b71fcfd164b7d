Imports Sydadex.Base
Imports Sydadex.Shared
Imports Sydadex.Anag

''' <summary>
''' Holds the change and offer datasets and the shared scale-code and price selection used by
''' export formats.
''' </summary>
Public MustInherit Class ExportEtichetteElettronicheBase


#Region "Campi protetti"
	Protected _intIDPV As Integer
	Protected _intIDClusterPrezzi As Integer
	Protected _dsVariazioniArt As DataSet
	Protected _dsOfferte As DataSet

	Protected Structure InfoCodBilancia
		Public Origine As String
		Public Categoria As String
		Public Calibro As String
		Public CodTasto As String
		Public CodBilancia As String
		Public CodTipoLayoutEtichettaBil As String ' rev 1.32 del 12/11/2015

		Public Sub SetDefault()
			Origine = String.Empty
			Categoria = String.Empty
			Calibro = String.Empty
			CodTasto = String.Empty
			CodBilancia = String.Empty
			CodTipoLayoutEtichettaBil = String.Empty ' rev 1.32 del 12/11/2015
		End Sub
	End Structure
#End Region

#Region "Funzioni protette"
	''' <summary>
	''' IDArtCodCassa -1 asks for the generic code, meaning the first row whose IDArtCodCassa is
	''' -1. Any other value prefers an exact match and falls back to the first generic row.
	''' Returns Nothing when the article has no scale codes or nothing matches.
	''' </summary>
	Protected Function GetCodiceBilancia(ByVal drArt As DataRow, ByVal IDArtCodCassa As Integer) As DataRow
		Dim drCodBilContrattoSoc As DataRow = Nothing
		Dim drArtPLU As DataRow() = drArt.GetChildRows("Articoli_CodiciBilancia")

		'Verifico se l'articolo ha il codice bilancia
		If drArtPLU.Length = 0 Then Return drCodBilContrattoSoc

		If IDArtCodCassa = -1 Then
			'Come prima analizzo solo i codici bilancia associati generici
			For Each drCurr As DataRow In drArtPLU
				If CInt(drCurr("IDArtCodCassa")) = -1 Then
					drCodBilContrattoSoc = drCurr
					Exit For
				End If
			Next
		Else
			'Innanzitutto analizzo i codici bilancia associati al codice cassa forzato
			'(nelle offerte posso avere dei prezzi riferiti ad un codice cassa differente da quello prioritario)
			For Each drCurr As DataRow In drArtPLU
				Dim IDArtCodCassaCurr As Integer = CType(drCurr("IDArtCodCassa"), Integer)
				If IDArtCodCassaCurr.Equals(IDArtCodCassa) Then
					drCodBilContrattoSoc = drCurr
					Exit For
				End If
			Next
			If drCodBilContrattoSoc Is Nothing Then
				For Each drCurr As DataRow In drArtPLU
					Dim IDArtCodCassaCurr As Integer = CType(drCurr("IDArtCodCassa"), Integer)
					If IDArtCodCassaCurr = -1 Then
						drCodBilContrattoSoc = drCurr
						Exit For
					End If
				Next
			End If
		End If

		Return drCodBilContrattoSoc
	End Function

	''' <summary>
	''' Only the first row of the configured price cluster is used. CodPrezzo 1 to 5 selects the
	''' price column. A zero price, or any other code, falls back to PrezzoVendIvato. For
	''' example, CodPrezzo 3 with PrezzoVendIvato3 = 0 returns PrezzoVendIvato. With no matching
	''' cluster the result is 0.
	''' </summary>
	Private Function GetPrezzoVendArt(ByVal PrezziVendCluster() As DataRow, ByVal CodPrezzo As Byte) As Decimal
		Dim PrezzoVend As Decimal = 0D

		'Ricerco il prezzo relativo al cluster dei prezzi
		For Each drArtPrezzoVend As DataRow In PrezziVendCluster
			If CInt(drArtPrezzoVend("IDClusterPrezzi")) = _intIDClusterPrezzi Then
				'Se è stato indicato un codice prezzo valido allora in uso prioritario quel prezzo
				'altrimenti cerco il primo valore diverso da zero
				Select Case CodPrezzo
					Case 1
						PrezzoVend = CDec(drArtPrezzoVend("PrezzoVendIvato"))
					Case 2
						PrezzoVend = CDec(drArtPrezzoVend("PrezzoVendIvato2"))
					Case 3
						PrezzoVend = CDec(drArtPrezzoVend("PrezzoVendIvato3"))
					Case 4
						PrezzoVend = CDec(drArtPrezzoVend("PrezzoVendIvato4"))
					Case 5
						PrezzoVend = CDec(drArtPrezzoVend("PrezzoVendIvato5"))
				End Select
				If PrezzoVend <> 0 Then Exit For
				'Analizzo il listino principale
				PrezzoVend = CDec(drArtPrezzoVend("PrezzoVendIvato"))
				Exit For
			End If
		Next

		Return PrezzoVend
	End Function

	''' <summary>
	''' Restituisce il prezzo di vendita da utilizzare nelle etichette bilancia.
	''' </summary>
	''' <param name="PrezziVendCluster">Prezzo da utilizzare per le bilance e le vendite "on line"</param>
	''' <param name="PrezzoVendCodCassa">Il <b>PrezzoVend</b> relativo al codice a barre dell'articolo associato alla riga offerta.</param>
	''' <param name="ScontoValCodCassa">Lo <b>ScontoVal</b> relativo al codice a barre dell'articolo associato alla riga offerta.</param>
	''' <param name="NumPezziCodCassa">Il <b>NumeroPezzi</b> relativo al codice a barre dell'articolo associato alla riga offerta.</param>
	''' <param name="PrezzoVendOff">Il <b>PrezzoVend</b> relativo alla specifica offerta.</param>
	''' <param name="ScontoPercCodCassa">Lo <b>ScontoPerc</b> relativo al codice a barre dell'articolo associato alla riga offerta.</param>
	''' <param name="CodPrezzo">Cod da -1 a 5 specifica il codice del prezzo (1 -&gt; Prezzo base, 2-&gt; Prezzo 2, ecc...)</param>
	''' <returns></returns>
	''' <remarks>
	''' Da passare il <b>PrezzoVend</b> del codice a barre dell'articolo associato alla riga offerta e non dell'articolo
	''' properiamente detto.
	''' In <b>PrezziVendCluster</b> passare tutte le righe di <b>PrezziVend</b> relative all'articolo.
	''' Nel caso in cui un articolo abbia delle famiglie aggiuntive tramite codice bilancia è necessario passare
	''' <b>NumPezziCodCassa</b> con il valore indicato in <b>NumeroPezzi</b> nel codice a barre associato. Tale valore verrà
	''' moltiplicato per il prezzo di vendita.
	''' </remarks>
	Protected Function GetPrezzoVendita(ByVal PrezziVendCluster() As DataRow, ByVal PrezzoVendCodCassa As Decimal,
										ByVal ScontoValCodCassa As Decimal, ByVal ScontoPercCodCassa As Decimal,
										ByVal NumPezziCodCassa As Integer, ByVal PrezzoVendOff As Decimal,
										ByVal CodPrezzo As Byte) As Decimal
		Dim PrezzoVendita As Decimal
		' An offer price wins and gets no discount, only the piece multiplication. For
		' example, 1.20 with 3 pieces gives 3.60.
		If PrezzoVendOff > 0 Then
			'Se presente in offerta e presenti famiglie aggiuntive allora eseguo la moltiplicazione
			If NumPezziCodCassa > 1 Then PrezzoVendOff = PrezzoVendOff * NumPezziCodCassa

			PrezzoVendita = PrezzoVendOff
		ElseIf PrezzoVendCodCassa > 0 Then
			' The barcode price is used when there is no offer price. The percentage is passed
			' as text with a dot separator, whatever the current culture.
			PrezzoVendita = MathFunctions.ImportoNetto(PrezzoVendCodCassa, 0, 0,
													   ScontoValCodCassa, ScontoPercCodCassa.ToString.Replace(",", "."),
													   String.Empty, 0, CType(0, MathFunctions.TipoFormula))
		Else
			' Otherwise the cluster price is used. It is multiplied by the pieces before the
			' discounts are applied.
			PrezzoVendita = GetPrezzoVendArt(PrezziVendCluster, CodPrezzo)

			'Se ho famiglie aggiuntive verifico se devo moltiplicare
			If NumPezziCodCassa > 1 Then PrezzoVendita = PrezzoVendita * NumPezziCodCassa
			PrezzoVendita = MathFunctions.ImportoNetto(PrezzoVendita, 0, 0, ScontoValCodCassa, ScontoPercCodCassa.ToString.Replace(",", "."),
													   String.Empty, 0, CType(0, MathFunctions.TipoFormula))
		End If
		Return PrezzoVendita
	End Function
#End Region


#Region "Metodi Custom Construtor"
	Public Sub New(VariazioniArt As DataSet, Offerte As DataSet, IDPV As Integer, IDClusterPrezzi As Integer)
		_dsVariazioniArt = VariazioniArt
		_dsOfferte = Offerte

		_intIDPV = IDPV
		_intIDClusterPrezzi = IDClusterPrezzi
	End Sub
#End Region

#Region "Funzioni pubbliche da ridefinire"
	''' <summary>
	''' Applica le variazioni sugli articoli (Creazione Files)
	''' </summary>
	Public MustOverride Sub ApplicaVarArticolo()


#End Region



End Class
