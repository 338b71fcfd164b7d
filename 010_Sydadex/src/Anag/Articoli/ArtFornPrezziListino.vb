Imports Sydadex.Base
Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared

Namespace Anag.Articoli

    ''' <summary>
    ''' Prezzi di listino degli articoli dei fornitori per cluster e periodo: tabella
    ''' Fornitore_Articoli_PrezziListino, chiave IDArtFornPrezzoListino. Una data di fine validità
    ''' 1/1/1900 vuol dire senza fine. PrezzoNetto si calcola alla lettura da prezzo, costi e sconti; il campo Tipo è la colonna CodTipo.
    ''' </summary>
    Public Class ArtFornPrezziListino
        Inherits ArtBase(Of ArtFornPrezzoListino, Long)

        Public Structure ArtFornPrezzoListino
            Dim ID As Long
            Dim IDArtForn As Long
            Dim IDClusterPrezzi As Integer
            Dim Tipo As Enumerati.ArtFornPrezzoListino_Tipo
            Dim DataInizioValidita As Date
            Dim DataFineValidita As Date
            Dim Prezzo As Decimal
            Dim CostoAggVal As Decimal
            Dim CostoAggPerc As Decimal
            Dim ScontoVal As Decimal
            ''' <summary>Sconti percentuali in cascata, es. "10+5".</summary>
            Dim ScontoPerc As String
            Dim Nota As String
            ' Dalla vista / calcolato
            Dim IDFornitore As Integer
            Dim PrezzoNetto As Decimal

            Public Sub SetDefault()
                ID = -1 : IDArtForn = -1 : IDClusterPrezzi = -1 : Tipo = 0
                DataInizioValidita = Now.Date : DataFineValidita = #1/1/1900#
                Prezzo = 0 : CostoAggVal = 0 : CostoAggPerc = 0 : ScontoVal = 0 : ScontoPerc = String.Empty : Nota = String.Empty
                IDFornitore = -1 : PrezzoNetto = 0
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "Fornitore_Articoli_PrezziListino", "IDArtFornPrezzoListino")
            _FieldCols("Tipo") = "CodTipo"
        End Sub

        Protected Overrides Function NewItem() As ArtFornPrezzoListino
            NewItem.SetDefault()
        End Function

        Public Overrides Function DataRow2Item(Row As DataRow) As ArtFornPrezzoListino
            DataRow2Item = MyBase.DataRow2Item(Row)
            DataRow2Item.PrezzoNetto = MathFunctions.ImportoNetto(DataRow2Item.Prezzo, DataRow2Item.CostoAggVal, DataRow2Item.CostoAggPerc, DataRow2Item.ScontoVal, DataRow2Item.ScontoPerc, , 4)
        End Function

        Public Function GetItemID(IDArtForn As Long, IDClusterPrezzi As Integer, Tipo As Enumerati.ArtFornPrezzoListino_Tipo, DataInizioValidita As Date, DataFineValidita As Date) As Long
            Return FindID("IDArtForn = @P0 AND IDClusterPrezzi = @P1 AND CodTipo = @P2 AND DataInizioValidita = @P3 AND DataFineValidita = @P4",
                          IDArtForn, IDClusterPrezzi, Tipo, DataInizioValidita, DataFineValidita)
        End Function

        ''' <summary>Prezzo valido alla data (iniziato e non finito), il più recente; -1 se nessuno.</summary>
        Public Function GetValidItemID(IDArtForn As Long, IDClusterPrezzi As Integer, Data As Date) As Long
            Return ToID(Scalar("SELECT TOP 1 IDArtFornPrezzoListino FROM Fornitore_Articoli_PrezziListino WHERE IDArtForn = @P0 AND IDClusterPrezzi = @P1 " &
                               "AND DataInizioValidita <= @P2 AND (DataFineValidita IS NULL OR DataFineValidita <= '19000101' OR DataFineValidita >= @P2) ORDER BY DataInizioValidita DESC, IDArtFornPrezzoListino DESC",
                               IDArtForn, IDClusterPrezzi, Data.Date))
        End Function

    End Class

End Namespace
