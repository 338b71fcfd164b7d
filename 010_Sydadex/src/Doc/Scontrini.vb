Imports System.Collections.ObjectModel
Imports Sydadex.Base.Enumerati
Imports Sydadex.DB.SqlServer

Namespace Doc

    ''' <summary>Scontrini (tabella Scontrino, vista viewScontrino con i codici di PV, cassa e operatore).</summary>
    Public Class Scontrini
        Inherits DocBase

        ''' <summary>
        ''' Column names of the receipt as string constants. CodRegCassa and CodOperatoreRegCassa
        ''' are code columns, not the ID fields of the structure.
        ''' </summary>
        Public Class Columns
            Public Const IDScontrino = "IDScontrino", IDPV = "IDPV", CodTipo = "CodTipo", CodStato = "CodStato", Inizio = "Inizio",
                NumTransazione = "NumTransazione", NumFiscale = "NumFiscale", Totale = "Totale", CodTessera = "CodTessera",
                CodRegCassa = "CodRegCassa", CodOperatoreRegCassa = "CodOperatoreRegCassa"
        End Class

        ' ScontrinoTipo.FiscaleEmesso and Scontrini_Tipo.Fiscale: the same issued fiscal receipt type.
        Public Enum ScontrinoTipo As Short
            ''' <summary>
            ''' The value is taken from Scontrini_Tipo.Fiscale, so converting between the two enums
            ''' keeps the same Short value.
            ''' </summary>
            FiscaleEmesso = Scontrini_Tipo.Fiscale
        End Enum

        ''' <summary>
        ''' Receipt header. The first GetItemID identifies it by IDPV, IDRegCassa, NumTransazione
        ''' and Inizio, while CodPV, CodRegCassa and CodOperatoreRegCassa hold the matching codes.
        ''' </summary>
        Public Structure Scontrino
            Dim ID As Long
            Dim IDPV As Integer
            Dim IDRegCassa As Integer
            Dim IDOperatoreRegCassa As Integer
            Dim CodTipo As Scontrini_Tipo
            Dim CodStato As Scontrini_Stato
            Dim NumTransazione As Integer
            Dim NumFiscale As Integer
            Dim Inizio As Date
            Dim Fine As Date
            Dim NumPezzi As Integer
            Dim Totale As Decimal
            Dim Resto As Decimal
            Dim CodTessera As String
            Dim CodClienteFatt As String
            Dim Elaborato As Boolean
            Dim CodPV As String
            Dim CodRegCassa As String
            Dim CodOperatoreRegCassa As String

            ''' <summary>
            ''' A new receipt defaults to a sale (Vendita) in state Emesso, with -1 IDs and the 1900
            ''' date sentinel. Emesso is not the Valido state that SetStatoAnullato writes when the
            ''' cancel flag is cleared.
            ''' </summary>
            Public Sub SetDefault()
                ID = -1 : IDPV = -1 : IDRegCassa = -1 : IDOperatoreRegCassa = -1
                CodTipo = Scontrini_Tipo.Vendita : CodStato = Scontrini_Stato.Emesso
                NumTransazione = 0 : NumFiscale = 0 : Inizio = #1/1/1900# : Fine = #1/1/1900#
                NumPezzi = 0 : Totale = 0 : Resto = 0
                CodTessera = String.Empty : CodClienteFatt = String.Empty : Elaborato = False
                CodPV = String.Empty : CodRegCassa = String.Empty : CodOperatoreRegCassa = String.Empty
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "Scontrino", "viewScontrino", "IDScontrino", {"IDScontrino"})
        End Sub

        ''' <summary>Scontrino del PV e della cassa con quel numero di transazione e inizio; -1 se non c'è.</summary>
        Public Function GetItemID(IDPV As Integer, IDRegCassa As Integer, NumTransazione As Integer, Inizio As Date) As Long
            ' Inizio is compared including its time, unlike the other overload. The caller must
            ' pass the exact start timestamp stored for the transaction.
            Return FindID("IDPV = @p0 AND IDRegCassa = @p1 AND NumTransazione = @p2 AND Inizio = @p3", IDPV, IDRegCassa, NumTransazione, Inizio)
        End Function

        ''' <summary>Scontrino del giorno con quel numero fiscale (e, con NumRiga diverso da -1, con quella riga); -1 se non c'è.</summary>
        Public Function GetItemID(IDPV As Integer, IDRegCassa As Integer, NumFiscale As Long, NumRiga As Integer, Data As Date) As Long
            ' Matches the day through CAST(Inizio AS date) = Data.Date. With NumRiga -1 the first
            ' OR branch is true and the detail check is skipped; with NumRiga 3 the receipt
            ' qualifies only if ScontrinoDettaglio holds a row 3 for it. The subquery refers to
            ' the outer row as Scontrino.
            Return FindID("IDPV = @p0 AND IDRegCassa = @p1 AND NumFiscale = @p2 AND CAST(Inizio AS date) = @p3 AND " &
                          "(@p4 = -1 OR EXISTS (SELECT * FROM ScontrinoDettaglio D WHERE D.IDScontrino = Scontrino.IDScontrino AND D.NumRiga = @p4))",
                          IDPV, IDRegCassa, NumFiscale, Data.Date, NumRiga)
        End Function

        Public Function GetItem(ID As Long) As Scontrino
            Return ReadItem(Of Scontrino)(ID)
        End Function

        ''' <summary>
        ''' ByRef returns the new ID to the caller's variable.
        ''' </summary>
        Public Sub AddItem(ByRef Item As Scontrino)
            Item.ID = InsertItem(Item)
        End Sub

        Public Sub UpdItem(ByRef Item As Scontrino)
            UpdateItem(Item)
        End Sub

        Public Sub SetStatoAnullato(ID As Long, Annullato As Boolean)
            ' True writes Annullato and False writes Valido, so a receipt un-cancelled here does
            ' not return to Emesso.
            Scalar("UPDATE Scontrino SET CodStato = @p0 WHERE IDScontrino = @p1", If(Annullato, Scontrini_Stato.Annullato, Scontrini_Stato.Valido), ID)
        End Sub

        ''' <summary>Esportazione eseguita per tutti gli scontrini del giorno.</summary>
        Public Overloads Sub SetExportFlag(Data As Date)
            ' The filter has no IDPV, so the day is flagged for every store, unlike
            ' SetExportFlagContabilita.
            SetFlag("FLEsportato", "CAST(Inizio AS date) = @p0", Data.Date)
        End Sub

        ''' <summary>Giorni (yyyyMMdd) con scontrini del PV non ancora esportati.</summary>
        Public Function DateToExport(IDPV As Integer) As String()
            ' Style 112 turns Inizio into an eight-character yyyyMMdd string, and DISTINCT leaves
            ' one per day. The year comes first and the width is fixed, so ORDER BY 1 gives
            ' chronological order. No pending receipts give an empty array.
            Return Query("SELECT DISTINCT CONVERT(char(8), Inizio, 112) FROM Scontrino WHERE IDPV = @p0 AND FLEsportato = 0 ORDER BY 1", IDPV).
                Rows.Cast(Of DataRow).Select(Function(R) CStr(R(0))).ToArray()
        End Function

        ''' <summary>Giorni con scontrini del PV non ancora esportati in contabilità.</summary>
        Public Function DateToExportContabilita(IDPV As Integer) As Collection(Of Date)
            Dim Dates As New Collection(Of Date)
            ' CAST to date collapses the receipts to one ascending row per day. Once a day is
            ' exported, pass it with the same IDPV to SetExportFlagContabilita so it drops out of
            ' this list.
            For Each R As DataRow In Query("SELECT DISTINCT CAST(Inizio AS date) FROM Scontrino WHERE IDPV = @p0 AND FLEsportatoContabilita = 0 ORDER BY 1", IDPV).Rows
                Dates.Add(CDate(R(0)))
            Next
            ' Empty when every receipt of the store is already flagged.
            Return Dates
        End Function

        Public Sub SetExportFlagContabilita(IDPV As Integer, Data As Date)
            SetFlag("FLEsportatoContabilita", "IDPV = @p0 AND CAST(Inizio AS date) = @p1", IDPV, Data.Date)
        End Sub

    End Class

    ''' <summary>Righe degli scontrini (tabella ScontrinoDettaglio, chiave IDScontrino e NumRiga).</summary>
    Public Class ScontriniDettaglio
        Inherits DocRigheBase

        ''' <summary>
        ''' Constants are shared, so inheriting makes ScontriniDettaglio.Columns.X give the same
        ''' string as ScontrinoDettaglio.Columns.X.
        ''' </summary>
        Public Class Columns
            Inherits ScontrinoDettaglio.Columns
        End Class

        ''' <summary>
        ''' One receipt line, keyed by IDScontrino and NumRiga. Quantita is an Integer, while Peso
        ''' carries a weight as Decimal.
        ''' </summary>
        Public Structure ScontrinoDettaglio
            ''' <summary>
            ''' Includes names such as DescrRepartoCassa, CodRaccoltaFidelity and the tender flags,
            ''' which are not fields of this structure.
            ''' </summary>
            Public Class Columns
                Public Const IDScontrino = "IDScontrino", NumRiga = "NumRiga", CodTipo = "CodTipo", CodStato = "CodStato", Codice = "Codice",
                    Descrizione = "Descrizione", Quantita = "Quantita", Importo = "Importo", AliquotaIVA = "AliquotaIVA", Peso = "Peso",
                    Punti = "Punti", CodRepartoCassa = "CodRepartoCassa", DescrRepartoCassa = "DescrRepartoCassa",
                    CodRaccoltaFidelity = "CodRaccoltaFidelity", FLTenderElettronico = "FLTenderElettronico",
                    FLTenderBuonoPasto = "FLTenderBuonoPasto", FLTenderBuonoPastoElettronico = "FLTenderBuonoPastoElettronico",
                    TenderFLBuonoSconto = "TenderFLBuonoSconto"
            End Class

            Dim IDScontrino As Long
            Dim NumRiga As Integer
            Dim CodTipo As ScontrinoDettaglio_Tipo
            Dim CodStato As ScontrinoDettaglio_Stato
            Dim CodTipoInput As ScontrinoDettaglio_TipoInput
            Dim CodTipoPrezzo As ScontrinoDettaglio_TipoPrezzo
            Dim CodTipoOfferta As OffertaDettaglio_Tipo
            Dim Codice As String
            Dim Descrizione As String
            Dim Quantita As Integer
            Dim Importo As Decimal
            Dim AliquotaIVA As Decimal
            Dim Peso As Decimal
            Dim IDRepartoCassa As Integer
            Dim IDRepStatPV As Integer
            Dim IDRaccoltaFid As Integer
            Dim Punti As Integer
            Dim IsOffertaFid As Boolean
            Dim FLFidelityImported As Boolean
            Dim InfoDC As String

            ''' <summary>
            ''' Enum codes start at the value 0 through Nothing, and IDs start at -1.
            ''' </summary>
            Public Sub SetDefault()
                IDScontrino = -1 : NumRiga = 0
                CodTipo = Nothing : CodStato = Nothing : CodTipoInput = Nothing : CodTipoPrezzo = Nothing : CodTipoOfferta = Nothing
                Codice = String.Empty : Descrizione = String.Empty
                Quantita = 0 : Importo = 0 : AliquotaIVA = 0 : Peso = 0
                IDRepartoCassa = -1 : IDRepStatPV = -1 : IDRaccoltaFid = -1 : Punti = 0
                IsOffertaFid = False : FLFidelityImported = False : InfoDC = String.Empty
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            ' IDScontrino is the only parent column passed.
            MyBase.New(DBParams, "ScontrinoDettaglio", "viewScontrinoDettaglio", "IDScontrino")
        End Sub

        ''' <summary>
        ''' Unlike invoice and inventory lines, NumRiga is not computed here; the caller must set it
        ''' before inserting.
        ''' </summary>
        Public Sub AddItem(ByRef Item As ScontrinoDettaglio)
            InsertItem(Item, False)
        End Sub

    End Class

End Namespace
