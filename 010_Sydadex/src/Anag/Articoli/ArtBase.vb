Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports System.Reflection
Imports Sydadex.Base
Imports Sydadex.DB.SqlServer

Namespace Anag.Articoli

    ''' <summary>
    ''' Base delle classi dati di Anag.Articoli. I campi dell'elemento T hanno il nome delle colonne
    ''' (ID è la colonna chiave identity, altri nomi diversi in _FieldCols). Si legge dalla vista
    ''' "view" + tabella, che aggiunge campi di altre tabelle, e si scrive sulla tabella con SQL
    ''' parametrico, solo per i campi che ne sono colonne. NULL letto lascia il valore di SetDefault;
    ''' le date prima del 1753 si scrivono NULL.
    ''' </summary>
    Public MustInherit Class ArtBase(Of T As Structure, TID)
        Inherits AnagBase

        Protected _IDField As String
        Protected _FieldCols As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private Shared ReadOnly _Fields As FieldInfo() = GetType(T).GetFields(BindingFlags.Public Or BindingFlags.Instance)
        Private _TableCols As List(Of String)

        Protected Sub New(DBParams As MSSqlServer.DBParams, TableName As String, IDField As String, Optional KeyFields As String() = Nothing)
            MyBase.New(DBParams, TableName, "view" & TableName, If(KeyFields, {IDField}))
            _IDField = IDField
            _FieldCols("ID") = IDField
        End Sub

        ''' <summary>Elemento nuovo con i valori di SetDefault.</summary>
        Protected MustOverride Function NewItem() As T

        Public Function GetItem(ID As TID) As T
            Return ReadItem($"{_IDField} = @P0", ID)
        End Function

        ''' <summary>ID della prima riga della tabella che soddisfa la condizione; -1 se non c'è.</summary>
        Protected Function FindID(Where As String, ParamArray Values As Object()) As TID
            Return ToID(Scalar($"SELECT TOP 1 {_IDField} FROM {_TableName} WHERE {Where}", Values))
        End Function

        Protected Function ReadItem(Where As String, ParamArray Values As Object()) As T
            Dim Dt = Query($"SELECT TOP 1 * FROM {_ViewName} WHERE {Where}", Values)
            Return If(Dt.Rows.Count = 0, NewItem(), DataRow2Item(Dt.Rows(0)))
        End Function

        Public Function GetItemIDs(Optional WhereCondition As String = Nothing, Optional FieldOrderBy As String = Nothing, Optional Top As Integer = 0) As Collection(Of TID)
            Return IDList(Of TID)(_IDField, AddressOf ToID, WhereCondition, FieldOrderBy, Top)
        End Function

        ''' <summary>Tabella vuota con le colonne della vista.</summary>
        Public Function ItemListSchema() As DataTable
            Return ItemList(Nothing, "1 = 0")
        End Function

        Public Overridable Function DataRow2Item(Row As DataRow) As T
            ' ValueType, not Object: VB copies a boxed structure held in an Object at each call.
            Dim Item As ValueType = NewItem()
            For Each F In _Fields
                Dim Col = ColumnOf(F)
                If Row.Table.Columns.Contains(Col) AndAlso Not IsDBNull(Row(Col)) Then F.SetValue(Item, ToFieldType(Row(Col), F.FieldType))
            Next
            Return CType(Item, T)
        End Function

        Public Overridable Sub AddItem(ByRef Item As T)
            Dim Fs = WriteFields(), Boxed As ValueType = Item
            Dim ID = Scalar($"INSERT INTO {_TableName} ({String.Join(", ", Fs.Select(AddressOf ColumnOf))}) VALUES ({String.Join(", ", Fs.Select(Function(F, i) "@P" & i))}); SELECT SCOPE_IDENTITY()", Fs.Select(Function(F) F.GetValue(Boxed)).ToArray())
            Dim IDF = _Fields.First(Function(F) F.Name = "ID")
            IDF.SetValue(Boxed, ToFieldType(ID, IDF.FieldType))
            Item = CType(Boxed, T)
        End Sub

        Public Sub UpdItem(ByRef Item As T)
            Dim Fs = WriteFields(), Boxed As ValueType = Item
            Dim Values = Fs.Select(Function(F) F.GetValue(Boxed)).ToList()
            Values.Add(_Fields.First(Function(F) F.Name = "ID").GetValue(Boxed))
            Scalar($"UPDATE {_TableName} SET {String.Join(", ", Fs.Select(Function(F, i) $"{ColumnOf(F)} = @P{i}"))} WHERE {_IDField} = @P{Fs.Length}", Values.ToArray())
        End Sub

        Public Sub DelItem(ByRef Item As T)
            Scalar($"DELETE FROM {_TableName} WHERE {_IDField} = @P0", _Fields.First(Function(F) F.Name = "ID").GetValue(Item))
        End Sub

        ''' <summary>
        ''' Righe della vista degli articoli nelle righe delle offerte aperte (stati come
        ''' OfferteDettaglio.ItemListVarOfferte), una per riga d'offerta, con IDOffertaDettaglio; chiave
        ''' (IDOffertaDettaglio, chiave della tabella).
        ''' </summary>
        Protected Function ListVarOfferte() As DataTable
            Dim Dt = Query($"SELECT d.IDOffertaDettaglio, v.* FROM {_ViewName} v JOIN OffertaDettaglio d ON d.CodTipoEntitaAnag = @P0 AND d.IDEntitaAnag = v.IDArt " &
                           "WHERE d.IDOffertaTestata IN (SELECT IDOffertaTestata FROM OffertaTestata WHERE CodStato IN (@P1, @P2, @P3, @P4))",
                           Enumerati.OffertaDettaglio_CodTipoEntitaAnag.Articolo, Enumerati.OffertaTestata_Stato.Programmata,
                           Enumerati.OffertaTestata_Stato.InAttesa, Enumerati.OffertaTestata_Stato.InCorso, Enumerati.OffertaTestata_Stato.Preparazione)
            MSSqlServer.SetPrimaryKey(Dt, {"IDOffertaDettaglio", _IDField})
            Return Dt
        End Function

        ''' <summary>Righe lette con SQL parametrico (@P0, @P1...), senza chiave primaria.</summary>
        Protected Function Query(SQL As String, ParamArray Values As Object()) As DataTable
            Using Cmd As New SqlCommand(SQL, _DBConn) With {.CommandTimeout = 360}
                For i = 0 To Values.Length - 1
                    Cmd.Parameters.AddWithValue("@P" & i, DBValue(Values(i)))
                Next
                Return MSSqlServer.FillTable(Cmd, Nothing)
            End Using
        End Function

        ''' <summary>Primo valore della prima riga; Nothing se non ci sono righe o se è NULL.</summary>
        Protected Function Scalar(SQL As String, ParamArray Values As Object()) As Object
            Dim Value = _MSSqlServer.ExecuteScalar(SQL, _DBConn, Values.Select(Function(V, i) "@P" & i).ToArray(), Values.Select(AddressOf DBValue).ToArray())
            Return If(IsDBNull(Value), Nothing, Value)
        End Function

        Protected Shared Function ToID(Value As Object) As TID
            Return CType(Convert.ChangeType(If(Value, -1), GetType(TID)), TID)
        End Function

        Private Function ColumnOf(F As FieldInfo) As String
            Return If(_FieldCols.ContainsKey(F.Name), _FieldCols(F.Name), F.Name)
        End Function

        ''' <summary>Campi dell'elemento che sono colonne della tabella, chiave esclusa.</summary>
        Private Function WriteFields() As FieldInfo()
            If _TableCols Is Nothing Then _TableCols = (From C As DataColumn In Query($"SELECT TOP 0 * FROM {_TableName}").Columns Select C.ColumnName).ToList()
            Return _Fields.Where(Function(F) F.Name <> "ID" AndAlso _TableCols.Contains(ColumnOf(F), StringComparer.OrdinalIgnoreCase)).ToArray()
        End Function

        Private Shared Function DBValue(Value As Object) As Object
            If Value Is Nothing Then Return DBNull.Value
            If TypeOf Value Is [Enum] Then Return Convert.ChangeType(Value, [Enum].GetUnderlyingType(Value.GetType()))
            If TypeOf Value Is Date AndAlso CDate(Value).Year < 1753 Then Return DBNull.Value
            Return Value
        End Function

    End Class

End Namespace
