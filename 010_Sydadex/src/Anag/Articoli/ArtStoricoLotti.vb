Imports Sydadex.Base
Imports Sydadex.DB.SqlServer

Namespace Anag.Articoli

    ''' <summary>
    ''' Lotti degli articoli con il documento che li ha inseriti: tabella Articolo_StoricoLotti, chiave
    ''' IDArtStoricoLotto; la vista aggiunge il codice articolo e i dati del documento (Doc...).
    ''' </summary>
    Public Class ArtStoricoLotti
        Inherits ArtBase(Of Lotto, Long)

        ''' <summary>
        ''' Fields from ID to IDDoc belong to the stored lot. The Doc fields come from the view and
        ''' describe the document that IDDoc and CodTipoDoc point to.
        ''' </summary>
        Public Structure Lotto
            Dim ID As Long
            Dim Codice As String
            Dim IDArt As Integer
            Dim CodTipo As Enumerati.ArtStoricoLotti_Tipo
            Dim Data As Date
            Dim DataScadenza As Date
            Dim CodTipoDoc As Enumerati.ArtStoricoLotti_TipoDoc
            Dim IDDoc As Long
            ' Dalla vista
            Dim CodArt As String
            Dim DocCodPV As String
            Dim DocCodPV2 As String
            Dim DocCodForn As String
            Dim DocCodTipoDocAcq As Short
            Dim DocCodRepartoProd As String
            Dim DocCodMagazzinoProd As String
            Dim DocCodOperatoreProd As String
            Dim DocData As Date
            Dim DocNumero As String

            Public Sub SetDefault()
                ' Data and DataScadenza take the date part of Now when SetDefault runs. A lot
                ' saved without setting them therefore expires on the day it was created. DocData
                ' uses 1/1/1900 as its empty date.
                ID = -1 : Codice = String.Empty : IDArt = -1 : CodTipo = 0 : Data = Now.Date : DataScadenza = Now.Date
                CodTipoDoc = 0 : IDDoc = -1 : CodArt = String.Empty : DocCodPV = String.Empty : DocCodPV2 = String.Empty
                DocCodForn = String.Empty : DocCodTipoDocAcq = 0 : DocCodRepartoProd = String.Empty : DocCodMagazzinoProd = String.Empty
                DocCodOperatoreProd = String.Empty : DocData = #1/1/1900# : DocNumero = String.Empty
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "Articolo_StoricoLotti", "IDArtStoricoLotto")
        End Sub

        ''' <summary>
        ''' NewItem never assigns its return value, so it starts from a zeroed structure and then
        ''' gets the SetDefault values.
        ''' </summary>
        Protected Overrides Function NewItem() As Lotto
            NewItem.SetDefault()
        End Function

        ''' <summary>Lotto dell'articolo inserito dal documento; -1 se non c'è.</summary>
        Public Function GetItemID(Codice As String, IDArt As Integer, CodTipoDoc As Enumerati.ArtStoricoLotti_TipoDoc, IDDoc As Long) As Long
            ' All four values must match. The same lot code for the same article, loaded by
            ' another document, is a separate row. Codice is passed as given, without trimming, so
            ' trailing spaces change the match.
            Return FindID("Codice = @P0 AND IDArt = @P1 AND CodTipoDoc = @P2 AND IDDoc = @P3", Codice, IDArt, CodTipoDoc, IDDoc)
        End Function

    End Class

End Namespace
