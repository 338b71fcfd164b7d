' For each ID whose FLMagEsterno is 0, Execute resolves a notification folder from configuration
' and runs four importers over it in a fixed order, all reading the shared field
' _strPathNotifiche. Each importer parses matching XML files and looks up a document ID through
' DocVendTestate. A positive ID updates DocVendTestate. A negative ID updates DocRifatTestate with
' its absolute value. Zero leaves the file in the folder to be retried on a later run. Files whose
' flag stays set are moved, with overwrite, into the "Notifiche" subfolder of the configured
' archive path. Any exception is logged and leaves that file in place, and the loop goes on with
' the next file.
Imports System.IO
Imports System.Xml
Imports Sydadex.Shared
Imports FatturaElettronica.Common
Imports FatturaElettronica.Extensions
Imports Sydadex.DB.SqlServer

Public Class FatturaPA_Note_Import

	''' <summary>
	''' Connection settings shared by the configuration reader and every document object opened by
	''' the importers.
	''' </summary>
	Private ReadOnly _DBParams As MSSqlServer.DBParams
	Private _Configurazioni As Settings.Configurazioni

	''' <summary>
	''' Set by Execute for each ID before the importers run; each of the four methods reads its
	''' files from here.
	''' </summary>
	Private _strPathNotifiche As String

	Public Sub Execute()
		'PUNTI VENDITA
		Using oPV As New Anag.PuntiVendita(_DBParams)
			For Each idPV As Integer In oPV.GetItemIDs("FLMagEsterno" & " = 0")
				' The template is read again on every pass because the next line overwrites the
				' field; reusing the replaced value would leave no placeholder for the second ID.
				_strPathNotifiche = _Configurazioni.GetValString(Settings.Configurazioni.TipoConf.PathFatturaPA, Settings.PVConfig.PathFatture)
				' The whole path is lowercased before the replace, so the "<piva>" placeholder
				' matches in any case, and the rest of the path ends up lowercase too.
				_strPathNotifiche = _strPathNotifiche.ToLower.Replace("<piva>", oPV.GetItem(idPV).PartitaIVA)

				If Not Directory.Exists(_strPathNotifiche) Then
					Directory.CreateDirectory(_strPathNotifiche)
				End If

				' The order matters only in that this method runs first: its "IT*.xml" pattern
				' also matches notification names, which are skipped here by the underscore count
				' and left for the three methods that follow.
				NoteRicezionePortale()
				NoteScarto()
				RicevuteConsegna()
				MancataConsegna()
			Next
		End Using
	End Sub

	''' <summary>
	''' Reads plain or signed invoice files and stores the header's ProgressivoInvio on every
	''' document found for each invoice body.
	''' </summary>
	Private Sub NoteRicezionePortale()
		Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File, "Inizio Importazione Note Ricezione")

		Dim strArchivioXml As String

		' Every importer archives into the same "Notifiche" subfolder, so a file with the same
		' name from another ID overwrites an earlier one.
		strArchivioXml = Path.Combine(_Configurazioni.GetValString(Settings.Configurazioni.TipoConf.PathFatturaPA, Settings.FatturaPAConfig.Archivio), "Notifiche")
		If Not Directory.Exists(strArchivioXml) Then
			Directory.CreateDirectory(strArchivioXml)
		End If

		Dim files = FileIO.FileSystem.GetFiles(_strPathNotifiche, FileIO.SearchOption.SearchTopLevelOnly, "IT*.xml.p7m", "IT*.xml")
		Dim fout As FatturaElettronica.Ordinaria.FatturaOrdinaria

		If files.Count > 0 Then
			' Created only when there are files, then reused to read each file in turn.
			fout = FatturaElettronica.Ordinaria.FatturaOrdinaria.CreateInstance(FatturaElettronica.Defaults.Instance.Privati)

			Dim progInvio As String
			Dim numFatt As Long
			Dim alpFatt As String
			Dim dataFatt As Date
			Dim idFatt As Long
			Dim IDFiscaleIVA, CodiceFiscale As String

			Using oDocV As New Doc.DocVendTestate(_DBParams)
				Using oDocR As New Doc.DocRifatTestate(_DBParams)
					For Each fileInput As String In files
						Dim flOK As Boolean = True

						Try
							' Only names with exactly one underscore are processed. For example,
							' "IT123_00001.xml" splits into 2 parts, while
							' "IT123_00001_NS_001.xml" splits into 4 and is neither read nor
							' moved.
							If Path.GetFileNameWithoutExtension(fileInput).Split("_"c).Length.Equals(2) Then
								' For "x.xml.p7m", GetExtension returns ".p7m", so the signed
								' reader is used.
								Select Case Path.GetExtension(fileInput).ToUpper
									Case ".XML"
										fout.ReadXml(fileInput)

									Case ".P7M"
										fout.ReadXmlSigned(fileInput, False)
								End Select

								'Partita IVA
								IDFiscaleIVA = CType(fout.FatturaElettronicaHeader.CedentePrestatore.DatiAnagrafici, DatiAnagrafici).IdFiscaleIVA.IdCodice
								' A missing CodiceFiscale is passed to the lookup as an empty
								' string.
								If CType(fout.FatturaElettronicaHeader.CedentePrestatore.DatiAnagrafici, DatiAnagrafici).CodiceFiscale Is Nothing Then
									CodiceFiscale = String.Empty
								Else
									CodiceFiscale = CType(fout.FatturaElettronicaHeader.CedentePrestatore.DatiAnagrafici, DatiAnagrafici).CodiceFiscale
								End If

								'---------------------------------------------------------------------------
								'CICLO SULLE SINGOLE FATTURE
								'---------------------------------------------------------------------------
								For Each oFattura As FatturaElettronica.Ordinaria.FatturaElettronicaBody.FatturaElettronicaBody In fout.FatturaElettronicaBody
									'FATTURA N. 
									If oFattura.DatiGenerali.DatiGeneraliDocumento.Numero.IndexOf("/") = -1 Then
										' "123" gives 123 with no suffix, and "123/A" gives 123
										' and "A". Only the first two parts are used, so "12/A/B"
										' gives suffix "A". A non-numeric number throws, and
										' the file is logged and left in the folder.
										numFatt = Long.Parse(oFattura.DatiGenerali.DatiGeneraliDocumento.Numero)
										alpFatt = String.Empty
									Else
										Dim ss() As String = oFattura.DatiGenerali.DatiGeneraliDocumento.Numero.Split("/"c)

										numFatt = Long.Parse(ss(0))
										alpFatt = ss(1)
									End If

									'FATTURA DEL..
									dataFatt = oFattura.DatiGenerali.DatiGeneraliDocumento.Data

									' Comes from the file header, so every body in the same file
									' gets the same value.
									progInvio = fout.FatturaElettronicaHeader.DatiTrasmissione.ProgressivoInvio

									' Sign convention: 42 updates sales document 42, -42 updates
									' DocRifatTestate document 42, and 0 means nothing was found.
									idFatt = oDocV.GetItemID(IDFiscaleIVA, CodiceFiscale, numFatt, alpFatt, dataFatt)
									If idFatt > 0 Then
										oDocV.FatturaPA_SetInfoPortale(idFatt, progInvio)
									Else
										If idFatt < 0 Then
											oDocR.FatturaPA_SetInfoPortale(Math.Abs(idFatt), progInvio)
										Else
											If idFatt = 0 Then
												' A single unmatched body keeps the whole file in
												' the folder, so on the next run the bodies that
												' were already matched are updated again.
												If flOK Then flOK = False
											End If
										End If
									End If
								Next

								'---------------------------------------------------------------------------
								If flOK Then FileIO.FileSystem.MoveFile(fileInput, Path.Combine(strArchivioXml, Path.GetFileName(fileInput)), True)
							End If
						Catch ex As Exception
							' Processing stops for this file only; a parse or number error leaves
							' it unmoved.
							Log.WriteLog(Log.LevelType.Error, Log.LoggerType.File, "Errore importazione file: " & fileInput)
							Log.WriteLog(Log.LevelType.Error, Log.LoggerType.ErrLogFile, Nothing, ex)
						End Try
					Next
				End Using
			End Using
		End If

		Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File, "Fine Importazione Note Ricezione")
	End Sub

	''' <summary>
	''' Rifiuto della fattura d
	''' </summary>
	''' <remarks></remarks>
	Private Sub NoteScarto()
		' Handles rejection notices: every Errore block is gathered into one text, which is stored
		' on the document named by the file.
		Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File, "Inizio Importazione Note Scarto")

		Dim strArchivioXml As String

		strArchivioXml = Path.Combine(_Configurazioni.GetValString(Settings.Configurazioni.TipoConf.PathFatturaPA, Settings.FatturaPAConfig.Archivio), "Notifiche")
		If Not Directory.Exists(strArchivioXml) Then
			Directory.CreateDirectory(strArchivioXml)
		End If

		' Only notices carrying "NS_" before a three-character suffix are picked up.
		Dim files = FileIO.FileSystem.GetFiles(_strPathNotifiche, FileIO.SearchOption.SearchTopLevelOnly, "IT*NS_???.xml")

#Region "notifica Scarto"
		'<?xml version="1.0"?>
		'<NotificaScarto xmlns="http://www.fatturapa.gov.it/sdi/messaggi/v1.0" versione="1.0">
		'<IdentificativoSdI>67400632</IdentificativoSdI>
		'<Errore>
		'<Codice>00458</Codice>
		'<Descrizione>204 : il cliente non &#232; associato al rapporto commerciale riportato nella fattura, quindi ? soggetto terzo rispetto allo stesso. Non pu agire per conto del vettore.</Descrizione>
		'</Errore>
		'</NotificaScarto>
#End Region

		Dim identificativoSdi As String = Nothing
		Dim bErrCodice As String = Nothing
		Dim bErrDesc As String = Nothing
		Dim numNCFile As String
		Dim currElement As String = Nothing
		Dim mailBody As String = String.Empty

		If files.Count > 0 Then
			Dim idFatt As Long
			Dim flOK As Boolean

			Using oDocV As New Doc.DocVendTestate(_DBParams)
				Using oDocR As New Doc.DocRifatTestate(_DBParams)
					For Each fileInput As String In files
						flOK = True
						identificativoSdi = Nothing
						mailBody = String.Empty

						Try
							' Takes the five characters after the first underscore and strips
							' leading zeros. For example, "IT123_00045_NS_001" gives "45". A name
							' too short for five characters throws and is logged.
							numNCFile = Path.GetFileNameWithoutExtension(fileInput).Substring(Path.GetFileNameWithoutExtension(fileInput).IndexOf("_") + 1, 5).TrimStart("0"c)

							Using xTR As New XmlTextReader(fileInput)
								' Without a resolver, the reader does not fetch external DTDs or
								' entities referenced by the file.
								xTR.XmlResolver = Nothing
								While xTR.Read()
									Select Case xTR.NodeType
										Case XmlNodeType.Element
											' Text is assigned by the name of the most recent
											' start element, and element names are compared with
											' their prefix included.
											currElement = xTR.Name

										Case XmlNodeType.Text
											Select Case currElement
												Case "IdentificativoSdI"
													identificativoSdi = xTR.Value

												Case "Codice"
													bErrCodice = xTR.Value.TrimStart

												Case "Descrizione"
													bErrDesc = xTR.Value.Trim
											End Select

										' Each closing Errore appends one "* code - description"
										' line, with lines joined by CRLF. For example, two errors
										' give "* C1 - D1" CRLF "* C2 - D2".
										Case XmlNodeType.EndElement
											If xTR.Name = "Errore" AndAlso _
											Not String.IsNullOrEmpty(bErrCodice) AndAlso _
											Not String.IsNullOrEmpty(bErrDesc) Then
												If Not String.IsNullOrEmpty(mailBody) Then
													mailBody &= vbCrLf
												End If
												mailBody &= "* " & bErrCodice & " - " & bErrDesc
											End If

									End Select
								End While
							End Using

							' When either value is missing, no document is touched, but the flag
							' stays set, so the file is still archived.
							If Not String.IsNullOrEmpty(identificativoSdi) AndAlso _
							Not String.IsNullOrEmpty(mailBody) Then
								' The document is found by the number taken from the file name,
								' not by IdentificativoSdI.
								idFatt = oDocV.FatturaPA_GetItemID(numNCFile)
								If idFatt > 0 Then
									oDocV.FatturaPA_SetErroreSDI(idFatt, identificativoSdi, mailBody)
								Else
									If idFatt < 0 Then
										oDocR.FatturaPA_SetErroreSDI(Math.Abs(idFatt), identificativoSdi, mailBody)
									Else
										If idFatt = 0 Then
											If flOK Then flOK = False
										End If
									End If
								End If
							End If

							'---------------------------------------------------------------------------
							If flOK Then FileIO.FileSystem.MoveFile(fileInput, Path.Combine(strArchivioXml, Path.GetFileName(fileInput)), True)
						Catch ex As Exception
							Log.WriteLog(Log.LevelType.Error, Log.LoggerType.File, "Errore importazione file: " & fileInput)
							Log.WriteLog(Log.LevelType.Error, Log.LoggerType.ErrLogFile, Nothing, ex)
						End Try
					Next
				End Using
			End Using
		End If

		Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File, "Fine Importazione Note Scarto")
	End Sub

	''' <summary>
	''' Ricevuta di Consegna al Portale
	''' </summary>
	''' <remarks></remarks>
	Private Sub RicevuteConsegna()
		' Handles delivery receipts: the SdI identifier and the receive and delivery times are
		' stored as a successful transmission.
		Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File, "Inizio Importazione Ricevute Consenga")

		Dim strArchivioXml As String

		strArchivioXml = Path.Combine(_Configurazioni.GetValString(Settings.Configurazioni.TipoConf.PathFatturaPA, Settings.FatturaPAConfig.Archivio), "Notifiche")
		If Not Directory.Exists(strArchivioXml) Then
			Directory.CreateDirectory(strArchivioXml)
		End If

		' Only receipts carrying "RC_" before a three-character suffix are picked up.
		Dim files = FileIO.FileSystem.GetFiles(_strPathNotifiche, FileIO.SearchOption.SearchTopLevelOnly, "IT*RC_???.xml")

#Region "RicevutaCcnsegna"
		'<?xml version="1.0"?>
		'<RicevutaConsegna versione="1.0" xmlns="http://www.fatturapa.gov.it/sdi/messaggi/v1.0">
		'<IdentificativoSdI>67400632</IdentificativoSdI>
		'<DataOraRicezione>2016-01-11T14:06:59.000+01:00</DataOraRicezione>
		'<DataOraConsegna>2016-01-11T14:07:31.000+01:00</DataOraConsegna>
		'</RicevutaConsegna>
#End Region

		Dim identificativoSdi As String = Nothing
		Dim dataRicezione As String = Nothing
		Dim dataConsegna As String = Nothing
		Dim numNCFile As String
		Dim currElement As String = Nothing
		Dim mailBody As String = String.Empty

		If files.Count > 0 Then
			Dim idFatt As Long
			Dim flOK As Boolean

			Using oDocV As New Doc.DocVendTestate(_DBParams)
				Using oDocR As New Doc.DocRifatTestate(_DBParams)
					For Each fileInput As String In files
						flOK = True
						identificativoSdi = Nothing
						dataRicezione = Nothing
						dataConsegna = Nothing
						mailBody = String.Empty
						Try
							numNCFile = Path.GetFileNameWithoutExtension(fileInput).Substring(Path.GetFileNameWithoutExtension(fileInput).IndexOf("_") + 1, 5).TrimStart("0"c)

							Using xTR As New XmlTextReader(fileInput)
								xTR.XmlResolver = Nothing
								While xTR.Read()
									Select Case xTR.NodeType
										Case XmlNodeType.Element
											currElement = xTR.Name

										Case XmlNodeType.Text
											Select Case currElement
												Case "IdentificativoSdI"
													identificativoSdi = xTR.Value

												Case "DataOraRicezione"
													dataRicezione = xTR.Value

												Case "DataOraConsegna"
													dataConsegna = xTR.Value
											End Select

										' End tags have no effect for this message type.
										Case XmlNodeType.EndElement

									End Select
								End While
							End Using

							' Only the identifier is required; the dates may both be absent, which
							' leaves the body empty.
							If Not String.IsNullOrEmpty(identificativoSdi) Then
								idFatt = oDocV.FatturaPA_GetItemID(numNCFile)

								' With both dates the body is "Data\Ora Ricezione: R" CRLF
								' "Data\Ora Consegna: C". With only the delivery date, no CRLF is
								' added, so the body is a single line.
								If Not String.IsNullOrEmpty(dataRicezione) Then mailBody = "Data\Ora Ricezione: " & dataRicezione

								If Not String.IsNullOrEmpty(mailBody) Then mailBody &= vbCrLf

								If Not String.IsNullOrEmpty(dataConsegna) Then mailBody &= "Data\Ora Consegna: " & dataConsegna

								If idFatt > 0 Then
									' Same sign convention as the other importers: positive means
									' sales, negative means DocRifatTestate, and zero keeps the
									' file.
									oDocV.FatturaPA_SetTrasmOK(idFatt, identificativoSdi, mailBody)
								Else
									If idFatt < 0 Then
										oDocR.FatturaPA_SetTrasmOK(Math.Abs(idFatt), identificativoSdi, mailBody)
									Else
										If idFatt = 0 Then
											If flOK Then flOK = False
										End If
									End If
								End If
							End If

							'---------------------------------------------------------------------------
							If flOK Then FileIO.FileSystem.MoveFile(fileInput, Path.Combine(strArchivioXml, Path.GetFileName(fileInput)), True)
						Catch ex As Exception
							Log.WriteLog(Log.LevelType.Error, Log.LoggerType.File, "Errore importazione file: " & fileInput)
							Log.WriteLog(Log.LevelType.Error, Log.LoggerType.ErrLogFile, Nothing, ex)
						End Try
					Next
				End Using
			End Using
		End If

		Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File, "Fine Importazione Ricevute Consenga")
	End Sub

	''' <summary>
	''' Notifica di Mancata Consegna (PA non è in grado di ricevere i documenti, es: mancano le collegazioni telematiche)
	''' </summary>
	''' <remarks></remarks>
	Private Sub MancataConsegna()
		' Handles failed-delivery notices, storing the dates and description as a warning on the
		' document.
		Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File, "Inizio Importazione Mancate Consengne")

		Dim strArchivioXml As String

		strArchivioXml = Path.Combine(_Configurazioni.GetValString(Settings.Configurazioni.TipoConf.PathFatturaPA, Settings.FatturaPAConfig.Archivio), "Notifiche")

		If Not Directory.Exists(strArchivioXml) Then
			Directory.CreateDirectory(strArchivioXml)
		End If

		' Only notices carrying "MC_" before a three-character suffix are picked up.
		Dim files = FileIO.FileSystem.GetFiles(_strPathNotifiche, FileIO.SearchOption.SearchTopLevelOnly, "IT*MC_???.xml")

#Region "Mancata consegna"
		'<?xml version="1.0"?>
		'<NotificaMancataConsegna versione="1.0" xmlns="http://www.fatturapa.gov.it/sdi/messaggi/v1.0">
		'<IdentificativoSdI>67509234</IdentificativoSdI>
		'<DataOraRicezione>2016-04-08T16:15:00.000+02:00</DataOraRicezione>
		'<DataMessaADisposizione>2016-04-11</DataMessaADisposizione>
		'<Descrizione>documento sintatticamente non corretto</Descrizione>
		'</NotificaMancataConsegna>
#End Region
		Dim identificativoSdi As String = Nothing
		Dim dataRicezione As String = Nothing
		Dim dataMADisp As String = Nothing
		Dim descrErrore As String = Nothing
		Dim numNCFile As String
		Dim currElement As String = Nothing
		Dim mailBody As String = String.Empty

		If files.Count > 0 Then
			Dim idFatt As Long
			Dim flOK As Boolean

			Using oDocV As New Doc.DocVendTestate(_DBParams)
				Using oDocR As New Doc.DocRifatTestate(_DBParams)
					For Each fileInput As String In files
						flOK = True
						identificativoSdi = Nothing
						dataRicezione = Nothing
						dataMADisp = Nothing
						descrErrore = Nothing
						mailBody = String.Empty
						Try
							numNCFile = Path.GetFileNameWithoutExtension(fileInput).Substring(Path.GetFileNameWithoutExtension(fileInput).IndexOf("_") + 1, 5).TrimStart("0"c)

							Using xTR As New XmlTextReader(fileInput)
								xTR.XmlResolver = Nothing
								While xTR.Read()
									Select Case xTR.NodeType
										Case XmlNodeType.Element
											currElement = xTR.Name

										Case XmlNodeType.Text
											Select Case currElement
												Case "IdentificativoSdI"
													identificativoSdi = xTR.Value

												Case "DataOraRicezione"
													dataRicezione = xTR.Value

												Case "DataMessaADisposizione"
													dataMADisp = xTR.Value

												Case "Descrizione"
													' Descrizione is trimmed; the other values are
													' stored as read.
													descrErrore = xTR.Value.Trim
											End Select

										Case XmlNodeType.EndElement

									End Select
								End While
							End Using

							' As with receipts, a notice without an identifier is archived without
							' updating any document.
							If Not String.IsNullOrEmpty(identificativoSdi) Then
								idFatt = oDocV.FatturaPA_GetItemID(numNCFile)

								' The body is built as "Data\Ora Ricezione: R" CRLF "Data
								' Messa a Disposizione: D" CRLF CRLF "* description". The last
								' line is added only when a description is present.
								If Not String.IsNullOrEmpty(dataRicezione) Then mailBody = "Data\Ora Ricezione: " & dataRicezione

								If Not String.IsNullOrEmpty(mailBody) Then mailBody &= vbCrLf

								If Not String.IsNullOrEmpty(dataMADisp) Then mailBody &= "Data Messa a Disposizione: " & dataMADisp

								If Not String.IsNullOrEmpty(mailBody) Then mailBody &= vbCrLf & vbCrLf

								If Not String.IsNullOrEmpty(descrErrore) Then mailBody &= "* " & descrErrore

								If idFatt > 0 Then
									' Stored as a warning rather than an error, unlike rejection
									' notices.
									oDocV.FatturaPA_SetWarningSDI(idFatt, identificativoSdi, mailBody)
								Else
									If idFatt < 0 Then
										oDocR.FatturaPA_SetWarningSDI(Math.Abs(idFatt), identificativoSdi, mailBody)
									Else
										If idFatt = 0 Then
											If flOK Then flOK = False
										End If
									End If
								End If
							End If

							'---------------------------------------------------------------------------
							If flOK Then FileIO.FileSystem.MoveFile(fileInput, Path.Combine(strArchivioXml, Path.GetFileName(fileInput)), True)
						Catch ex As Exception
							Log.WriteLog(Log.LevelType.Error, Log.LoggerType.File, "Errore importazione file: " & fileInput)
							Log.WriteLog(Log.LevelType.Error, Log.LoggerType.ErrLogFile, Nothing, ex)
						End Try
					Next
				End Using
			End Using
		End If

		Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File, "Fine Importazione Mancate Consengne")
	End Sub

	''' <summary>
	''' The configuration reader uses the same connection settings; Execute needs it to resolve both
	''' the notification and archive paths.
	''' </summary>
	Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
		_DBParams = DBParams
		_Configurazioni = New Settings.Configurazioni(_DBParams)
	End Sub

End Class
