Imports Sydadex.DB.SqlServer

Namespace Anag

    ''' <summary>Reparti HoReCa per punto vendita (tabella HoReCa_Reparto).</summary>
    Public Class HoReCaReparti
        Inherits AnagTabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            ' Table HoReCa_Reparto with key IDHoReCaReparto.
            MyBase.New(DBParams, "HoReCa_Reparto", "IDHoReCaReparto")
        End Sub

        ''' <summary>
        ''' Stored as Short in TastoCodDimensione. Normale is 0, so SetDefault gives the same value
        ''' as a zeroed structure.
        ''' </summary>
        Public Enum DimensioneTasto As Short
            Normale = 0
            Doppio = 1
        End Enum

        Public Structure HoReCaReparto
            ''' <summary>
            ''' IDAliquotaIVAVendita and IDAliquotaIVAMescita are two separate rate links. Only the
            ''' five-argument GetItemID fills them on insert. The colour fields are Integer and
            ''' default to 0.
            ''' </summary>
            Dim ID, IDPV, IDRepartoCassa, IDAliquotaIVAVendita, IDAliquotaIVAMescita, TastoColoreSfondo, TastoColoreCarattere As Integer, Codice, Descrizione, TastoFontName As String
            ''' <summary>
            ''' TastoFontSize is a Byte, so only 0 to 255 fit. All the Boolean flags default to
            ''' False.
            ''' </summary>
            Dim Lotterie, Banco, Tavoli, ProfiloTerm1, ProfiloTerm2, ProfiloTerm3, TastoFontFLPredefinito, TastoFontFLGrassetto As Boolean, TastoFontSize As Byte, TastoCodDimensione As DimensioneTasto

            Public Sub SetDefault()
                ' -1 means that no link is set. The colours start at 0, not -1.
                ID = -1 : IDPV = -1 : IDRepartoCassa = -1 : IDAliquotaIVAVendita = -1 : IDAliquotaIVAMescita = -1 : TastoColoreSfondo = 0 : TastoColoreCarattere = 0
                Codice = "" : Descrizione = "" : TastoFontName = "" : TastoFontSize = 0 : TastoCodDimensione = DimensioneTasto.Normale
                Lotterie = False : Banco = False : Tavoli = False : ProfiloTerm1 = False : ProfiloTerm2 = False : ProfiloTerm3 = False : TastoFontFLPredefinito = False : TastoFontFLGrassetto = False
            End Sub
        End Structure

        ''' <summary>ID del reparto del punto vendita; -1 se non c'è.</summary>
        Public Overloads Function GetItemID(IDPV As Integer, Codice As String) As Integer
            ' Lookup only: this overload never inserts. A Nothing Codice throws at Trim.
            Return FindID({"IDPV", "Codice"}, IDPV, Codice.Trim)
        End Function

        ''' <summary>Come sopra; se non c'è e AddIfNotExists è True lo inserisce sul reparto cassa dato.</summary>
        Public Overloads Function GetItemID(IDPV As Integer, Codice As String, IDRepartoCassa As Integer, AddIfNotExists As Boolean) As Integer
            ' A row inserted here gets its trimmed code as the description and the given cash
            ' department. The VAT rate links are not in the insert list.
            Return FindOrAdd(AddIfNotExists, {"IDPV", "Codice"}, {IDPV, Codice.Trim}, {"Descrizione", "IDRepartoCassa"}, {Codice.Trim, IDRepartoCassa})
        End Function

        ''' <summary>Come sopra, inserendolo se non c'è con reparto cassa e aliquote di vendita e di mescita.</summary>
        Public Overloads Function GetItemID(IDPV As Integer, Codice As String, IDRepartoCassa As Integer, IDAliquotaIVAVendita As Integer, IDAliquotaIVAMescita As Integer) As Integer
            ' AddIfNotExists is always True, so a missing department is always created. The cash
            ' department and the two rates are in the insert list only, not in the lookup key. A
            ' row found by sales point and code is returned whatever values it already holds.
            Return FindOrAdd(True, {"IDPV", "Codice"}, {IDPV, Codice.Trim}, {"Descrizione", "IDRepartoCassa", "IDAliquotaIVAVendita", "IDAliquotaIVAMescita"}, {Codice.Trim, IDRepartoCassa, IDAliquotaIVAVendita, IDAliquotaIVAMescita})
        End Function

        ''' <summary>Il reparto TABACCHI del punto vendita, inserito se non c'è.</summary>
        Public Function GetItemID_Tabaccchi(IDPV As Integer, IDRepartoCassa As Integer, IDAliquotaIVAVendita As Integer, IDAliquotaIVAMescita As Integer) As Integer
            ' Goes through the always-insert overload with the fixed code TABACCHI. The first call
            ' for a sales point, for example IDPV 2, creates (2, "TABACCHI"), and later calls
            ' return that row's ID.
            Return GetItemID(IDPV, "TABACCHI", IDRepartoCassa, IDAliquotaIVAVendita, IDAliquotaIVAMescita)
        End Function

        Public Function GetItem(ID As Integer) As HoReCaReparto
            ' SetDefault first, so unassigned fields are "", -1, 0, False or Normale.
            GetItem.SetDefault()
            Return Read(GetItem, ID)
        End Function

        Public Sub AddItem(ByRef Item As HoReCaReparto)
            ' ByRef so the key from Insert reaches the caller.
            Item.ID = Insert(Item)
        End Sub

        Public Sub UpdItem(ByRef Item As HoReCaReparto)
            ' The row is found through Item's ID.
            Update(Item)
        End Sub

    End Class

End Namespace
