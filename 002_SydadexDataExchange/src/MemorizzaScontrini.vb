' Imports one parsed batch of till receipts, their detail lines, end-of-day closures and the
' closures' VAT summaries into the database for a single point of sale. The constructor opens
' lookup helpers that turn till codes into database IDs; Execute then works through three loops in
' a fixed order: receipts with their lines, closures, then VAT summaries. The VAT loop finds
' closures by key, so it must run after the closure loop has written them. Callers set dsScontrini
' and PuntoVendita before Execute and dispose the instance afterwards.
Imports Sydadex.DB.SqlServer
Imports Sydadex.Anag
Imports Sydadex.Base.Enumerati

Friend Class MemorizzaScontrini
  Implements IDisposable

  Public Property dsScontrini() As dsScontrini
  Public Property PuntoVendita() As Sydadex.Anag.PuntiVendita.PuntoVendita
  ''' <summary>
  ''' Matricola values to treat specially: SCARICO receipts from these are reclassed as NONFISCALE,
  ''' and their closure and VAT rows are skipped. Nothing or an empty array turns both behaviours
  ''' off.
  ''' </summary>
  Public Property IDNF() As String() = Nothing
  ''' <summary>
  ''' When False, receipts whose final type is NONFISCALE are skipped entirely: no header and no
  ''' detail lines are written.
  ''' </summary>
  Public Property ImportaScontriniNF() As Boolean = True
  ''' <summary>
  ''' Connection settings shared by every helper this class creates, here and in Execute.
  ''' </summary>
  Private _DBParams As MSSqlServer.DBParams
  Private _RegistratoriCassa As Sydadex.Anag.RegsCassa
  Private _OperatoriRegistratoreCassa As Sydadex.Anag.OperatoriRegCassa
  Private _TendersRegistratoreCassa As Sydadex.Anag.TendersRegCassa
  Private _RepartiCassa As Sydadex.Anag.RepartiCassa
  Private _RaccolteFidelity As Sydadex.Fidelity.RaccolteFid


  ''' <summary>
  ''' Runs the three upsert passes, inserting new records and updating matched ones. The table
  ''' helpers live only for this call in nested Using blocks, while the lookup helpers come from the
  ''' fields.
  ''' </summary>
  Public Sub Execute()
    ' Only a missing dataset is checked; PuntoVendita is used unguarded below.
    If Me.dsScontrini Is Nothing Then Exit Sub

    ' Both objects are reused across iterations, so each pass resets or reloads them before
    ' filling fields.
    Dim sc As New Sydadex.Doc.Scontrini.Scontrino
    Dim scd As New Doc.ScontriniDettaglio.ScontrinoDettaglio

    ' Offers management is read once, and for the whole run it decides whether lines get a
    ' statistical department.
    Dim gestOfferte As Boolean = New Sydadex.Settings.Gestioni(_DBParams).GetCodAbilitazione(Gestioni.OFFERTE)
    Using rep As New Anag.RepartiStatPV(_DBParams)
      Using reod As New Anag.RegsCassaEOD(_DBParams)
        Using rriva As New Anag.RegCassaRiepiloghiIVA(_DBParams)
          Using sct As New Doc.Scontrini(_DBParams)
            Using sctd As New Doc.ScontriniDettaglio(_DBParams)
              'SCONTRINI
              For Each sctRow As dsScontrini.ScontrinoRow In Me.dsScontrini.Scontrino
                Dim idRC As Integer = _RegistratoriCassa.GetItemID(sctRow.CodRegCassa, _PuntoVendita.ID, True)
                Dim idOpRC As Integer = _OperatoriRegistratoreCassa.GetItemID(sctRow.CodOperatoreRegCassa, _PuntoVendita.ID, True)
                ' A cancellation row creates nothing. It finds the stored receipt by fiscal number
                ' and start time and flags it cancelled; if none matches (-1), the row is ignored.
                If sctRow.CodTipo = Scontrini_Tipo.ANNULLO Then
                  sc.ID = sct.GetItemID(PuntoVendita.ID, idRC, sctRow.NumFiscale, -1, sctRow.Inizio)
                  If sc.ID <> -1 Then
                    sct.SetStatoAnullato(sc.ID, True)
                  End If
                Else
                  sc.SetDefault()
                  ' Matching uses register, transaction number and start time. When a receipt is
                  ' found it is reloaded, so any stored field not overwritten below keeps its
                  ' value.
                  sc.ID = sct.GetItemID(PuntoVendita.ID, idRC, sctRow.NumTransazione, sctRow.Inizio)
                  If sc.ID <> -1 Then
                    sc = sct.GetItem(sc.ID)
                  End If
                  sc.CodTipo = sctRow.CodTipo
                  ' Reclassing needs all three conditions: a non-empty IDNF, type SCARICO, and a
                  ' Matricola present in IDNF.
                  If Not IDNF Is Nothing AndAlso IDNF.Length <> 0 Then
                    If sc.CodTipo = Sydadex.Base.Enumerati.Scontrini_Tipo.SCARICO Then
                      If Array.IndexOf(IDNF, sctRow.Matricola) <> -1 Then
                        sc.CodTipo = Sydadex.Base.Enumerati.Scontrini_Tipo.NONFISCALE
                      End If
                    End If
                  End If
                  ' Equivalent to "not NONFISCALE, or non-fiscal import enabled".
                  If sc.CodTipo <> Sydadex.Base.Enumerati.Scontrini_Tipo.NONFISCALE OrElse (sc.CodTipo = Sydadex.Base.Enumerati.Scontrini_Tipo.NONFISCALE AndAlso Me._ImportaScontriniNF) Then
                    sc.CodStato = sctRow.CodStato
                    sc.IDPV = PuntoVendita.ID
                    sc.IDRegCassa = idRC
                    sc.IDOperatoreRegCassa = idOpRC
                    sc.CodTessera = sctRow.CodTessera
                    sc.Inizio = sctRow.Inizio
                    sc.Fine = sctRow.Fine
                    sc.NumTransazione = sctRow.NumTransazione
                    sc.NumFiscale = sctRow.NumFiscale
                    sc.Totale = sctRow.Totale
                    sc.Resto = sctRow.Resto
                    sc.NumPezzi = sctRow.NumPezzi
                    ' Piece count is capped, so 120000 is stored as 99999.
                    If sc.NumPezzi > 99999 Then
                      sc.NumPezzi = 99999
                    End If
                    ' Every written receipt is marked unprocessed again, including updated ones.
                    sc.Elaborato = False
                    ' For a receipt already stored, its old detail lines are cleared first so the
                    ' loop below rebuilds them instead of duplicating them.
                    If sc.ID = -1 Then
                      sct.AddItem(sc)
                    Else
                      sctd.ClearAllRows(sc.ID)
                      sct.UpdItem(sc)
                    End If

                    'DETTAGLIO
                    For Each dr As dsScontrini.ScontrinoDettaglioRow In Me.dsScontrini.ScontrinoDettaglio.Select(String.Format("IDScontrino = {0}", sctRow.IDScontrino), "NumRiga")
                      ' Lines are taken by the dataset's own IDScontrino, ordered by NumRiga.
                      ' SetDefault clears values left over from the previous line.
                      scd.SetDefault()
                      scd.IDScontrino = sc.ID
                      scd.NumRiga = dr.NumRiga
                      scd.CodTipo = dr.CodTipo
                      ' A line keeps its own state only when the receipt is ELABORATO; in every
                      ' other case it is reset to DA_ELABORARE.
                      scd.CodStato = If(sc.CodStato <> Scontrini_Stato.ELABORATO, ScontrinoDettaglio_Stato.DA_ELABORARE, dr.CodStato)
                      Select Case dr.CodTipo
                        Case ScontrinoDettaglio_Tipo.PAGAMENTO
                          ' For payment lines, Codice holds the tender's database ID as text,
                          ' resolved from the till code and description.
                          Dim ID As Integer = _TendersRegistratoreCassa.GetItemID(dr.Codice, PuntoVendita.ID, dr.Descrizione, True)
                          scd.Codice = ID.ToString()
                        Case Else
                          scd.Codice = dr.Codice
                      End Select
                      scd.Descrizione = dr.Descrizione
                      scd.Importo = dr.Importo
                      scd.AliquotaIVA = dr.AliquotaIVA
                      scd.Quantita = dr.Quantita
                      scd.Peso = dr.Peso
                      ' Only item-type lines get departments; payment, change, discount and VAR
                      ' lines skip both lookups.
                      If scd.CodTipo <> ScontrinoDettaglio_Tipo.PAGAMENTO AndAlso
                       scd.CodTipo <> ScontrinoDettaglio_Tipo.RESTO AndAlso
                       scd.CodTipo <> ScontrinoDettaglio_Tipo.SCONTO AndAlso
                       scd.CodTipo <> ScontrinoDettaglio_Tipo.VAR Then
                        ' A code of "-1" is turned into "0" before parsing, so it resolves
                        ' department 0. A non-numeric code makes Integer.Parse throw and stops the
                        ' import.
                        scd.IDRepartoCassa = _RepartiCassa.GetItemID(Integer.Parse(dr.CodRepartoCassa.Replace("-1", "0")), True)
                        If gestOfferte Then scd.IDRepStatPV = rep.GetItemID(PuntoVendita.ID, dr.CodRepartoCassa.Replace("-1", "0"), True)
                      End If
                      scd.CodTipoInput = dr.CodTipoInput
                      scd.CodTipoPrezzo = dr.CodTipoPrezzo
                      scd.CodTipoOfferta = dr.CodTipoOfferta
                      scd.IsOffertaFid = dr.IsOffertaFid
                      scd.Punti = dr.Punti
                      ' An explicit collection code takes priority. Otherwise a line with points
                      ' uses the collection matching the receipt's start date, and a line without
                      ' points gets -1.
                      If String.IsNullOrEmpty(dr.CodRaccoltaFid) Then
                        If scd.Punti <> 0 Then
                          scd.IDRaccoltaFid = _RaccolteFidelity.GetItemID(sc.Inizio.Date)
                        Else
                          scd.IDRaccoltaFid = -1
                        End If
                      Else
                        scd.IDRaccoltaFid = _RaccolteFidelity.GetItemID(dr.CodRaccoltaFid, True)
                      End If
                      scd.InfoDC = dr.InfoDC
                      sctd.AddItem(scd)
                    Next
                  End If
                End If
              Next

              'EOD
              Dim reodD As New RegsCassaEOD.RegCassaEOD
              For Each reodRow As dsScontrini.EODRow In Me.dsScontrini.EOD
                ' Closures from a Matricola listed in IDNF are skipped.
                If Me.IDNF Is Nothing OrElse Me.IDNF.Length = 0 OrElse Array.IndexOf(IDNF, reodRow.Matricola) = -1 Then
                  reodD.SetDefault()
                  reodD.IDRegCassa = _RegistratoriCassa.GetItemID(reodRow.CodRegCassa, _PuntoVendita.ID, True)
                  reodD.NumChiusura = reodRow.NumChiusura
                  reodD.Data = reodRow.Data
                  ' A closure is keyed by register, closure number and date; -1 means insert,
                  ' otherwise the stored record is loaded and updated.
                  reodD.ID = reod.GetItemID(reodD.IDRegCassa, reodD.NumChiusura, reodD.Data)
                  If reodD.ID <> -1 Then reodD = reod.GetItem(reodD.ID)
                  reodD.Corrispettivo = reodRow.Corrispettivo
                  reodD.Progressivo = reodRow.Progressivo
                  reodD.ValAnnulli = reodRow.ValAnnulli
                  reodD.ValResi = reodRow.ValResi
                  reodD.ValSconti = reodRow.ValSconti
                  reodD.NumTransAbortite = reodRow.NumTransAbortite
                  reodD.ValTransAbortite = reodRow.ValTransAbortite
                  reodD.CodStatoTrasm = reodRow.CodStatoTrasm
                  reodD.IDTrasm = reodRow.IDTrasm
                  If reodD.ID = -1 Then reod.AddItem(reodD) Else reod.UpdItem(reodD)
                End If
              Next

              'EOD RIEPILOGHI IVA
              Dim rrivD As New RegCassaRiepiloghiIVA.RegCassaRiepilogoIVA
              For Each rrivRow As dsScontrini.EODRiepilogoIVARow In Me.dsScontrini.EODRiepilogoIVA
                If Me.IDNF Is Nothing OrElse Me.IDNF.Length = 0 OrElse Array.IndexOf(IDNF, rrivRow.Matricola) = -1 Then
                  rrivD.SetDefault()

                  ' The parent closure is found with the same key as above. If no closure exists,
                  ' this VAT row is dropped without an error.
                  rrivD.IDRegCassaEOD = reod.GetItemID(_RegistratoriCassa.GetItemID(rrivRow.CodRegCassa, _PuntoVendita.ID, True), rrivRow.NumChiusura, rrivRow.Data)
                  rrivD.Aliquota = rrivRow.Aliquota
                  If rrivD.IDRegCassaEOD <> -1 Then
                    ' Within a closure, a summary is unique per VAT rate.
                    rrivD.ID = rriva.GetItemID(rrivD.IDRegCassaEOD, rrivD.Aliquota)
                    If rrivD.ID <> -1 Then rrivD = rriva.GetItem(rrivD.ID)
                    rrivD.Imponibile = rrivRow.Imponibile
                    rrivD.Imposta = rrivRow.Imposta
                    rrivD.Totale = rrivRow.Totale
                    If rrivD.ID = -1 Then rriva.AddItem(rrivD) Else rriva.UpdItem(rrivD)
                  End If
                End If
              Next
            End Using
          End Using
        End Using
      End Using
    End Using
  End Sub

  ''' <summary>
  ''' The lookup helpers are created here, owned by this instance, and released in Dispose.
  ''' </summary>
  Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
    _DBParams = DBParams
    _RegistratoriCassa = New Anag.RegsCassa(_DBParams)
    _OperatoriRegistratoreCassa = New Anag.OperatoriRegCassa(_DBParams)
    _TendersRegistratoreCassa = New Anag.TendersRegCassa(_DBParams)
    _RepartiCassa = New Anag.RepartiCassa(_DBParams)
    _RaccolteFidelity = New Fidelity.RaccolteFid(_DBParams)
  End Sub

#Region "IDisposable Support"
  Private disposedValue As Boolean
  ''' <summary>
  ''' Helpers are disposed only when disposing is True. Each field is set to Nothing, and the flag
  ''' makes later calls do nothing.
  ''' </summary>
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    If Not Me.disposedValue Then
      If disposing Then
        If Me._RegistratoriCassa IsNot Nothing Then Me._RegistratoriCassa.Dispose() : Me._RegistratoriCassa = Nothing
        If Me._OperatoriRegistratoreCassa IsNot Nothing Then Me._OperatoriRegistratoreCassa.Dispose() : Me._OperatoriRegistratoreCassa = Nothing
        If Me._TendersRegistratoreCassa IsNot Nothing Then Me._TendersRegistratoreCassa.Dispose() : Me._TendersRegistratoreCassa = Nothing
        If Me._RepartiCassa IsNot Nothing Then Me._RepartiCassa.Dispose() : Me._RepartiCassa = Nothing
        If Me._RaccolteFidelity IsNot Nothing Then Me._RaccolteFidelity.Dispose() : Me._RaccolteFidelity = Nothing
      End If
    End If
    Me.disposedValue = True
  End Sub

  ''' <summary>
  ''' Disposes the managed helpers and skips finalization.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    Me.Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region
End Class
