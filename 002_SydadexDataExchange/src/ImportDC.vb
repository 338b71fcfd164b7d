Imports Sydadex.Base.Enumerati
Imports Sydadex.Base

''' <summary>
''' Base class for the register readers. A reader fills dsScontrini from a file or from text,
''' and then uses the shared helpers here to spread discounts and to skip receipts already
''' imported.
''' </summary>
Friend MustInherit Class ImportDC
    Protected _dsScontrini As dsScontrini
    Private _ArtCodiciCassa As DataTable
    Protected _drTestata As dsScontrini.ScontrinoRow
    Protected _drLastVend As dsScontrini.ScontrinoDettaglioRow 'Riferimento all'ultima vendita inserita nel dataset.

    ''' <summary>
    ''' -1 means no default department was given. Execute passes -1.
    ''' </summary>
    Protected _shtCodRepCassaDefault As Int16 = -1
    Protected _intNumRiga As Integer

    Public InfoScontriniImportRealTime As DataTable = Nothing

    Public Property ArtCodiciCassa() As DataTable
        Get
            Return _ArtCodiciCassa
        End Get
        Set
            _ArtCodiciCassa = Value
        End Set
    End Property

    Public ReadOnly Property dsScontrini() As dsScontrini
        Get
            Return _dsScontrini
        End Get
    End Property

    Public MustOverride Sub Normalizza(ByVal FileDC As String, ByVal CodRepCassaDefault As Int16, ByVal DecomprimiFile As Boolean)
    Public MustOverride Function NormalizzaScontrino(ByVal FileDC As String, ByVal NumTransazione As Integer) As dsScontrini
    Public MustOverride Function NormalizzaScontrino(ByVal ReceiptContent As String) As dsScontrini

    ''' <summary>
    ''' Returns the EAN-13 check digit for a 12-digit body, or -1 if the text is empty or not 12
    ''' long once trimmed. Even indexes weigh 1 and odd indexes weigh 3. For 400638133393: 20 +
    ''' 23×3 = 89, and 89 Mod 10 = 9, so the digit is 10 − 9 = 1.
    ''' </summary>
    Protected Function CheckDigitCodTessera(ByVal strEan As String) As Int16
        'Implementazione della formula algoritmica EAN13 
        Dim shtSum1 As Int16
        Dim shtSum2 As Int16
        Dim shtSumTOT As Int16

        If String.IsNullOrEmpty(strEan) Then
            Return -1
        ElseIf strEan.Trim.Length <> 12 Then
            Return -1
        End If

        shtSum1 = CShort(strEan.Substring(0, 1)) + CShort(strEan.Substring(2, 1)) + CShort(strEan.Substring(4, 1)) + CShort(strEan.Substring(6, 1)) + CShort(strEan.Substring(8, 1)) + CShort(strEan.Substring(10, 1))
        shtSum2 = CShort(strEan.Substring(1, 1)) + CShort(strEan.Substring(3, 1)) + CShort(strEan.Substring(5, 1)) + CShort(strEan.Substring(7, 1)) + CShort(strEan.Substring(9, 1)) + CShort(strEan.Substring(11, 1))
        shtSumTOT = CShort((shtSum1 + (shtSum2 * 3)) Mod 10)

        Return CShort(IIf(shtSumTOT.Equals(0), shtSumTOT, 10 - shtSumTOT))
    End Function

    ''' <summary>
    ''' Spreads a whole-receipt discount over the active article lines in proportion to their
    ''' amounts. Each share is rounded to 2 decimals, and the last share takes the rounding gap.
    ''' Example: −10.00 over three lines of 10.00 gives −3.33, −3.33 and −3.34.
    ''' </summary>
    Private Sub ComputeReceiptDiscount(ByVal RigaSconto As dsScontrini.ScontrinoDettaglioRow)
        Dim Filtro As String = String.Format("[IDScontrino] = {0}", _drTestata.IDScontrino)
        ' The discount row belongs to this receipt, so MAX is never DBNull here. New rows are
        ' numbered after every existing line.
        Dim NumRiga As Integer = CInt(_dsScontrini.ScontrinoDettaglio.Compute("MAX(NumRiga)", Filtro)) + 1
        Dim TipiArticolo As String() = {ScontrinoDettaglio_Tipo.eArticolo.ToString("D"),
                                        ScontrinoDettaglio_Tipo.eArtListino.ToString("D"),
                                        ScontrinoDettaglio_Tipo.eArtScontato.ToString("D")
                                       }

        Filtro = $"[IDScontrino] = {_drTestata.IDScontrino} AND [CodTipo] IN ({String.Join(",", TipiArticolo)}) AND [CodStato] = 1 AND [Importo] <> 0"

        Dim TotaleImporto As Object = _dsScontrini.ScontrinoDettaglio.Compute("SUM(Importo)", Filtro)

        ' When no line qualifies, SUM is DBNull and no shares are made.
        If Not IsDBNull(TotaleImporto) Then
            Dim TotImporto As Decimal = CDec(TotaleImporto)
            Dim TotSconto As Decimal = 0
            Dim quota As Decimal
            Dim drSconto As dsScontrini.ScontrinoDettaglioRow = Nothing

            For Each drArticolo As dsScontrini.ScontrinoDettaglioRow In _dsScontrini.ScontrinoDettaglio.Select(Filtro, "NumRiga")
                quota = drArticolo.Importo / TotImporto
                drSconto = _dsScontrini.ScontrinoDettaglio.NewScontrinoDettaglioRow
                ' The share starts as a copy of the discount row. Only the fields set below
                ' come from the article.
                drSconto.ItemArray = RigaSconto.ItemArray
                drSconto.CodTipo = ScontrinoDettaglio_Tipo.eSconto
                drSconto.Codice = drArticolo.Codice
                drSconto.CodRepartoCassa = drArticolo.CodRepartoCassa
                drSconto.Importo = Math.Round(RigaSconto.Importo * quota, 2, MidpointRounding.AwayFromZero)
                drSconto.AliquotaIVA = drArticolo.AliquotaIVA
                drSconto.NumRiga = NumRiga
                NumRiga += 1
                drSconto.InfoDC = RigaSconto.InfoDC
                TotSconto += drSconto.Importo

                ' Zero shares are left out. The last one may still be added below if the gap
                ' makes it nonzero.
                If drSconto.Importo <> 0 Then
                    _dsScontrini.ScontrinoDettaglio.AddScontrinoDettaglioRow(drSconto)
                End If
            Next

            If drSconto IsNot Nothing Then
                If RigaSconto.Importo <> TotSconto Then
                    drSconto.Importo += (RigaSconto.Importo - TotSconto)

                    ' A last share that was skipped for being zero is still detached and is
                    ' added only now.
                    If drSconto.RowState = DataRowState.Detached Then
                        _dsScontrini.ScontrinoDettaglio.AddScontrinoDettaglioRow(drSconto)
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Each active total discount is replaced by its per-article shares. Select returns a copy
    ''' of the rows, so removing rows in the loop is allowed.
    ''' </summary>
    Protected Sub ComputeReceiptDiscount()
        If _drTestata IsNot Nothing Then
            Dim Filtro As String = $"[IDScontrino] = {_drTestata.IDScontrino} AND " &
                                   $"[CodTipo] = {ScontrinoDettaglio_Tipo.eScontoTotale:D} AND " &
                                   $"[CodStato] = {ScontrinoDettaglio_Stato.eNormale:D}"

            For Each drSconto As dsScontrini.ScontrinoDettaglioRow In _dsScontrini.ScontrinoDettaglio.Select(Filtro, "NumRiga")
                ComputeReceiptDiscount(drSconto)
                _dsScontrini.ScontrinoDettaglio.RemoveScontrinoDettaglioRow(drSconto)
            Next

        End If
    End Sub

    ''' <summary>
    ''' Spreads a mix discount over the article lines whose CodiceMix holds the code between
    ''' pipes, as in "|A|B|". Only plain article lines count here.
    ''' </summary>
    Private Sub ComputeMixArtDiscount(ByVal RigaSconto As dsScontrini.ScontrinoDettaglioRow)
        Dim Filtro As String = $"[IDScontrino] = {_drTestata.IDScontrino} AND " &
                               $"[CodTipo] = {ScontrinoDettaglio_Tipo.eArticolo:D} AND " &
                               $"[CodStato] = {ScontrinoDettaglio_Stato.eNormale:D} AND " &
                               $"[CodiceMix] LIKE '*|{RigaSconto.CodiceMIX}|*'"
        Dim TotItemsMix As Decimal
        Dim TotScontoMix As Decimal

        ' If the sum over the mix lines cannot be taken, the filter falls back to all active
        ' article lines. The Select below then uses that wider filter too.
        Try
            TotItemsMix = CDec(_dsScontrini.ScontrinoDettaglio.Compute($"SUM(Importo)", Filtro))
        Catch ex As Exception
            Filtro = $"[IDScontrino] = {_drTestata.IDScontrino} AND " &
                     $"[CodTipo] = {ScontrinoDettaglio_Tipo.eArticolo:D} AND " &
                     $"[CodStato] = {ScontrinoDettaglio_Stato.eNormale:D}"
            TotItemsMix = CDec(_dsScontrini.ScontrinoDettaglio.Compute($"SUM(Importo)", Filtro))
        End Try

        TotScontoMix = 0

        Dim Quota As Decimal
        Dim drSconto As dsScontrini.ScontrinoDettaglioRow = Nothing
        Dim arrDRowArtMix As DataRow() = _dsScontrini.ScontrinoDettaglio.Select(Filtro, "NumRiga")

        Filtro = $"[IDScontrino] = {_drTestata.IDScontrino}"
        Dim NumRiga As Integer = CInt(_dsScontrini.ScontrinoDettaglio.Compute($"MAX(NumRiga)", Filtro)) + 1

        Select Case arrDRowArtMix.Length
            ' A single line takes the whole amount, with no rounding.
            Case 1
                Dim drArticoloMIX As dsScontrini.ScontrinoDettaglioRow = CType(arrDRowArtMix(0), dsScontrini.ScontrinoDettaglioRow)

                drSconto = _dsScontrini.ScontrinoDettaglio.NewScontrinoDettaglioRow

                drSconto.ItemArray = RigaSconto.ItemArray
                drSconto.Codice = drArticoloMIX.Codice
                drSconto.CodRepartoCassa = drArticoloMIX.CodRepartoCassa
                drSconto.Importo = RigaSconto.Importo
                drSconto.AliquotaIVA = drArticoloMIX.AliquotaIVA
                drSconto.NumRiga = NumRiga
                NumRiga = NumRiga + 1
                drSconto.InfoDC = RigaSconto.InfoDC
                TotScontoMix = TotScontoMix + drSconto.Importo

                drArticoloMIX = Nothing

                If drSconto.Importo <> 0 Then
                    _dsScontrini.ScontrinoDettaglio.AddScontrinoDettaglioRow(drSconto)
                End If

            Case Else
                Dim drArticoloMIX As dsScontrini.ScontrinoDettaglioRow
                For Each drArticoloMIX In arrDRowArtMix

                    ' Rounding works as in the receipt discount: each share is rounded to 2
                    ' decimals, and the last share takes the gap.
                    Quota = drArticoloMIX.Importo / TotItemsMix

                    drSconto = _dsScontrini.ScontrinoDettaglio.NewScontrinoDettaglioRow

                    drSconto.ItemArray = RigaSconto.ItemArray
                    drSconto.Codice = drArticoloMIX.Codice
                    drSconto.CodRepartoCassa = drArticoloMIX.CodRepartoCassa
                    drSconto.Importo = Math.Round(RigaSconto.Importo * Quota, 2, MidpointRounding.AwayFromZero)
                    drSconto.AliquotaIVA = drArticoloMIX.AliquotaIVA
                    drSconto.NumRiga = NumRiga
                    NumRiga = NumRiga + 1
                    drSconto.InfoDC = RigaSconto.InfoDC
                    TotScontoMix = TotScontoMix + drSconto.Importo

                    If drSconto.Importo <> 0 Then
                        _dsScontrini.ScontrinoDettaglio.AddScontrinoDettaglioRow(drSconto)
                    End If

                Next
        End Select


        If drSconto IsNot Nothing Then
            If RigaSconto.Importo <> TotScontoMix Then
                drSconto.Importo = drSconto.Importo + (RigaSconto.Importo - TotScontoMix)

                If drSconto.RowState = DataRowState.Detached Then
                    _dsScontrini.ScontrinoDettaglio.AddScontrinoDettaglioRow(drSconto)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Handles only discount lines that carry a mix code. The new shares are not picked up
    ''' again, because Select already took its copy of the rows.
    ''' </summary>
    Protected Sub ComputeMixArtDiscount()
        If _drTestata IsNot Nothing Then
            Dim Filtro As String = $"[IDScontrino] = {_drTestata.IDScontrino} AND " &
                                   $"[CodTipo] = {ScontrinoDettaglio_Tipo.eSconto:D} AND " &
                                   $"[CodStato] = {ScontrinoDettaglio_Stato.eNormale:D} AND [CodiceMix] <> ''"

            For Each drSconto As dsScontrini.ScontrinoDettaglioRow In _dsScontrini.ScontrinoDettaglio.Select(Filtro, "NumRiga")
                ComputeMixArtDiscount(drSconto)
                _dsScontrini.ScontrinoDettaglio.RemoveScontrinoDettaglioRow(drSconto)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Without the marker table (batch or single receipt), every receipt is imported. In
    ''' real-time mode, a receipt is imported if its register is unknown or if it starts
    ''' strictly after the latest stored start. A receipt with an equal start time is skipped.
    ''' </summary>
    Protected Function ImportaScontrino(ByVal CodRegCassa As String, ByVal Inizio As Date) As Boolean
        Dim ImportaRiga As Boolean

        If InfoScontriniImportRealTime Is Nothing Then
            ImportaRiga = True
        Else
            Dim drImportato As DataRow = InfoScontriniImportRealTime.Rows.Find(CodRegCassa)

            ImportaRiga = drImportato Is Nothing OrElse CDate(drImportato("Inizio")) < Inizio
        End If

        Return ImportaRiga
    End Function


End Class
