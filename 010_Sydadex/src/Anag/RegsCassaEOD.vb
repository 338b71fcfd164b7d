Imports Sydadex.DB.SqlServer

Namespace Anag

    ''' <summary>Chiusure giornaliere dei registratori di cassa (tabella RegistratoreCassa_EOD; la vista aggiunge CodRegCassa e IDPV).</summary>
    Public Class RegsCassaEOD
        Inherits AnagTabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            ' The key column IDRegCassaEOD is the column the IVA summaries point back to.
            MyBase.New(DBParams, "RegistratoreCassa_EOD", "IDRegCassaEOD")
        End Sub

        ' Stato di trasmissione della chiusura (RT): alias di Enumerati.EOD_StatoTrasm, con cui
        ' ImportSystemDC scrive lo stesso campo nel DataSet degli scontrini.
        Public Enum StatoTrasm As Short
            ''' <summary>
            ''' Each member takes its value from EOD_StatoTrasm, so casting between the two enums
            ''' keeps the number. For example, Trasmesso is 3 in both.
            ''' </summary>
            Non_definita = Base.Enumerati.EOD_StatoTrasm.Non_definita
            Non_Trasmesso = Base.Enumerati.EOD_StatoTrasm.Non_Trasmesso
            Trasmissione_in_corso = Base.Enumerati.EOD_StatoTrasm.Trasmissione_in_corso
            Trasmesso = Base.Enumerati.EOD_StatoTrasm.Trasmesso
        End Enum

        Public Structure RegCassaEOD
            ''' <summary>
            ''' Data is a Date and carries the time of the closure as well as the day.
            ''' </summary>
            Dim ID As Long, IDRegCassa, NumChiusura As Integer, Data As Date, Corrispettivo, Progressivo, ValAnnulli, ValResi, ValSconti, ValTransAbortite As Decimal
            Dim NumTransAbortite As Short, CodStatoTrasm As StatoTrasm, IDTrasm As Long

            Public Sub SetDefault()
                ' IDTrasm defaults to 0, not -1, and CodStatoTrasm defaults to Non_definita (0).
                ID = -1 : IDRegCassa = -1 : NumChiusura = 0 : Data = #1/1/1900# : Corrispettivo = 0 : Progressivo = 0 : ValAnnulli = 0 : ValResi = 0 : ValSconti = 0
                ValTransAbortite = 0 : NumTransAbortite = 0 : CodStatoTrasm = StatoTrasm.Non_definita : IDTrasm = 0
            End Sub
        End Structure

        ''' <summary>ID della chiusura (cassa, numero, data e ora); -1 se non c'è.</summary>
        Public Overloads Function GetItemID(IDRegCassa As Integer, NumChiusura As Integer, Data As Date) As Long
            ' Data is matched as passed, time part included. A value cut to midnight will not find
            ' a closure stored with its hour.
            Return FindID({"IDRegCassa", "NumChiusura", "Data"}, IDRegCassa, NumChiusura, Data)
        End Function

        Public Sub SetExportFlag(ID As Long)
            ' This marks only the row whose key equals ID; the summaries of the closure are marked
            ' by RegCassaRiepiloghiIVA.SetExportFlag.
            SetExported(_IDField, ID)
        End Sub

        Public Function GetItem(ID As Long) As RegCassaEOD
            GetItem.SetDefault()
            Return Read(GetItem, ID)
        End Function

        Public Sub AddItem(ByRef Item As RegCassaEOD)
            ' ByRef hands the Long ID from Insert back to the caller's structure.
            Item.ID = Insert(Item)
        End Sub

        Public Sub UpdItem(ByRef Item As RegCassaEOD)
            Update(Item)
        End Sub

    End Class

End Namespace

Namespace Anag

    ''' <summary>Nomi delle colonne della vista viewRegistratoreCassa_EOD.</summary>
    Public Class RegistratoreCassa_EOD
        ''' <summary>
        ''' These names are plain strings for reading the view's columns. IDPV and CodRegCassa come
        ''' from the view, not from the RegCassaEOD structure.
        ''' </summary>
        Public Class Columns
            Public Const IDPV = "IDPV", CodRegCassa = "CodRegCassa", Data = "Data", NumChiusura = "NumChiusura", Corrispettivo = "Corrispettivo"
            Public Const NumScontrini = "NumScontrini", PuntiFidErogati = "PuntiFidErogati", PuntiFidSpesi = "PuntiFidSpesi"
        End Class
    End Class

End Namespace
