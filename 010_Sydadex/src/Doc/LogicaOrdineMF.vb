Imports System.Data.SqlClient
Imports Sydadex.DB.SqlServer

Namespace Doc

    ''' <summary>
    ''' Ordine multi-fornitore di un PV: ogni riga d'articolo va al fornitore che nel PV lo ha
    ''' ordinabile (l'ultimo legame articolo-fornitore registrato).
    ''' </summary>
    Public Class LogicaOrdineMF
        Implements IDisposable

        Private _DBConn As SqlConnection
        Private _IDPV As Integer = -1

        Public Sub New(DBParams As MSSqlServer.DBParams)
            _DBConn = New MSSqlServer().OpenDBConn(DBParams)
        End Sub

        Public Sub Init(PuntoVendita As Anag.PuntiVendita.PuntoVendita)
            _IDPV = PuntoVendita.ID
        End Sub

        ''' <summary>Fornitore, codice, pezzi per cartone e deposito della riga; senza fornitore la riga resta non ordinabile.</summary>
        Public Sub AssignRow2Forn(ByRef Riga As DocAcqRighe.DocAcqRiga)
            Dim Dt = New MSSqlServer().GetDataTable("SELECT TOP 1 F.IDFornitore, F.CodArtForn, F.PezziCartone, P.IDDepositoForn FROM Fornitore_Articoli F " &
                                                    "JOIN Fornitore_PuntoVendita_Articoli P ON P.IDArtForn = F.IDArtForn " &
                                                    "WHERE F.IDArt = @p0 AND P.IDPV = @p1 AND P.FLOrdinabile = 1 ORDER BY F.IDArtForn DESC", _DBConn,
                                                    ParamNames:={"@p0", "@p1"}, ParamValues:={Riga.IDArt, _IDPV})
            Riga.Ordinabile = Dt.Rows.Count > 0
            If Not Riga.Ordinabile Then
                Riga.IDFornitore = -1
                Return
            End If
            Dim R = Dt.Rows(0)
            Riga.IDFornitore = CInt(R("IDFornitore"))
            Riga.CodArtForn = R("CodArtForn").ToString
            ' Una colonna NULL dà il valore di SetDefault di DocAcqRiga.
            Riga.PezziCartone = If(IsDBNull(R("PezziCartone")), 1, CInt(R("PezziCartone")))
            Riga.IDDeposito = If(IsDBNull(R("IDDepositoForn")), -1, CInt(R("IDDepositoForn")))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _DBConn IsNot Nothing Then _DBConn.Dispose()
            _DBConn = Nothing
        End Sub

    End Class

End Namespace
