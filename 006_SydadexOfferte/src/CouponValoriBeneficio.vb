' Reads and writes the rows of the coupon benefit-value table, each keyed by coupon ID plus row
' number, through the SQL Server connection held by the base class. GetItem reads one row with a
' direct query. AddItem and UpdItem go through stored procedures and copy the returned timestamp
' back into the caller's item. UpdItem sends that held timestamp as the original one, so an item
' should be read or written before it is updated. ClearAll drops every row of one coupon, and
' ItemListVar lists rows from the view for coupons in three states.
Imports Sydadex.Shared
Imports Sydadex.Base
Imports Sydadex.Base.Enumerati
Imports Sydadex.Anag
Imports Sydadex.DB.SqlServer

Public Class CouponValoriBeneficio : Inherits AnagBase

  Private Const TAB_DETTAGLIO As String = "Coupon_BeneficioVal"
  Private Const VIEW_DETTAGLIO As String = "viewCoupon_BeneficioVal"
  Private Const STP_INS As String = "uspInsCouponBeneficioVal"
  Private Const STP_UPD As String = "uspUpdCouponBeneficioVal"

  ''' <summary>
  ''' TimeStamp stays Nothing until the row has been read from or written to the database.
  ''' </summary>
  Public Structure CouponValoreBeneficio
    Dim IDCoupon As Long
    Dim NumRiga As Short
    Dim Valore As Decimal
    Dim TimeStamp As Object
    ''' <summary>
    ''' The -1 keys mark an item that was not found or not loaded.
    ''' </summary>
    Public Sub SetDefault()
      IDCoupon = -1
      NumRiga = -1
      Valore = 0
      TimeStamp = Nothing
    End Sub
  End Structure

  Public Function GetItem(IDCoupon As Long, NumRiga As Short) As CouponValoreBeneficio

    Dim SQLQuery As String = String.Format("SELECT * FROM {0} WHERE {1} = {2} AND {3} = {4}", TAB_DETTAGLIO, "IDCoupon", IDCoupon, "NumRiga", NumRiga)
    Dim dr As System.Data.SqlClient.SqlDataReader
    Dim MSSQLServer As New MSSqlServer()
    dr = MSSQLServer.ExecuteReader(SQLQuery, _DBConn, CommandBehavior.SingleResult, 360)

    ' When no row matches, the caller gets the default item, so IDCoupon = -1 is the not-found
    ' signal.
    Dim Item As CouponValoreBeneficio = Nothing
    Item.SetDefault()

    If dr.Read Then
      Item.IDCoupon = CType(dr("IDCoupon"), Long)
      Item.NumRiga = CType(dr("NumRiga"), Short)
      Item.Valore = CType(dr("Valore"), Decimal)
      Item.TimeStamp = dr("TimeStampCol")
    End If
    dr.Close()
    Return Item
  End Function

  ''' <summary>
  ''' ByRef is needed because the structure is a value type and the new timestamp must reach the
  ''' caller's copy.
  ''' </summary>
  Public Sub AddItem(ByRef Item As CouponValoreBeneficio)
    Dim StoredProc As New MSSqlServer.SqlDBStoredProc(STP_INS, "@TimeStampCol", Nothing)
    With StoredProc
      .ParamNames = New String() {"@IDCoupon", "@NumRiga", "@Valore", "@TimeStampCol"}
      .ParamValues = New Object() {Item.IDCoupon, Item.NumRiga, Item.Valore, Nothing}
    End With
    Dim MSSQLServer As New MSSqlServer()
    MSSQLServer.ExecStoredProcedure(StoredProc, _DBConn)
    Item.TimeStamp = StoredProc.TimeStampFieldValue
    Log.WriteSPLog(Log.LevelType.Debug, Log.LoggerType.DB, "CouponValoriBeneficio AddItem", StoredProc.ParamNames, StoredProc.ParamValues)
  End Sub

  Public Sub UpdItem(ByRef Item As CouponValoreBeneficio)
    Dim StoredProc As New MSSqlServer.SqlDBStoredProc(STP_UPD, "@TimeStampCol", Nothing)
    With StoredProc
      ' OriginalTimeStampCol carries the timestamp the caller last saw, and TimeStampCol receives
      ' the new one.
      .ParamNames = New String() {"@IDCoupon", "@NumRiga", "@Valore", "@OriginalTimeStampCol", "@TimeStampCol"}
      .ParamValues = New Object() {Item.IDCoupon, Item.NumRiga, Item.Valore, Item.TimeStamp, Nothing}
    End With
    Dim MSSQLServer As New MSSqlServer()
    MSSQLServer.ExecStoredProcedure(StoredProc, _DBConn)
    Item.TimeStamp = StoredProc.TimeStampFieldValue
    Log.WriteSPLog(Log.LevelType.Debug, Log.LoggerType.DB, "CouponValoriBeneficio UpdItem", StoredProc.ParamNames, StoredProc.ParamValues)
  End Sub

  Public Sub ClearAll(ByVal IDCoupon As Long)

    Dim SQLCmd As String = String.Format("DELETE FROM {0} WHERE {1} = {2}", TAB_DETTAGLIO, "IDCoupon", IDCoupon)
    Dim MSSQLServer As New MSSqlServer()
    MSSQLServer.ExecuteNonQuery(SQLCmd, _DBConn, 30)
    Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.Business, $"CouponValoriBeneficio ClearAll IDCoupon:{IDCoupon}", Nothing, Nothing)

  End Sub

  Public Function ItemListVar() As DataTable

    ' The D format writes each enum as its integer value, so the IN list holds numbers, not names.
    Dim SQLCmd As String = String.Format("SELECT * FROM {0} WHERE {1} IN (SELECT {2} FROM {3} WHERE {4} IN ({5:D},{6:D},{7:D}))", VIEW_DETTAGLIO, "IDCoupon", "IDCoupon", "Coupon", "CodStato", OffertaTestata_Stato.CONCLUSA_POSITIVAMENTE, OffertaTestata_Stato.IN_APPROVAZIONE, OffertaTestata_Stato.IN_LAVORAZIONE)

    Dim MSSQLServer As New MSSqlServer()
    Dim dTmp As DataTable = MSSQLServer.GetDataTable(SQLCmd, _DBConn, New String() {"IDCoupon", "NumRiga"}, 360, Nothing)

    Return dTmp

  End Function

  Public Sub New(DBParams As MSSqlServer.DBParams)
    ' The base class gets the table, the view and the two key columns used by this class.
    MyBase.New(DBParams, TAB_DETTAGLIO, VIEW_DETTAGLIO, New String() {"IDCoupon", "NumRiga"})
  End Sub

End Class
