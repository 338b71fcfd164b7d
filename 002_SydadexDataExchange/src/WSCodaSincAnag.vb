' Wraps a SQL Server queue table of entities to synchronise. The constructor opens one connection,
' ItemList and AddItem reuse it, and Dispose closes it, so calls only work between construction
' and Dispose. ItemList builds a SELECT statement from an optional column list, filter and sort,
' and hands it to the MSSqlServer helper. AddItem passes the fields of a RecordSincAnag to an
' insert stored procedure, then copies the generated ID and timestamp back into the caller's
' structure.
Imports System.Data.SqlClient
Imports Sydadex.DB.SqlServer

Public Class WSCodaSincAnag
    Implements IDisposable

    ''' <summary>
    ''' Nome della tabella WSCodaSincAnag 
    ''' </summary>
    ''' <remarks></remarks>
    Public Const TableName As String = "WSCodaSincAnag"

    ''' <summary>
    ''' identificativi dei Campi della Tabella WSCodaSincAnag
    ''' </summary>
    ''' <remarks></remarks>
    Public Const TableField_ID As String = "IDCodaSincAnag"
    Public Const TableField_CodTipoEntitaAnag As String = "CodTipoEntitaAnag"
    Public Const TableField_IDEntitaAnag As String = "IDEntitaAnag"
    Public Const TableField_IDPV As String = "IDPV"
    Public Const TableField_Data As String = "Data"
    Public Const TableField_FLAcquisito As String = "FLAcquisito"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"

    ''' <summary>
    ''' Opened in New, shared by every query and insert, and released in Dispose.
    ''' </summary>
    Private _DBConn As SqlConnection = Nothing

    Public Function ItemList(Optional Fields() As String = Nothing, Optional Filter As String = Nothing, Optional Sort As String = Nothing) As DataTable

        Dim sSQL As String = "SELECT {0} FROM {1}"
        ' A null or empty Fields selects all columns; Fields {"IDPV","Data"} gives "SELECT
        ' IDPV,Data FROM WSCodaSincAnag".
        If Fields Is Nothing OrElse Fields.Length = 0 Then
            sSQL = String.Format(sSQL, "*", TableName)
        Else
            sSQL = String.Format(sSQL, String.Join(",", Fields), TableName)
        End If

        ' Filter and Sort are appended as raw SQL text without the keywords, so Filter
        ' "FLAcquisito = 0" yields "... WHERE FLAcquisito = 0".
        If Not String.IsNullOrEmpty(Filter) Then
            sSQL = sSQL & " WHERE " & Filter
        End If
        If Not String.IsNullOrEmpty(Sort) Then
            sSQL = sSQL & " ORDER BY " & Sort
        End If

        Dim MSSQLDB As New MSSqlServer
        ' The key column name goes to the helper together with the query text.
        ItemList = MSSQLDB.GetDataTable(sSQL, _DBConn, TableField_ID, 360, Nothing)

    End Function

    ''' <summary>
    ''' ByRef is required because the ID and timestamp written after execution must reach the
    ''' caller's variable; a structure passed ByVal would keep only a copy.
    ''' </summary>
    Public Sub AddItem(ByRef Item As RecordSincAnag)

        ' The timestamp and ID column names tell the helper which parameters return values after
        ' the insert.
        Dim DBSP As New MSSqlServer.SqlDBStoredProc(MSSqlServer.SPAddUp("uspInsWSCodaSincAnag"), TableField_TimeStampCol, TableField_ID)

        'definizione dei parametri dellastored procedure da passare in ingresso e uscita
        'sono trattati in ordine progressivo nello stesso ordine in cui sono inseriti nella sp 
        With DBSP
            'nome dei parametri della stored procedure
            .ParamNames = {"@" & TableField_CodTipoEntitaAnag,
                           "@" & TableField_IDEntitaAnag,
                           "@" & TableField_IDPV,
                           "@" & TableField_Data,
                           "@" & TableField_FLAcquisito,
                           "@" & TableField_TimeStampCol,
                           "@" & TableField_ID
                           }
            'aggancia i valori che verranno passati alla stored di inserimento
            .ParamValues = {Item.CodTipoEntitaAnag,
                            Item.IDEntitaAnag,
                            Item.IDPV,
                            Item.Data,
                            Item.FLAcquisito,
                            Item.TimeStamp,
                            Item.ID
                           }
        End With

        Dim MSSQLDB As New MSSqlServer
        MSSQLDB.ExecStoredProcedure(DBSP, _DBConn, MSSqlServer.ReturnValueType.IntegerValue, 360)

        ' The output values are read only after the procedure has run, because only then does DBSP
        ' hold them.
        Item.ID = CType(DBSP.IDFieldValue, Integer)
        Item.TimeStamp = DBSP.TimeStampFieldValue

    End Sub


    Public Sub New(ByVal DBParams As MSSqlServer.DBParams)

        Dim MSSQLDB As New MSSqlServer

        'apre la connessione al DB
        _DBConn = MSSQLDB.OpenDBConn(DBParams, 400, 120)

    End Sub


#Region " IDisposable Support "

    Private disposedValue As Boolean

    Protected Overridable Sub Dispose(disposing As Boolean)
        ' disposedValue makes any repeated Dispose call do nothing.
        If Not disposedValue Then
            If disposing Then

                'Chiude la connessione al DB
                If _DBConn.State = ConnectionState.Open Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    _DBConn = Nothing
                End If

            End If

        End If
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region


#Region "Classi DataContract"

    'definizione della struttura registrazione
    Public Structure RecordSincAnag

        Public ID As Long
        Public CodTipoEntitaAnag As TipoEntitaAnag
        Public IDEntitaAnag As Integer
        Public IDPV As Integer
        Public Data As DateTime
        Public FLAcquisito As Boolean
        ''' <summary>
        ''' Stays Nothing until an insert returns the row's timestamp.
        ''' </summary>
        Public TimeStamp As Object

        ''' <summary>
        ''' Marks a record not yet saved: -1 identifiers, the current time, not acquired, no
        ''' timestamp, and the Articolo type.
        ''' </summary>
        Public Sub SetDefault()

            Me.ID = -1
            Me.CodTipoEntitaAnag = TipoEntitaAnag.Articolo
            Me.IDEntitaAnag = -1
            Me.IDPV = -1
            Me.Data = Now
            Me.FLAcquisito = False
            Me.TimeStamp = Nothing
        End Sub
    End Structure

#End Region

#Region "Enum"

    ''' <summary>
    ''' The explicit, non-contiguous Byte values (1, 4, 50 to 52) are what AddItem sends as the
    ''' CodTipoEntitaAnag parameter.
    ''' </summary>
    Public Enum TipoEntitaAnag As Byte
        Articolo = 1
        Offerta = 4
        Reparto = 50
        Categoria = 51
        Classe = 52
    End Enum

#End Region

End Class
