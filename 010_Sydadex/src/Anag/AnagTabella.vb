Imports System.Reflection

Namespace Anag

    ''' <summary>
    ''' Base delle classi anagrafiche la cui struttura ha i campi con i nomi delle colonne della
    ''' tabella (ID = colonna IDField): lettura dalla vista "view" + tabella, scrittura con SQL
    ''' parametrizzato sulla tabella. Le ricerche restituiscono -1 se la riga non c'è.
    ''' </summary>
    Public MustInherit Class AnagTabella
        Inherits AnagBaseItemWithIntIDAndStrCode

        Protected Sub New(DBParams As DB.SqlServer.MSSqlServer.DBParams, TableName As String, IDField As String, Optional CodeField As String = "Codice")
            MyBase.New(DBParams, TableName, "view" & TableName, IDField, CodeField, {IDField})
        End Sub

        ''' <summary>ID della prima riga con Names(i) = Values(i); -1 se non c'è.</summary>
        Protected Function FindID(Names As String(), ParamArray Values As Object()) As Long
            Dim Where = String.Join(" AND ", Names.Select(Function(N) $"[{N}] = @{N}"))
            Dim V = _MSSqlServer.ExecuteScalar($"SELECT TOP 1 {_IDField} FROM {_TableName} WHERE {Where} ORDER BY {_IDField}", _DBConn, Names.Select(Function(N) "@" & N).ToArray, Values)
            Return If(V Is Nothing OrElse IsDBNull(V), -1, CLng(V))
        End Function

        ''' <summary>Come FindID; se non c'è e Add è True inserisce la riga con quei valori (più gli eventuali altri campi).</summary>
        Protected Function FindOrAdd(Add As Boolean, Names As String(), Values As Object(), Optional MoreNames As String() = Nothing, Optional MoreValues As Object() = Nothing) As Long
            Dim ID = FindID(Names, Values)
            If ID = -1 AndAlso Add Then ID = InsertRow(Names.Concat(If(MoreNames, {})).ToArray, Values.Concat(If(MoreValues, {})).ToArray)
            Return ID
        End Function

        ''' <summary>Valore di un campo della riga con questo ID (Nothing se non c'è).</summary>
        Protected Function GetValue(Field As String, ID As Long) As Object
            Dim V = _MSSqlServer.ExecuteScalar($"SELECT [{Field}] FROM {_ViewName} WHERE {_IDField} = @ID", _DBConn, {"@ID"}, {ID})
            Return If(IsDBNull(V), Nothing, V)
        End Function

        Protected Sub SetValue(Field As String, Value As Object, KeyField As String, ID As Long)
            Using Cmd As New SqlClient.SqlCommand($"UPDATE {_TableName} SET [{Field}] = @V WHERE [{KeyField}] = @ID", _DBConn)
                Cmd.Parameters.AddWithValue("@V", If(Value, DBNull.Value))
                Cmd.Parameters.AddWithValue("@ID", ID)
                Cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>Segna come esportate le righe con KeyField = ID (FLEsportato = 1).</summary>
        Protected Sub SetExported(KeyField As String, ID As Long)
            SetValue("FLEsportato", True, KeyField, ID)
        End Sub

        Protected Function InsertRow(Names As String(), Values As Object()) As Long
            Using Cmd As New SqlClient.SqlCommand($"INSERT INTO {_TableName} ({String.Join(", ", Names.Select(Function(N) $"[{N}]"))}) OUTPUT INSERTED.{_IDField} VALUES ({String.Join(", ", Names.Select(Function(N) "@" & N))})", _DBConn)
                AddParams(Cmd, Names, Values)
                Return CLng(Cmd.ExecuteScalar())
            End Using
        End Function

        ''' <summary>La struttura letta dalla riga con questo ID; Item (già a SetDefault) se non c'è.</summary>
        Protected Function Read(Of T As Structure)(Item As T, ID As Long) As T
            Dim Dt = _MSSqlServer.GetDataTable(SelectSQL("*", $"{_IDField} = @ID", Nothing, 0), _DBConn, Timeout:=360, ParamNames:={"@ID"}, ParamValues:={ID})
            Return If(Dt.Rows.Count = 0, Item, DataRow2Item(Item, Dt.Rows(0)))
        End Function

        ''' <summary>Copia nella struttura le colonne della riga con il nome dei suoi campi (NULL lascia il valore).</summary>
        Protected Function DataRow2Item(Of T As Structure)(Item As T, Row As DataRow) As T
            ' ValueType, not Object: VB copies a boxed structure passed as Object (GetObjectValue).
            Dim Boxed As ValueType = Item
            For Each M In Members(GetType(T))
                Dim Col = If(M.Name = "ID", _IDField, M.Name)
                If Not Row.Table.Columns.Contains(Col) OrElse IsDBNull(Row(Col)) Then Continue For
                Dim V = ToFieldType(Row(Col), MemberType(M))
                If TypeOf M Is FieldInfo Then DirectCast(M, FieldInfo).SetValue(Boxed, V) Else DirectCast(M, PropertyInfo).SetValue(Boxed, V)
            Next
            Return DirectCast(Boxed, T)
        End Function

        ''' <summary>Inserisce la struttura (tutti i campi tranne ID e Skip) e ne restituisce il nuovo ID.</summary>
        Protected Function Insert(Item As Object, ParamArray Skip As String()) As Long
            Dim Fs = ItemFields(Item, Skip)
            Return InsertRow(Fs.Select(Function(F) F.Name).ToArray, Fs.Select(Function(F) FieldValue(F, Item)).ToArray)
        End Function

        ''' <summary>Aggiorna la riga con l'ID della struttura con i suoi campi (tranne Skip).</summary>
        Protected Sub Update(Item As Object, ParamArray Skip As String())
            Dim Fs = ItemFields(Item, Skip)
            Using Cmd As New SqlClient.SqlCommand($"UPDATE {_TableName} SET {String.Join(", ", Fs.Select(Function(F) $"[{F.Name}] = @{F.Name}"))} WHERE {_IDField} = @ID", _DBConn)
                AddParams(Cmd, Fs.Select(Function(F) F.Name).ToArray, Fs.Select(Function(F) FieldValue(F, Item)).ToArray)
                Cmd.Parameters.AddWithValue("@ID", Item.GetType().GetField("ID").GetValue(Item))
                Cmd.ExecuteNonQuery()
            End Using
        End Sub

        ' The item's public fields and settable properties.
        Private Shared Function Members(T As Type) As MemberInfo()
            Return T.GetFields().Cast(Of MemberInfo).Concat(T.GetProperties().Where(Function(P) P.CanWrite AndAlso P.GetIndexParameters().Length = 0)).ToArray
        End Function

        Private Shared Function MemberType(M As MemberInfo) As Type
            Return If(TypeOf M Is FieldInfo, DirectCast(M, FieldInfo).FieldType, DirectCast(M, PropertyInfo).PropertyType)
        End Function

        Private Shared Function ItemFields(Item As Object, Skip As String()) As MemberInfo()
            Return Members(Item.GetType()).Where(Function(F) F.Name <> "ID" AndAlso Not Skip.Contains(F.Name)).ToArray
        End Function

        ' A string left at Nothing is stored as "".
        Private Shared Function FieldValue(F As MemberInfo, Item As Object) As Object
            Dim V = If(TypeOf F Is FieldInfo, DirectCast(F, FieldInfo).GetValue(Item), DirectCast(F, PropertyInfo).GetValue(Item))
            Return If(V Is Nothing AndAlso MemberType(F) Is GetType(String), "", V)
        End Function

        ' Nothing is stored as DBNull, enums as their number, dates before 1753 (not set) as NULL.
        Private Shared Sub AddParams(Cmd As SqlClient.SqlCommand, Names As String(), Values As Object())
            For i = 0 To Names.Length - 1
                Dim V = Values(i)
                If V IsNot Nothing AndAlso V.GetType().IsEnum Then V = Convert.ChangeType(V, [Enum].GetUnderlyingType(V.GetType()))
                If TypeOf V Is Date AndAlso CDate(V).Year < 1753 Then V = Nothing
                Cmd.Parameters.AddWithValue("@" & Names(i), If(V, DBNull.Value))
            Next
        End Sub

    End Class

End Namespace
