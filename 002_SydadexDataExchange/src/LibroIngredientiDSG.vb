' Writes a semicolon-separated ASCII file, LibImport.txt, describing counters, families and items
' with their ingredient text. Execute appends to the file in a fixed order: one REP record per
' distinct counter number, then one FAM record per distinct counter number, then, for each changed
' article and each of its scale codes, a PLU record followed by its ING record. Counter numbers
' above 9 are skipped at every step. CodDitta is written into every record and starts at 0
' ("0000") unless it is set before Execute. The export folder defaults to "Agg" under the
' application base directory and can be changed with SetPathExport.
Imports Sydadex.Anag
Imports Sydadex.Base
Imports System.Text
Imports System.IO

Public Class LibroIngredientiDSG
	Private _CodDitta As Short
	''' <summary>
	''' This is the default folder; SetPathExport replaces it.
	''' </summary>
	Protected _PathExport As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Agg")

	Private ReadOnly _dsVariazioniArt As DataSet

#Region "Costanti"
	Public Const VarArtFileName As String = "LibImport.txt" 'File Articoli
#End Region

#Region "Proprietà Pubbliche"
	Public Property CodDitta As Short
		Get
			Return _CodDitta
		End Get
		Set(value As Short)
			_CodDitta = value
		End Set
	End Property
#End Region

#Region "Funzioni pubbliche"
	''' <summary>
	''' Imposto la cartella in cui avverrà l'esportazione e se non esiste la creo
	''' </summary>
	''' <param name="Path"></param>
	Public Sub SetPathExport(ByVal Path As String)
		' Changing the path creates the folder immediately, while Execute creates it only if it is
		' still missing.
		_PathExport = Path
		If Not IO.Directory.Exists(_PathExport) Then IO.Directory.CreateDirectory(_PathExport)
	End Sub

#End Region

#Region "Funzioni private"
	''' <summary>
	''' Emits one REP record per distinct counter number, deduplicated on its text. Because Execute
	''' passes rows sorted by NumBancoBilancia, the output is in counter order. For example,
	''' CodDitta 12 and counter 3 give "I;REP;0012;3;&lt;description&gt;".
	''' </summary>
	Private Function GetRecordReparti(ByVal ArtPLUBilancia() As DataRow) As String()
		Dim arrNumBanco(-1) As String
		Dim NumBanco As String
		Dim arrRecord(-1) As String

		'Ciclo tutti gli articoli e scrivo sul file le varizioni dell'anagrafica articoli
		For Each drArtPLU As DataRow In ArtPLUBilancia
			'Dati relativi alla bilancia
			NumBanco = drArtPLU("NumBancoBilancia").ToString
			' Integer.Parse throws on an empty or non-numeric counter. Negative values pass the
			' check.
			If Integer.Parse(NumBanco) > 9 Then Continue For 'Non gestisco il nr di banco con valore maggiore a 9

			If Array.IndexOf(arrNumBanco, NumBanco) = -1 Then
				ReDim Preserve arrRecord(arrRecord.GetUpperBound(0) + 1)
				arrRecord(arrRecord.GetUpperBound(0)) = "I;REP;" & _CodDitta.ToString("0000") & ";" & NumBanco & ";" & drArtPLU("DescrBancoBilancia").ToString.Trim

				ReDim Preserve arrNumBanco(arrNumBanco.GetUpperBound(0) + 1)
				arrNumBanco(arrNumBanco.GetUpperBound(0)) = NumBanco
			End If
		Next

		Return arrRecord
	End Function

	Private Function GetRecordFamiglie(ByVal ArtPLUBilancia() As DataRow) As String()
		Dim arrNumBanco(-1) As String
		Dim NumBanco As String
		Dim arrRecord(-1) As String
		'Ciclo tutti gli articoli e scrivo sul file le varizioni dell'anagrafica articoli
		For Each drArtPLU As DataRow In ArtPLUBilancia
			'Dati relativi alla bilancia
			NumBanco = drArtPLU("NumBancoBilancia").ToString()
			If Integer.Parse(NumBanco) > 9 Then Continue For 'Non gestisco il nr di banco con valore maggiore a 9

			If Array.IndexOf(arrNumBanco, NumBanco) = -1 Then
				ReDim Preserve arrRecord(arrRecord.GetUpperBound(0) + 1)
				' The FAM record carries the counter twice: once padded to two digits as the
				' family code and once raw, e.g. "I;FAM;0012;03;<description>;3".
				arrRecord(arrRecord.GetUpperBound(0)) = "I;FAM;" & _CodDitta.ToString("0000") & ";" & NumBanco.PadLeft(2, "0"c) & ";" & drArtPLU("DescrBancoBilancia").ToString.Trim & ";" & NumBanco

				ReDim Preserve arrNumBanco(arrNumBanco.GetUpperBound(0) + 1)
				arrNumBanco(arrNumBanco.GetUpperBound(0)) = NumBanco
			End If
		Next

		Return arrRecord
	End Function

	''' <summary>
	''' Builds the PLU line. It returns an empty string for counters above 9.
	''' </summary>
	Private Function GetRecordVarArticolo(ByVal Art As DataRow, ByVal ArtPLUBilancia As DataRow) As String
		' The value is converted implicitly from the column's object value.
		Dim NumBanco As Integer = ArtPLUBilancia("NumBancoBilancia")
		'Non gestisco il nr di banco con valore maggiore a 9
		If NumBanco > 9 Then Return String.Empty

		Dim sbTemp As New StringBuilder
		'Intestazione del file
		'Tipo Operazione
		If CInt(ArtPLUBilancia("CodStato")) = 2 Then sbTemp.Append("D;") Else sbTemp.Append("I;")

		'Tipo Record
		sbTemp.Append("PLU;")

		'CodDitta
		sbTemp.Append(_CodDitta.ToString("0000") & ";")

		sbTemp.Append("1;")

		'Banco Bilancia
		sbTemp.Append(NumBanco & ";")
		' The counter appears raw and then padded to two digits, matching the FAM family code.
		sbTemp.Append(NumBanco.ToString("00") & ";")

		'CodArt
		sbTemp.Append(ArtPLUBilancia("Codice").ToString.Trim() & ";") 'In questo caso utilizzo il codice presente nei PLU della bilancia
		'CodArt
		sbTemp.Append(Art("Codice").ToString.Trim() & ";")

		'ArtCodiceCassa
		sbTemp.Append(ArtPLUBilancia("ArtCodiceCassa").ToString.Trim.PadRight(13, "0"c) & ";")

		'Descrizione
		Dim Descrizione As String = ArtPLUBilancia("Descrizione").ToString.Replace(";", Space(1)).Trim
		If String.IsNullOrEmpty(Descrizione) Then Descrizione = Art("Descrizione").ToString.Replace(";", Space(1)).Trim
		If String.IsNullOrEmpty(Descrizione) Then Descrizione = ArtPLUBilancia("Etichetta1").ToString.Replace(";", Space(1)).Trim
		' The description is the last field, so the line has no trailing semicolon.
		sbTemp.Append(Descrizione)

		Return sbTemp.ToString()
	End Function

	''' <summary>
	''' Builds the ING line, which follows the same header as PLU. The ingredient field is the
	''' non-empty label lines, semicolons removed, joined with commas.
	''' </summary>
	Private Function GetRecordVarIngredienti(ByVal Art As DataRow, ByVal ArtPLUBilancia As DataRow) As String
		Dim NumBanco As Integer = ArtPLUBilancia("NumBancoBilancia")
		'Non gestisco il nr di banco con valore maggiore a 9
		If NumBanco > 9 Then Return String.Empty

		Dim sbTemp As New StringBuilder
		'Intestazione del file
		'Tipo Operazione
		If CInt(ArtPLUBilancia("CodStato")) = 2 Then sbTemp.Append("D;") Else sbTemp.Append("I;")

		'Tipo Record
		sbTemp.Append("ING;")

		'CodDitta
		sbTemp.Append(CodDitta.ToString("0000") & ";")

		sbTemp.Append("1;")

		'Banco Bilancia
		sbTemp.Append(NumBanco & ";")
		sbTemp.Append(NumBanco.ToString("00") & ";")

		'CodArt
		sbTemp.Append(ArtPLUBilancia("Codice").ToString.Trim() & ";")


		Dim Etichetta As String
		Dim arrIngredienti(-1) As String

		Etichetta = ArtPLUBilancia("Etichetta1").ToString.Replace(";", Space(1)).Trim
		If Not String.IsNullOrEmpty(Etichetta) Then
			ReDim Preserve arrIngredienti(arrIngredienti.GetUpperBound(0) + 1)
			arrIngredienti(arrIngredienti.GetUpperBound(0)) = Etichetta
		End If

		Etichetta = ArtPLUBilancia("Etichetta2").ToString.Replace(";", Space(1)).Trim
		If Not String.IsNullOrEmpty(Etichetta) Then
			ReDim Preserve arrIngredienti(arrIngredienti.GetUpperBound(0) + 1)
			arrIngredienti(arrIngredienti.GetUpperBound(0)) = Etichetta
		End If

		Etichetta = ArtPLUBilancia("Etichetta3").ToString.Replace(";", Space(1)).Trim
		If Not String.IsNullOrEmpty(Etichetta) Then
			ReDim Preserve arrIngredienti(arrIngredienti.GetUpperBound(0) + 1)
			arrIngredienti(arrIngredienti.GetUpperBound(0)) = Etichetta
		End If

		Etichetta = ArtPLUBilancia("Etichetta4").ToString.Replace(";", Space(1)).Trim
		If Not String.IsNullOrEmpty(Etichetta) Then
			ReDim Preserve arrIngredienti(arrIngredienti.GetUpperBound(0) + 1)
			arrIngredienti(arrIngredienti.GetUpperBound(0)) = Etichetta
		End If

		Etichetta = ArtPLUBilancia("Etichetta5").ToString.Replace(";", Space(1)).Trim
		If Not String.IsNullOrEmpty(Etichetta) Then
			ReDim Preserve arrIngredienti(arrIngredienti.GetUpperBound(0) + 1)
			arrIngredienti(arrIngredienti.GetUpperBound(0)) = Etichetta
		End If

		Etichetta = ArtPLUBilancia("Etichetta6").ToString.Replace(";", Space(1)).Trim
		If Not String.IsNullOrEmpty(Etichetta) Then
			ReDim Preserve arrIngredienti(arrIngredienti.GetUpperBound(0) + 1)
			arrIngredienti(arrIngredienti.GetUpperBound(0)) = Etichetta
		End If

		Etichetta = ArtPLUBilancia("Etichetta7").ToString.Replace(";", Space(1)).Trim
		If Not String.IsNullOrEmpty(Etichetta) Then
			ReDim Preserve arrIngredienti(arrIngredienti.GetUpperBound(0) + 1)
			arrIngredienti(arrIngredienti.GetUpperBound(0)) = Etichetta
		End If

		Etichetta = ArtPLUBilancia("Etichetta8").ToString.Replace(";", Space(1)).Trim
		If Not String.IsNullOrEmpty(Etichetta) Then
			ReDim Preserve arrIngredienti(arrIngredienti.GetUpperBound(0) + 1)
			arrIngredienti(arrIngredienti.GetUpperBound(0)) = Etichetta
		End If

		Etichetta = ArtPLUBilancia("Etichetta9").ToString.Replace(";", Space(1)).Trim
		If Not String.IsNullOrEmpty(Etichetta) Then
			ReDim Preserve arrIngredienti(arrIngredienti.GetUpperBound(0) + 1)
			arrIngredienti(arrIngredienti.GetUpperBound(0)) = Etichetta
		End If

		Etichetta = ArtPLUBilancia("Etichetta10").ToString.Replace(";", Space(1)).Trim
		If Not String.IsNullOrEmpty(Etichetta) Then
			ReDim Preserve arrIngredienti(arrIngredienti.GetUpperBound(0) + 1)
			arrIngredienti(arrIngredienti.GetUpperBound(0)) = Etichetta
		End If

		sbTemp.Append(String.Join(",", arrIngredienti) & ";") 'Ingredienti

		sbTemp.Append("2;") 'Colonna di stampa
		sbTemp.Append("1;") 'Formato stampa etichetta
		sbTemp.Append("0;") 'Dati Aggiuntivi

		Dim RetVal As String = String.Empty
		' The method returns empty when no label line has text. Execute then skips the PLU line as
		' well.
		If arrIngredienti.Length > 0 Then RetVal = sbTemp.ToString

		Return RetVal
	End Function

#End Region

#Region "Funzioni pubbliche"
	''' <summary>
	''' Esegue la traduzione in file separato da virgole.
	''' </summary>
	''' <remarks></remarks>
	Public Sub Execute()
		If Not IO.Directory.Exists(_PathExport) Then IO.Directory.CreateDirectory(_PathExport)

		Dim FileNameVarArt As String = IO.Path.Combine(_PathExport, VarArtFileName)
		Dim drCodBanco() As DataRow
		' The file is opened in append mode before the Using block, and the Using block closes it.
		Dim objStream As New StreamWriter(FileNameVarArt, True, Encoding.ASCII)

		Dim strRecord As String
		Using objStream

			'Reparti
			drCodBanco = _dsVariazioniArt.Tables("Articolo_CodiciBilancia").Select(Nothing, "NumBancoBilancia")
			Dim arrRepartiDaScrivere() As String = GetRecordReparti(drCodBanco)
			For Each strRecord In arrRepartiDaScrivere
				objStream.WriteLine(strRecord)
			Next

			'Famiglie
			Dim arrFamiglieDaScrivere() As String = GetRecordFamiglie(drCodBanco)
			For Each strRecord In arrFamiglieDaScrivere
				objStream.WriteLine(strRecord)
			Next

			'Ciclo tutti gli articoli e scrivo sul file le varizioni dell'anagrafica articoli
			For Each drArt As DataRow In _dsVariazioniArt.Tables("Articolo").Rows
				Dim drArtPLUList As DataRow() = drArt.GetChildRows("Articoli_CodiciBilancia")
				For Each drArtPLU As DataRow In drArtPLUList
					' The ING line is built first because an empty result, either no labels or a
					' counter above 9, decides whether anything is written for this scale code.
					strRecord = GetRecordVarIngredienti(drArt, drArtPLU)
					If String.IsNullOrEmpty(strRecord) Then Continue For

					' The PLU line always precedes its ING line.
					objStream.WriteLine(GetRecordVarArticolo(drArt, drArtPLU))
					objStream.WriteLine(strRecord)
				Next
			Next

		End Using
	End Sub

#End Region

#Region "Custom construtor"
	''' <summary>
	''' Only the dataset is stored here; CodDitta and the export path keep their defaults until they
	''' are set.
	''' </summary>
	Public Sub New(ByVal VariazioniArt As DataSet)
		_dsVariazioniArt = VariazioniArt
	End Sub
#End Region


End Class
