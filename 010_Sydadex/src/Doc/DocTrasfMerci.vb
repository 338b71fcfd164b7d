Imports Sydadex.Base.Enumerati
Imports Sydadex.DB.SqlServer

Namespace Doc

    ''' <summary>Testate dei trasferimenti merce tra PV (tabella DocTrasfMerciTestata, vista con i codici dei PV).</summary>
    Public Class DocTrasfMerciTestate
        Inherits DocBase

        ''' <summary>
        ''' Maps the structure field IsDocRif to the column FLIsDocRif. The constructor hands the
        ''' same dictionary to the base through _Renames, and DataRow2Item passes it to Row2Item, so
        ''' both paths use the same pairs. A new field whose name differs from its column needs an
        ''' entry here.
        ''' </summary>
        Friend Shared ReadOnly Renames As New Dictionary(Of String, String) From {{"IsDocRif", "FLIsDocRif"}}

        ''' <summary>
        ''' Fields are matched to view columns by name, with Renames as the exception. Call
        ''' SetDefault on a fresh instance, because a bare Structure starts with Nothing strings and
        ''' 0 IDs instead of the -1 used for "no ID".
        ''' </summary>
        Public Structure DocTrasfMerciTestata
            Dim ID As Long
            Dim IDPVSorg As Integer
            Dim IDPVDest As Integer
            Dim CodStato As DocTrasfMerciTestate_Stato
            Dim Numero As Integer
            Dim Suffisso As String
            Dim Data As Date
            Dim Imponibile As Decimal
            Dim Imposta As Decimal
            Dim NumColli As Integer
            Dim IsDocRif As Boolean
            Dim Nota As String
            Dim CodPVSorg As String
            Dim CodPVDest As String

            Public Sub SetDefault()
                ' -1 marks an unset ID and 0 an unset number. CodStato = Nothing sets the enum to
                ' its zero value. Now.Date gives today's date with no time part.
                ID = -1 : IDPVSorg = -1 : IDPVDest = -1 : CodStato = Nothing : Numero = 0 : Suffisso = "" : Data = Now.Date : Imponibile = 0
                Imposta = 0 : NumColli = 0 : IsDocRif = False : Nota = "" : CodPVSorg = "" : CodPVDest = ""
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "DocTrasfMerciTestata", "viewDocTrasfMerciTestata", "IDDocTrasfMerciTestata", {"IDDocTrasfMerciTestata"})
            _Renames = Renames
        End Sub

        ''' <summary>Trasferimento del PV di partenza con numero, suffisso e data; -1 se non c'è.</summary>
        Public Function GetItemID(IDPVSorg As Integer, Numero As Integer, Suffisso As String, Data As Date) As Long
            ' Data.Date drops the time part, so a Date that carries a time still matches a
            ' date-only value. The arguments bind in order to @p0..@p3.
            Return FindID("IDPVSorg = @p0 AND Numero = @p1 AND Suffisso = @p2 AND Data = @p3", IDPVSorg, Numero, Suffisso, Data.Date)
        End Function

        ''' <summary>Trasferimento del PV di partenza con numero e data (qualunque suffisso); -1 se non c'è.</summary>
        Public Function GetItemID(IDPVSorg As Integer, Numero As Integer, Data As Date) As Long
            ' Without the Suffisso condition, several transfers can satisfy the filter, and FindID
            ' decides which ID is returned.
            Return FindID("IDPVSorg = @p0 AND Numero = @p1 AND Data = @p2", IDPVSorg, Numero, Data.Date)
        End Function

        Public Function GetItem(ID As Long) As DocTrasfMerciTestata
            Return ReadItem(Of DocTrasfMerciTestata)(ID)
        End Function

        Public Function DataRow2Item(Row As DataRow) As DocTrasfMerciTestata
            ' Unlike DocTrasfMerciRighe.DataRow2Item, this passes Renames, so the FLIsDocRif
            ' column fills IsDocRif.
            Return Row2Item(Of DocTrasfMerciTestata)(Row, "IDDocTrasfMerciTestata", Renames)
        End Function

        Public Sub AddItem(ByRef Item As DocTrasfMerciTestata)
            ' Item is ByRef so the ID returned by InsertItem lands in the caller's variable. With
            ' ByVal the caller would keep the -1 from SetDefault.
            Item.ID = InsertItem(Item)
        End Sub

        Public Sub UpdItem(ByRef Item As DocTrasfMerciTestata)
            UpdateItem(Item)
        End Sub

        ''' <summary>
        ''' Overloads adds an array form beside the inherited single-ID SetExportFlag. Each ID is
        ''' flagged by its own call, and an empty array does nothing.
        ''' </summary>
        Public Overloads Sub SetExportFlag(IDs As Long())
            For Each ID In IDs
                SetExportFlag(ID)
            Next
        End Sub

    End Class

    ''' <summary>Righe dei trasferimenti merce (tabella DocTrasfMerciRiga, chiave IDDocTrasfMerciTestata e NumRiga).</summary>
    Public Class DocTrasfMerciRighe
        Inherits DocRigheBase

        ''' <summary>
        ''' A line is identified by its header ID plus NumRiga. IDDocVendTestataRif and NumRigaRif
        ''' hold a reference to another document's line, with -1 and 0 meaning none.
        ''' </summary>
        Public Structure DocTrasfMerciRiga
            Dim IDDocTrasfMerciTestata As Long
            Dim NumRiga As Integer
            Dim CodTipo As DocTrasfMerciRighe_Tipo
            Dim IDArt As Integer
            Dim CodArt As String
            Dim Descrizione As String
            Dim IDUnitaMisura As Integer
            Dim Quantita As Integer
            Dim QtaMisura As Decimal
            Dim Costo As Decimal
            Dim AliquotaIVA As Decimal
            Dim IDLotto As Long
            Dim IDDocVendTestataRif As Long
            Dim NumRigaRif As Integer
            Dim Nota As String

            Public Sub SetDefault()
                IDDocVendTestataRif = -1 : NumRigaRif = 0 : IDDocTrasfMerciTestata = -1 : NumRiga = 0 : CodTipo = Nothing : IDArt = -1 : CodArt = "" : Descrizione = "" : IDUnitaMisura = -1
                Quantita = 0 : QtaMisura = 0 : Costo = 0 : AliquotaIVA = 0 : IDLotto = -1 : Nota = ""
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "DocTrasfMerciRiga", "viewDocTrasfMerciRiga", "IDDocTrasfMerciTestata")
        End Sub

        ''' <summary>
        ''' Shared, so it needs no instance. After Row2Item fills the fields, the header key is
        ''' overwritten with the argument, so the returned line always belongs to the header the
        ''' caller passes, whatever the row holds.
        ''' </summary>
        Public Shared Function DataRow2Item(Row As DataRow, IDDocTrasfMerciTestata As Long) As DocTrasfMerciRiga
            Dim Item = Row2Item(Of DocTrasfMerciRiga)(Row, "IDDocTrasfMerciTestata")
            Item.IDDocTrasfMerciTestata = IDDocTrasfMerciTestata
            Return Item
        End Function

        Public Function GetItem(IDDocTrasfMerciTestata As Long, NumRiga As Integer) As DocTrasfMerciRiga
            ' The key is given in order: header ID first, then the line number.
            Return ReadRow(Of DocTrasfMerciRiga)(IDDocTrasfMerciTestata, NumRiga)
        End Function

        Public Sub AddItem(Item As DocTrasfMerciRiga)
            ' The result of InsertItem is discarded and Item is ByVal, so the caller must set
            ' IDDocTrasfMerciTestata and NumRiga before calling; nothing generated here reaches
            ' the caller.
            InsertItem(Item, False)
        End Sub

        Public Sub UpdItem(Item As DocTrasfMerciRiga)
            UpdateRow(Item)
        End Sub

    End Class

End Namespace
