Imports Sydadex.Base.Enumerati
Imports Sydadex.DB.SqlServer

Namespace Doc

    ''' <summary>Testate dei documenti d'acquisto (tabella DocAcqTestata, vista viewDocAcqTestata con i codici di PV e fornitori).</summary>
    Public Class DocAcqTestate
        Inherits DocBase

        ''' <summary>
        ''' Maps field names to the column names they differ from. Row2Item uses it when reading and
        ''' ItemValues uses it when writing (through _Renames), so field MultiForn goes to column
        ''' FLMultiForn.
        ''' </summary>
        Friend Shared ReadOnly Renames As New Dictionary(Of String, String) From {{"MultiForn", "FLMultiForn"}, {"IsDocRif", "FLIsDocRif"}}

        ''' <summary>
        ''' Each public field is a column of the same name, and ID is IDDocAcqTestata. A field that
        ''' isn't a column of DocAcqTestata can be read from the view but is left out of inserts and
        ''' updates.
        ''' </summary>
        Public Structure DocAcqTestata
            Public Class Columns
                Public Const IDDocAcqTestata = "IDDocAcqTestata", CodTipo = "CodTipo", Numero = "Numero", Data = "Data"
            End Class

            Dim ID As Long
            Dim IDPV As Integer
            Dim IDFornitore As Integer
            Dim IDFornitoreCeDi As Integer
            Dim CodTipo As DocAcqTestata_Tipo
            Dim CodStato As DocAcqTestata_Stato
            Dim Numero As String
            Dim Data As Date
            Dim DataMov As Date
            Dim DataTrasmissione As Date
            Dim Imponibile As Decimal
            Dim Imposta As Decimal
            Dim SubTotCostoAggPerc As Decimal
            Dim SubTotCostoAggVal As Decimal
            Dim SubTotScontoPerc As Decimal
            Dim SubTotScontoVal As Decimal
            Dim SpeseTrasportoPerc As Decimal
            Dim SpeseTrasportoVal As Decimal
            Dim SpeseTrasportoIVA As Decimal
            Dim DecArrotondamento As Byte
            Dim IsDocRif As Boolean
            Dim MultiForn As Boolean
            Dim CodIDMercato As String
            Dim Nota As String
            Dim CodPV As String
            Dim CodForn As String
            Dim CodFornCeDi As String

            ''' <summary>
            ''' Row2Item calls this before copying columns. These values remain for columns that are
            ''' missing or NULL, and for every field when the ID isn't found, in which case ID is
            ''' -1.
            ''' </summary>
            Public Sub SetDefault()
                ID = -1 : IDPV = -1 : IDFornitore = -1 : IDFornitoreCeDi = -1
                CodTipo = Nothing : CodStato = DocAcqTestata_Stato.NonElaborato
                Numero = String.Empty : Data = Now.Date : DataMov = Now.Date : DataTrasmissione = #1/1/1900#
                Imponibile = 0 : Imposta = 0 : SubTotCostoAggPerc = 0 : SubTotCostoAggVal = 0 : SubTotScontoPerc = 0 : SubTotScontoVal = 0
                ' DecArrotondamento 2 sets the decimals used for each row amount in DataRow2Item.
                SpeseTrasportoPerc = 0 : SpeseTrasportoVal = 0 : SpeseTrasportoIVA = 0 : DecArrotondamento = 2
                IsDocRif = False : MultiForn = False
                CodIDMercato = String.Empty : Nota = String.Empty : CodPV = String.Empty : CodForn = String.Empty : CodFornCeDi = String.Empty
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            ' Reads go through viewDocAcqTestata, while FindID, inserts and updates use the
            ' DocAcqTestata table.
            MyBase.New(DBParams, "DocAcqTestata", "viewDocAcqTestata", "IDDocAcqTestata", {"IDDocAcqTestata"})
            ' This is set after the base constructor so that ReadFirst and ItemValues map
            ' MultiForn and IsDocRif to their FL columns.
            _Renames = Renames
        End Sub

        ''' <summary>Documento del fornitore con tipo, numero e data; -1 se non c'è.</summary>
        Public Function GetItemID(IDFornitore As Integer, CodTipo As DocAcqTestata_Tipo, Numero As String, Data As Date) As Long
            ' Only the date part is passed, so a Data carrying a time of day still matches. If
            ' several documents match, FindID returns the lowest ID.
            Return FindID("IDFornitore = @p0 AND CodTipo = @p1 AND Numero = @p2 AND Data = @p3", IDFornitore, CodTipo, Numero, Data.Date)
        End Function

        ''' <summary>
        ''' Shadows the base method and returns its result as an array of Long.
        ''' </summary>
        Public Shadows Function GetItemIDs(Optional WhereCondition As String = Nothing, Optional FieldOrderBy As String = Nothing) As Long()
            Return MyBase.GetItemIDs(WhereCondition, FieldOrderBy).ToArray()
        End Function

        Public Function GetItem(ID As Long) As DocAcqTestata
            Return ReadItem(Of DocAcqTestata)(ID)
        End Function

        Public Function GetStatoDoc(ID As Long) As DocAcqTestata_Stato
            ' Scalar returns Nothing for an unknown ID, and CShort(Nothing) is 0, so the state
            ' with value 0 comes back.
            Return CType(CShort(Scalar("SELECT CodStato FROM DocAcqTestata WHERE IDDocAcqTestata = @p0", ID)), DocAcqTestata_Stato)
        End Function

        ''' <summary>
        ''' Testata da una riga letta da file (ID provvisorio): l'ID diventa quello del documento già
        ''' registrato (-1 se nuovo); con le sue righe, imponibile e imposta sono la somma delle righe.
        ''' </summary>
        Public Function DataRow2Item(Row As DataRow, Optional Righe As DataTable = Nothing) As DocAcqTestata
            ' Item.ID gets the file's provisional ID from column IDDocAcqTestata.
            Dim Item = Row2Item(Of DocAcqTestata)(Row, "IDDocAcqTestata", Renames)
            If Righe IsNot Nothing Then
                ' Totals are rebuilt only when rows are given. Otherwise the values read from the
                ' file stay.
                Item.Imponibile = 0 : Item.Imposta = 0
                ' The rows are looked up by the provisional ID, so this must run before the ID is
                ' replaced below.
                For Each R As DataRow In Righe.Select($"IDDocAcqTestata = {Item.ID}")
                    Dim Riga = DocAcqRighe.DataRow2Item(R, Item.ID)
                    ' QtaMisura is used when it is not zero, otherwise Quantita. Example: cost
                    ' 1.235 with Quantita 4 and QtaMisura 0 gives 4.94. Math.Round on Decimal
                    ' sends midpoints to even, so 1.005 becomes 1.00.
                    Dim Importo = Math.Round(Riga.CostoNettoSconti * If(Riga.QtaMisura <> 0, Riga.QtaMisura, Riga.Quantita), Item.DecArrotondamento)
                    Item.Imponibile += Importo
                    ' Tax is always rounded to 2 decimals, whatever DecArrotondamento is. Example:
                    ' 4.94 at 22% gives 1.0868, which becomes 1.09.
                    Item.Imposta += Math.Round(Importo * Riga.AliquotaIVA / 100, 2)
                Next
            End If
            ' The ID becomes the stored document with the same supplier, type, number and date, or
            ' -1. Callers can use this to choose between AddItem and UpdItem.
            Item.ID = GetItemID(Item.IDFornitore, Item.CodTipo, Item.Numero, Item.Data)
            Return Item
        End Function

        ''' <summary>
        ''' ByRef is needed because the item is a structure: the identity value returned by
        ''' InsertItem must reach the caller's copy.
        ''' </summary>
        Public Sub AddItem(ByRef Item As DocAcqTestata)
            Item.ID = InsertItem(Item)
        End Sub

        ''' <summary>
        ''' The update matches IDDocAcqTestata = Item.ID, so an item whose ID is -1 changes no rows.
        ''' </summary>
        Public Sub UpdItem(ByRef Item As DocAcqTestata)
            UpdateItem(Item)
        End Sub

    End Class

    ''' <summary>Righe dei documenti d'acquisto (tabella DocAcqRiga, chiave IDDocAcqTestata e NumRiga).</summary>
    Public Class DocAcqRighe
        Inherits DocRigheBase

        ''' <summary>
        ''' For example, field TipoOmaggio is stored in column CodOmaggio and CodTipoPrezzo in
        ''' CodTipoListino.
        ''' </summary>
        Friend Shared ReadOnly Renames As New Dictionary(Of String, String) From {
            {"Esportato", "FLEsportato"}, {"Ordinabile", "FLOrdinabile"}, {"TipoOmaggio", "CodOmaggio"}, {"CodTipoPrezzo", "CodTipoListino"}}

        Public Structure DocAcqRiga
            Public Class Columns
                Public Const IDDocAcqTestata = "IDDocAcqTestata", NumRiga = "NumRiga"
            End Class

            Dim IDDocAcqTestata As Long
            Dim NumRiga As Integer
            Dim CodTipo As DocAcqRiga_Tipo
            Dim IDArt As Integer
            Dim CodArt As String
            Dim CodArtForn As String
            Dim CodArtFornCeDi As String
            Dim CodVendita As String
            Dim CodLetturaTerm As String
            Dim Descrizione As String
            Dim IDFornitore As Integer
            Dim IDDeposito As Integer
            Dim IDUnitaMisura As Integer
            Dim IDUnitaMisuraAcq As Integer
            Dim IDCategoria As Integer
            Dim IDClasse As Integer
            Dim IDSottoClasse As Integer
            Dim IDRepartoCassa As Integer
            Dim IDProduttore As Integer
            Dim IDLotto As Long
            Dim CodStatoArt As Short
            Dim CodTipoPrezzo As DocAcqRiga_TipoPrezzo
            Dim TipoOmaggio As DocAcqRiga_TipoOmaggio
            Dim Quantita As Integer
            Dim QtaMisura As Decimal
            Dim QtaConf As Decimal
            Dim PezziCartone As Integer
            Dim Costo As Decimal
            Dim CostoNettoSconti As Decimal
            Dim CostoAggVal As Decimal
            Dim CostoAggPerc As Decimal
            Dim ScontoVal As Decimal
            Dim ScontoPerc As String
            Dim ScontoMerce As String
            Dim AliquotaIVA As Decimal
            Dim IDDocAcqTestataRif As Long
            Dim NumRigaRif As Integer
            Dim Ordinabile As Boolean
            Dim Esportato As Boolean
            Dim InfoExport As String
            Dim Nota As String

            ''' <summary>
            ''' NumRiga 0 tells AddItem to append the row. PezziCartone defaults to 1 and Ordinabile
            ''' to True.
            ''' </summary>
            Public Sub SetDefault()
                IDDocAcqTestata = -1 : NumRiga = 0 : CodTipo = Nothing : IDArt = -1
                CodArt = String.Empty : CodArtForn = String.Empty : CodArtFornCeDi = String.Empty : CodVendita = String.Empty
                CodLetturaTerm = String.Empty : Descrizione = String.Empty
                IDFornitore = -1 : IDDeposito = -1 : IDUnitaMisura = -1 : IDUnitaMisuraAcq = -1
                IDCategoria = -1 : IDClasse = -1 : IDSottoClasse = -1 : IDRepartoCassa = -1 : IDProduttore = -1 : IDLotto = -1
                CodStatoArt = 0 : CodTipoPrezzo = Nothing : TipoOmaggio = Nothing
                Quantita = 0 : QtaMisura = 0 : QtaConf = 0 : PezziCartone = 1
                Costo = 0 : CostoNettoSconti = 0 : CostoAggVal = 0 : CostoAggPerc = 0 : ScontoVal = 0
                ScontoPerc = String.Empty : ScontoMerce = String.Empty : AliquotaIVA = 0
                IDDocAcqTestataRif = -1 : NumRigaRif = 0 : Ordinabile = True : Esportato = False
                InfoExport = String.Empty : Nota = String.Empty
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            ' IDDocAcqTestata is both the ID field and the first key. DocRigheBase adds NumRiga as
            ' the second key.
            MyBase.New(DBParams, "DocAcqRiga", "viewDocAcqRiga", "IDDocAcqTestata")
            _Renames = Renames
        End Sub

        ''' <summary>Riga da una riga letta da file, assegnata al documento IDDocAcqTestata.</summary>
        Public Shared Function DataRow2Item(Row As DataRow, IDDocAcqTestata As Long) As DocAcqRiga
            ' The structure has no field named ID, so IDDocAcqTestata is read as an ordinary
            ' column.
            Dim Item = Row2Item(Of DocAcqRiga)(Row, "IDDocAcqTestata", Renames)
            ' The caller's ID replaces the one from the file. DocAcqTestate.DataRow2Item passes
            ' the still-provisional header ID.
            Item.IDDocAcqTestata = IDDocAcqTestata
            Return Item
        End Function

        ''' <summary>
        ''' If no row matches, the SetDefault item comes back.
        ''' </summary>
        Public Function GetItem(IDDocAcqTestata As Long, NumRiga As Integer) As DocAcqRiga
            Return ReadRow(Of DocAcqRiga)(IDDocAcqTestata, NumRiga)
        End Function

        ''' <summary>Aggiunge la riga; NumRiga 0 o -1 la mette in coda al documento.</summary>
        Public Sub AddItem(Item As DocAcqRiga)
            ' The next number is MAX(NumRiga)+1 for the document, so rows 1, 2 and 5 give 6, and
            ' an empty document gives 1. Item is ByVal, so the caller does not see the number
            ' assigned.
            If Item.NumRiga <= 0 Then Item.NumRiga = NextNumRiga(Item.IDDocAcqTestata)
            ' Identity False writes every table column, including IDDocAcqTestata and NumRiga, and
            ' returns 0.
            InsertItem(Item, False)
        End Sub

        Public Sub UpdItem(Item As DocAcqRiga)
            ' The WHERE clause uses IDDocAcqTestata and NumRiga, and every other table column is
            ' overwritten.
            UpdateRow(Item)
        End Sub

    End Class

End Namespace
