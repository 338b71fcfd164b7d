' Holds one SqlConnection for the PuntoVendita_OperazioniCentralizzazione table. The connection is
' opened in the constructor and closed in Dispose, so callers should wrap the object in Using.
' ItemList builds a SELECT from the given columns, filter and sort, and SetExportFlag sets
' FLEsportato to 1 for one row. The filter and sort text are put into the command exactly as
' given, so callers must pass valid SQL fragments.
Imports System.Data.SqlClient
Imports Sydadex.DB.SqlServer

Public Class OperazioniCentralizzazione
	Implements IDisposable

#Region "DBFields"
	Public Const TableName As String = "PuntoVendita_OperazioniCentralizzazione"
	Public Const TableField_ID As String = "IDPVOpCentralizzazione"
	Public Const TableField_IDPV As String = "IDPV"
	Public Const TableField_CodTipo As String = "CodTipo"
	Public Const TableField_Info1 As String = "Info1"
	Public Const TableField_Info2 As String = "Info2"
	Public Const TableField_FLEsportato As String = "FLEsportato"
	Public Const TableField_DataInserimento As String = "DataInserimento"
#End Region

	Public Enum TipoOperazione As Short
		UnisciArticolo = 1
	End Enum

#Region "New & Dispose"
	''' <summary>
	''' Opened once in the constructor and used by both ItemList and SetExportFlag.
	''' </summary>
	Private _DBConn As SqlConnection

	Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
		Dim SQLService As New MSSqlServer()

		_DBConn = SQLService.OpenDBConn(DBParams, 400, 120)
	End Sub

#Region "IDisposable Support"
	Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

	' IDisposable
	Protected Overridable Sub Dispose(disposing As Boolean)
		' Close, Dispose and clearing the field happen only when the connection is Open;
		' disposedValue is set either way, so later calls do nothing.
		If Not disposedValue Then
			If disposing Then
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
		' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub

#End Region

#End Region

#Region "Get"
	''' <summary>
	''' For example, fields {"IDPV","CodTipo"}, filter "FLEsportato = 0" and sort "DataInserimento"
	''' give "SELECT IDPV,CodTipo FROM PuntoVendita_OperazioniCentralizzazione WHERE FLEsportato = 0
	''' ORDER BY DataInserimento".
	''' </summary>
	Public Function ItemList(Optional Fields() As String = Nothing, Optional Filter As String = Nothing, Optional Sort As String = Nothing) As DataTable
		Dim SQLCmdText As String = "SELECT {0} FROM {1}"

		' A Nothing or empty array selects every column with "*".
		If Fields Is Nothing OrElse Fields.Length = 0 Then
			SQLCmdText = String.Format(SQLCmdText, "*", TableName)
		Else
			SQLCmdText = String.Format(SQLCmdText, String.Join(",", Fields), TableName)
		End If

		'FILTER
		If Not String.IsNullOrEmpty(Filter) Then
			SQLCmdText &= " WHERE " & Filter
		End If

		'SORT
		If Not String.IsNullOrEmpty(Sort) Then
			SQLCmdText &= " ORDER BY " & Sort
		End If

		Dim SQLService As New MSSqlServer()

		Return SQLService.GetDataTable(SQLCmdText, _DBConn, TableField_ID, 360)
	End Function
#End Region

#Region "Update"
	Public Sub SetExportFlag(ByVal IDPVOpCentralizzazione As Long)
		' The ID is a Long formatted into the text as a plain number, so it cannot carry other
		' SQL.
		Dim SQLCmdText = String.Format("UPDATE {0} SET FLEsportato = 1 WHERE IDPVOpCentralizzazione = {1}", TableName, IDPVOpCentralizzazione)
		Dim SQLService As New MSSqlServer()

		SQLService.ExecuteNonQuery(SQLCmdText, _DBConn, 30)
	End Sub
#End Region
End Class
