Imports Sydadex.DB.SqlServer

Namespace Anag.Articoli

    ''' <summary>
    ''' Date di scadenza degli articoli per punto vendita: tabella Articolo_DateScadenza, chiave
    ''' IDArtDataScadenza; FLEsportato segna le righe già inviate al punto vendita.
    ''' </summary>
    Public Class ArtDateScadenza
        Inherits ArtBase(Of ArtDataScadenza, Long)

        ''' <summary>
        ''' AddItem and UpdItem write only fields that are columns of Articolo_DateScadenza.
        ''' FLEsportato has no field here, so only SetExportFlag sets it.
        ''' </summary>
        Public Structure ArtDataScadenza
            Dim ID As Long
            Dim IDPV As Integer
            Dim IDArt As Integer
            Dim Data As Date
            Dim Esaurito As Boolean
            Dim DataEsaurito As Date
            Dim DataIns As Date
            Dim Cancellato As Boolean
            ' Dalla vista
            Dim CodPV As String
            Dim CodArt As String

            Public Sub SetDefault()
                ' Data defaults to today without a time part, and DataIns to the current moment
                ' with the time.
                ID = -1 : IDPV = -1 : IDArt = -1 : Data = Now.Date : Esaurito = False : DataEsaurito = #1/1/1900# : DataIns = Now
                Cancellato = False : CodPV = String.Empty : CodArt = String.Empty
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            ' With no key fields given, ArtBase passes IDArtDataScadenza alone to AnagBase.
            MyBase.New(DBParams, "Articolo_DateScadenza", "IDArtDataScadenza")
        End Sub

        Protected Overrides Function NewItem() As ArtDataScadenza
            NewItem.SetDefault()
        End Function

        Public Function GetItemID(IDPV As Integer, IDArt As Integer, Data As Date) As Long
            ' Data.Date drops the time of day from the argument, so it matches rows whose Data is
            ' stored at midnight.
            Return FindID("IDPV = @P0 AND IDArt = @P1 AND Data = @P2", IDPV, IDArt, Data.Date)
        End Function

        Public Sub SetExportFlag(ID As Long)
            Scalar("UPDATE Articolo_DateScadenza SET FLEsportato = 1 WHERE IDArtDataScadenza = @P0", ID)
        End Sub

    End Class

End Namespace
