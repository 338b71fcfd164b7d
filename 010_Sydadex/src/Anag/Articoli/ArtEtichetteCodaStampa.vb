Imports Sydadex.DB.SqlServer

Namespace Anag.Articoli

    ''' <summary>
    ''' Coda di stampa delle etichette: una riga per articolo (tabella Articolo_EtichetteCodaStampa) con
    ''' il numero di etichette scaffale e prodotto da stampare e i motivi della stampa; ogni richiesta
    ''' somma le etichette e aggiunge i suoi motivi a quelli già in coda.
    ''' </summary>
    Public Class ArtEtichetteCodaStampa
        Inherits AnagBase

        ''' <summary>Numero di etichette scaffale: Standard = quelle previste dall'articolo.</summary>
        Public Enum TipoSetFlagStampaScaffale
            Standard = 0
        End Enum

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "Articolo_EtichetteCodaStampa", "Articolo_EtichetteCodaStampa", {"IDArt"})
        End Sub

        ''' <summary>
        ''' Accoda etichette scaffale. NumEtichette 0 (Standard) = quelle dell'articolo; PrezzoRibassato e
        ''' PrezzoAumentato confrontano il prezzo vecchio con il nuovo; Manuale = richiesta da terminale,
        ''' con Nota come testo.
        ''' </summary>
        Public Sub SetFlagEtichettaScaffale(IDArt As Integer, NumEtichette As Integer, NuovoArticolo As Boolean, NuovoCodice As Boolean,
                                            DescrizioneVariata As Boolean, UMVariata As Boolean, Optional PrezzoRibassato As Boolean = False,
                                            Optional PrezzoAumentato As Boolean = False, Optional Manuale As Boolean = False,
                                            Optional Nota As String = Nothing, Optional StatoAssortimentoVariato As Boolean = False)
            Accoda("FLScaffale = 1, NumEtichetteScaffale = NumEtichetteScaffale + @P1, FLNuovoArticolo = FLNuovoArticolo | @P2, " &
                   "FLNuovoCodice = FLNuovoCodice | @P3, FLDescrizioneVariata = FLDescrizioneVariata | @P4, FLUMVariata = FLUMVariata | @P5, " &
                   "FLPrezzoRibassato = FLPrezzoRibassato | @P6, FLPrezzoAumentato = FLPrezzoAumentato | @P7, FLManuale = FLManuale | @P8, " &
                   "Nota = COALESCE(@P9, Nota), FLStatoAssortimentoVariato = FLStatoAssortimentoVariato | @P10",
                   IDArt, NumEtichette, NuovoArticolo, NuovoCodice, DescrizioneVariata, UMVariata, PrezzoRibassato, PrezzoAumentato, Manuale, Nota, StatoAssortimentoVariato)
        End Sub

        ''' <summary>Accoda Quantita etichette prodotto.</summary>
        Public Sub SetFlagEtichettaProdotto(IDArt As Integer, Quantita As Integer)
            Accoda("NumEtichetteProdotto = NumEtichetteProdotto + @P1", IDArt, Quantita)
        End Sub

        Private Sub Accoda(SetSQL As String, ParamArray Values As Object())
            _MSSqlServer.ExecuteScalar("IF NOT EXISTS (SELECT 1 FROM Articolo_EtichetteCodaStampa WHERE IDArt = @P0) INSERT INTO Articolo_EtichetteCodaStampa (IDArt) VALUES (@P0); " &
                                       $"UPDATE Articolo_EtichetteCodaStampa SET {SetSQL}, DataIns = GETDATE() WHERE IDArt = @P0", _DBConn,
                                       Values.Select(Function(V, i) "@P" & i).ToArray(), Values)
        End Sub

    End Class

End Namespace
