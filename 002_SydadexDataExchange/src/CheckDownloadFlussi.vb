' For each record picked by the filter, builds a folder under the root path and creates it if it
' is missing. It then counts the top-level files that match the variations pattern. When the
' folder has no matching files, it deletes the ImportaFlussi log row dated 1900-01-01 for that ID.
' When it has files, it adds that row if it is absent. The lookup and the insert both use the same
' fixed date, so the two branches always act on the same row.
Imports Sydadex.DB.SqlServer
Imports Sydadex.Settings
Imports Sydadex.Anag
Imports System.IO

Public Class CheckDownloadFlussi

	''' <summary>
	''' Root folder under which one subfolder per ID is built; set only by the constructor.
	''' </summary>
	Private _strPathRoot As String
	Private _DBParams As MSSqlServer.DBParams

	''' <summary>
	''' Controlla che se il PV ha scaricato i file
	''' da legare poi al flusso sul sistema centrale
	''' </summary>
	''' <remarks></remarks>
	Public Sub Execute()
		Using LogFlussi As New LogFlussi(_DBParams)
			Using PV As New PuntiVendita(_DBParams)
				Dim strFilter = "FLMagEsterno" & " = 0 OR " & "FLDeposito" & " = 1"
				Dim listidPV As Collections.ObjectModel.Collection(Of Integer) = PV.GetItemIDs(strFilter)

				Dim strPVPath As String


				For ind As Integer = 0 To listidPV.Count - 1
					' The code is left-padded with zeros to eight characters, so code "123" gives
					' folder root\00000123; codes of eight or more characters are used unchanged.
					strPVPath = Path.Combine(_strPathRoot, PV.GetItemCode(listidPV.Item(ind)).PadLeft(8, "0"))
					If Not Directory.Exists(strPVPath) Then
						' Creating the folder here means a missing folder simply counts as zero
						' files.
						Directory.CreateDirectory(strPVPath)
					End If

					Dim files = FileIO.FileSystem.GetFiles(strPVPath, FileIO.SearchOption.SearchTopLevelOnly, LoadAgent.TPVariazioniPattern)

					Dim log As New LogFlussi.LogFlusso

					If files.Count = 0 Then
						'Il PV non ha scaricato correttamente i file
						log.ID = LogFlussi.GetItemID(listidPV.Item(ind), LogFlussi.Tipo.ImportaFlussi, New Date(1900, 1, 1))

						' A result of -1 is treated as no row, so there is nothing to delete.
						If log.ID <> -1 Then
							LogFlussi.DelItem(log.ID)
						End If
					Else
						log.ID = LogFlussi.GetItemID(listidPV.Item(ind), LogFlussi.Tipo.ImportaFlussi, New Date(1900, 1, 1))
						' The row is added only when absent, so repeated runs do not duplicate it.
						If log.ID = -1 Then
							log.SetDefault()
							log.IDPV = listidPV.Item(ind)
							log.CodTipo = LogFlussi.Tipo.ImportaFlussi
							log.Data = New Date(1900, 1, 1)
							log.DataFlusso = New Date(1900, 1, 1)
							LogFlussi.AddItem(log)
						End If
					End If
				Next
			End Using
		End Using
	End Sub

	Public Sub New(ByVal DBParams As MSSqlServer.DBParams, ByVal PathTPVariazioni As String)
		_strPathRoot = PathTPVariazioni
		_DBParams = DBParams
	End Sub

End Class
