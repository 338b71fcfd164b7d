Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared

''' <summary>
''' Scrive le variazioni nel DB SQL Server della cassa Il Conto (DBParams): Reparti, con la famiglia
''' = codice del reparto cassa, e Articoli, le tabelle e i codici che InterfacciamentoIlConto rilegge.
''' </summary>
Public Class IlConto
    Inherits ExportsMFBase

    Public Property DBParams As MSSqlServer.DBParams
    Private ReadOnly _MSSQLServer As New MSSqlServer
    Private _dtRepartiCassa As DataTable

    ''' <summary>Aggiorna o inserisce le righe (Valori nell'ordine di Campi; il primo campo è la chiave).</summary>
    Private Sub Scrivi(Tabella As String, Campi As String(), Righe As IEnumerable(Of Object()))
        Dim Par = Campi.Select(Function(c) "@" & c).ToArray
        Dim SQL = $"IF EXISTS (SELECT 1 FROM {Tabella} WHERE {Campi(0)} = @{Campi(0)}) UPDATE {Tabella} SET " &
            String.Join(", ", Campi.Skip(1).Select(Function(c) $"{c} = @{c}")) & $" WHERE {Campi(0)} = @{Campi(0)} " &
            $"ELSE INSERT INTO {Tabella} ({String.Join(", ", Campi)}) VALUES ({String.Join(", ", Par)})"
        Using Conn = _MSSQLServer.OpenDBConn(DBParams)
            For Each Valori In Righe
                _MSSQLServer.ExecuteScalar(SQL, Conn, Par, Valori)
            Next
        End Using
    End Sub

    ''' <summary>Il conto chiama famiglia il reparto cassa: ne serve il codice per ID.</summary>
    Private Function CodiceFamiglia(IDRepartoCassa As Object) As Object
        Dim r = _dtRepartiCassa?.Select($"ID = {CInt(IDRepartoCassa)}")
        Return If(r Is Nothing OrElse r.Length = 0, DBNull.Value, r(0)("Codice"))
    End Function

    Public Overrides Sub ApplicaRepartiCassa(RepartiCassa As DataTable)
        _dtRepartiCassa = RepartiCassa
    End Sub

    Public Overrides Sub ApplicaHoReCaReparti(HoReCaReparti As DataTable)
        Scrivi("Reparti", {"IDReparto", "Descrizione", "IDFamiglia"},
               HoReCaReparti.Rows.Cast(Of DataRow).Select(Function(r) New Object() {CInt(r("Codice")), r("Descrizione").ToString, CodiceFamiglia(r("IDRepartoCassa"))}))
        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Database, $"Il Conto: scritti {HoReCaReparti.Rows.Count} reparti.", Nothing, Nothing)
    End Sub

    Public Overrides Sub ApplicaVarArt()
        If _dsVarArt Is Nothing Then Return
        Scrivi("Articoli", {"Codice", "Descrizione", "IDFamiglia", "Prezzo"},
               _dsVarArt.Tables("Articolo").Rows.Cast(Of DataRow).Where(Function(r) r.RowState <> DataRowState.Deleted).Select(
                   Function(r) New Object() {r("Codice").ToString.Trim, r("Descrizione").ToString, CodiceFamiglia(r("IDRepartoCassa")),
                       r.GetChildRows("Articoli_PrezziVendita").Where(Function(p) CInt(p("IDClusterPrezzi")) = PuntoVendita.IDClusterPrezzi).Select(Function(p) p("PrezzoVend")).FirstOrDefault}))
        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Database, $"Il Conto: scritti {_dsVarArt.Tables("Articolo").Rows.Count} articoli.", Nothing, Nothing)
    End Sub

    ' Il Conto non ha tabelle per queste anagrafiche che InterfacciamentoIlConto legga.
    Public Overrides Sub ApplicaAliquoteIVA(AliquoteIVA As DataTable)
    End Sub
    Public Overrides Sub ApplicaClientiFatt(ClientiFatturazione As DataTable)
    End Sub
    Public Overrides Sub ApplicaHoReCaCentriPreparazione(HoReCaCentriPreparazione As DataTable)
    End Sub
    Public Overrides Sub ApplicaInfoFidelity(InfoFidelity As DataSet)
    End Sub
End Class
