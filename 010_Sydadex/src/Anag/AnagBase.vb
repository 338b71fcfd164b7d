Imports System.Data.SqlClient
Imports System.Collections.ObjectModel
Imports Sydadex.DB.SqlServer

Namespace Anag

    ''' <summary>
    ''' Base delle classi dati di una tabella SQL Server (lettura dalla vista, scrittura con le stored
    ''' procedure). La connessione si apre nel costruttore e si chiude con Dispose.
    ''' </summary>
    Public MustInherit Class AnagBase
        Implements IDisposable

        Protected _DBConn As SqlConnection
        Protected _MSSqlServer As New MSSqlServer
        Protected _TableName As String
        Protected _ViewName As String
        Protected _KeyFields As String()

        Protected Sub New(DBParams As MSSqlServer.DBParams, TableName As String, ViewName As String, KeyFields As String())
            _TableName = TableName
            _ViewName = ViewName
            _KeyFields = KeyFields
            InitDBConn(DBParams)
        End Sub

        Public Sub InitDBConn(DBParams As MSSqlServer.DBParams)
            _DBConn = _MSSqlServer.OpenDBConn(DBParams)
        End Sub

        ''' <summary>
        ''' Righe della vista: Fields Nothing = tutti i campi (con i campi chiave come chiave primaria,
        ''' anche quando Fields li comprende tutti: ExportContabilita cerca per Codice), Top 0 = tutte le righe.
        ''' </summary>
        Public Function ItemList(Optional Fields As String() = Nothing, Optional WhereCondition As String = Nothing, Optional FieldOrderBy As String = Nothing, Optional Top As Integer = 0, Optional Transaction As SqlTransaction = Nothing) As DataTable
            Return _MSSqlServer.GetDataTable(SelectSQL(If(Fields Is Nothing, "*", String.Join(", ", Fields)), WhereCondition, FieldOrderBy, Top), _DBConn, If(Fields Is Nothing OrElse (_KeyFields IsNot Nothing AndAlso _KeyFields.All(Function(K) Fields.Contains(K))), _KeyFields, Nothing), 360, Transaction)
        End Function

        ''' <summary>Righe da inviare alle casse; le classi derivate la restringono ai loro stati.</summary>
        Public Function ItemListVar() As DataTable
            Return ItemList()
        End Function

        Public Function Count(Optional WhereCondition As String = Nothing) As Integer
            Return CInt(_MSSqlServer.ExecuteScalar(SelectSQL("COUNT(*)", WhereCondition, Nothing, 0), _DBConn))
        End Function

        Protected Function SelectSQL(Fields As String, WhereCondition As String, FieldOrderBy As String, Top As Integer) As String
            Dim SQL = "SELECT " & If(Top > 0, $"TOP {Top} ", "") & Fields & " FROM " & _ViewName
            If Not String.IsNullOrEmpty(WhereCondition) Then SQL &= " WHERE " & WhereCondition
            If Not String.IsNullOrEmpty(FieldOrderBy) Then SQL &= " ORDER BY " & FieldOrderBy
            Return SQL
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _DBConn IsNot Nothing Then _DBConn.Dispose()
            _DBConn = Nothing
        End Sub

        ''' <summary>Valori della colonna IDField delle righe che soddisfano la condizione, convertiti con ToID.</summary>
        Protected Function IDList(Of TID)(IDField As String, ToID As Func(Of Object, TID), WhereCondition As String, FieldOrderBy As String, Top As Integer) As Collection(Of TID)
            Dim IDs As New Collection(Of TID)
            For Each Row As DataRow In ItemList({IDField}, WhereCondition, FieldOrderBy, Top).Rows
                IDs.Add(ToID(Row(0)))
            Next
            Return IDs
        End Function

        ''' <summary>Valore di una colonna convertito nel tipo del campo (enum dal numero; Object com'è).</summary>
        Protected Shared Function ToFieldType(V As Object, FT As Type) As Object
            If FT.IsEnum Then Return [Enum].ToObject(FT, V)
            If FT Is GetType(Object) Then Return V
            Return Convert.ChangeType(V, FT)
        End Function

    End Class

    ''' <summary>Tabella con ID Int64 (identity).</summary>
    Public MustInherit Class AnagBaseItemWithInt64ID
        Inherits AnagBase

        Protected _IDField As String

        Protected Sub New(DBParams As MSSqlServer.DBParams, TableName As String, ViewName As String, IDField As String, KeyFields As String())
            MyBase.New(DBParams, TableName, ViewName, KeyFields)
            _IDField = IDField
        End Sub

        Public Function GetItemIDs(Optional WhereCondition As String = Nothing, Optional FieldOrderBy As String = Nothing, Optional Top As Integer = 0) As Collection(Of Long)
            Return IDList(Of Long)(_IDField, Function(V) CLng(V), WhereCondition, FieldOrderBy, Top)
        End Function

    End Class

    ''' <summary>Tabella con ID Int64 e codice alfanumerico univoco.</summary>
    Public MustInherit Class AnagBaseItemWithInt64IDAndStrCode
        Inherits AnagBaseItemWithInt64ID

        Protected _CodeField As String

        Protected Sub New(DBParams As MSSqlServer.DBParams, TableName As String, ViewName As String, IDField As String, CodeField As String, KeyFields As String())
            MyBase.New(DBParams, TableName, ViewName, IDField, KeyFields)
            _CodeField = CodeField
        End Sub

        ''' <summary>ID della riga con questo codice; -1 se non c'è.</summary>
        Public Function GetItemID(Codice As String) As Long
            Dim Value = _MSSqlServer.ExecuteScalar($"SELECT {_IDField} FROM {_TableName} WHERE {_CodeField} = @Codice", _DBConn, {"@Codice"}, {Codice.Trim})
            If Value Is Nothing OrElse IsDBNull(Value) Then Return -1
            Return CLng(Value)
        End Function

        ''' <summary>True se nessun'altra riga (ID diverso da quello dato; -1 = nuova) ha questo codice.</summary>
        Protected Function CheckUniqueItemCod(Codice As String, ID As Long) As Boolean
            Return CInt(_MSSqlServer.ExecuteScalar($"SELECT COUNT(*) FROM {_TableName} WHERE {_CodeField} = @Codice AND {_IDField} <> @ID", _DBConn, {"@Codice", "@ID"}, {Codice.Trim, ID})) = 0
        End Function

    End Class

    ''' <summary>Tabella con ID Int32 e codice alfanumerico univoco.</summary>
    Public MustInherit Class AnagBaseItemWithIntIDAndStrCode
        Inherits AnagBase

        Protected _IDField As String
        Protected _CodeField As String

        Protected Sub New(DBParams As MSSqlServer.DBParams, TableName As String, ViewName As String, IDField As String, CodeField As String, KeyFields As String())
            MyBase.New(DBParams, TableName, ViewName, KeyFields)
            _IDField = IDField
            _CodeField = CodeField
        End Sub

        ''' <summary>ID della riga con questo codice; -1 se non c'è.</summary>
        Public Function GetItemID(Codice As String) As Integer
            Dim Value = _MSSqlServer.ExecuteScalar($"SELECT {_IDField} FROM {_TableName} WHERE {_CodeField} = @Codice", _DBConn, {"@Codice"}, {Codice.Trim})
            If Value Is Nothing OrElse IsDBNull(Value) Then Return -1
            Return CInt(Value)
        End Function

        Public Function GetItemIDs(Optional WhereCondition As String = Nothing, Optional FieldOrderBy As String = Nothing, Optional Top As Integer = 0) As Collection(Of Integer)
            Return IDList(Of Integer)(_IDField, Function(V) CInt(V), WhereCondition, FieldOrderBy, Top)
        End Function

    End Class

End Namespace
