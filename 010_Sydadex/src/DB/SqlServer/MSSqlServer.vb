Imports System.Data.SqlClient

Namespace DB.SqlServer

    ''' <summary>
    ''' Accesso a SQL Server tramite System.Data.SqlClient, su connessioni aperte da OpenDBConn con i
    ''' parametri di DBParams.
    ''' </summary>
    Public Class MSSqlServer

        ''' <summary>Server, database e credenziali (utente vuoto = sicurezza integrata).</summary>
        Public Class DBParams
            Public Property DBServer As String
            Public Property DBName As String
            Public Property DBUserName As String
            Public Property DBUserPwd As String
        End Class

        Public Enum ReturnValueType
            ' None and NoReturnValue: the same "execute only" call (006 uses both for its Ins/Upd/Del procedures)
            None = 0
            NoReturnValue = 0
            RowsAffected = 1
            IntegerValue = 2
            DataReader = 3
        End Enum

        ''' <summary>
        ''' Stored procedure con parametri appaiati per posizione (ParamNames(i) = ParamValues(i)). I
        ''' parametri nominati nel costruttore sono di uscita: dopo l'esecuzione i loro valori sono in
        ''' TimeStampFieldValue e IDFieldValue.
        ''' </summary>
        Public Class SqlDBStoredProc
            Public Property Name As String
            Public Property TimeStampParamName As String
            Public Property IDParamName As String
            Public Property ParamNames As String()
            Public Property ParamValues As Object()
            Public Property IDFieldValue As Object
            Public Property TimeStampFieldValue As Object

            Public Sub New(Name As String, Optional TimeStampParamName As String = Nothing, Optional IDParamName As String = Nothing)
                Me.Name = Name
                Me.TimeStampParamName = TimeStampParamName
                Me.IDParamName = IDParamName
            End Sub

            ''' <summary>Il comando della procedura; Nothing diventa DBNull, i parametri di uscita sono InputOutput.</summary>
            Public Function GetCommand(Conn As SqlConnection, Optional Timeout As Integer = 30) As SqlCommand
                Dim Cmd As New SqlCommand(Name, Conn) With {.CommandType = CommandType.StoredProcedure, .CommandTimeout = Timeout}
                If ParamNames Is Nothing Then Return Cmd
                For i = 0 To ParamNames.Length - 1
                    Dim P = Cmd.Parameters.AddWithValue(ParamNames(i), If(ParamValues(i), DBNull.Value))
                    If SameParam(ParamNames(i), TimeStampParamName) Then
                        P.SqlDbType = SqlDbType.Binary : P.Size = 8 : P.Direction = ParameterDirection.InputOutput
                    ElseIf SameParam(ParamNames(i), IDParamName) Then
                        P.SqlDbType = SqlDbType.BigInt : P.Direction = ParameterDirection.InputOutput
                    End If
                Next
                Cmd.Parameters.Add("@RETURN_VALUE", SqlDbType.Int).Direction = ParameterDirection.ReturnValue
                Return Cmd
            End Function

            ''' <summary>Legge i parametri di uscita dopo l'esecuzione.</summary>
            Public Sub ReadOutputs(Cmd As SqlCommand)
                For Each P As SqlParameter In Cmd.Parameters
                    If SameParam(P.ParameterName, TimeStampParamName) Then TimeStampFieldValue = P.Value
                    If SameParam(P.ParameterName, IDParamName) Then IDFieldValue = P.Value
                Next
            End Sub

            ' The output names come with or without "@" (006 "@TimeStampCol", 002 a bare field name).
            Private Shared Function SameParam(ParamName As String, OutName As String) As Boolean
                Return Not String.IsNullOrEmpty(OutName) AndAlso String.Equals(ParamName.TrimStart("@"c), OutName.TrimStart("@"c), StringComparison.OrdinalIgnoreCase)
            End Function
        End Class

        ' Timeout of the commands that take none (ExecuteScalar), set by OpenDBConn.
        Private _CmdTimeout As Integer = 30

        ''' <summary>Stringa di connessione da DBParams; ConnTimeout in secondi.</summary>
        Public Shared Function ConnectionString(Params As DBParams, Optional ConnTimeout As Integer = 15) As String
            Dim Csb As New SqlConnectionStringBuilder With {.DataSource = Params.DBServer, .InitialCatalog = If(Params.DBName, ""), .ConnectTimeout = ConnTimeout}
            If String.IsNullOrEmpty(Params.DBUserName) Then
                Csb.IntegratedSecurity = True
            Else
                Csb.UserID = Params.DBUserName
                Csb.Password = If(Params.DBUserPwd, "")
            End If
            Return Csb.ConnectionString
        End Function

        ''' <summary>Apre una connessione; CmdTimeout vale per i comandi di questa istanza senza timeout proprio.</summary>
        Public Function OpenDBConn(Params As DBParams, Optional ConnTimeout As Integer = 15, Optional CmdTimeout As Integer = 30) As SqlConnection
            _CmdTimeout = CmdTimeout
            Return Opened(New SqlConnection(ConnectionString(Params, ConnTimeout)))
        End Function

        ''' <summary>La connessione aperta; se l'apertura fallisce la chiude e rilancia l'errore.</summary>
        Friend Shared Function Opened(Of T As Common.DbConnection)(Conn As T) As T
            Try
                Conn.Open()
            Catch
                Conn.Dispose()
                Throw
            End Try
            Return Conn
        End Function

        ''' <summary>Nome della procedura qualificato con lo schema dbo (se non ne ha già uno).</summary>
        Public Shared Function SPAddUp(SPName As String) As String
            Return If(SPName.Contains("."), SPName, "dbo." & SPName)
        End Function

        ''' <summary>Primo valore della prima riga; Nothing se non ci sono righe.</summary>
        Public Function ExecuteScalar(SQL As String, Conn As SqlConnection, Optional ParamNames As String() = Nothing, Optional ParamValues As Object() = Nothing) As Object
            Using Cmd = TextCommand(SQL, Conn, _CmdTimeout, ParamNames, ParamValues)
                Return Cmd.ExecuteScalar()
            End Using
        End Function

        Public Function ExecuteReader(SQL As String, Conn As SqlConnection, Optional Behavior As CommandBehavior = CommandBehavior.Default, Optional Timeout As Integer = 30) As SqlDataReader
            Return TextCommand(SQL, Conn, Timeout).ExecuteReader(Behavior)
        End Function

        Public Function ExecuteNonQuery(SQL As String, Conn As SqlConnection, Optional Timeout As Integer = 30) As Integer
            Using Cmd = TextCommand(SQL, Conn, Timeout)
                Return Cmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>
        ''' Esegue la procedura e restituisce, secondo RetType: Nothing, le righe modificate, il valore
        ''' di RETURN o un SqlDataReader (i parametri di uscita si leggono dopo averlo chiuso).
        ''' </summary>
        Public Function ExecStoredProcedure(SP As SqlDBStoredProc, Conn As SqlConnection, Optional RetType As ReturnValueType = ReturnValueType.None, Optional Timeout As Integer = 30) As Object
            Dim Cmd = SP.GetCommand(Conn, Timeout)
            If RetType = ReturnValueType.DataReader Then Return Cmd.ExecuteReader()
            Using Cmd
                Dim Rows = Cmd.ExecuteNonQuery()
                SP.ReadOutputs(Cmd)
                Select Case RetType
                    Case ReturnValueType.RowsAffected : Return Rows
                    Case ReturnValueType.IntegerValue : Return CInt(Cmd.Parameters("@RETURN_VALUE").Value)
                End Select
                Return Nothing
            End Using
        End Function

        ''' <summary>
        ''' Tabella dei risultati della query; i campi chiave (uno o un elenco) ne diventano la chiave
        ''' primaria; ParamNames(i) vale ParamValues(i).
        ''' </summary>
        Public Function GetDataTable(SQL As String, Conn As SqlConnection, Optional KeyFields As Object = Nothing, Optional Timeout As Integer = 30, Optional Transaction As SqlTransaction = Nothing, Optional ParamNames As String() = Nothing, Optional ParamValues As Object() = Nothing) As DataTable
            Using Cmd = TextCommand(SQL, Conn, Timeout, ParamNames, ParamValues)
                Cmd.Transaction = Transaction
                Return FillTable(Cmd, KeyFields)
            End Using
        End Function

        ''' <summary>Tabella restituita dalla procedura; NoTimeout (estrazioni lunghe) toglie il limite di tempo.</summary>
        Public Function GetDataTable(SP As SqlDBStoredProc, Conn As SqlConnection, Optional KeyFields As Object = Nothing, Optional Timeout As Integer = 30, Optional NoTimeout As Boolean = False, Optional Transaction As SqlTransaction = Nothing) As DataTable
            Using Cmd = SP.GetCommand(Conn, If(NoTimeout, 0, Timeout))
                Cmd.Transaction = Transaction
                Dim Dt = FillTable(Cmd, KeyFields)
                SP.ReadOutputs(Cmd)
                Return Dt
            End Using
        End Function

        ''' <summary>Riempie la tabella e ne imposta la chiave primaria dai campi chiave.</summary>
        Public Shared Function FillTable(Cmd As SqlCommand, KeyFields As Object) As DataTable
            Dim Dt As New DataTable
            Using Da As New SqlDataAdapter(Cmd)
                Da.Fill(Dt)
            End Using
            SetPrimaryKey(Dt, KeyFields)
            Return Dt
        End Function

        Public Shared Sub SetPrimaryKey(Dt As DataTable, KeyFields As Object)
            If KeyFields Is Nothing Then Return
            Dim Keys As String() = If(TypeOf KeyFields Is String, {CStr(KeyFields)}, CType(KeyFields, String()))
            Dt.PrimaryKey = Keys.Select(Function(K) Dt.Columns(K)).ToArray()
        End Sub

        Private Shared Function TextCommand(SQL As String, Conn As SqlConnection, Timeout As Integer, Optional ParamNames As String() = Nothing, Optional ParamValues As Object() = Nothing) As SqlCommand
            Dim Cmd As New SqlCommand(SQL, Conn) With {.CommandTimeout = Timeout}
            If ParamNames IsNot Nothing Then
                For i = 0 To ParamNames.Length - 1
                    Cmd.Parameters.AddWithValue(ParamNames(i), If(ParamValues(i), DBNull.Value))
                Next
            End If
            Return Cmd
        End Function

    End Class

End Namespace
