Imports Sydadex.DB.SqlServer

Namespace Anag

    ''' <summary>Layout delle etichette (tabella Etichetta_Layout).</summary>
    Public Class LayoutEtichette
        Inherits AnagTabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "Etichetta_Layout", "IDLayoutEtichetta")
        End Sub

        ' Standard, ArticoliStandard and EtichettaStandard (and the three Offerta names) are the
        ' same two label kinds under the names of different import flows.
        Public Enum TipoLayout As Short
            Standard = 0
            ArticoliStandard = 0
            EtichettaStandard = 0
            Offerta = 1
            ArticoliOfferte = 1
            EtichettaOfferta = 1
            LayoutEtichetta12x14 = 2
            LayoutEtichetta18x24 = 3
            LayoutEtichetta20x30_Vertc = 4
            LayoutEtichetta20x30_Obliq = 5
            LayoutEtichetta20x30_Oriz = 6
        End Enum

        Public Structure LayoutEtichetta
            Dim ID As Integer, Tipo As TipoLayout, Codice, Descrizione, FileLayout As String, [Default] As Boolean

            Public Sub SetDefault()
                ID = -1 : Tipo = TipoLayout.Standard : Codice = "" : Descrizione = "" : FileLayout = "" : [Default] = False
            End Sub
        End Structure

        ''' <summary>Il layout predefinito del tipo ([Default] = 1); -1 se non c'è.</summary>
        Public Function GetDefaultItemID(Tipo As TipoLayout) As Integer
            Return FindID({"Tipo", "Default"}, CShort(Tipo), True)
        End Function

        Public Function GetItem(ID As Integer) As LayoutEtichetta
            GetItem.SetDefault()
            Return Read(GetItem, ID)
        End Function

        Public Sub AddItem(ByRef Item As LayoutEtichetta)
            Item.ID = Insert(Item)
        End Sub

        Public Sub UpdItem(ByRef Item As LayoutEtichetta)
            Update(Item)
        End Sub

    End Class

End Namespace
