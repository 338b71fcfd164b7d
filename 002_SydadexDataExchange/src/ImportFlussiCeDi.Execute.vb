' Imports one vendor's flow files per run, choosing the routine from the _CeDi setting through the
' TipoCeDi values. Execute first makes sure the flow directory exists and loads the collection
' classes. It then reads the CeDi supplier ID and works out the label cutoff date before
' dispatching to one routine. The collection classes are disposed afterwards, whatever happens.
' OBLEREXCentroSudNew caches default IDs, then imports articles and then offers.
Imports Sydadex.Shared
Imports Sydadex.Anag
Imports Sydadex.DB
Imports Sydadex.DB.SqlServer
Imports System.IO

Partial Public Class ImportFlussiCeDi

#Region " Costanti e Variabili "
	Public Enum TipoCeDi As Short
		None = 0
		UniCoop = 1
		Sidis = 2
		Maiorana = 3
		SigmaLazio = 4
		SigmaCampania = 5
		TPListini = 6
		Cesar = 7
		OBLEREXCentroSudDismesso = 8
		GrandiMagazziniFioroni = 9
        OBLEREXCentroSud = 10
    End Enum

    ''' <summary>
    ''' Stays -1 until Execute reads the CeDi supplier ID.
    ''' </summary>
    Private _intIDFornCeDi As Integer = -1
    ''' <summary>
    ''' Keeps this placeholder date unless _GGUltimaVendArtEtichette is positive.
    ''' </summary>
    Private _dtaSbarramentoEtichette As Date = #1/1/1900#

#End Region

#Region " Metodi "

    Private Sub OBLEREXCentroSudNew()
        Log.WriteLog(Log.LevelType.Information, Log.LoggerType.File, "Inizio importazione flussi ObleRex Centro SUD.", Nothing, Nothing)
        ' These defaults are filled before both import steps run, articles first and offers
        ' second.
        _intIDRepCassaDefault = _RepartiCassa.GetDefaultItemID
        _intIDLayoutEtichettaStandard = _LayoutEtichette.GetDefaultItemID(LayoutEtichette.TipoLayout.Standard)
        _intIDLayoutEtichettaOfferta = _LayoutEtichette.GetDefaultItemID(LayoutEtichette.TipoLayout.Offerta)
        _intIDAliquotaIVADefault = _AliquoteIVA.GetDefaultItemID
        _decAliquotaIVADefault = _AliquoteIVA.GetAliquotaDefault
        _intIDClusterPrezziDefault = _ClusterPrezzi.GetItemID
        _intIDUnitaMisuraPZ = _UnitaMisura.GetItemIDBySigla("PZ")
        OBLEREXCentroSudNew_Articoli()
        OBLEREXCentroSudNew_Offerte()
        Log.WriteLog(Log.LevelType.Information, Log.LoggerType.File, "Fine importazione flussi ObleRex Centro SUD.", Nothing, Nothing)
    End Sub

	Public Sub Execute()
		If (Not Directory.Exists(_PathFileFlussi)) Then
			Directory.CreateDirectory(_PathFileFlussi)
		End If

		' This runs outside the Try, so if it fails, DisposeCollectionClasses is not called.
		InitCollectionClasses()
		_intIDFornCeDi = _Fornitori.GetItemIDCeDi(True)

		If (_GGUltimaVendArtEtichette > 0) Then
			' For example, with 30 days the cutoff is today's date minus 30 days.
			_dtaSbarramentoEtichette = Now.Date.AddDays(-1 * _GGUltimaVendArtEtichette)
		End If

		Try
		' None or any unlisted value matches no Case, so nothing is imported but the collections
		' are still disposed.
		Select Case _CeDi
			Case TipoCeDi.UniCoop
				Elrilin()
			Case TipoCeDi.Sidis
				Raltanix()
			Case TipoCeDi.Maiorana
				Renvivo()
			Case TipoCeDi.SigmaLazio
				DradeNor()
			Case TipoCeDi.SigmaCampania
				EvbeRex()
			Case TipoCeDi.TPListini
				TPListini()
			Case TipoCeDi.Cesar
				Pelravio()
            ' Value 8 runs the older OBLEREXCentroSud routine, while value 10 runs OBLEREXCentroSudNew.
            Case TipoCeDi.OBLEREXCentroSudDismesso
                OBLEREXCentroSud()
            Case TipoCeDi.GrandiMagazziniFioroni
                GrandiMagazziniTalsano()
            Case TipoCeDi.OBLEREXCentroSud
                OBLEREXCentroSudNew()
        End Select
        Finally
            ' Runs even when an import throws, and the exception still reaches the caller.
            DisposeCollectionClasses()
        End Try
	End Sub

	''' <summary>
	''' Only stores the connection parameters; all work waits for Execute.
	''' </summary>
	Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
		_DBParams = DBParams
	End Sub

#End Region

End Class
