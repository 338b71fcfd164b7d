' Builds two fixed-width ASCII files for the scales in the export folder: price and item records
' in Bz00varp.dat and label text in Bz00vate.dat. Both files are opened for appending.
' ApplicaVarArticolo first walks offers that are in force, suspended or expired, and for every
' scale code of each offered article writes one line to each file, in the same order, so the two
' files stay line-for-line paired. It then walks the changed articles, writes pairs only for
' articles the offer pass did not already cover, and marks every scale code and article row it
' visits as Variato.
Imports System.Text
Imports Sydadex.Anag
Imports Sydadex.Base
Imports Sydadex.Base.Enumerati
Imports Sydadex.Shared

Public Class Bizerba_WinSWGX
	Inherits ExportsBilanceBase

#Region "Costanti"
	''' <summary>
	''' The file names are relative to _PathExport, and lines are always appended to these files,
	''' never overwritten.
	''' </summary>
	Public Const VarpFileName As String = "Bz00varp.dat"
	Public Const VateFileName As String = "Bz00vate.dat"
#End Region

#Region "Proprietà Readonly"
	''' <summary>
	''' Gives the same path that ApplicaVarArticolo builds itself for the price file.
	''' </summary>
	Public ReadOnly Property VarpFullFileName As String
		Get
			Return IO.Path.Combine(_PathExport, VarpFileName)
		End Get
	End Property
#End Region

#Region "Funzioni private"
	''' <summary>
	''' Builds one fixed-width price record for a scale code. PrezzoVendOff is the offer value, and
	''' zero means there is no offer.
	''' </summary>
	Private Function GetRecordVarp(ByVal Art As DataRow, ByVal ArtPLUBilancia As DataRow, Optional ByVal PrezzoVendOff As Decimal = 0) As String
		Dim sbTemp As New Text.StringBuilder
		Dim CodBilancia As String = ArtPLUBilancia("Codice").ToString.Trim()
		Dim NumBanco As String = ArtPLUBilancia("NumBancoBilancia").ToString.Trim()

		' Short scale codes are prefixed with the counter number, e.g. Codice "12",
		' NumBancoBilancia "3" gives "003012". Codes longer than three characters are kept and
		' only padded to six.
		If CodBilancia.Length <= 3 Then CodBilancia = NumBanco.PadLeft(3, "0"c) & CodBilancia.PadLeft(3, "0"c)

		' The record is stamped with today's date as ddMMyy at its end, not with the date of the
		' change.
		Dim DataVar As Date = Now.Date

		'Codice articolo
		sbTemp.Append(CodBilancia.PadLeft(6, "0"c))

		'Banco Bilancia
		sbTemp.Append(NumBanco.PadLeft(4, "0"c))

		'PrezzoVend
		Dim PrezzoVendita As Decimal = GetPrezzoVendita(Art.GetChildRows("Articoli_PrezziVendita"),
														ArtPLUBilancia("Prezzo"), ArtPLUBilancia("ScontoVal"),
														PrezzoVendOff)
		' The price is written in cents, truncated rather than rounded, e.g. 2.345 becomes 234 and
		' then "000234". It fits six digits only for prices below 10000.
		sbTemp.Append(Math.Truncate(PrezzoVendita * 100).ToString("000000"))

		'CodEAN
		sbTemp.Append(ArtPLUBilancia("ArtCodiceCassa").ToString.Trim.PadRight(11, "0"c) & "11")

		'DescArt
		Dim DescArt As String = Art("Descrizione").ToString.ToUpper.Trim()
		' Long descriptions are cut to 20 characters, then trimmed and padded back to 20, so the
		' field is always exactly 20 wide.
		If DescArt.Length > 20 Then
			DescArt = DescArt.Substring(0, 20).Trim.PadRight(20)
		End If
		If DescArt.Length < 20 Then
			DescArt = DescArt.PadRight(20)
		End If
		' The description field is prefixed with "51", followed by a "|" and 20 blanks.
		sbTemp.Append("51" & DescArt & "|" & Strings.Space(20))

		'GgScadenza
		sbTemp.Append(CInt(ArtPLUBilancia("GGConservazione")).ToString("0000"))

		'Tara
		sbTemp.Append(Math.Truncate(CDec(ArtPLUBilancia("Tara"))).ToString("000000"))

		'Peso minimo
		sbTemp.Append("000")

		'Tracciabilita
		If CBool(ArtPLUBilancia("FLTracciabilita")) Then
			' The traceability flag is written as a single digit.
			sbTemp.Append("1")
		Else
			sbTemp.Append("0")
		End If

		'Tipo data
		sbTemp.Append("00")

		'Tipo layout
		sbTemp.Append("1")

		'Toto FLIngredienti
		sbTemp.Append("0")

		'Totto FLComposizione
		sbTemp.Append("0")

		'Toto Codice scadenza
		If CShort(ArtPLUBilancia("CodTipo")) = 1 Then
			' CodTipo 1 gives expiry code '@' and any other value gives 'H'.
			sbTemp.Append("@"c)
		Else
			sbTemp.Append("H"c)
		End If

		'Toto Data Variazione
		sbTemp.Append(DataVar.ToString("ddMMyy"))

		'Tipo operazione
		If CInt(ArtPLUBilancia("CodStato")) = 2 Then
			' CodStato 2 marks the record as a deletion ('D'); every other state is sent as 'A'.
			sbTemp.Append("D"c)
		Else
			sbTemp.Append("A"c)
		End If

		Return sbTemp.ToString()
	End Function

	''' <summary>
	''' Builds the label-text record. It holds the same six-character code as the price record, then
	''' ten 50-wide label lines, each preceded by a one-character line number ("5" for the first,
	''' "3" for the rest), then ddMMyy. When every line fits, the record is 6 + 10×51 + 6 = 522
	''' characters long.
	''' </summary>
	Private Function GetRecordVate(ByVal Art As DataRow, ByVal ArtPLUBilancia As DataRow) As String
		Dim sbTemp As New Text.StringBuilder
		Dim CodBilancia As String = ArtPLUBilancia("Codice").ToString.Trim()
		Dim NumBanco As String = ArtPLUBilancia("NumBancoBilancia").ToString.Trim()

		If CodBilancia.Length <= 3 Then CodBilancia = NumBanco.PadLeft(3, "0"c) & CodBilancia.PadLeft(3, "0"c)

		Dim DataVar As Date = Now.Date

		'Codice articolo
		sbTemp.Append(CodBilancia.PadLeft(6, "0"c))

		'Numero riga log
		sbTemp.Append("5")

		'DescArt
		Dim DescArt As String = ArtPLUBilancia("Etichetta1").ToString.Trim
		' When the first label line is empty, the upper-cased article description takes its place.
		If String.IsNullOrEmpty(DescArt) Then DescArt = Art("Descrizione").ToString.ToUpper.Trim
		' PadRight does not shorten the text, so a line longer than 50 characters widens the
		' record.
		sbTemp.Append(DescArt.PadRight(50))

		'Numero riga log
		sbTemp.Append("3")

		'Linea Etichetta2
		sbTemp.Append(ArtPLUBilancia("Etichetta2").ToString.Trim.PadRight(50))

		'Numero riga log
		sbTemp.Append("3")

		'Linea Etichetta3
		sbTemp.Append(ArtPLUBilancia("Etichetta3").ToString.Trim.PadRight(50))

		'Numero riga log
		sbTemp.Append("3")

		'Linea Etichetta4
		sbTemp.Append(ArtPLUBilancia("Etichetta4").ToString.Trim.PadRight(50))

		'Numero riga log
		sbTemp.Append("3")

		'Linea Etichetta5
		sbTemp.Append(ArtPLUBilancia("Etichetta5").ToString.Trim.PadRight(50))

		'Numero riga log
		sbTemp.Append("3")

		'Linea Etichetta6
		sbTemp.Append(ArtPLUBilancia("Etichetta6").ToString.Trim.PadRight(50))

		'Numero riga log
		sbTemp.Append("3")

		'Linea Etichetta7
		sbTemp.Append(ArtPLUBilancia("Etichetta7").ToString.Trim.PadRight(50))

		'Numero riga log
		sbTemp.Append("3")

		'Linea Etichetta8
		sbTemp.Append(ArtPLUBilancia("Etichetta8").ToString.Trim.PadRight(50))

		'Numero riga log
		sbTemp.Append("3")

		'Linea Etichetta9
		sbTemp.Append(ArtPLUBilancia("Etichetta9").ToString.Trim.PadRight(50))

		'Numero riga log
		sbTemp.Append("3")

		'Linea Etichetta10
		sbTemp.Append(ArtPLUBilancia("Etichetta10").ToString.Trim.PadRight(50))

		'Data Variazione
		sbTemp.Append(DataVar.ToString("ddMMyy"))

		Return sbTemp.ToString()
	End Function
#End Region

#Region "Funzioni pubbliche"
	''' <summary>
	''' Applica le variazioni sugli articoli (Creazione Files)
	''' </summary>
	Public Overrides Sub ApplicaVarArticolo()
		' The export folder is created on demand, so the StreamWriters below can open their files.
		If Not IO.Directory.Exists(_PathExport) Then IO.Directory.CreateDirectory(_PathExport)
		Dim FileNameVarp As String = IO.Path.Combine(_PathExport, VarpFileName)
		Dim FileNameVate As String = IO.Path.Combine(_PathExport, VateFileName)
		' Starts empty and collects the IDs of articles already written during the offer pass.
		Dim arrIDArtVariati(-1) As Integer

		' Both files are opened in append mode with ASCII encoding, so characters outside ASCII
		' are written as '?'.
		Using sw As New IO.StreamWriter(FileNameVarp, True, Encoding.ASCII)
			Using swTrovati As New IO.StreamWriter(FileNameVate, True, Encoding.ASCII)


#Region "Aggiunta operazioni inserimento"
				' The states are turned into numeric strings so they can go into the
				' DataTable.Select IN filter.
				Dim arrCodStatoDaTrattare() As String = {OffertaTestata_Stato.InVigore.ToString("D"),
														 OffertaTestata_Stato.InSospeso.ToString("D"),
														 OffertaTestata_Stato.Scaduta.ToString("D")}
				Dim filterDrOfferte As String = "CodStato IN (" & String.Join(",", arrCodStatoDaTrattare) & ")"
				Dim drOfferte() As DataRow = _dsOfferte.Tables("OffertaTestata").Select(filterDrOfferte)
				For Each drOffTestata As DataRow In drOfferte
					Dim CodOffStato As OffertaTestata_Stato = CShort(drOffTestata("CodStato"))

					Dim drOffDettagli() As DataRow = drOffTestata.GetChildRows("TestateOff_DettaglioOff")
					For Each drOffDettaglio As DataRow In drOffDettagli
						Dim CodTipoRiga As Short = CShort(drOffDettaglio("CodTipo"))
						Dim CodTipoEntitaAnag As OffertaDettaglio_CodTipoEntitaAnag = CShort(drOffDettaglio("CodTipoEntitaAnag"))
						' Only detail rows of type 1 that refer to an article produce records.
						If CodTipoRiga <> 1 OrElse CodTipoEntitaAnag <> OffertaDettaglio_CodTipoEntitaAnag.Articolo Then Continue For

						'Se è cambiato il prezzo oppure la percentuale, scrivo anche preventivamente un record 
						'con il nuovo prezzo per far figurare il prezzo scontato
						Dim drArtList() As DataRow = drOffDettaglio.GetChildRows("TableRelName_DettaglioOff_Articoli")
						For Each drArt As DataRow In drArtList
							Dim drArtPLUList() As DataRow = drArt.GetChildRows("Articoli_CodiciBilancia")
							For Each drArtPLU As DataRow In drArtPLUList

								'Aggiungo l'ID dell'articolo fra quelli variati per non fare uno spreco di risorse
								'durante i controlli degli articoli variati, ovvero creo una specie di cache
								ReDim Preserve arrIDArtVariati(arrIDArtVariati.GetUpperBound(0) + 1)
								arrIDArtVariati(arrIDArtVariati.GetUpperBound(0)) = CInt(drArt("IDArt"))

								Dim Sconto As Decimal
								' An expired offer passes zero, so no offer value reaches the
								' price calculation.
								If CodOffStato = OffertaTestata_Stato.Scaduta Then
									Sconto = 0
								Else
									Sconto = drOffDettaglio("ValRicompensa")
								End If

								' The Varp and Vate lines are always written together, which keeps
								' the two files paired.
								sw.WriteLine(GetRecordVarp(drArt, drArtPLU, Sconto))
								swTrovati.WriteLine(GetRecordVate(drArt, drArtPLU))
							Next
						Next
					Next
				Next

#End Region

#Region "Aggiunta operazioni modifica variazione archivio articoli"
				Dim articoloInserito As Boolean
				For Each drArt As DataRow In _dsVariazioniArt.Tables("Articolo").Rows
					' Articles already written from an offer are not written again, so the offer
					' price is not followed by a list-price record.
					articoloInserito = Array.IndexOf(arrIDArtVariati, CInt(drArt("IDArt"))) <> -1

					Dim dArtPLUList() As DataRow = drArt.GetChildRows("Articoli_CodiciBilancia")
					For Each drArtPLU As DataRow In dArtPLUList
						If Not articoloInserito Then
							' Outside an offer, zero is passed as the offer value.
							sw.WriteLine(GetRecordVarp(drArt, drArtPLU, 0))
							swTrovati.WriteLine(GetRecordVate(drArt, drArtPLU))
						End If

						'Segno comunque il codice bilancia come gestito
						drArtPLU("CodStato") = ArtCodiceBilancia_Stato.Variato.ToString("D")
					Next

					' The article is marked Variato even when its records were skipped as already
					' written.
					drArt("CodStato") = Articolo_CodStato.Variato.ToString("D")
				Next

#End Region

			End Using
		End Using
	End Sub

#End Region

#Region "Metodi Custom Construtor"
	''' <summary>
	''' Passes the datasets and the price cluster to the base class, which is where _PathExport and
	''' the datasets live.
	''' </summary>
	Public Sub New(VariazioniArt As Data.DataSet, Offerte As Data.DataSet, IDClusterPrezzi As Integer)
		MyBase.New(VariazioniArt, Offerte, IDClusterPrezzi)

	End Sub
#End Region


End Class
