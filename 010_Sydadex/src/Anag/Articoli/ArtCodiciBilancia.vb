Imports Sydadex.Base
Imports Sydadex.DB.SqlServer

Namespace Anag.Articoli

    ''' <summary>
    ''' Codici bilancia (PLU) degli articoli per banco bilancia: tabella Articolo_CodiciBilancia, chiave
    ''' IDArtCodBilancia; ItemList ha chiave (Codice, IDBancoBilancia). I campi Stato e Tipo sono le colonne CodStato e CodTipo.
    ''' </summary>
    Public Class ArtCodiciBilancia
        Inherits ArtBase(Of ArtCodiceBilancia, Integer)

        ''' <summary>
        ''' Field names match view columns except three. ID maps to IDArtCodBilancia, and Stato and
        ''' Tipo are mapped by the constructor. DataRow2Item reads every public field, but AddItem
        ''' and UpdItem write only the fields that are columns of the table.
        ''' </summary>
        Public Structure ArtCodiceBilancia
            Dim ID As Integer
            Dim IDArt As Integer
            Dim IDArtCodCassa As Integer
            Dim IDBancoBilancia As Integer
            Dim Codice As String
            Dim Stato As Enumerati.ArtCodiceBilancia_Stato
            Dim Tipo As Enumerati.ArtCodiceBilancia_Tipo
            Dim Descrizione As String
            Dim CodTasto As Short
            Dim CodLayout As Short
            Dim Prezzo As Decimal
            Dim ScontoVal As Decimal
            Dim Tara As Decimal
            Dim GGConservazione As Short
            Dim Etichetta1 As String
            Dim Etichetta2 As String
            Dim Etichetta3 As String
            Dim Etichetta4 As String
            Dim Etichetta5 As String
            Dim Etichetta6 As String
            Dim Etichetta7 As String
            Dim Etichetta8 As String
            Dim Etichetta9 As String
            Dim Etichetta10 As String
            Dim FLTracciabilita As Boolean
            Dim Varieta As String
            Dim Origine As String
            Dim Categoria As String
            Dim Calibro As String

            ''' <summary>
            ''' These values stay whenever a column is NULL or missing from the view. A whole
            ''' default item with ID -1 is what GetItem returns when no row matches.
            ''' </summary>
            Public Sub SetDefault()
                ID = -1 : IDArt = -1 : IDArtCodCassa = -1 : IDBancoBilancia = -1 : Codice = String.Empty
                Stato = Enumerati.ArtCodiceBilancia_Stato.Nuovo : Tipo = 0 : Descrizione = String.Empty
                CodTasto = 0 : CodLayout = 0 : Prezzo = 0 : ScontoVal = 0 : Tara = 0 : GGConservazione = 0
                Etichetta1 = String.Empty : Etichetta2 = String.Empty : Etichetta3 = String.Empty : Etichetta4 = String.Empty : Etichetta5 = String.Empty
                Etichetta6 = String.Empty : Etichetta7 = String.Empty : Etichetta8 = String.Empty : Etichetta9 = String.Empty : Etichetta10 = String.Empty
                FLTracciabilita = False : Varieta = String.Empty : Origine = String.Empty : Categoria = String.Empty : Calibro = String.Empty
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            ' Codice plus IDBancoBilancia go to AnagBase as the key fields instead of the identity
            ' column.
            MyBase.New(DBParams, "Articolo_CodiciBilancia", "IDArtCodBilancia", {"Codice", "IDBancoBilancia"})
            ' ColumnOf uses these entries both when reading and when writing, so Stato is loaded
            ' from and saved to CodStato.
            _FieldCols("Stato") = "CodStato"
            _FieldCols("Tipo") = "CodTipo"
        End Sub

        ''' <summary>
        ''' NewItem is also the implicit return variable. It starts as an all-zero structure
        ''' (Nothing strings, 0 IDs), and SetDefault fills it before it is returned.
        ''' </summary>
        Protected Overrides Function NewItem() As ArtCodiceBilancia
            NewItem.SetDefault()
        End Function

        ''' <summary>ID del codice nel banco bilancia; -1 se non c'è.</summary>
        Public Function GetItemID(Codice As String, IDBancoBilancia As Integer) As Integer
            Return FindID("Codice = @P0 AND IDBancoBilancia = @P1", Codice.Trim, IDBancoBilancia)
        End Function

        ''' <summary>Articolo del codice bilancia (in qualunque banco); -1 se non c'è.</summary>
        Public Function GetItemIDArt(Codice As String) As Integer
            ' Nothing from Scalar (no row, or a NULL IDArt) becomes -1. If the same code is in
            ' several banks, TOP 1 has no ORDER BY, so any one of their articles may come back.
            Return CInt(If(Scalar("SELECT TOP 1 IDArt FROM Articolo_CodiciBilancia WHERE Codice = @P0", Codice.Trim), -1))
        End Function

        ''' <summary>Dopo l'invio alle bilance il codice torna Allineato.</summary>
        Public Sub ResetCodStato(ID As Integer)
            ' The ID is @P0 and the state @P1, matching the order of the values. DBValue sends the
            ' enum to SQL as its underlying integer.
            Scalar("UPDATE Articolo_CodiciBilancia SET CodStato = @P1 WHERE IDArtCodBilancia = @P0", ID, Enumerati.ArtCodiceBilancia_Stato.Allineato)
        End Sub

        Public Function ItemListVarOfferte() As DataTable
            ' An article in several open offer lines yields one row per line. That is why the key
            ' is IDOffertaDettaglio plus IDArtCodBilancia rather than the identity alone.
            Return ListVarOfferte()
        End Function

    End Class

End Namespace
