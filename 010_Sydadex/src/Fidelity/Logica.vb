Imports System.Data.SqlClient
Imports Sydadex.DB.SqlServer

Namespace Fidelity

    ''' <summary>Dati fidelity da inviare alle casse.</summary>
    Public Class Logica

        Private ReadOnly _DBParams As MSSqlServer.DBParams
        Private ReadOnly _PassPhrase As String

        ' Tables of the DataSet, in the order of the SELECTs below.
        Private Shared ReadOnly _Tables As String() = {"RaccoltaFidelity", "CategoriaTessereFidelity", "TesseraFidelity", "SaldoAccumulatoreFid", "TesseraFidelity_Movimenti"}

        Public Sub New(DBParams As MSSqlServer.DBParams, PassPhrase As String)
            _DBParams = DBParams
            _PassPhrase = PassPhrase
        End Sub

        ''' <summary>
        ''' Raccolte e categorie, le tessere del punto vendita (IDPV -1: tutte) con movimenti non ancora inviati, i
        ''' loro saldi (relazione TessereFid_SaldoAccumulatoreFid, raccolte più recenti prima) e quei movimenti.
        ''' Nome e cognome del titolare sono decifrati con la pass phrase.
        ''' </summary>
        Public Function GetDatasetTessereFid(IDPV As Integer, PassPhrase As String) As DataSet
            ' Cards of the store with movements not yet sent.
            Const Tessere = " WHERE (@IDPV = -1 OR T.IDPV = @IDPV) AND EXISTS (SELECT * FROM TessFidMov M WHERE M.IDTessFid = T.IDTessFid AND M.FLExport = 0)"
            Dim SQL = "SELECT Codice, Descrizione, DataInizio, DataFine, DataFineRitiroPremi FROM RaccoltaFid;" &
                "SELECT Codice, Descrizione FROM CategoriaTessFid;" &
                "SELECT T.Codice, CONVERT(nvarchar(100), DECRYPTBYPASSPHRASE(@PassPhrase, C.Nome)) AS Nome, " &
                "CONVERT(nvarchar(100), DECRYPTBYPASSPHRASE(@PassPhrase, C.Cognome)) AS Cognome, T.CodStato, T.DataScadenza, K.Codice AS CodCatTessFid " &
                "FROM TesseraFid T INNER JOIN CategoriaTessFid K ON K.IDCategoriaTessFid = T.IDCategoriaTessFid LEFT JOIN ClienteFid C ON C.IDClienteFid = T.IDClienteFid" & Tessere & ";" &
                "SELECT T.Codice AS CodTessFid, R.Codice AS CodRaccoltaFid, A.SaldoTotale, A.DataUltimaSpesa FROM AccumulatoreFid A " &
                "INNER JOIN TesseraFid T ON T.IDTessFid = A.IDTessFid INNER JOIN RaccoltaFid R ON R.IDRaccoltaFid = A.IDRaccoltaFid" & Tessere & " ORDER BY R.DataInizio DESC;" &
                "SELECT M.IDTessFidMov FROM TessFidMov M INNER JOIN TesseraFid T ON T.IDTessFid = M.IDTessFid WHERE M.FLExport = 0 AND (@IDPV = -1 OR T.IDPV = @IDPV)"
            Dim Ds As New DataSet
            Using Conn = New MSSqlServer().OpenDBConn(_DBParams), Cmd As New SqlCommand(SQL, Conn) With {.CommandTimeout = 360}, Da As New SqlDataAdapter(Cmd)
                Cmd.Parameters.AddWithValue("@IDPV", IDPV)
                Cmd.Parameters.AddWithValue("@PassPhrase", If(PassPhrase, _PassPhrase))
                Da.Fill(Ds)
            End Using
            For i = 0 To _Tables.Length - 1
                Ds.Tables(i).TableName = _Tables(i)
            Next
            Ds.Relations.Add("TessereFid_SaldoAccumulatoreFid", Ds.Tables("TesseraFidelity").Columns("Codice"), Ds.Tables("SaldoAccumulatoreFid").Columns("CodTessFid"), False)
            Return Ds
        End Function

    End Class

End Namespace
