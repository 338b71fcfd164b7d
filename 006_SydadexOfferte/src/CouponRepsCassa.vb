' Stores the cash-department rows of a coupon in Coupon_RepCassa, each with a type code,
' IDRepartoCassa, line number, quantity and value thresholds, and a mandatory flag. AddItems
' builds a CouponRepCassa from each DataTable row with DataRow2Item, and AddItem inserts it
' through uspInsCouponRepCassa, storing the returned timestamp in the item. ClearAll deletes every
' row of a coupon, while AddItems only inserts, so replacing a set means clearing first.
' ItemListVar reads the view for coupons in three states. The key is IDCoupon, CodTipo and
' IDRepartoCassa.
Imports Sydadex.Anag
Imports Sydadex.DB.SqlServer
Imports Sydadex.Base
Imports Sydadex.Shared

Public Class CouponRepsCassa
  Inherits AnagBase

  ''' <summary>
  ''' This structure mirrors CouponArt, with IDRepartoCassa in place of IDArt. TimeStamp is an
  ''' untyped Object.
  ''' </summary>
  Structure CouponRepCassa

    Dim IDCoupon As Long
    Dim CodTipo As Enumerati.CouponRepCassa_Tipo
    Dim IDRepartoCassa As Integer
    Dim NumRiga As Integer
    Dim SogliaQta As Decimal
    Dim SogliaVal As Decimal
    Dim Obbligatorio As Boolean

    Dim TimeStamp

    Sub SetDefault()

      ' The -1 IDs and the NULL type are the values that mean "take it from the row" in
      ' DataRow2Item.
      Me.IDCoupon = -1
      Me.CodTipo = Enumerati.CouponRepCassa_Tipo.NULL
      Me.IDRepartoCassa = -1
      Me.NumRiga = -1
      Me.SogliaQta = 0
      Me.SogliaVal = 0
      Me.Obbligatorio = True

      Me.TimeStamp = Nothing

    End Sub

  End Structure

  ''' <summary>
  ''' When IDCoupon or CodTipo is given, it overrides that column for every row. When it is left at
  ''' its default, each row supplies its own value.
  ''' </summary>
  Public Sub AddItems(ByVal Items As DataTable, Optional ByVal IDCoupon As Long = -1, Optional ByVal CodTipo As Enumerati.CouponRepCassa_Tipo = Enumerati.CouponRepCassa_Tipo.NULL)

    Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.StdDebug,
                          $"CouponRepsCassa AddItems IDCoupon:{IDCoupon} CodTipo:{CodTipo:D}", Nothing, Nothing)

    ' An empty table inserts nothing, and rows go in by index order.
    For i As Integer = 0 To Items.Rows.Count - 1
      Dim item As CouponRepCassa = DataRow2Item(Items.AsEnumerable()(i), IDCoupon, CodTipo)
      Me.AddItem(item)
    Next

  End Sub

  Public Sub AddItem(ByRef Item As CouponRepCassa)

    Dim SP As New MSSqlServer.SqlDBStoredProc("uspInsCouponRepCassa", "@TimeStampCol", Nothing)

    SP.ParamNames = {"@IDCoupon", "@CodTipo", "@IDRepartoCassa", "@NumRiga", "@SogliaQta", "@SogliaVal", "@FLObbligatorio", "@TimeStampCol"}
    ' CodTipo is sent as its numeric value in text form. The final slot is Nothing so the
    ' procedure can return the timestamp.
    SP.ParamValues = {Item.IDCoupon, Item.CodTipo.ToString("D"), Item.IDRepartoCassa, Item.NumRiga, Item.SogliaQta, Item.SogliaVal, Item.Obbligatorio, Nothing}

    Dim DBO As New MSSqlServer

    DBO.ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.None, 360)
    ' The ByRef parameter lets the caller's structure receive the timestamp that the procedure
    ' returned.
    Item.TimeStamp = SP.TimeStampFieldValue

    Log.WriteSPLog(Log.LevelType.Debug, Log.LoggerType.StdDebug, "CouponRepsCassa AddItem", SP.ParamNames, SP.ParamValues, Nothing)

  End Sub

  Public Shared Function DataRow2Item(ByVal ItemRow As DataRow, Optional ByVal IDCoupon As Long = -1, Optional ByVal CodTipo As Enumerati.CouponRepCassa_Tipo = Enumerati.CouponRepCassa_Tipo.NULL) As CouponRepCassa

    ' Take CodTipo as an example. Passing NULL with a CodTipo column in the row uses the row's
    ' value. Passing NULL with no such column leaves NULL. Passing any other type uses that type
    ' for every row. IDCoupon works the same way with -1. IDRepartoCassa, NumRiga, SogliaQta,
    ' SogliaVal and FLObbligatorio must always be columns of the row.
    Return New CouponRepCassa With {.IDCoupon = If(IDCoupon = -1, If(ItemRow.Table.Columns.Contains("IDCoupon"), ItemRow("IDCoupon"), IDCoupon), IDCoupon),
                                                  .CodTipo = If(CodTipo = Enumerati.CouponRepCassa_Tipo.NULL, If(ItemRow.Table.Columns.Contains("CodTipo"), ItemRow("CodTipo"), CodTipo), CodTipo),
                                                  .IDRepartoCassa = ItemRow("IDRepartoCassa"),
                                                  .NumRiga = ItemRow("NumRiga"),
                                                  .SogliaQta = ItemRow("SogliaQta"),
                                                  .SogliaVal = ItemRow("SogliaVal"),
                                                  .Obbligatorio = ItemRow("FLObbligatorio")}
  End Function

  ''' <summary>
  ''' This removes all rows for the coupon at once, with no check on type or department.
  ''' </summary>
  Public Sub ClearAll(ByVal IDCoupon As Long)

    Dim SQLDelete As String = $"DELETE FROM Coupon_RepCassa WHERE IDCoupon = {IDCoupon}"

    Dim DBO As New MSSqlServer
    DBO.ExecuteNonQuery(SQLDelete, _DBConn, 30)

    Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.StdDebug,
                          $"CouponRepsCassa ClearAll IDCoupon:{IDCoupon}", Nothing, Nothing)

  End Sub

  Public Shadows Function ItemListVar() As DataTable

    ' The subquery picks the coupons whose CodStato is Approvata, Pianificata or InApprovazione,
    ' with each state formatted as a number by :D.
    Dim SQLSubQuery As String = $"SELECT IDCoupon FROM Coupon WHERE CodStato IN ({Enumerati.OffertaTestata_Stato.Approvata:D},{Enumerati.OffertaTestata_Stato.Pianificata:D},{Enumerati.OffertaTestata_Stato.InApprovazione:D})"
    Dim SQLQuery As String = $"SELECT * FROM viewCoupon_RepCassa WHERE IDCoupon IN ({SQLSubQuery})"

    Dim DBO As New MSSqlServer
    ' These key columns match the ones given to AnagBase in the constructor.
    Dim Result As DataTable = DBO.GetDataTable(SQLQuery, _DBConn, {"IDCoupon", "CodTipo", "IDRepartoCassa"}, 360, Nothing)

    Return Result

  End Function

  Public Sub New(DBParams As MSSqlServer.DBParams)

    MyBase.New(DBParams, "Coupon_RepCassa", "viewCoupon_RepCassa", {"IDCoupon", "CodTipo", "IDRepartoCassa"})

  End Sub

End Class
