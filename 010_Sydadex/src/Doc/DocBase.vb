Imports System.Data.SqlClient
Imports System.Reflection
Imports Sydadex.DB.SqlServer

Namespace Doc

    ''' <summary>
    ''' Base of the document data classes. Each public field of an item is the column of the same
    ''' name (ID is the ID column): reads go through the view, writes are parameterised SQL on the
    ''' table and set only the fields the table has.
    ''' </summary>
    Public MustInherit Class DocBase
        Inherits Anag.AnagBaseItemWithInt64ID

        Private Shared ReadOnly _TableColumns As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)
        ''' <summary>Fields whose column has another name (field name, column name).</summary>
        Protected _Renames As Dictionary(Of String, String)

        Protected Sub New(DBParams As MSSqlServer.DBParams, TableName As String, ViewName As String, IDField As String, KeyFields As String())
            MyBase.New(DBParams, TableName, ViewName, IDField, KeyFields)
        End Sub

        ''' <summary>Righe della vista; Lingua non cambia i campi, TableName dà il nome alla tabella.</summary>
        Public Shadows Function ItemList(Optional Fields As String() = Nothing, Optional WhereCondition As String = Nothing, Optional FieldOrderBy As String = Nothing, Optional Lingua As Base.Enumerati.Lingua = Nothing, Optional TableName As String = Nothing) As DataTable
            Dim Dt = MyBase.ItemList(Fields, WhereCondition, FieldOrderBy)
            If TableName IsNot Nothing Then Dt.TableName = TableName
            Return Dt
        End Function

        ''' <summary>Item from a row: each field takes the column of its name; missing or NULL columns keep the SetDefault value.</summary>
        Protected Shared Function Row2Item(Of T As Structure)(Row As DataRow, IDField As String, Optional Renames As Dictionary(Of String, String) = Nothing) As T
            ' ValueType, not Object: VB would copy a boxed structure held in an Object at each call.
            Dim Item As ValueType = New T
            Dim SetDefault = GetType(T).GetMethod("SetDefault")
            If SetDefault IsNot Nothing Then SetDefault.Invoke(Item, Nothing)
            For Each F In GetType(T).GetFields(BindingFlags.Public Or BindingFlags.Instance)
                Dim Col = ColumnOf(F.Name, IDField, Renames)
                If Not Row.Table.Columns.Contains(Col) OrElse IsDBNull(Row(Col)) Then Continue For
                Dim V = Row(Col)
                If F.FieldType.IsEnum Then
                    V = [Enum].ToObject(F.FieldType, Convert.ChangeType(V, [Enum].GetUnderlyingType(F.FieldType)))
                ElseIf F.FieldType IsNot GetType(Object) AndAlso F.FieldType IsNot V.GetType() Then
                    V = Convert.ChangeType(V, F.FieldType)
                End If
                F.SetValue(Item, V)
            Next
            Return CType(Item, T)
        End Function

        ''' <summary>The item with this ID read from the view; the SetDefault item (ID -1) if there is none.</summary>
        Protected Function ReadItem(Of T As Structure)(ID As Long) As T
            Return ReadFirst(Of T)($"SELECT * FROM {_ViewName} WHERE {_IDField} = @p0", ID)
        End Function

        Protected Function ReadFirst(Of T As Structure)(SQL As String, ParamArray Values As Object()) As T
            Dim Dt = Query(SQL, Values)
            If Dt.Rows.Count > 0 Then Return Row2Item(Of T)(Dt.Rows(0), _IDField, _Renames)
            Return Row2Item(Of T)(Dt.NewRow(), _IDField, _Renames)
        End Function

        Private Shared Function ColumnOf(Field As String, IDField As String, Renames As Dictionary(Of String, String)) As String
            If Field = "ID" Then Return IDField
            If Renames IsNot Nothing AndAlso Renames.ContainsKey(Field) Then Return Renames(Field)
            Return Field
        End Function

        ''' <summary>ID of the first table row matching the condition (parameters @p0, @p1...); -1 if none.</summary>
        Protected Function FindID(WhereCondition As String, ParamArray Values As Object()) As Long
            Dim V = Scalar($"SELECT TOP 1 {_IDField} FROM {_TableName} WHERE {WhereCondition} ORDER BY {_IDField}", Values)
            Return If(V Is Nothing OrElse IsDBNull(V), -1L, CLng(V))
        End Function

        ''' <summary>Inserts the item; with Identity the ID column is left to the database and its new value returned.</summary>
        Protected Function InsertItem(Item As Object, Optional Identity As Boolean = True) As Long
            Dim Cols = ItemValues(Item).Where(Function(C) Not (Identity AndAlso C.Key.Equals(_IDField, StringComparison.OrdinalIgnoreCase))).ToList()
            Dim SQL = $"INSERT INTO {_TableName} ({String.Join(", ", Cols.Select(Function(C) C.Key))}) " &
                If(Identity, $"OUTPUT INSERTED.{_IDField} ", "") &
                $"VALUES ({String.Join(", ", Cols.Select(Function(C, i) "@p" & i))})"
            Dim V = Scalar(SQL, Cols.Select(Function(C) C.Value).ToArray())
            Return If(Identity, CLng(V), 0L)
        End Function

        ''' <summary>Updates the table row whose key columns (default the ID column) hold the item's values.</summary>
        Protected Sub UpdateItem(Item As Object, Optional Keys As String() = Nothing)
            If Keys Is Nothing Then Keys = {_IDField}
            Dim Cols = ItemValues(Item)
            Dim Sets = Cols.Where(Function(C) Not Keys.Contains(C.Key, StringComparer.OrdinalIgnoreCase)).ToList()
            Dim Wh = Keys.Select(Function(K) Cols.First(Function(C) C.Key.Equals(K, StringComparison.OrdinalIgnoreCase))).ToList()
            Dim SQL = $"UPDATE {_TableName} SET {String.Join(", ", Sets.Select(Function(C, i) $"{C.Key} = @p{i}"))} " &
                $"WHERE {String.Join(" AND ", Wh.Select(Function(C, i) $"{C.Key} = @p{Sets.Count + i}"))}"
            Scalar(SQL, Sets.Concat(Wh).Select(Function(C) C.Value).ToArray())
        End Sub

        ''' <summary>Column/value pairs of the item's fields that are columns of the table.</summary>
        Private Function ItemValues(Item As Object) As List(Of KeyValuePair(Of String, Object))
            Dim Cols As String() = Nothing
            SyncLock _TableColumns
                If Not _TableColumns.TryGetValue(_TableName, Cols) Then
                    Cols = Query($"SELECT TOP 0 * FROM {_TableName}").Columns.Cast(Of DataColumn).Where(Function(C) C.DataType IsNot GetType(Byte())).Select(Function(C) C.ColumnName).ToArray()
                    _TableColumns(_TableName) = Cols
                End If
            End SyncLock
            Dim L As New List(Of KeyValuePair(Of String, Object))
            For Each F In Item.GetType().GetFields(BindingFlags.Public Or BindingFlags.Instance)
                Dim Col = ColumnOf(F.Name, _IDField, _Renames)
                If Cols.Contains(Col, StringComparer.OrdinalIgnoreCase) Then L.Add(New KeyValuePair(Of String, Object)(Col, F.GetValue(Item)))
            Next
            Return L
        End Function

        Protected Function Query(SQL As String, ParamArray Values As Object()) As DataTable
            Using Cmd = NewCommand(SQL, Values)
                Return MSSqlServer.FillTable(Cmd, Nothing)
            End Using
        End Function

        Protected Function Scalar(SQL As String, ParamArray Values As Object()) As Object
            Using Cmd = NewCommand(SQL, Values)
                Return Cmd.ExecuteScalar()
            End Using
        End Function

        Private Function NewCommand(SQL As String, Values As Object()) As SqlCommand
            Dim Cmd As New SqlCommand(SQL, _DBConn) With {.CommandTimeout = 360}
            For i = 0 To If(Values Is Nothing, 0, Values.Length) - 1
                Dim V = Values(i)
                If V IsNot Nothing AndAlso V.GetType().IsEnum Then V = Convert.ChangeType(V, [Enum].GetUnderlyingType(V.GetType()))
                Cmd.Parameters.AddWithValue("@p" & i, If(V, DBNull.Value))
            Next
            Return Cmd
        End Function

        ''' <summary>Sets the flag column (FL...) to 1 on the rows matching the condition.</summary>
        Protected Sub SetFlag(Field As String, WhereCondition As String, ParamArray Values As Object())
            Scalar($"UPDATE {_TableName} SET {Field} = 1 WHERE {WhereCondition}", Values)
        End Sub

        ''' <summary>Esportazione eseguita per il documento.</summary>
        Public Overridable Sub SetExportFlag(ID As Long)
            SetFlag("FLEsportato", $"{_IDField} = @p0", ID)
        End Sub

    End Class

    ''' <summary>Base of the row tables (key: document ID and NumRiga).</summary>
    Public MustInherit Class DocRigheBase
        Inherits DocBase

        Protected _IDTestataField As String

        Protected Sub New(DBParams As MSSqlServer.DBParams, TableName As String, ViewName As String, IDTestataField As String, Optional RowKeyField As String = "NumRiga")
            MyBase.New(DBParams, TableName, ViewName, IDTestataField, {IDTestataField, RowKeyField})
            _IDTestataField = IDTestataField
        End Sub

        ''' <summary>Deletes every row of the document.</summary>
        Public Sub ClearAllRows(IDTestata As Long)
            Scalar($"DELETE FROM {_TableName} WHERE {_IDTestataField} = @p0", IDTestata)
        End Sub

        Protected Function ReadRow(Of T As Structure)(IDTestata As Long, NumRiga As Integer) As T
            Return ReadFirst(Of T)($"SELECT * FROM {_ViewName} WHERE {_IDTestataField} = @p0 AND NumRiga = @p1", IDTestata, NumRiga)
        End Function

        Protected Function NextNumRiga(IDTestata As Long) As Integer
            Return CInt(Scalar($"SELECT ISNULL(MAX(NumRiga), 0) + 1 FROM {_TableName} WHERE {_IDTestataField} = @p0", IDTestata))
        End Function

        Protected Sub UpdateRow(Item As Object)
            UpdateItem(Item, {_IDTestataField, "NumRiga"})
        End Sub

    End Class

End Namespace
