Imports Sydadex.DB.SqlServer

Namespace Anag.Articoli

    ''' <summary>Articoli dei fornitori: tabella Fornitore_Articoli, chiave IDArtForn; il campo Attivo è la colonna FLAttivo.</summary>
    Public Class ArticoliForn
        Inherits ArtBase(Of ArticoloForn, Long)

        Public Class Columns
            Public Const IDArtForn As String = "IDArtForn"
            Public Const IDArt As String = "IDArt"
            Public Const IDFornitore As String = "IDFornitore"
            Public Const CodArtForn As String = "CodArtForn"
        End Class

        Public Structure ArticoloForn
            Dim ID As Long
            Dim IDArt As Integer
            Dim IDFornitore As Integer
            Dim CodArtForn As String
            Dim Descrizione As String
            Dim PezziCartone As Integer
            Dim PalletNumImballi As Integer
            Dim PalletNumImballiStrato As Integer
            Dim PalletNumStrati As Integer
            Dim NumRigaListino As Integer
            Dim Attivo As Boolean
            Dim Nota As String

            Public Sub SetDefault()
                ID = -1 : IDArt = -1 : IDFornitore = -1 : CodArtForn = String.Empty : Descrizione = String.Empty
                PezziCartone = 1 : PalletNumImballi = 0 : PalletNumImballiStrato = 0 : PalletNumStrati = 0
                NumRigaListino = 0 : Attivo = True : Nota = String.Empty
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "Fornitore_Articoli", "IDArtForn")
            _FieldCols("Attivo") = "FLAttivo"
        End Sub

        Protected Overrides Function NewItem() As ArticoloForn
            NewItem.SetDefault()
        End Function

        ''' <summary>ID dell'articolo del fornitore con questo codice; -1 se non c'è.</summary>
        Public Function GetItemID(IDFornitore As Integer, CodArtForn As String) As Long
            Return FindID("IDFornitore = @P0 AND CodArtForn = @P1", IDFornitore, CodArtForn.Trim)
        End Function

        ''' <summary>Articolo legato al codice del fornitore; -1 se non c'è.</summary>
        Public Function GetItemIDArt(IDFornitore As Integer, CodArtForn As String) As Integer
            Return CInt(If(Scalar("SELECT TOP 1 IDArt FROM Fornitore_Articoli WHERE IDFornitore = @P0 AND CodArtForn = @P1", IDFornitore, CodArtForn.Trim), -1))
        End Function

        Public Function GetItemIDArt(IDArtForn As Long) As Integer
            Return CInt(If(Scalar("SELECT IDArt FROM Fornitore_Articoli WHERE IDArtForn = @P0", IDArtForn), -1))
        End Function

        ''' <summary>
        ''' Ultimo legame dell'articolo con il fornitore (-1 = qualunque fornitore) fra quelli del punto
        ''' vendita (-1 = qualunque); -1 se non c'è.
        ''' </summary>
        Public Function GetLastItemID(IDPV As Integer, IDFornitore As Integer, IDArt As Integer) As Long
            Return ToID(Scalar("SELECT MAX(IDArtForn) FROM Fornitore_Articoli WHERE IDArt = @P2 AND (@P1 = -1 OR IDFornitore = @P1) AND " &
                               "(@P0 = -1 OR IDArtForn IN (SELECT IDArtForn FROM Fornitore_PuntoVendita_Articoli WHERE IDPV = @P0))", IDPV, IDFornitore, IDArt))
        End Function

        ''' <summary>Azzera il numero di riga nel listino di tutti gli articoli del fornitore.</summary>
        Public Sub ResetNumeroRigaListino(IDFornitore As Integer)
            Scalar("UPDATE Fornitore_Articoli SET NumRigaListino = 0 WHERE IDFornitore = @P0", IDFornitore)
        End Sub

    End Class

End Namespace
