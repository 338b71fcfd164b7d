Imports Sydadex.DB.SqlServer

Namespace Anag

    ''' <summary>Destinazioni alternative dei clienti da fatturare (tabella ClienteFatt_Destinazione).</summary>
    Public Class ClienteFattDestinazioni
        Inherits AnagTabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            ' Binds to table ClienteFatt_Destinazione with key IDClienteFattDest. This class
            ' declares only a read method of its own.
            MyBase.New(DBParams, "ClienteFatt_Destinazione", "IDClienteFattDest")
        End Sub

        Public Structure ClienteFattDestinazione
            ''' <summary>
            ''' IDClienteFatt links the destination to its invoice customer. SetDefault sets it to
            ''' -1.
            ''' </summary>
            Dim ID, IDClienteFatt As Integer, Codice, Indirizzo, Citta, CAP, SiglaProv As String

            Public Sub SetDefault()
                ID = -1 : IDClienteFatt = -1 : Codice = "" : Indirizzo = "" : Citta = "" : CAP = "" : SiglaProv = ""
            End Sub
        End Structure

        Public Function GetItem(ID As Integer) As ClienteFattDestinazione
            ' SetDefault before Read gives "" and -1 instead of Nothing for any field that Read
            ' leaves unassigned.
            GetItem.SetDefault()
            Return Read(GetItem, ID)
        End Function

    End Class

End Namespace
