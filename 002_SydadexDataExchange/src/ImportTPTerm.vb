' Imports '|'-delimited text files read from terminals into the database's purchase, sales,
' transfer, inventory, price and label tables. Each public import first checks that its file
' exists, then reads the file line by line and splits each line on '|'. The document imports
' collect headers and rows in an in-memory DataSet keyed by negative temporary IDs. A Save method
' then adds or updates every header and replaces its stored rows, and only after that is the file
' passed to SevenZipCompress.BackupFile. Article codes are resolved through supplier codes and
' cash codes, partly by InitAnagArt and the shared _Articolo fields, and codes that match nothing
' are collected in the ArtNotFound table.
Imports Sydadex.Anag

Public Class ImportTPTerm
	Implements IDisposable

	''' <summary>
	''' Connection settings passed to every repository this class opens: the long-lived ones built
	''' in the constructor and the short-lived ones each import opens in Using blocks.
	''' </summary>
	Private ReadOnly _DBParams As DB.SqlServer.MSSqlServer.DBParams

	'DocAcq
	Private _CreaArtNonTrovati As Boolean
	''' <summary>
	''' Report of unmatched terminal codes. It is created once in the constructor and never cleared,
	''' so it collects rows from every import run on the same instance.
	''' </summary>
	Private _dtReportArtNotFound As DataTable

	''' <summary>
	''' Repositories opened in the constructor and kept for the life of the instance; Dispose
	''' releases them.
	''' </summary>
	Private _Articoli As Articoli.Articoli
	Private _ArtCodiciCassa As Articoli.ArtCodiciCassa
	Private _ArticoliForn As Articoli.ArticoliForn
	Private _ArticoliFornPV As Articoli.ArticoliFornPV

	''' <summary>
	''' Current-line state. InitAnagArt fills these three, and the import loops read them right
	''' after the call, so each keeps what the last resolving call left in it until it is
	''' overwritten.
	''' </summary>
	Private _Articolo As Articoli.Articoli.Articolo = Nothing
	Private _ArticoloForn As Articoli.ArticoliForn.ArticoloForn = Nothing
	Private _ArticoloFornPV As Articoli.ArticoliFornPV.ArticoloFornPV = Nothing
	''' <summary>
	''' Although initialized to Nothing here, the constructor replaces it with a repository
	''' instance, which ScartiRotture uses to read the last purchase price.
	''' </summary>
	Private _ArticoloPrezziVendCluster As Articoli.ArtPrezziVendCluster = Nothing

	'***Da paramettrizzare
	Private ReadOnly _intIDAliquotaIVADefault As Integer = -1
	''' <summary>
	''' The -1 initializers on these ReadOnly fields are overwritten in the constructor with the
	''' default IDs looked up there; CreaArticoloNonTrovato copies them into each new article.
	''' </summary>
	Private ReadOnly _intIDUnitaMisuraConfDefault As Integer = -1
	''' <summary>
	''' Unit IDs resolved once by their sigla (PZ, CT, ST) in the constructor; DocAcq picks one per
	''' row from the pack flag or from the tobacco rule.
	''' </summary>
	Private ReadOnly _intIDUMPezzi As Integer
	Private ReadOnly _intIDUMCartoni As Integer
	Private ReadOnly _intIDUMStecche As Integer

	Private ReadOnly _intIDRepCassaDefault As Integer = -1

	''' <summary>
	''' Header/row DataSet shared by DocAcq and ScartiRotture; InitDocAcqDataset rebuilds it at the
	''' start of each of those calls, and SaveDocAcq writes it out.
	''' </summary>
	Private _dsDocAcq As DataSet

	''' <summary>
	''' Created in SaveDocAcq for each multi-supplier order header before that header's rows are
	''' stored, so AssignRow2Forn runs on the instance initialized with that header's sales point.
	''' </summary>
	Private _LogicaMF As Doc.LogicaOrdineMF = Nothing
	'End DocAcq

	'DocVend
	Private _dsDocVend As DataSet
	'End DocVend

	'DocTrasfMerci
	Private _dsDocTrasfMerci As DataSet
	'End DocTrasfMerci

	'Inventario
	Private _ArticoliListaInventario As Doc.InventarioListaArticoli
	'End Inventario

#Region "Gestione Anomalie (articoli non trovati"

	''' <summary>
	''' Read only by the inventory and label imports: when this is True, an unmatched code that
	''' comes with a description creates a new article there. The purchase and sales imports go
	''' through InitAnagArt, which does not read it.
	''' </summary>
	Public Property CreaArtNonTrovati As Boolean
		Get
			Return _CreaArtNonTrovati
		End Get
		Set(ByVal value As Boolean)
			_CreaArtNonTrovati = value
		End Set
	End Property

	''' <summary>
	''' Every import that meets an unmatched code appends rows here; the same table object is
	''' returned for the whole life of the instance.
	''' </summary>
	Public ReadOnly Property ArtNotFound As DataTable
		Get
			Return _dtReportArtNotFound
		End Get
	End Property

	''' <summary>
	''' Column layout of the unmatched-code report. AddRowToArtNotFoundDataTable fills every column
	''' by name, so a rename here must be matched there.
	''' </summary>
	Private Sub InitArtNotFoundDataTable()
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
	''' Appends one report line. For an article with ID -1 the QtaConf column gets -1 instead of the
	''' article's value. An empty description argument falls back to the article's own description.
	''' The Quantita column takes whatever number the caller passes, and VarPrz passes a price.
	''' </summary>
	Private Sub AddRowToArtNotFoundDataTable(ByVal Articolo As Articoli.Articoli.Articolo,
											 ByVal CodLetturaTerm As String,
											 ByVal QtaLetturaTerm As Decimal,
											 ByVal DescrArtNotFound As String)
		Dim dr As DataRow = _dtReportArtNotFound.NewRow
		dr("CodArt") = Articolo.Codice
		dr("UltimoCodCassa") = Articolo.UltimoCodiceCassa
		dr("CodLetturaTerm") = CodLetturaTerm
		dr("Descrizione") = If(String.IsNullOrEmpty(DescrArtNotFound), Articolo.Descrizione, DescrArtNotFound)
		dr("QtaConf") = If(Articolo.ID = -1, -1D, Articolo.QtaConf)
		dr("UMConf") = Articolo.SiglaUnitaMisura
		dr("CodRepCassa") = Articolo.CodRepartoCassa
		dr("Quantita") = QtaLetturaTerm
		_dtReportArtNotFound.Rows.Add(dr)
	End Sub

#End Region

#Region "Gestione Anagrafica Articoli"

	''' <summary>
	''' Resolves the article for one terminal line into _Articolo, _ArticoloForn and
	''' _ArticoloFornPV. It tries the supplier's article code first and then the cash code, and
	''' registers whichever code was missing against the article found. When nothing matches but a
	''' description was read, it creates a placeholder article. Finally it promotes an article still
	''' in DaCompletare. Callers then test _Articolo.ID = -1 to decide whether the line becomes a
	''' document row.
	''' </summary>
	Private Sub InitAnagArt(ByVal IDPV As Integer,
							ByVal IDFornitore As Integer,
							ByVal CodArtForn As String,
							ByVal CodiceCassa As String,
							ByVal DescrArtNotFound As String)
		'Trovo l'articolo
		If String.IsNullOrEmpty(CodArtForn) Then
			' No supplier code: the supplier record is reset, so the ID test below falls through
			' to the cash-code path.
			_ArticoloForn.SetDefault()
		Else
			_ArticoloForn = GetArtForn(IDFornitore,
									   CodArtForn)
		End If
		If _ArticoloForn.ID = -1 Then
			'Trovo l'articolo tramite IDArt
			If Not String.IsNullOrEmpty(CodiceCassa) Then
				' Fallback by cash code. When it succeeds, the supplier code from the file is
				' registered for the article, so later imports find it by supplier code directly.
				_Articolo = GetArt(CodiceCassa)
				If _Articolo.ID <> -1 Then
					'Se trovo il Codice Cassa
					'Creo codice forn non censito
					CreaArticoloFornitoreNonCensito(IDFornitore,
													CodArtForn)
				End If
			Else
				' Neither code is present: the line stays unresolved unless a description lets a
				' placeholder be created below.
				_Articolo.SetDefault()
			End If
		Else
			' _ArticoloFornPV is refreshed only on this supplier-code path. On the cash-code path
			' it is reset only when a supplier code gets registered; otherwise it keeps the value
			' left by an earlier call, and DocAcq reads IDDepositoForn from it.
			_Articolo = GetArt(_ArticoloForn.IDArt)

			'Dati del punto vendita.
			_ArticoloFornPV = _ArticoliFornPV.GetItem(_ArticoloForn.ID, IDPV)

			'Aggiorno eventuale Codici Cassa
			CreaCodiceCassaNonCensito(CodiceCassa)
		End If
		' Creation here does not depend on CreaArtNonTrovati; a non-empty description is enough.
		If _Articolo.ID = -1 AndAlso Not String.IsNullOrEmpty(DescrArtNotFound) Then
			_Articolo = CreaArticoloNonTrovato(CodiceCassa,
											   DescrArtNotFound)
		End If

		'26.02.2011
		'Se lo stato è da approvare lo metto pronto.
		'Porto esplicitamente articolo in stato pronto (c'è stato inserito il primo E/C) a chi arriva da prodotto fornitore non pronto
		If _Articolo.CodStato = Base.Enumerati.Articolo_CodStato.DaCompletare Then
			_Articolo.CodStato = Base.Enumerati.Articolo_CodStato.PoAcqPrSpPreContab
			_Articoli.UpdItem(_Articolo)
		End If
	End Sub

	''' <summary>
	''' Two lookups: the supplier/code pair gives an ID, which is then loaded. Callers treat an ID
	''' of -1 on the result as not found.
	''' </summary>
	Private Function GetArtForn(ByVal IDFornitore As Integer, ByVal CodArtForn As String) As Articoli.ArticoliForn.ArticoloForn
		Return _ArticoliForn.GetItem(_ArticoliForn.GetItemID(IDFornitore, CodArtForn))
	End Function


	Private Function GetArt(ByVal IDArt As Integer) As Articoli.Articoli.Articolo
		Return _Articoli.GetItem(IDArt)
	End Function

	''' <summary>
	''' Cash code to article: the code record gives IDArt, which is loaded through the ID overload.
	''' An unknown code returns a defaulted article instead.
	''' </summary>
	Private Function GetArt(ByVal CodiceCassa As String) As Articoli.Articoli.Articolo
		Dim retArt As New Articoli.Articoli.Articolo
		Dim ArtCodiceCassa As Articoli.ArtCodiciCassa.ArtCodiceCassa = _ArtCodiciCassa.GetItem(CodiceCassa)
		If ArtCodiceCassa.ID = -1 Then
			retArt.SetDefault()
		Else
			retArt = GetArt(ArtCodiceCassa.IDArt)
		End If
		Return retArt
	End Function

	''' <summary>
	''' Registers the file's supplier code for the article just matched by cash code, with one piece
	''' per carton and marked active. Both supplier structures are reset first, so _ArticoloFornPV
	''' no longer carries data from an earlier line. An empty code does nothing.
	''' </summary>
	Private Sub CreaArticoloFornitoreNonCensito(ByVal IDFornitore As Integer, ByVal CodArtForn As String)
		If Not String.IsNullOrEmpty(CodArtForn) Then
			_ArticoloForn.SetDefault()
			_ArticoloFornPV.SetDefault()

			_ArticoloForn.IDFornitore = IDFornitore
			_ArticoloForn.IDArt = _Articolo.ID
			_ArticoloForn.CodArtForn = CodArtForn
			_ArticoloForn.PezziCartone = 1
			_ArticoloForn.Attivo = True
			_ArticoloForn.Nota = String.Empty
			_ArticoliForn.AddItem(_ArticoloForn)
		End If
	End Sub

	''' <summary>
	''' Adds the cash code for _Articolo only when no record has it yet, so a code already bound to
	''' an article is not rebound here. The code type is derived from the code text by
	''' GetTipoArtCodiceCassa.
	''' </summary>
	Private Sub CreaCodiceCassaNonCensito(ByVal CodiciCassa As String)
		If Not String.IsNullOrEmpty(CodiciCassa) Then
			Dim ArtCodiceCassa As Articoli.ArtCodiciCassa.ArtCodiceCassa = Nothing
			If _ArtCodiciCassa.GetItemID(CodiciCassa) = -1 Then
				ArtCodiceCassa.SetDefault()
				ArtCodiceCassa.IDArt = _Articolo.ID
				ArtCodiceCassa.Codice = CodiciCassa
				ArtCodiceCassa.CodTipo = _ArtCodiciCassa.GetTipoArtCodiceCassa(CodiciCassa)
				ArtCodiceCassa.CodStato = Base.Enumerati.ArtCodiceCassa_Stato.Attivo
				ArtCodiceCassa.Descrizione = String.Empty
				ArtCodiceCassa.NumPezzi = 1
				ArtCodiceCassa.Prezzo = 0D
				ArtCodiceCassa.ScontoVal = 0D
				ArtCodiceCassa.DataUltimaVendita = New Date
				_ArtCodiciCassa.AddItem(ArtCodiceCassa)
			End If
		End If
	End Sub

	''' <summary>
	''' Builds a placeholder article in DaCompletare from the terminal description. It uses the
	''' default VAT rate, unit and cash department resolved in the constructor, then binds the read
	''' code to the article as a cash code. The short description keeps at most the first 25
	''' characters: a 30-character description is cut to 25, and a 20-character one is kept whole.
	''' </summary>
	Private Function CreaArticoloNonTrovato(ByVal CodLetturaTerm As String, ByVal DescrArtNotFound As String) As Articoli.Articoli.Articolo
		Dim Articolo As Articoli.Articoli.Articolo = Nothing

		Articolo.SetDefault()
		Articolo.CodStato = Base.Enumerati.Articolo_CodStato.DaCompletare
		Articolo.Descrizione = DescrArtNotFound
		If DescrArtNotFound.Trim.Length > 25 Then
			Articolo.DescrBreve = DescrArtNotFound.Substring(0, 25)
		Else
			Articolo.DescrBreve = DescrArtNotFound
		End If
		Articolo.CodTipoVendArt = Base.Enumerati.Articolo_TipoVend.APesoAPrezzo
		Articolo.IDAliquotaIVA = _intIDAliquotaIVADefault
		Articolo.IDUnitaMisuraConf = _intIDUnitaMisuraConfDefault
		Articolo.IDRepartoCassa = _intIDRepCassaDefault
		' The cash-code record below takes Articolo.ID as it stands after this call, and the
		' caller receives the article with that same value.
		_Articoli.AddItem(Articolo)

		Dim ArtCodiceCassa As Articoli.ArtCodiciCassa.ArtCodiceCassa = Nothing
		ArtCodiceCassa.SetDefault()
		ArtCodiceCassa.IDArt = Articolo.ID
		ArtCodiceCassa.Codice = CodLetturaTerm
		ArtCodiceCassa.CodTipo = _ArtCodiciCassa.GetTipoArtCodiceCassa(CodLetturaTerm)
		_ArtCodiciCassa.AddItem(ArtCodiceCassa)

		Return Articolo
	End Function

#End Region

#Region "DocAcq"

	''' <summary>
	''' Builds empty header and row tables with the repository's column layout by listing with the
	''' filter IDDocAcqTestata = -1, then links them with the relation that SaveDocAcq walks through
	''' GetChildRows. Every other DocAcq method looks up the table names set here by string.
	''' </summary>
	Private Sub InitDocAcqDataset()
		Using DocAcqTestate As Doc.DocAcqTestate = New Doc.DocAcqTestate(_DBParams),
												   DocAcqRighe As Doc.DocAcqRighe = New Doc.DocAcqRighe(_DBParams)
			Dim Where As String

			Where = String.Format("{0} = -1", "IDDocAcqTestata")

			Dim dtDocAcqTestate As DataTable = DocAcqTestate.ItemList(Nothing, Where, Nothing)
			dtDocAcqTestate.TableName = "DocAcqTestata"
			Dim dtDocAcqRighe As DataTable = DocAcqRighe.ItemList(Nothing, Where, Nothing, Nothing, Nothing)
			dtDocAcqRighe.TableName = "DocAcqRighe"

			_dsDocAcq = New DataSet
			_dsDocAcq.Tables.Add(dtDocAcqTestate)
			_dsDocAcq.Tables.Add(dtDocAcqRighe)

			' Adding the relation also puts a unique constraint on the header key, so temporary
			' IDs must not repeat within one run.
			_dsDocAcq.Relations.Add("DocAcqTestate-DocAcqRighe", _dsDocAcq.Tables("DocAcqTestata").Columns("IDDocAcqTestata"), _dsDocAcq.Tables("DocAcqRighe").Columns("IDDocAcqTestata"))
		End Using
	End Sub

	''' <summary>
	''' Next temporary header key: -2 when no negative key exists yet, otherwise one below the
	''' lowest. Example: with -2 and -3 present, MIN gives -3 and the result is -4. The sequence
	''' never produces -1, the value SaveDocAcq tests to choose between add and update.
	''' </summary>
	Private Function ComputeDocAcqTemporaryID() As Integer
		Dim retValue As Integer = -2
		Dim dcValue As Object = _dsDocAcq.Tables("DocAcqTestata").Compute(String.Concat("MIN(", "IDDocAcqTestata", ")"), String.Concat("IDDocAcqTestata", " < 0"))

		If dcValue IsNot Nothing AndAlso Not IsDBNull(dcValue) Then
			retValue = CInt(dcValue) - 1
		End If

		Return retValue
	End Function

	''' <summary>
	''' Line numbers are taken over the whole rows table, not per header, so they continue across
	''' documents. If the first header gets rows 1 to 3, the first row of the next header is 4.
	''' </summary>
	Private Function ComputeDocAcqNumRiga() As Integer
		Dim retValue As Integer = 1
		Dim dcValue As Object = _dsDocAcq.Tables("DocAcqRighe").Compute("MAX(NumRiga)", String.Empty)

		If dcValue IsNot Nothing AndAlso Not IsDBNull(dcValue) Then
			retValue = CInt(dcValue) + 1
		End If

		Return retValue
	End Function

	''' <summary>
	''' Writes every header in the DataSet: it adds the header when its converted ID is -1 and
	''' updates it otherwise, then deletes that header's stored rows and re-adds the rows linked by
	''' the relation. Article rows of multi-supplier orders first pass through the multi-supplier
	''' logic.
	''' </summary>
	Private Sub SaveDocAcq()
		Using Punti As Anag.PuntiVendita = New Anag.PuntiVendita(_DBParams)
			Using DocAcqTestate As Doc.DocAcqTestate = New Doc.DocAcqTestate(_DBParams),
													   DocAcqRighe As Doc.DocAcqRighe = New Doc.DocAcqRighe(_DBParams)
				Dim dr As DataRow
				Dim DocAcqTestata As Doc.DocAcqTestate.DocAcqTestata
				Dim DocAcqRiga As Doc.DocAcqRighe.DocAcqRiga
				For Each dr In _dsDocAcq.Tables("DocAcqTestata").Rows
					DocAcqTestata = DocAcqTestate.DataRow2Item(dr, _dsDocAcq.Tables("DocAcqRighe"))
					If DocAcqTestata.ID = -1 Then
						DocAcqTestate.AddItem(DocAcqTestata)
					Else
						DocAcqTestate.UpdItem(DocAcqTestata)
					End If
					'Da gestire anche i terminali multifornitore 21/11/2018
					If DocAcqTestata.CodTipo = Base.Enumerati.DocAcqTestata_Tipo.Ordine And DocAcqTestata.MultiForn Then
						_LogicaMF = New Doc.LogicaOrdineMF(_DBParams)
						_LogicaMF.Init(Punti.GetItem(DocAcqTestata.IDPV))          'arriva assegnato
					End If
					' Stored rows are cleared before re-adding, so each header's rows in the
					' database become exactly the rows read from the file in this run.
					DocAcqRighe.ClearAllRows(DocAcqTestata.ID)
					Dim drRighe As DataRow()
					drRighe = dr.GetChildRows("DocAcqTestate-DocAcqRighe")
					For intCount As Integer = 0 To drRighe.Length - 1
						DocAcqRiga = Doc.DocAcqRighe.DataRow2Item(drRighe(intCount), DocAcqTestata.ID)
						'Richiamo Logica ordini multifornitore.
						If DocAcqTestata.CodTipo = Base.Enumerati.DocAcqTestata_Tipo.Ordine AndAlso
					   DocAcqTestata.MultiForn AndAlso DocAcqRiga.CodTipo = Base.Enumerati.DocAcqRiga_Tipo.Articolo Then
							_LogicaMF.AssignRow2Forn(DocAcqRiga)
						End If

						DocAcqRighe.AddItem(DocAcqRiga)
					Next
				Next
			End Using
		End Using
	End Sub
	''' <summary>
	''' Imports a purchase file. Each non-empty line is one article reading; its fields are PV code,
	''' supplier code, type code, date, number, cash code, supplier article code, deposit flag,
	''' quantity, pack flag, cost and an optional description. Lines are grouped into headers,
	''' articles are resolved through InitAnagArt, and unmatched readings go to the report instead
	''' of the document. Everything is saved in one pass at the end.
	''' </summary>
	Public Sub DocAcq(ByVal FullFileName As String)
		If Not String.IsNullOrEmpty(FullFileName) Then
			' The missing folder is created, but a file cannot be in it yet, so the call then ends
			' without importing.
			If Not IO.Directory.Exists(IO.Path.GetDirectoryName(FullFileName)) Then
				IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(FullFileName))
			End If

			If IO.File.Exists(FullFileName) Then
				Dim ArticoloError As Articoli.Articoli.Articolo = Nothing
				Dim CodLetturaTermError As String = String.Empty
				Dim QtaLetturaTermError As Decimal = 0D
				Dim IsErrorArt As Boolean = False
				Dim drTestate As DataRow = Nothing
				Dim drRighe As DataRow

				Dim strWhere As String
				Dim drValues As DataRow()
				Dim IDPV As Integer
				Dim tipoDir As Base.Enumerati.DocAcqTestata_Tipo
				Dim MultiForn As Boolean
				Dim Numero As String = String.Empty
				Dim Data As Date = #1/1/1900#
				Dim IDFornitore As Integer
				Dim CodArtForn As String
				Dim CodiceCassa As String
				Dim Costo As Decimal
				Dim DescrArtNotFound As String
				Dim ArtCodiceCassa As Articoli.ArtCodiciCassa.ArtCodiceCassa = Nothing

				' Must come before the loop: the header and row lookups below work on the fresh
				' DataSet built here, so nothing from a previous call is saved again.
				InitDocAcqDataset()

				Dim Quantita As Decimal

				Using Punti As Anag.PuntiVendita = New Anag.PuntiVendita(_DBParams),
					  Fornitori As Anag.Fornitori = New Anag.Fornitori(_DBParams)
					' The file is read as ASCII, so any byte above 127 in a description comes
					' through as '?'.
					Using sr As IO.StreamReader = New IO.StreamReader(FullFileName, System.Text.Encoding.ASCII)
						Dim s As String
						Dim values As String()

						Do While True
							s = sr.ReadLine
							If s Is Nothing Then Exit Do

							If Not String.IsNullOrEmpty(s) Then
								' Only the description field is checked for presence. A line with
								' fewer than eleven fields throws IndexOutOfRangeException and
								' ends the import before anything is saved or backed up.
								values = s.Split("|"c)

								Data = Date.ParseExact(values(2 + 1).Trim, "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)

								' Codes 3 and 13 both become orders, and 13 is marked
								' multi-supplier. Orders, quotes and code 16 get number -1, while
								' loads and DDTs keep the number from the file. Codes 6, 7 and any
								' unlisted code assign nothing, so tipoDir, Numero and MultiForn
								' keep the previous line's values.
								Select Case Short.Parse(values(2).Trim)
									Case 3
										tipoDir = Base.Enumerati.DocAcqTestata_Tipo.Ordine
										Numero = "-1"
										MultiForn = False
									Case 4
										tipoDir = Base.Enumerati.DocAcqTestata_Tipo.Carico
										Numero = values(4).Trim
										MultiForn = False
									Case 5
										tipoDir = Base.Enumerati.DocAcqTestata_Tipo.DDT
										Numero = values(4).Trim
										MultiForn = False
									Case 8
										tipoDir = Base.Enumerati.DocAcqTestata_Tipo.Preventivo
										Numero = "-1"
										MultiForn = False
									Case 13
										tipoDir = Base.Enumerati.DocAcqTestata_Tipo.Ordine
										Numero = "-1"
										MultiForn = True
									Case 16                                                           'tramite traffico colore lo assegno come ordine. ///////
										tipoDir = Base.Enumerati.DocAcqTestata_Tipo.OrdRifornimento
										Numero = "-1"
										MultiForn = False
									Case 6
									Case 7
								End Select

								IDPV = Punti.GetItemID(values(0).Trim)
								IDFornitore = Fornitori.GetItemID(values(1).Trim, False)
								' Header key written as a DataTable filter: the type as its
								' number, the date as a #MM/dd/yyyy# literal and the number
								' quoted. Multi-supplier orders match on the flag instead of the
								' supplier, so lines from different suppliers with the same type,
								' date and number share one header whose IDFornitore is -1.
								strWhere = String.Format("{0} = {1:D} AND {2} = #{3:MM/dd/yyyy}# AND {4} = '{5}'",
														 "CodTipo", tipoDir, "Data", Data, "Numero", Numero)

								If MultiForn Then
									strWhere = String.Format("{0} AND {1} = True", strWhere, "FLMultiForn")
								Else
									strWhere = String.Format("{0} AND {1} = {2}", strWhere, "IDFornitore", IDFornitore)
								End If

								drValues = _dsDocAcq.Tables("DocAcqTestata").Select(strWhere)
								' When a matching header exists, the line is attached to it;
								' otherwise NewRow gives a Detached row that the next block fills
								' and adds.
								If drValues.Length = 0 Then
									drTestate = _dsDocAcq.Tables("DocAcqTestata").NewRow
								Else
									drTestate = drValues(0)
								End If

								' True only for a row just made by NewRow; a header found by
								' Select is already attached and is left unchanged.
								If drTestate.RowState = DataRowState.Detached Then
									drTestate("IDDocAcqTestata") = ComputeDocAcqTemporaryID()
									drTestate("IDPV") = IDPV
									drTestate("FLMultiForn") = MultiForn
									If MultiForn Then
										drTestate("IDFornitore") = -1
									Else
										drTestate("IDFornitore") = IDFornitore
									End If
									drTestate("CodIDMercato") = String.Empty
									' Replenishment orders start as Inviato and every other type
									' as DaCompletare; the state is stored as its number in text
									' form.
									drTestate("CodStato") = CInt(If(tipoDir = Base.Enumerati.DocAcqTestata_Tipo.OrdRifornimento, Base.Enumerati.DocAcqTestata_Stato.Inviato, Base.Enumerati.DocAcqTestata_Stato.DaCompletare)).ToString("D")
									drTestate("Numero") = Numero
									drTestate("CodTipo") = tipoDir
									drTestate("Data") = Data
									drTestate("DataMov") = Data
									drTestate("SubTotCostoAggPerc") = 0D
									drTestate("SubTotCostoAggVal") = 0D
									drTestate("SubTotScontoPerc") = 0D
									drTestate("SubTotScontoVal") = 0D
									drTestate("SpeseTrasportoPerc") = 0D
									drTestate("SpeseTrasportoVal") = 0D
									drTestate("SpeseTrasportoIVA") = 0D
									drTestate("DataTrasmissione") = #1/1/1900#
									drTestate("Nota") = String.Empty
									drTestate("TimeStampCol") = Nothing

									_dsDocAcq.Tables("DocAcqTestata").Rows.Add(drTestate)
								End If

								CodArtForn = values(6).Trim
								CodiceCassa = values(5).Trim
								' Cost arrives in thousandths: "1250" becomes 1.25. This
								' Decimal.Parse overload uses the current culture.
								Costo = Decimal.Divide(Decimal.Parse(values(10).Trim), 1000)

								'13.03.2014
								'La quantità espressa in Kg * 10.000
								'Questo deve valere anche per le quantità degli articoli a misura che riguardano pesi (Kg, Gr, ecc..)
								'Questo significa che il generico prezzo per Kg dovra essere diviso per 1.000 e quindi equivalente al vecchio prezzo per etto
								'Non serve dividere la quantita piccola per 100.000 (1 grammo espresso * 100.000) ma per 10.000
								'Es: 234 gr = 234 / 10.000 = 0.0234 Kg
								Quantita = Decimal.Divide(Decimal.Parse(values(8).Trim), 10000)

								' The description is optional: with eleven fields GetUpperBound(0)
								' is 10 and the description stays empty; with twelve it is field
								' 11.
								If values.GetUpperBound(0) >= 11 Then
									DescrArtNotFound = values(11).Trim
								Else
									DescrArtNotFound = String.Empty
								End If

								InitAnagArt(IDPV,
											IDFornitore,
											CodArtForn,
											CodiceCassa,
											DescrArtNotFound)

								' Looked up apart from InitAnagArt because the tobacco rule below
								' needs NumPezzi from the cash code.
								If String.IsNullOrEmpty(CodiceCassa) Then
									ArtCodiceCassa.SetDefault()
								Else
									ArtCodiceCassa = _ArtCodiciCassa.GetItem(CodiceCassa)
								End If

								'Aggiungo l'articolo solo se è stato trovato
								If _Articolo.ID = -1 Then
									IsErrorArt = True
									If Not String.IsNullOrEmpty(CodLetturaTermError) Then
										AddRowToArtNotFoundDataTable(ArticoloError,
																	 CodLetturaTermError,
																	 QtaLetturaTermError,
																	 Nothing)
									End If
									AddRowToArtNotFoundDataTable(_Articolo,
																 CodiceCassa,
																 Quantita,
																 Nothing)
									ArticoloError.SetDefault()
									CodLetturaTermError = String.Empty
									QtaLetturaTermError = 0D
								Else
									If IsErrorArt Then
										AddRowToArtNotFoundDataTable(_Articolo,
																	 CodiceCassa,
																	 Quantita,
																	 Nothing)
										IsErrorArt = False
									Else
										ArticoloError = _Articolo
										CodLetturaTermError = CodiceCassa
										QtaLetturaTermError = Quantita
									End If

									' Only matched articles reach this point, so every document
									' row carries a real IDArt.
									drRighe = _dsDocAcq.Tables("DocAcqRighe").NewRow

									drRighe("IDDocAcqTestata") = drTestate("IDDocAcqTestata")
									drRighe("NumRiga") = ComputeDocAcqNumRiga()
									drRighe("CodTipo") = CInt(Base.Enumerati.DocAcqRiga_Tipo.Articolo).ToString("D")
									drRighe("IDArt") = _Articolo.ID
									If MultiForn Then
										drRighe("IDFornitore") = -1
									Else
										drRighe("IDFornitore") = IDFornitore
									End If
									drRighe("IDDeposito") = _ArticoloFornPV.IDDepositoForn
									drRighe("CodArtForn") = CodArtForn
									drRighe("CodVendita") = CodiceCassa
									drRighe("CodLetturaTerm") = String.Empty
									drRighe("QtaConf") = _Articolo.QtaConf
									drRighe("Descrizione") = _Articolo.Descrizione
									drRighe("DescrArtForn") = _ArticoloForn.Descrizione
									drRighe("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf
									drRighe("AliquotaIVA") = _Articolo.AliquotaIVA
									drRighe("FLOrdinabile") = True
									' Deposit ordering applies only to single-supplier orders
									' whose field 7 starts with "1".
									drRighe("FLOrdDeposito") = (tipoDir = Base.Enumerati.DocAcqTestata_Tipo.Ordine AndAlso
									  Not MultiForn AndAlso values(7).Trim.StartsWith("1"))

									' Tobacco sold under a code worth more than one piece is
									' bought in stecche. The pieces per carton come from that
									' code, and the unit cost is scaled to the whole pack: 0.50
									' with NumPezzi 10 gives 5.00. Costo is parsed again on every
									' line, so the multiplication does not compound.
									If _Articolo.FLTabacchi AndAlso ArtCodiceCassa.NumPezzi > 1 Then
										drRighe("PezziCartone") = ArtCodiceCassa.NumPezzi
										drRighe("IDUnitaMisuraAcq") = _intIDUMStecche
										Costo *= ArtCodiceCassa.NumPezzi
									Else
										drRighe("PezziCartone") = _ArticoloForn.PezziCartone
										' Field 9 picks pieces for "0" and cartons for "1"; any
										' other value leaves IDUnitaMisuraAcq unassigned.
										Select Case values(8 + 1).Trim
											Case "0"
												drRighe("IDUnitaMisuraAcq") = _intIDUMPezzi
											Case "1"
												drRighe("IDUnitaMisuraAcq") = _intIDUMCartoni
										End Select
									End If

									drRighe("CodOmaggio") = CInt(Base.Enumerati.DocAcqRiga_TipoOmaggio.Normale).ToString("D")
									drRighe("CodTipoListino") = CInt(Base.Enumerati.DocAcqRiga_TipoPrezzo.Standard).ToString("D")
									drRighe("CostoNettoSconti") = Costo
									drRighe("CostoAggVal") = 0D
									drRighe("CostoAggPerc") = 0D
									drRighe("ScontoVal") = 0D
									drRighe("ScontoPerc") = String.Empty
									' With no discounts or surcharges, the gross cost equals the
									' net cost.
									drRighe("Costo") = drRighe("CostoNettoSconti")
									drRighe("Quantita") = Quantita
									drRighe("FLEsportato") = False
									drRighe("Nota") = String.Empty
									drRighe("InfoExport") = String.Empty
									drRighe("TimeStampCol") = Nothing

									_dsDocAcq.Tables("DocAcqRighe").Rows.Add(drRighe)
								End If
							End If
						Loop
					End Using
				End Using

				' Saving happens once, after the whole file is read. An exception while reading
				' skips both the save and the backup, so the file stays where it is.
				SaveDocAcq()

				' Reached only after SaveDocAcq has returned.
				Dim sevenZip As New Sydadex.Shared.SevenZipCompress
				sevenZip.BackupFile(FullFileName, True)
			End If
		End If
	End Sub

#End Region

#Region "DocVend"

	''' <summary>
	''' Same pattern as InitDocAcqDataset for sales documents. Here the header table name is passed
	''' to ItemList, while the rows table is renamed afterwards.
	''' </summary>
	Private Sub InitDocVendDataset()
		Using DocVendTestate As Doc.DocVendTestate = New Doc.DocVendTestate(_DBParams)
			Using DocVendRighe As Doc.DocVendRighe = New Doc.DocVendRighe(_DBParams)
				Dim Where As String
				Dim dtDocVendTestate As DataTable
				Dim dtDocVendRighe As DataTable

				Where = String.Format("{0} = -1", "IDDocVendTestata")

				dtDocVendTestate = DocVendTestate.ItemList(Nothing, Where,
														   Nothing, Base.Enumerati.Lingua.None, "DocVendTestata")
				dtDocVendRighe = DocVendRighe.ItemList(Nothing, Where, Nothing, Nothing, Nothing)
				dtDocVendRighe.TableName = "DocVendRighe"

				_dsDocVend = New DataSet
				_dsDocVend.Tables.Add(dtDocVendTestate)
				_dsDocVend.Tables.Add(dtDocVendRighe)

				_dsDocVend.Relations.Add("Testate-Righe",
				_dsDocVend.Tables("DocVendTestata").Columns("IDDocVendTestata"),
				_dsDocVend.Tables("DocVendRighe").Columns("IDDocVendTestata"))
			End Using
		End Using
	End Sub

	''' <summary>
	''' Same scheme as ComputeDocAcqTemporaryID: -2 first, then one below the lowest negative key,
	''' so keys stay unique for the relation's constraint.
	''' </summary>
	Private Function ComputeDocVendTemporaryID() As Integer
		Dim retValue As Integer = -2

		Dim strColumnName As String = "IDDocVendTestata"
		Dim expression As String = String.Concat("MIN(", strColumnName, ")")
		Dim filter As String = String.Concat(strColumnName, " < 0")
		Dim dcValue As Object = _dsDocVend.Tables("DocVendTestata").Compute(expression, filter)

		If dcValue IsNot Nothing AndAlso Not IsDBNull(dcValue) Then
			retValue = CInt(dcValue) - 1
		End If

		Return retValue
	End Function

	''' <summary>
	''' Numbered across the whole rows table, as in ComputeDocAcqNumRiga.
	''' </summary>
	Private Function ComputeDocVendNumRiga() As Integer
		Dim retValue As Integer = 1
		Dim dcValue As Object = _dsDocVend.Tables("DocVendRighe").Compute("MAX(NumRiga)", String.Empty)

		If dcValue IsNot Nothing AndAlso Not IsDBNull(dcValue) Then
			retValue = CInt(dcValue) + 1
		End If

		Return retValue
	End Function

	''' <summary>
	''' Before storing each header, it recomputes Imponibile and Imposta as the sums of that
	''' header's rows, filtered by the temporary key. A header with no rows gets DBNull from Compute
	''' and keeps the zeros set when it was created. The header is then added or updated, and its
	''' stored rows are replaced.
	''' </summary>
	Private Sub SaveDocVend()
		Dim DocVendRiga As Doc.DocVendRighe.DocVendRiga = Nothing

		Using DocVendTestate As Doc.DocVendTestate = New Doc.DocVendTestate(_DBParams),
			  DocVendRighe As Doc.DocVendRighe = New Doc.DocVendRighe(_DBParams)
			Dim dr As DataRow
			Dim DocVendTestata As Doc.DocVendTestate.DocVendTestata
			Dim strWhere As String

			For Each dr In _dsDocVend.Tables("DocVendTestata").Rows
				DocVendTestata = DocVendTestate.DataRow2Item(dr)

				' The negative temporary key is concatenated into the filter, giving for example
				' IDDocVendTestata = -3, which DataTable expressions accept.
				strWhere = String.Concat("IDDocVendTestata",
											 " = ",
											 dr("IDDocVendTestata"))

				Dim dcValue As Object = _dsDocVend.Tables("DocVendRighe").Compute(String.Concat("SUM(", "Imponibile", ")"),
																				  strWhere)

				If dcValue IsNot Nothing AndAlso Not IsDBNull(dcValue) Then
					DocVendTestata.Imponibile = CType(dcValue, Decimal)
				End If


				dcValue = _dsDocVend.Tables("DocVendRighe").Compute(String.Concat("SUM(", "Imposta", ")"),
																	strWhere)

				If dcValue IsNot Nothing AndAlso Not IsDBNull(dcValue) Then
					DocVendTestata.Imposta = CType(dcValue, Decimal)
				End If

				If DocVendTestata.ID = -1 Then
					DocVendTestate.AddItem(DocVendTestata)
				Else
					DocVendTestate.UpdItem(DocVendTestata)
				End If

				DocVendRighe.ClearAllRows(DocVendTestata.ID)
				Dim drRighe As DataRow()
				drRighe = dr.GetChildRows("Testate-Righe")
				For intCount As Integer = 0 To drRighe.Length - 1
					DocVendRiga = Doc.DocVendRighe.DataRow2Item(drRighe(intCount), DocVendTestata.ID)
					'6.10.2011 Ecomm
					'non aggiorno e/c perché lo gestisce la SP lato server
					If Not String.IsNullOrEmpty(DocVendRiga.CodArt) Then
						DocVendRighe.AddItem(DocVendRiga)
					Else
						DocVendRighe.AddItem(DocVendRiga, DocVendTestata.DataMov, Base.elencoTipiMovimento.FatturatoAcquisito)
					End If
				Next
			Next
		End Using
	End Sub

	''' <summary>
	''' SALVATAGGIO FILE FATTURE DA TERMINALE.
	''' </summary>
	''' <param name="FullFileName">FILE DI SCAMBIO PROVENIENTE DAI TERMINALI</param>
	Public Sub DocVend(ByVal FullFileName As String)
		' Imports a sales file. Its fields are PV code, customer code, type code, date and number,
		' then cash code in field 5, quantity in 7, price in 9 and an optional description in 10.
		' Lines for customers that are not found are skipped entirely, with no report line.
		' Headers are grouped by customer, type, date and number, and each row's net amount and
		' tax are derived from the VAT-inclusive price.
		If Not String.IsNullOrEmpty(FullFileName) Then
			If Not IO.Directory.Exists(IO.Path.GetDirectoryName(FullFileName)) Then
				IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(FullFileName))
			End If

			If IO.File.Exists(FullFileName) Then
				Dim ArticoloError As Articoli.Articoli.Articolo = Nothing
				Dim CodLetturaTermError As String = String.Empty
				Dim QtaLetturaTermError As Decimal = 0D
				Dim IsErrorArt As Boolean = False
				Dim strWhere As String
				Dim drValues As DataRow()
				Dim drTestata As DataRow = Nothing
				Dim drRigaNew As DataRow
				Dim PuntoVendita As Anag.PuntiVendita.PuntoVendita = Nothing
				Dim tipoDir As Base.Enumerati.DocVendTestata_Tipo
				Dim NumDoc As Integer
				Dim Data As Date = #1/1/1900#
				Dim ClienteFatt As Anag.ClientiFatt.ClienteFatt = Nothing
				Dim Prezzo As Decimal
				Dim CodLetturaTerm As String
				Dim DescrArtNotFound As String
				Dim QtaVend As Decimal
				Dim ImpRiga As Decimal
				Dim ImpRiga_I As Decimal
				Dim IDUMKg, IDUMLt, IDUMMt, IDUMPz As Integer
				Dim strLine As String
				Dim strValues As String()

				' Unit IDs are looked up by sigla on each call; each row's unit is then chosen
				' from the article's sale type.
				Using UnitaMisura As Anag.UnitaMisura = New Anag.UnitaMisura(_DBParams)
					IDUMKg = UnitaMisura.GetItemIDBySigla("KG")
					IDUMLt = UnitaMisura.GetItemIDBySigla("LT")
					IDUMMt = UnitaMisura.GetItemIDBySigla("MT")
					IDUMPz = UnitaMisura.GetItemIDBySigla("PZ")
				End Using

				InitDocVendDataset()

				PuntoVendita.SetDefault()

				Using Punti As Anag.PuntiVendita = New Anag.PuntiVendita(_DBParams),
					  AliquoteIVA As Anag.AliquoteIVA = New Anag.AliquoteIVA(_DBParams),
					  ClientiFatt As Anag.ClientiFatt = New Anag.ClientiFatt(_DBParams)
					Using sr As IO.StreamReader = New IO.StreamReader(FullFileName, System.Text.Encoding.ASCII)
						Do While True
							strLine = sr.ReadLine
							If strLine Is Nothing Then Exit Do

							If Not String.IsNullOrEmpty(strLine) Then
								strValues = strLine.Split("|"c)

								Data = Date.ParseExact(strValues(2 + 1).Trim, "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)

								' Document numbers are stored negated: "42" becomes -42.
								NumDoc = -1 * CInt(strValues(3 + 1).Trim)

								' Only 11 (DDT) and 12 (FattAcc) set the type; any other code
								' keeps the previous line's type.
								Select Case Short.Parse(strValues(2).Trim)
									Case 11
										tipoDir = Base.Enumerati.DocVendTestata_Tipo.DDT
									Case 12
										tipoDir = Base.Enumerati.DocVendTestata_Tipo.FattAcc
								End Select

								PuntoVendita = Punti.GetItem(Punti.GetItemID(strValues(0).Trim))
								ClienteFatt = ClientiFatt.GetItem(ClientiFatt.GetItemID(strValues(1).Trim))
								'Prende in considerazione solo clienti censiti
								If ClienteFatt.ID <> -1 Then
									' Header key: customer, type, date and negated number. The
									' customer's data is copied onto a new header, so the document
									' keeps the values read at import time.
									strWhere = String.Concat("IDClienteFatt", " = ", ClienteFatt.ID, " And ",
											"CodTipo", " = ", CInt(tipoDir).ToString("D"), " And ",
											"Data", " = ", Data.ToString("#MM/dd/yyyy#"), " And ",
											"Numero", " = ", NumDoc)


									drValues = _dsDocVend.Tables("DocVendTestata").Select(strWhere)

									If drValues.Length = 0 Then
										drTestata = _dsDocVend.Tables("DocVendTestata").NewRow
									Else
										drTestata = drValues(0)
									End If

									If drTestata.RowState = DataRowState.Detached Then
										drTestata("IDDocVendTestata") = ComputeDocVendTemporaryID()
										drTestata("IDPV") = PuntoVendita.ID
										drTestata("IDClienteFatt") = ClienteFatt.ID
										drTestata("Cliente_Nominativo") = ClienteFatt.RagioneSociale
										drTestata("Cliente_PartitaIVA") = ClienteFatt.PartitaIVA
										drTestata("Cliente_CodiceFiscale") = ClienteFatt.CodiceFiscale
										drTestata("Cliente_Indirizzo") = ClienteFatt.Indirizzo
										drTestata("Cliente_Citta") = ClienteFatt.Citta
										drTestata("Cliente_Provincia") = ClienteFatt.Provincia
										drTestata("Cliente_CAP") = ClienteFatt.CAP
										drTestata("Cliente_IndirizzoEMail") = ClienteFatt.IndirizzoEMail
										drTestata("Cliente_Telefono") = ClienteFatt.Telefono
										drTestata("ClienteDest_Nominativo") = String.Empty
										drTestata("ClienteDest_Indirizzo") = String.Empty
										drTestata("ClienteDest_Citta") = String.Empty
										drTestata("ClienteDest_Provincia") = String.Empty
										drTestata("ClienteDest_CAP") = String.Empty
										drTestata("ClienteDest_IndirizzoEMail") = String.Empty
										drTestata("ClienteDest_Telefono") = String.Empty
										drTestata("IDVettore") = -1
										drTestata("IDClienteFattDest") = -1
										drTestata("IDSchemaPagClienteFatt") = 1
										drTestata("CodTipo") = tipoDir
										drTestata("CodStato") = CInt(Base.Enumerati.DocVendTestata_Stato.DaCompletare).ToString("D")
										drTestata("CodAspettoBeni") = CInt(Base.Enumerati.DocVendTestata_AspettoBeni.ASalve).ToString("D")
										drTestata("CodTipoPorto") = CInt(Base.Enumerati.DocVendTestata_Porto.Partenza).ToString("D")
										drTestata("CodTipoTrasporto") = CInt(Base.Enumerati.DocVendTestata_TipoTrasporto.Corriere).ToString("D")
										drTestata("DataTrasporto") = #1/1/1900#
										drTestata("CausaleTrasporto") = String.Empty
										drTestata("Numero") = NumDoc
										' The suffix comes from the sales point and depends on the
										' document type.
										Select Case tipoDir
											Case Base.Enumerati.DocVendTestata_Tipo.DDT
												drTestata("Suffisso") = PuntoVendita.DocVendSuffissoDDT
											Case Base.Enumerati.DocVendTestata_Tipo.FattAcc
												drTestata("Suffisso") = PuntoVendita.DocVendSuffissoFattAcc
										End Select
										drTestata("Data") = Data
										drTestata("DataConsegna") = #1/1/1900#
										drTestata("SubTotCostoAggPerc") = 0D
										drTestata("SubTotCostoAggVal") = 0D
										drTestata("SubTotScontoPerc") = 0D
										drTestata("SubTotScontoVal") = 0D
										drTestata("SpeseTrasportoVal") = 0D
										drTestata("SpeseTrasportoPerc") = 0D
										drTestata("SpeseTrasportoIVA") = 0D
										drTestata("Imponibile") = 0D
										drTestata("Imposta") = 0D
										drTestata("Acconto") = 0D
										drTestata("Peso") = 0D
										drTestata("NumColli") = 1
										drTestata("FLIsDocRif") = False
										drTestata("FLEsportato") = False
										drTestata("CodPagato") = 0S
										drTestata("ECommEsportato") = False
										drTestata("ECommIDOrdine") = -1
										drTestata("ECommIDCarrello") = -1
										drTestata("ECommTrackingCode") = String.Empty
										drTestata("Nota") = String.Empty

										_dsDocVend.Tables("DocVendTestata").Rows.Add(drTestata)
									End If

									CodLetturaTerm = strValues(4 + 1).Trim
									' Price is in hundredths and quantity in thousandths: "199"
									' and "1500" give 1.99 and 1.5.
									Prezzo = Decimal.Divide(Decimal.Parse(strValues(7 + 1 + 1).Trim), 100) 'Divido euro per 100  
									QtaVend = Decimal.Divide(Decimal.Parse(strValues(7).Trim), 1000)            'Quantita espressa * 1000

									' At least 11 fields are required; the description is then
									' read from index 10.
									If strValues.GetUpperBound(0) >= 10 Then
										DescrArtNotFound = strValues(7 + 1 + 1 + 1).Trim
									Else
										DescrArtNotFound = String.Empty
									End If

									' There is no supplier data here, so only the cash code is
									' tried and no supplier code is ever registered. A description
									' still lets InitAnagArt create a placeholder article.
									InitAnagArt(PuntoVendita.ID,
								IDFornitore:=-1,
								CodArtForn:=String.Empty,
								CodiceCassa:=CodLetturaTerm,
								DescrArtNotFound:=DescrArtNotFound)

									' Same neighbour-reporting as DocAcq; unmatched readings
									' produce no document row.
									If _Articolo.ID = -1 Then
										IsErrorArt = True
										If Not String.IsNullOrEmpty(CodLetturaTermError) Then
											AddRowToArtNotFoundDataTable(ArticoloError,
																		 CodLetturaTermError,
																		 QtaLetturaTermError,
																		 Nothing)
										End If
										AddRowToArtNotFoundDataTable(_Articolo,
																	 CodLetturaTerm,
																	 QtaVend,
																	 Nothing)
										ArticoloError.SetDefault()
										CodLetturaTermError = String.Empty
										QtaLetturaTermError = 0D
									Else
										If IsErrorArt Then
											AddRowToArtNotFoundDataTable(_Articolo,
																		 CodLetturaTerm,
																		 QtaVend,
																		 Nothing)
											IsErrorArt = False
										Else
											ArticoloError = _Articolo
											CodLetturaTermError = CodLetturaTerm
											QtaLetturaTermError = QtaVend
										End If

										drRigaNew = _dsDocVend.Tables("DocVendRighe").NewRow

										drRigaNew("IDDocVendTestata") = drTestata("IDDocVendTestata")
										drRigaNew("NumRiga") = ComputeDocVendNumRiga()
										drRigaNew("CodTipo") = CInt(Base.Enumerati.DocVendRiga_Tipo.Articolo).ToString("D")
										drRigaNew("IDArt") = _Articolo.ID
										drRigaNew("Descrizione") = _Articolo.Descrizione

										Select Case _Articolo.CodTipoVendArt
											Case Base.Enumerati.Articolo_TipoVend.APesoAPezzo
												drRigaNew("IDUnitaMisura") = IDUMKg
											Case Base.Enumerati.Articolo_TipoVend.APesoAPrezzo
												drRigaNew("IDUnitaMisura") = IDUMMt
											Case Base.Enumerati.Articolo_TipoVend.AMetro
												drRigaNew("IDUnitaMisura") = IDUMLt
											Case Else
												drRigaNew("IDUnitaMisura") = IDUMPz
										End Select

										Dim AliqIVA As Anag.AliquoteIVA.AliquotaIVA = AliquoteIVA.GetItem(_Articolo.IDAliquotaIVA)
										drRigaNew("CodAliquotaIVA") = AliqIVA.Codice
										drRigaNew("AliquotaIVA") = AliqIVA.Aliquota
										AliqIVA = Nothing

										drRigaNew("Prezzo") = Prezzo
										drRigaNew("ScontoVal") = 0D
										drRigaNew("ScontoPerc") = 0D
										drRigaNew("CostoAggVal") = 0D
										drRigaNew("CostoAggPerc") = 0D
										drRigaNew("PrezzoNetto") = Prezzo

										' Piece articles carry the reading in Quantita; every
										' other sale type carries it in QtaMisura, with Quantita
										' 0.
										If (_Articolo.CodTipoVendArt = Base.Enumerati.Articolo_TipoVend.APezzo) Then
											drRigaNew("Quantita") = QtaVend
											drRigaNew("QtaMisura") = 0D
										Else
											drRigaNew("Quantita") = 0
											drRigaNew("QtaMisura") = QtaVend
										End If
										' The price is VAT-inclusive. The gross amount is price
										' times quantity, MenoIVA extracts the net part rounded to
										' 2 decimals, and the tax is the remainder, so net plus
										' tax equals the gross amount exactly. Example: 1.99 × 1.5
										' gives a gross of 2.985, which is split into Imponibile
										' and Imposta.
										ImpRiga = Prezzo * QtaVend
										ImpRiga_I = Sydadex.Shared.MathFunctions.MenoIVA(ImpRiga, _Articolo.AliquotaIVA, 2)
										drRigaNew("Imponibile") = ImpRiga_I
										drRigaNew("Imposta") = ImpRiga - ImpRiga_I

										drRigaNew("IDScontrino") = -1
										drRigaNew("Nota") = String.Empty
										drRigaNew("IDDocVendTestataRif") = -1
										drRigaNew("NumRigaRif") = -1
										drRigaNew("TimeStampCol") = Nothing
										drRigaNew("CodArt") = _Articolo.Codice
										drRigaNew("CodTipoVendArt") = CInt(_Articolo.CodTipoVendArt).ToString("D")

										_dsDocVend.Tables("DocVendRighe").Rows.Add(drRigaNew)
									End If
								End If
							End If
						Loop
					End Using
				End Using

				' Header totals are summed from the rows inside SaveDocVend, so they are not kept
				' up to date while reading.
				SaveDocVend()

				Dim sevenZip As New Sydadex.Shared.SevenZipCompress
				sevenZip.BackupFile(FullFileName, True)
			End If
		End If
	End Sub

#End Region

#Region "DocTrasfMerci"
	''' <summary>
	''' Builds empty transfer tables the same way as the purchase and sales sets, with both table
	''' names passed to ItemList.
	''' </summary>
	Private Sub InitDocTrasfMerciDataset()
		Using DocTrasfMerciTestate As Doc.DocTrasfMerciTestate = New Doc.DocTrasfMerciTestate(_DBParams),
			  DocTrasfMerciRighe As Doc.DocTrasfMerciRighe = New Doc.DocTrasfMerciRighe(_DBParams)
			Dim dtDocTrasfMerciTestate As DataTable
			Dim dtDocTrasfMerciRighe As DataTable
			Dim Where As String

			Where = String.Format("{0} = -1", "IDDocTrasfMerciTestata")

			dtDocTrasfMerciTestate = DocTrasfMerciTestate.ItemList(Nothing, Where,
																   Nothing, Nothing, "DocTrasfMerciTestata")
			dtDocTrasfMerciRighe = DocTrasfMerciRighe.ItemList(Nothing, Where,
															   Nothing, Nothing, "DocTrasfMerciRighe")

			_dsDocTrasfMerci = New DataSet
			_dsDocTrasfMerci.Tables.Add(dtDocTrasfMerciTestate)
			_dsDocTrasfMerci.Tables.Add(dtDocTrasfMerciRighe)

			_dsDocTrasfMerci.Relations.Add("Testate-Righe",
										   _dsDocTrasfMerci.Tables("DocTrasfMerciTestata").Columns("IDDocTrasfMerciTestata"),
										   _dsDocTrasfMerci.Tables("DocTrasfMerciRighe").Columns("IDDocTrasfMerciTestata"))
		End Using
	End Sub

	''' <summary>
	''' Same temporary-key scheme: -2 first, then one below the lowest negative key.
	''' </summary>
	Private Function ComputeDocTrasfMerciTemporaryID() As Integer
		Dim retValue As Integer = -2
		Dim strColumnName As String = "IDDocTrasfMerciTestata"
		Dim expression As String = String.Format("MIN({0})", strColumnName)
		Dim filter As String = String.Format("{0} < 0", strColumnName)
		Dim dcValue As Object = _dsDocTrasfMerci.Tables("DocTrasfMerciTestata").Compute(expression, filter)

		If dcValue IsNot Nothing AndAlso Not IsDBNull(dcValue) Then
			retValue = CInt(dcValue) - 1
		End If

		Return retValue
	End Function

	''' <summary>
	''' Row numbers continue across all headers of the file.
	''' </summary>
	Private Function ComputeDocTrasfMerciNumRiga() As Integer
		Dim retValue As Integer = 1
		Dim dcValue As Object = _dsDocTrasfMerci.Tables("DocTrasfMerciRighe").Compute(String.Format("MAX({0})", "NumRiga"),
																					  String.Empty)

		If dcValue IsNot Nothing AndAlso Not IsDBNull(dcValue) Then
			retValue = CInt(dcValue) + 1
		End If

		Return retValue
	End Function

	''' <summary>
	''' Writes each transfer header as an add or an update, then replaces its stored rows with the
	''' related rows. The header totals were already set on the header rows during reading.
	''' </summary>
	Private Sub SaveDocTrasfMerci()
		Dim DocTrasfMerciRiga As Doc.DocTrasfMerciRighe.DocTrasfMerciRiga = Nothing

		Using DocTrasfMerciTestate As Doc.DocTrasfMerciTestate = New Doc.DocTrasfMerciTestate(_DBParams),
			  DocTrasfMerciRighe As Doc.DocTrasfMerciRighe = New Doc.DocTrasfMerciRighe(_DBParams)
			Dim dr As DataRow
			Dim DocTrasfMerciTestata As Doc.DocTrasfMerciTestate.DocTrasfMerciTestata

			For Each dr In _dsDocTrasfMerci.Tables("DocTrasfMerciTestata").Rows
				DocTrasfMerciTestata = DocTrasfMerciTestate.DataRow2Item(dr)
				If DocTrasfMerciTestata.ID = -1 Then
					DocTrasfMerciTestate.AddItem(DocTrasfMerciTestata)
				Else
					DocTrasfMerciTestate.UpdItem(DocTrasfMerciTestata)
				End If

				DocTrasfMerciRighe.ClearAllRows(DocTrasfMerciTestata.ID)
				Dim drRighe As DataRow()
				drRighe = dr.GetChildRows("Testate-Righe")
				For intCount As Integer = 0 To drRighe.Length - 1
					DocTrasfMerciRiga = Doc.DocTrasfMerciRighe.DataRow2Item(drRighe(intCount),
																			DocTrasfMerciTestata.ID)
					DocTrasfMerciRighe.AddItem(DocTrasfMerciRiga)
				Next
			Next
		End Using
	End Sub

	''' <summary>
	''' Imports a transfer file. Fields: source PV code in 0, destination PV code in 3, date in 4,
	''' number in 5, cash code in 6, quantity in 8 and cost in 10. Each header's Imponibile and
	''' Imposta are running sums of its rows.
	''' </summary>
	Public Sub DocTrasfMerci(ByVal FullFileName As String)
		If Not String.IsNullOrEmpty(FullFileName) Then
			If Not IO.Directory.Exists(IO.Path.GetDirectoryName(FullFileName)) Then
				IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(FullFileName))
			End If

			If IO.File.Exists(FullFileName) Then
				InitDocTrasfMerciDataset()

				Dim IDPVSorg As Integer
				Dim NumDoc As Integer
				Dim Data As Date
				Dim drHead As DataRow = Nothing
				Dim drValGross_T As Decimal
				Dim drValGross_R As Decimal

				Dim drRow As DataRow
				Dim rigaQta As Decimal
				Dim rigaPrz As Decimal
				Dim IDUMKg, IDUMLt, IDUMMt, IDUMPz As Integer
				Dim strLine As String
				Dim strValues As String()
				Dim ImpRiga As Decimal
				Dim ImpRiga_I As Decimal

				Using UnitaMisura As Anag.UnitaMisura = New Anag.UnitaMisura(_DBParams)
					IDUMKg = UnitaMisura.GetItemIDBySigla("KG")
					IDUMLt = UnitaMisura.GetItemIDBySigla("LT")
					IDUMMt = UnitaMisura.GetItemIDBySigla("MT")
					IDUMPz = UnitaMisura.GetItemIDBySigla("PZ")
				End Using

				' Also reset whenever a new header starts, so the totals belong to the current
				' header only.
				drValGross_T = 0D
				drValGross_R = 0D

				Using Punti As Anag.PuntiVendita = New Anag.PuntiVendita(_DBParams)
					Using sr As IO.StreamReader = New IO.StreamReader(FullFileName, System.Text.Encoding.ASCII)
						Do While True
							strLine = sr.ReadLine
							If strLine Is Nothing Then Exit Do

							If Not String.IsNullOrEmpty(strLine) Then
								strValues = strLine.Split("|"c)

								IDPVSorg = Punti.GetItemID(strValues(0).Trim)
								' The number is stored negated, as in DocVend.
								NumDoc = -1 * Integer.Parse(strValues(4 + 1).Trim)
								Data = Date.ParseExact(strValues(3 + 1).Trim, "yyyyMMdd",
													   System.Globalization.CultureInfo.InvariantCulture)

								' Compares only with the header built for the previous line. Lines
								' of one document must therefore be adjacent: the same document
								' split across the file produces two headers.
								If drHead Is Nothing OrElse
							CInt(drHead("IDPVSorg")) <> IDPVSorg OrElse
							CInt(drHead("Numero")) <> NumDoc OrElse
							Date.Compare(CDate(drHead("Data")), Data) <> 0 Then
									drHead = _dsDocTrasfMerci.Tables("DocTrasfMerciTestata").NewRow
									drHead("IDDocTrasfMerciTestata") = ComputeDocTrasfMerciTemporaryID()
									drHead("IDPVSorg") = IDPVSorg
									' The destination is resolved from field 3 once per header;
									' later lines of the same header do not change it.
									drHead("IDPVDest") = Punti.GetItemID(strValues(2 + 1).Trim)
									drHead("CodStato") = CInt(Base.Enumerati.DocTrasfMerciTestate_Stato.Pronto).ToString("D")        '30.04.2013 Richiesto di mettere lo stato a pronto  
									drHead("Numero") = NumDoc
									drHead("Suffisso") = String.Empty
									drHead("Data") = Data
									drHead("Imponibile") = 0D                       '07.06.2013 Richiesto di mettere imponibile e imposta a 0 
									drHead("Imposta") = 0D
									drHead("FLIsDocRif") = False
									drHead("FLEsportato") = False
									drHead("NumColli") = 1
									drHead("Nota") = String.Empty
									drValGross_T = 0D
									drValGross_R = 0D
									_dsDocTrasfMerci.Tables("DocTrasfMerciTestata").Rows.Add(drHead)
								End If

								_Articolo = _Articoli.GetItem(_ArtCodiciCassa.GetItemIDArt(strValues(5 + 1).Trim))

								' Quantity in ten-thousandths and cost in thousandths, both parsed
								' with the invariant culture: "25000" and "3333" give 2.5 and
								' 3.333.
								rigaQta = Decimal.Divide(Decimal.Parse(strValues(7 + 1).Trim,
																	   System.Globalization.NumberStyles.Any,
																	   System.Globalization.CultureInfo.InvariantCulture),
														 10000)
								rigaPrz = Decimal.Divide(Decimal.Parse(strValues(9 + 1).Trim,
																	   System.Globalization.NumberStyles.Any,
																	   System.Globalization.CultureInfo.InvariantCulture),
														 1000)

								drRow = _dsDocTrasfMerci.Tables("DocTrasfMerciRighe").NewRow

								drRow("IDDocTrasfMerciTestata") = drHead("IDDocTrasfMerciTestata")
								drRow("NumRiga") = ComputeDocTrasfMerciNumRiga()
								drRow("CodTipo") = CInt(Base.Enumerati.DocTrasfMerciRighe_Tipo.Articolo).ToString("D")
								drRow("IDArt") = _Articolo.ID
								drRow("CodArt") = _Articolo.Codice
								drRow("Descrizione") = _Articolo.Descrizione
								drRow("AliquotaIVA") = _Articolo.AliquotaIVA
								drRow("Costo") = rigaPrz
								drRow("Nota") = String.Empty
								'24.09.2012
								'Corretto assegnamento campi per quantita e unita di misura 
								Select Case _Articolo.CodTipoVendArt
									Case Base.Enumerati.Articolo_TipoVend.APesoAPezzo
										drRow("IDUnitaMisura") = IDUMKg
										drRow("Quantita") = 1
										drRow("QtaMisura") = rigaQta
									Case Base.Enumerati.Articolo_TipoVend.APesoAPrezzo
										drRow("IDUnitaMisura") = IDUMMt
										drRow("Quantita") = 1
										drRow("QtaMisura") = rigaQta
									Case Base.Enumerati.Articolo_TipoVend.AMetro
										drRow("IDUnitaMisura") = IDUMLt
										drRow("Quantita") = 1
										drRow("QtaMisura") = rigaQta
									Case Else    'A pezzo
										' Piece articles drop the fraction, so 2.7 becomes 2, and
										' the truncated quantity is also used for the amount
										' below.
										rigaQta = Math.Truncate(rigaQta)
										drRow("IDUnitaMisura") = IDUMPz
										drRow("Quantita") = rigaQta
										drRow("QtaMisura") = 0D
								End Select

								drRow("IDDocVendTestataRif") = -1L
								drRow("NumRigaRif") = -1

								'24.09.2012
								'Il calcolo deve sempre essere così.
								ImpRiga = Math.Round(rigaQta * rigaPrz, 2, MidpointRounding.AwayFromZero)
								ImpRiga_I = Math.Round(ImpRiga + (ImpRiga * _Articolo.AliquotaIVA / 100), 2, MidpointRounding.AwayFromZero)

								drValGross_T += ImpRiga
								drValGross_R += (ImpRiga_I - ImpRiga)

								_dsDocTrasfMerci.Tables("DocTrasfMerciRighe").Rows.Add(drRow)

								' Written after every row, so the header always holds the totals
								' of the rows read so far, and the last row leaves the final sums.
								drHead("Imponibile") = drValGross_T
								drHead("Imposta") = drValGross_R
							End If
						Loop
					End Using
				End Using

				' Saved only after the whole file has been read; the backup follows the save.
				SaveDocTrasfMerci()

				Dim sevenZip As New Sydadex.Shared.SevenZipCompress
				sevenZip.BackupFile(FullFileName, True)
			End If
		End If
	End Sub
#End Region

#Region "Inventario"

	''' <summary>
	''' Adds one reading to the inventory list whose ID is given. The error variables are locals
	''' initialized on each call, so the neighbour-reporting of the other imports does not carry
	''' over between readings here. A miss reports only itself, together with the description from
	''' the file, and a match never writes a report line.
	''' </summary>
	Private Sub AggiungiArticoloListaInventario(ByVal IDListaInv As Int64,
												ByVal CodLetturaTerm As String,
												ByVal QtaLetturaTerm As Decimal,
												ByVal DescrArtNotFound As String)
		Dim ArticoloError As Articoli.Articoli.Articolo = Nothing
		Dim CodLetturaTermError As String = String.Empty
		Dim QtaLetturaTermError As Decimal
		Dim IsErrorArt As Boolean = False

		Dim ArticoloRow As Articoli.Articoli.Articolo = Nothing
		Dim ArticoloListaRow As Doc.InventarioListaArticoli.InventarioListaArticolo = Nothing

		ArticoloRow.SetDefault()
		' Only the ID is resolved at first; the full article is loaded below, once it is known the
		' reading will be kept.
		ArticoloRow.ID = _ArtCodiciCassa.GetItemIDArt(CodLetturaTerm)

		' Leaves without an inventory line when the code is unknown and either creation is off or
		' there is no description to create the article from.
		If (ArticoloRow.ID = -1 AndAlso Not _CreaArtNonTrovati) OrElse
		   (ArticoloRow.ID = -1 AndAlso _CreaArtNonTrovati AndAlso String.IsNullOrEmpty(DescrArtNotFound)) Then

			IsErrorArt = True
			If Not String.IsNullOrEmpty(CodLetturaTermError) Then
				AddRowToArtNotFoundDataTable(ArticoloError,
											 CodLetturaTermError,
											 QtaLetturaTermError,
											 Nothing)
			End If

			AddRowToArtNotFoundDataTable(ArticoloRow,
										 CodLetturaTerm,
										 QtaLetturaTerm,
										 DescrArtNotFound)

			ArticoloError.SetDefault()
			CodLetturaTermError = String.Empty
			QtaLetturaTermError = 0D

			Exit Sub
		End If

		' Unknown code with creation on and a description: a placeholder article is made and the
		' reading is kept.
		If ArticoloRow.ID = -1 Then
			ArticoloRow = CreaArticoloNonTrovato(CodLetturaTerm,
												 DescrArtNotFound)
		Else
			ArticoloRow = _Articoli.GetItem(ArticoloRow.ID)
		End If

		If IsErrorArt Then
			AddRowToArtNotFoundDataTable(ArticoloRow,
										 CodLetturaTerm,
										 QtaLetturaTerm,
										 Nothing)
			IsErrorArt = False
		Else
			ArticoloError = ArticoloRow
			CodLetturaTermError = CodLetturaTerm
			QtaLetturaTermError = QtaLetturaTerm
		End If
		'***********

		ArticoloListaRow.SetDefault()
		ArticoloListaRow.IDListaInv = IDListaInv
		ArticoloListaRow.IDArt = ArticoloRow.ID
		ArticoloListaRow.CodCassa = CodLetturaTerm
		ArticoloListaRow.CodLetturaTerm = String.Empty
		' Pack data, unit, description and VAT are copied from the article at import time; the
		' reading itself goes to Quantita.
		ArticoloListaRow.QtaConf = ArticoloRow.QtaConf
		ArticoloListaRow.IDUnitaMisuraConf = ArticoloRow.IDUnitaMisuraConf
		ArticoloListaRow.Descrizione = ArticoloRow.Descrizione
		ArticoloListaRow.AliquotaIVA = ArticoloRow.AliquotaIVA
		ArticoloListaRow.Quantita = QtaLetturaTerm
		ArticoloListaRow.Nota = String.Empty

		' Requires _ArticoliListaInventario, which Inventario creates before reading and disposes
		' afterwards.
		_ArticoliListaInventario.AddItem(ArticoloListaRow)
	End Sub


	''' <summary>
	''' Imports inventory readings into lists attached to IDInventario; empty files are ignored.
	''' Fields: terminal code in 0, date in 3, list number in 4, cash code in 5, quantity in 7 and
	''' an optional description in 8.
	''' </summary>
	Public Sub Inventario(ByVal FullFileName As String, ByVal IDInventario As Int64)
		If Not String.IsNullOrEmpty(FullFileName) Then
			If Not IO.Directory.Exists(IO.Path.GetDirectoryName(FullFileName)) Then
				IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(FullFileName))
			End If

			If IO.File.Exists(FullFileName) AndAlso
		   Not Microsoft.VisualBasic.FileIO.FileSystem.GetFileInfo(FullFileName).Length = 0 Then
				' Per-call repository used by AggiungiArticoloListaInventario; it is disposed and
				' cleared at the end of a run that completes.
				_ArticoliListaInventario = New Doc.InventarioListaArticoli(_DBParams)

				Dim strOldKey As String = Nothing
				Dim strKey As String
				Dim CodLetturaTermProgr As String

				Using ListeInv As Doc.InventarioListe = New Doc.InventarioListe(_DBParams)
					Dim ListaInvRow As Doc.InventarioListe.InventarioLista = Nothing

					Dim strLine As String
					Dim valori As String()

					Dim strCodLetturaTerm As String

					Dim QtaLetturaTermProgr As Decimal

					Using sr As IO.StreamReader = New IO.StreamReader(FullFileName, System.Text.Encoding.ASCII)
						Do While True
							strLine = sr.ReadLine
							If strLine Is Nothing Then Exit Do

							If Not String.IsNullOrEmpty(strLine) Then
								valori = strLine.Split("|"c)

								' List key: terminal code, then the list number padded to three
								' digits, then the raw date text. Terminal T1 with list "7" gives
								' T1007 followed by the date; the padding makes "7" and "07" give
								' the same key.
								strKey = String.Concat(valori(0).Trim, valori(4).Trim.PadLeft(3, "0"c), valori(3).Trim)
								' A new list is stored whenever the key differs from the previous
								' line's key. A list split into non-adjacent blocks is therefore
								' stored twice with the same Codice.
								If String.IsNullOrEmpty(strOldKey) OrElse strOldKey <> strKey Then
									ListaInvRow.SetDefault()
									ListaInvRow.Codice = strKey
									' The description combines the terminal, the list number as
									' read and the date reformatted to dd/MM/yyyy.
									ListaInvRow.Descrizione = String.Format("Lista Terminale {0} numero {1} del {2}",
																			valori(0).Trim, valori(4).Trim,
																			Date.ParseExact(valori(3).Trim, "yyyyMMdd",
																							System.Globalization.CultureInfo.InvariantCulture).ToString("dd/MM/yyyy"))
									ListaInvRow.IDInventario = IDInventario

									ListeInv.AddItem(ListaInvRow)

									strOldKey = strKey
								End If

								strCodLetturaTerm = valori(1 + 4).Trim

								' Quantity in thousandths, parsed with the invariant culture:
								' "2500" gives 2.5.
								QtaLetturaTermProgr = Decimal.Divide(Decimal.Parse(valori(3 + 4).Trim, System.Globalization.CultureInfo.InvariantCulture), 1000)

								' Field 8 is optional; despite its variable name it is passed on
								' as the description for a placeholder article.
								If valori.GetUpperBound(0) >= 8 Then
									CodLetturaTermProgr = valori(4 + 4).Trim
								Else
									CodLetturaTermProgr = String.Empty
								End If

								' Passes ListaInvRow.ID as it stands after the AddItem above.
								AggiungiArticoloListaInventario(ListaInvRow.ID,
																strCodLetturaTerm,
																QtaLetturaTermProgr,
																CodLetturaTermProgr)
							End If
						Loop
					End Using
				End Using

				_ArticoliListaInventario.Dispose()
				_ArticoliListaInventario = Nothing

				Dim sevenZip As New Sydadex.Shared.SevenZipCompress
				sevenZip.BackupFile(FullFileName, True)
			End If
		End If
	End Sub
#End Region

#Region "Scarti"
	''' <summary>
	''' Imports waste and breakage readings as purchase adjustment documents of type Carico_Ajust
	''' with number '-1'; empty files are ignored. Fields: PV code in 0, date in 3, cash code in 5
	''' and quantity in 7, in thousandths. Each matched reading becomes a row costed at the
	''' article's last purchase price. Unmatched readings go to the report with the same neighbour
	''' logic as DocAcq.
	''' </summary>
	Public Sub ScartiRotture(ByVal FullFileName As String)
		If Not String.IsNullOrEmpty(FullFileName) Then
			If Not IO.Directory.Exists(IO.Path.GetDirectoryName(FullFileName)) Then
				IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(FullFileName))
			End If

			If IO.File.Exists(FullFileName) AndAlso
		   Not Microsoft.VisualBasic.FileIO.FileSystem.GetFileInfo(FullFileName).Length = 0 Then
				Dim strLine As String
				Dim valori As String()
				Dim CodLetturaTerm As String
				Dim QtaLetturaTermProgr As Decimal
				Dim IsErrorArt As Boolean = False
				Dim CodLetturaTermError As String = String.Empty
				Dim QtaLetturaTermError As Decimal = 0D
				Dim ArticoloError As Articoli.Articoli.Articolo = Nothing
				Dim IDPV As Integer
				Dim Data As Date
				Dim drTestate As DataRow = Nothing
				Dim strWhere As String
				Dim drValues As DataRow()
				Dim drRighe As DataRow
				Dim PrezzoScarico As Decimal

				_ArticoliListaInventario = New Doc.InventarioListaArticoli(_DBParams)

				' Rebuilds the shared purchase DataSet, so SaveDocAcq writes only these
				' adjustments.
				InitDocAcqDataset()

				Using Punti As Anag.PuntiVendita = New Anag.PuntiVendita(_DBParams),
					  DocAcqTestate As Doc.DocAcqTestate = New Doc.DocAcqTestate(_DBParams)
					Using sr As IO.StreamReader = New IO.StreamReader(FullFileName, System.Text.Encoding.ASCII)
						Do While True
							strLine = sr.ReadLine
							If strLine Is Nothing Then Exit Do

							If Not String.IsNullOrEmpty(strLine) Then
								valori = strLine.Split("|"c)

								IDPV = Punti.GetItemID(valori(0).Trim)

								Data = Date.ParseExact(valori(3).Trim, "yyyyMMdd",
													   System.Globalization.CultureInfo.InvariantCulture)

								' The header filter has no PV, so readings from different sales
								' points on the same date join one header, which keeps the IDPV of
								' the first such line.
								strWhere = String.Concat("CodTipo", " = ", CInt(Base.Enumerati.DocAcqTestata_Tipo.Carico_Ajust).ToString("D"), " And ",
									"Data", " = ", Data.ToString("#MM/dd/yyyy#"), " And ",
									"Numero", " = '-1'")

								drValues = _dsDocAcq.Tables("DocAcqTestata").Select(strWhere)
								If drValues.Length = 0 Then
									drTestate = _dsDocAcq.Tables("DocAcqTestata").NewRow
								Else
									drTestate = drValues(0)
								End If

								If drTestate.RowState = DataRowState.Detached Then
									drTestate("IDDocAcqTestata") = ComputeDocAcqTemporaryID()
									drTestate("IDPV") = IDPV
									drTestate("FLMultiForn") = False
									drTestate("IDFornitore") = -1
									drTestate("CodIDMercato") = String.Empty
									drTestate("CodStato") = CInt(Base.Enumerati.DocAcqTestata_Stato.DaCompletare).ToString("D")
									drTestate("Numero") = "-1"
									drTestate("CodTipo") = CInt(Base.Enumerati.DocAcqTestata_Tipo.Carico_Ajust).ToString("D")
									drTestate("Data") = Data
									drTestate("DataMov") = Data
									drTestate("SubTotCostoAggPerc") = 0D
									drTestate("SubTotCostoAggVal") = 0D
									drTestate("SubTotScontoPerc") = 0D
									drTestate("SubTotScontoVal") = 0D
									drTestate("SpeseTrasportoPerc") = 0D
									drTestate("SpeseTrasportoVal") = 0D
									drTestate("SpeseTrasportoIVA") = 0D
									drTestate("DataTrasmissione") = #1/1/1900#
									drTestate("Nota") = String.Empty
									drTestate("TimeStampCol") = Nothing

									_dsDocAcq.Tables("DocAcqTestata").Rows.Add(drTestate)
								End If

								CodLetturaTerm = valori(5).Trim

								' "2500" gives 2.5.
								QtaLetturaTermProgr = Decimal.Divide(Decimal.Parse(valori(7).Trim), 1000)         'Quantita espressa * 1000

								' Resolved directly by cash code, without InitAnagArt, so no codes
								' are registered and no placeholder is created.
								_Articolo.SetDefault()
								_Articolo.ID = _ArtCodiciCassa.GetItemIDArt(CodLetturaTerm)
								If _Articolo.ID <> -1 Then
									_Articolo = _Articoli.GetItem(_Articolo.ID)
								End If

								If _Articolo.ID = -1 Then
									IsErrorArt = True
									If Not String.IsNullOrEmpty(CodLetturaTermError) Then
										AddRowToArtNotFoundDataTable(ArticoloError,
																	 CodLetturaTermError,
																	 QtaLetturaTermError,
																	 Nothing)
									End If
									AddRowToArtNotFoundDataTable(_Articolo,
																 CodLetturaTerm,
																 QtaLetturaTermProgr,
																 Nothing)
									ArticoloError.SetDefault()
									CodLetturaTermError = String.Empty
									QtaLetturaTermError = 0D
								Else
									If IsErrorArt Then
										AddRowToArtNotFoundDataTable(_Articolo,
																	 CodLetturaTerm,
																	 QtaLetturaTermProgr,
																	 Nothing)
										IsErrorArt = False
									Else
										ArticoloError = _Articolo
										CodLetturaTermError = CodLetturaTerm
										QtaLetturaTermError = QtaLetturaTermProgr
									End If
									'***********

									PrezzoScarico = _ArticoloPrezziVendCluster.GetUltimoPrezzoAcq(IDPV, _Articolo.ID, Data)

									drRighe = _dsDocAcq.Tables("DocAcqRighe").NewRow

									drRighe("IDDocAcqTestata") = drTestate("IDDocAcqTestata")
									drRighe("NumRiga") = ComputeDocAcqNumRiga()
									drRighe("CodTipo") = CInt(Base.Enumerati.DocAcqRiga_Tipo.Articolo).ToString("D")
									drRighe("IDArt") = _Articolo.ID
									drRighe("IDFornitore") = -1
									drRighe("IDDeposito") = -1
									drRighe("CodArtForn") = String.Empty
									drRighe("CodVendita") = CodLetturaTerm
									drRighe("CodLetturaTerm") = String.Empty
									drRighe("QtaConf") = _Articolo.QtaConf
									drRighe("Descrizione") = _Articolo.Descrizione
									drRighe("DescrArtForn") = String.Empty
									drRighe("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf
									' PezziCartone comes from _ArticoloForn as the last
									' InitAnagArt call left it, since this import never resolves
									' supplier data.
									drRighe("PezziCartone") = _ArticoloForn.PezziCartone
									drRighe("AliquotaIVA") = _Articolo.AliquotaIVA
									drRighe("FLOrdinabile") = True
									drRighe("FLOrdDeposito") = False
									drRighe("CodOmaggio") = CInt(Base.Enumerati.DocAcqRiga_TipoOmaggio.Normale).ToString("D")
									drRighe("CodTipoListino") = CInt(Base.Enumerati.DocAcqRiga_TipoPrezzo.Standard).ToString("D")
									' The last purchase price for this sales point, article and
									' date is used as both the net and the gross cost.
									drRighe("CostoNettoSconti") = PrezzoScarico
									drRighe("CostoAggVal") = 0D
									drRighe("CostoAggPerc") = 0D
									drRighe("ScontoVal") = 0D
									drRighe("ScontoPerc") = String.Empty
									drRighe("Costo") = PrezzoScarico
									' Piece articles carry the reading in Quantita; other sale
									' types carry it in QtaMisura with Quantita 1, the same split
									' used for transfers.
									If _Articolo.CodTipoVendArt = Base.Enumerati.Articolo_TipoVend.APezzo Then
										drRighe("IDUnitaMisuraAcq") = 1                   'PEZZO
										drRighe("Quantita") = QtaLetturaTermProgr
										drRighe("QtaMisura") = 0D
									Else
										Select Case _Articolo.CodTipoVendArt
											Case Base.Enumerati.Articolo_TipoVend.APesoAPezzo
												drRighe("IDUnitaMisuraAcq") = 4          'LITRO
											Case Base.Enumerati.Articolo_TipoVend.APesoAPrezzo
												drRighe("IDUnitaMisuraAcq") = 7          'METRO
											Case Base.Enumerati.Articolo_TipoVend.AMetro
												drRighe("IDUnitaMisuraAcq") = 5          'METRO
										End Select
										drRighe("Quantita") = 1D
										drRighe("QtaMisura") = QtaLetturaTermProgr
									End If
									drRighe("FLEsportato") = False
									drRighe("Nota") = String.Empty
									drRighe("InfoExport") = String.Empty
									drRighe("TimeStampCol") = Nothing

									_dsDocAcq.Tables("DocAcqRighe").Rows.Add(drRighe)
								End If
							End If
						Loop
					End Using
				End Using

				' Written through the same path as purchases, so each adjustment header is added
				' or updated like any other purchase header.
				SaveDocAcq()

				Dim sevenZip As New Sydadex.Shared.SevenZipCompress
				sevenZip.BackupFile(FullFileName, True)
			End If
		End If
	End Sub

#End Region

	''' <summary>
	''' Queues labels for terminal readings. Fields: code in 0, count in 1, an optional description
	''' in 2 used to create an article, optional shelf text in 3, and label type in 4, where "1"
	''' means a product label and anything else a shelf label. Unlike the other imports, it neither
	''' creates the folder nor checks for an empty file, and it reads with StreamReader's default
	''' encoding.
	''' </summary>
	Public Sub Etichette(ByVal FullFileName As String)
		If IO.File.Exists(FullFileName) Then

			'Apre la routine settando i dati necessari per la gestione delle anomalie.
			Dim ArticoloError As Articoli.Articoli.Articolo = Nothing
			Dim CodLetturaTermError As String = String.Empty
			Dim QtaLetturaTermError As Decimal = 0D
			Dim IsErrorArt As Boolean = False

			Dim ArticoloRow As Articoli.Articoli.Articolo = Nothing
			Dim strCodLetturaTerm As String
			Dim QtaLetturaTermProgr As Int32
			Dim strDescrArtNotFound As String

			Using Articoli As Articoli.Articoli = New Articoli.Articoli(_DBParams),
				  ArticoliCodCassa As Articoli.ArtCodiciCassa = New Articoli.ArtCodiciCassa(_DBParams),
				  EtichetteDaStampare As Articoli.ArtEtichetteCodaStampa = New Articoli.ArtEtichetteCodaStampa(_DBParams)

				Dim strLine As String
				Dim valori As String()

				Using sr As IO.StreamReader = New IO.StreamReader(FullFileName)
					Do While True
						strLine = sr.ReadLine
						If strLine Is Nothing Then Exit Do

						If Not strLine.Trim.Equals(String.Empty) Then
							valori = strLine.Split("|"c)
							' Lines with fewer than two fields are ignored without a report line.
							If valori.Length >= 2 Then
								strCodLetturaTerm = valori(0).Trim
								' The count must parse as an integer; anything else throws and
								' stops the import before the backup.
								QtaLetturaTermProgr = Int32.Parse(valori(1).Trim)
								If valori.GetUpperBound(0) >= 2 Then
									strDescrArtNotFound = valori(2).Trim
								Else
									strDescrArtNotFound = String.Empty
								End If

								ArticoloRow.SetDefault()
								ArticoloRow.ID = ArticoliCodCassa.GetItemIDArt(strCodLetturaTerm)

								If ArticoloRow.ID = -1 Then
									If _CreaArtNonTrovati AndAlso
									  Not String.IsNullOrEmpty(strDescrArtNotFound) Then
										' An article created here gets no label in this pass and
										' no report line. Creation goes through the class-level
										' repositories, while the lookups in this method use the
										' local ones opened above.
										CreaArticoloNonTrovato(strCodLetturaTerm,
															   strDescrArtNotFound)
									Else
										IsErrorArt = True
										If Not String.IsNullOrEmpty(CodLetturaTermError) Then
											AddRowToArtNotFoundDataTable(ArticoloError,
																		 CodLetturaTermError,
																		 QtaLetturaTermError,
																		 Nothing)
										End If

										AddRowToArtNotFoundDataTable(ArticoloRow,
																	 strCodLetturaTerm,
																	 QtaLetturaTermProgr,
																	 strDescrArtNotFound)

										ArticoloError.SetDefault()
										CodLetturaTermError = String.Empty
										QtaLetturaTermError = 0D
									End If
								Else
									' Matched articles pass through the same neighbour-reporting
									' as DocAcq before the label is queued.
									ArticoloRow = Articoli.GetItem(ArticoloRow.ID)

									If IsErrorArt Then
										AddRowToArtNotFoundDataTable(ArticoloRow,
																	 strCodLetturaTerm,
																	 QtaLetturaTermProgr,
																	 Nothing)
										IsErrorArt = False
									Else
										ArticoloError = ArticoloRow
										CodLetturaTermError = strCodLetturaTerm
										QtaLetturaTermError = QtaLetturaTermProgr
									End If

									'***Stampiamo l'etichetta
									Sydadex.Shared.Log.WriteLog(Sydadex.Shared.Log.LevelType.Verbose,
											Sydadex.Shared.Log.LoggerType.File,
											String.Concat("Accodata etichetta articolo ", Chr(39), ArticoloRow.Codice, Chr(39), " da flusso terminale."),
											Nothing,
											Nothing)

									' Field 3 replaces the description read earlier and is passed
									' as the shelf label text.
									If valori.Length >= 4 Then
										strDescrArtNotFound = valori(3).Trim
									Else
										strDescrArtNotFound = String.Empty
									End If

									' A missing field 4 counts as a shelf label; both calls parse
									' the count again from field 1.
									Dim tipoEtichetta As String = If(valori.Length >= 5, valori(4), String.Empty).ToString.Trim
									If tipoEtichetta = "1" Then
										'Etichetta prodotto
										EtichetteDaStampare.SetFlagEtichettaProdotto(ArticoloRow.ID, Int32.Parse(valori(1)))
									Else
										'Etichetta a scaffale
										EtichetteDaStampare.SetFlagEtichettaScaffale(ArticoloRow.ID,
																					 Int32.Parse(valori(1)),
																					 False,
																					 False,
																					 False,
																					 False,
																					 False,
																					 False,
																					 True,
																					 strDescrArtNotFound,
																					 False)
									End If
								End If
							End If
						End If
					Loop
				End Using
			End Using

			Dim sevenZip As New Sydadex.Shared.SevenZipCompress
			sevenZip.BackupFile(FullFileName, True)
		End If
	End Sub

	''' <summary>
	''' Applies price changes read from terminals. For each matched article, it sets the state and
	''' stores the new price for the sales point's price cluster together with its net part. It then
	''' queues a shelf label flagged with the direction of the change.
	''' </summary>
	Public Sub VarPrz(ByVal FullFileName As String)
		'Apre la routine settando i dati necessari per la gestione delle anomalie.
		Dim ArticoloError As Articoli.Articoli.Articolo = Nothing
		Dim CodLetturaTermError As String = String.Empty
		Dim QtaLetturaTermError As Decimal = 0D
		Dim IsErrorArt As Boolean = False

		' A missing folder is created, and the call then ends because the file cannot be there
		' yet.
		If Not IO.Directory.Exists(IO.Path.GetDirectoryName(FullFileName)) Then
			IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(FullFileName))
		End If

		If IO.File.Exists(FullFileName) AndAlso
	   Not Microsoft.VisualBasic.FileIO.FileSystem.GetFileInfo(FullFileName).Length = 0 Then
			Dim PuntoVendita As Anag.PuntiVendita.PuntoVendita = Nothing
			Dim Articolo As Articoli.Articoli.Articolo = Nothing
			Dim PrezzoVend As Articoli.ArtPrezziVendCluster.ArtPrezzoVendCluster = Nothing

			PuntoVendita.SetDefault()

			Dim strCodLetturaTerm As String
			Dim Prezzo As Decimal

			Using Punti As Anag.PuntiVendita = New Anag.PuntiVendita(_DBParams),
			  Articoli As Articoli.Articoli = New Articoli.Articoli(_DBParams),
			  ArticoliCodCassa As Articoli.ArtCodiciCassa = New Articoli.ArtCodiciCassa(_DBParams),
			  ArticoliPrezzi As Articoli.ArtPrezziVendCluster = New Articoli.ArtPrezziVendCluster(_DBParams),
			  EtichetteDaStampare As Articoli.ArtEtichetteCodaStampa = New Articoli.ArtEtichetteCodaStampa(_DBParams)

				Dim strLine As String
				Dim valori As String()

				Using sr As IO.StreamReader = New IO.StreamReader(FullFileName)
					Do While True
						strLine = sr.ReadLine
						If strLine Is Nothing Then Exit Do

						If Not strLine.Trim.Equals(String.Empty) Then
							valori = strLine.Split("|"c)

							' Only lines with exactly three fields are used (PV code, cash code,
							' VAT-inclusive price in hundredths); other lines are skipped without
							' a report line.
							If valori.Length.Equals(3) Then
								' The sales point is reloaded only when its code differs from the
								' previous line's, so a run of lines for one point needs a single
								' lookup.
								If String.IsNullOrEmpty(PuntoVendita.Codice) OrElse
							   PuntoVendita.Codice <> valori(0).Trim Then
									PuntoVendita = Punti.GetItem(Punti.GetItemID(valori(0).Trim))
								End If
								strCodLetturaTerm = valori(1).Trim
								' "249" gives 2.49.
								Prezzo = Decimal.Divide(Decimal.Parse(valori(2).Trim), 100)

								Articolo.SetDefault()
								Articolo.ID = ArticoliCodCassa.GetItemIDArt(strCodLetturaTerm)

								If Articolo.ID = -1 Then
									IsErrorArt = True
									If Not String.IsNullOrEmpty(CodLetturaTermError) Then
										AddRowToArtNotFoundDataTable(ArticoloError,
																	 CodLetturaTermError,
																	 QtaLetturaTermError,
																	 Nothing)
									End If
									' Here the report's Quantita column receives the price.
									AddRowToArtNotFoundDataTable(Articolo,
																 strCodLetturaTerm,
																 Prezzo,
																 Nothing)
									ArticoloError.SetDefault()
									CodLetturaTermError = String.Empty
									QtaLetturaTermError = 0D
								Else
									Articolo = Articoli.GetItem(Articolo.ID)
									If IsErrorArt Then
										AddRowToArtNotFoundDataTable(Articolo,
																	 strCodLetturaTerm,
																	 Prezzo,
																	 Nothing)
										IsErrorArt = False
									Else
										ArticoloError = Articolo
										CodLetturaTermError = strCodLetturaTerm
										QtaLetturaTermError = Prezzo
									End If

									'Lo imposto come pronto perché arriva variazione prezzo dal terminale
									Articolo.CodStato = 1
									Articoli.UpdItem(Articolo)

									'Applicazione dei prezzi
									PrezzoVend = ArticoliPrezzi.GetItem(Articolo.ID, PuntoVendita.IDClusterPrezzi)
									' Both flags compare the stored price with the new one before
									' it is overwritten, and they are passed to the shelf label
									' below.
									Dim FLPVAumentato As Boolean = (PrezzoVend.PrezzoVendIvato > Prezzo)
									Dim FLPVDiminuito As Boolean = (PrezzoVend.PrezzoVendIvato < Prezzo)

									PrezzoVend.PrezzoVendIvato = Prezzo
									' The net price is derived from the new VAT-inclusive price
									' with the article's rate, rounded to 2 decimals.
									PrezzoVend.PrezzoVend = Sydadex.Shared.MathFunctions.MenoIVA(Prezzo, Articolo.AliquotaIVA, 2)
									' Stored through AddItem on the record just read for this
									' article and cluster.
									ArticoliPrezzi.AddItem(PrezzoVend)

									'Quando Punti modifica il prezzi a uno o più articoli, devono stampare etichette degli stessi articoli.
									'È importante che nella stampa del Bollino che varia Prezzo venga messa la dicitura BOLLINO SCORTA. (vedi modif colonna dicitura a scaffale )
									EtichetteDaStampare.SetFlagEtichettaScaffale(Articolo.ID,
														 0,
														 False,
														 False,
														 False,
														 False,
														 FLPVAumentato,
														 FLPVDiminuito,
														 False,
														 Nothing,
														 False)
								End If
							End If
						End If
					Loop
				End Using
			End Using

			Dim sevenZip As New Sydadex.Shared.SevenZipCompress
			sevenZip.BackupFile(FullFileName, True)
		End If
	End Sub

#Region "IDisposable"

	' To detect redundant calls
	Private disposedValue As Boolean

	''' <summary>
	''' Opens the repositories used across imports and resolves, once, the default VAT rate, unit
	''' and cash department and the PZ, CT and ST unit IDs; the ReadOnly fields can only be assigned
	''' here. The report table is created last, so ArtNotFound is usable right after construction.
	''' </summary>
	Public Sub New(ByVal DBParams As DB.SqlServer.MSSqlServer.DBParams)
		_DBParams = DBParams

		_Articoli = New Articoli.Articoli(_DBParams)
		_ArtCodiciCassa = New Articoli.ArtCodiciCassa(_DBParams)
		_ArticoliForn = New Articoli.ArticoliForn(_DBParams)
		_ArticoliFornPV = New Articoli.ArticoliFornPV(_DBParams)
		_ArticoloPrezziVendCluster = New Articoli.ArtPrezziVendCluster(_DBParams)

		Using UnitaMisura As Anag.UnitaMisura = New Anag.UnitaMisura(_DBParams)
			_intIDUnitaMisuraConfDefault = UnitaMisura.GetDefaultItemID
			_intIDUMPezzi = UnitaMisura.GetItemIDBySigla("PZ")
			_intIDUMCartoni = UnitaMisura.GetItemIDBySigla("CT")
			_intIDUMStecche = UnitaMisura.GetItemIDBySigla("ST")
		End Using

		Using AliquoteIVA As Anag.AliquoteIVA = New Anag.AliquoteIVA(_DBParams)
			_intIDAliquotaIVADefault = AliquoteIVA.GetDefaultItemID
		End Using

		Using RepartiCassa As Anag.RepartiCassa = New Anag.RepartiCassa(_DBParams)
			_intIDRepCassaDefault = RepartiCassa.GetDefaultItemID
		End Using

		InitArtNotFoundDataTable()
	End Sub

	' IDisposable
	Protected Overridable Sub Dispose(disposing As Boolean)
		' Releases the five repositories opened in the constructor, only on the first call; later
		' calls do nothing.
		If Not disposedValue Then
			If disposing Then
				If _Articoli IsNot Nothing Then
					_Articoli.Dispose()
					_Articoli = Nothing
				End If

				If _ArtCodiciCassa IsNot Nothing Then
					_ArtCodiciCassa.Dispose()
					_ArtCodiciCassa = Nothing
				End If

				If _ArticoliForn IsNot Nothing Then
					_ArticoliForn.Dispose()
					_ArticoliForn = Nothing
				End If

				If _ArticoliFornPV IsNot Nothing Then
					_ArticoliFornPV.Dispose()
					_ArticoliFornPV = Nothing
				End If

				If _ArticoloPrezziVendCluster IsNot Nothing Then
					_ArticoloPrezziVendCluster.Dispose()
					_ArticoloPrezziVendCluster = Nothing
				End If
			End If
		End If
		' Set even when disposing is False, so a later Dispose(True) skips the repositories.
		disposedValue = True
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region
End Class
