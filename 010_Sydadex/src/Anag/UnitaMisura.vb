Imports Sydadex.DB.SqlServer

Namespace Anag

    ''' <summary>Unità di misura (tabella UnitaMisura; Sigla come PZ, KG; Imballo per le confezioni).</summary>
    Public Class UnitaMisura
        Inherits AnagTabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            ' Inside this class, the name UnitaMisura refers to the nested structure, not to the
            ' class.
            MyBase.New(DBParams, "UnitaMisura", "IDUnitaMisura")
        End Sub

        Public Structure UnitaMisura
            ''' <summary>
            ''' Imballo marks packaging units; it is the flag IsImballo reads.
            ''' </summary>
            Dim ID As Integer, Codice, Sigla, Descrizione As String, Imballo, UMVendPeso, UMVendVol, UMVendLun As Boolean

            Public Sub SetDefault()
                ID = -1 : Codice = "" : Sigla = "" : Descrizione = "" : Imballo = False : UMVendPeso = False : UMVendVol = False : UMVendLun = False
            End Sub
        End Structure

        Public Function GetItemIDBySigla(Sigla As String) As Integer
            ' Sigla is trimmed, so " KG " finds "KG". A Nothing sigla fails on Trim. There is no
            ' AddIfNotExists here, so a missing sigla is never inserted.
            Return FindID({"Sigla"}, Sigla.Trim)
        End Function

        ''' <summary>L'unità di misura predefinita (FLDefault = 1).</summary>
        Public Function GetDefaultItemID() As Integer
            ' True is matched against FLDefault. If no row has the flag set, the method returns
            ' whatever FindID returns when nothing is found.
            Return FindID({"FLDefault"}, True)
        End Function

        Public Function IsImballo(ID As Integer) As Boolean
            ' A Nothing value counts as not packaging.
            Return CBool(If(GetValue("Imballo", ID), False))
        End Function

        Public Function GetItem(ID As Integer) As UnitaMisura
            ' The return type resolves to the nested structure because of the name shadowing noted
            ' at the constructor.
            GetItem.SetDefault()
            Return Read(GetItem, ID)
        End Function

    End Class

End Namespace
