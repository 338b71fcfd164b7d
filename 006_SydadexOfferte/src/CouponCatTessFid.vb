' Stores the rows of Coupon_CatTessFid that link a coupon to IDCategoriaTessFid values, each with
' a mandatory flag. AddItems converts each DataTable row with DataRow2Item and inserts it with
' AddItem through uspInsCouponCatTessFid, and the new timestamp is copied back into the item.
' ClearAll removes all rows of one coupon, and AddItems never deletes, so clearing first replaces
' the set. ItemListVar returns rows only for coupons in the three listed states.
Imports Sydadex.Anag
Imports Sydadex.DB.SqlServer
Imports Sydadex.Base
Imports Sydadex.Shared

Public Class CouponCatTessFid
  Inherits AnagBase

  Structure CouponCatTessFidItem

    Dim IDCoupon As Long
    Dim IDCategoriaTessFid As Integer
    Dim Obbligatorio As Boolean

    ''' <summary>
    ''' This field has no declared type, so it is Object. It is filled from the stored procedure
    ''' after an insert.
    ''' </summary>
    Dim TimeStamp

    Sub SetDefault()

      Me.IDCoupon = -1
      Me.IDCategoriaTessFid = -1
      Me.Obbligatorio = True

      Me.TimeStamp = Nothing

    End Sub

  End Structure

  Public Sub ClearAll(ByVal IDCoupon As Long)

    Dim SQLDelete As String = $"DELETE FROM Coupon_CatTessFid WHERE IDCoupon = {IDCoupon}"

    Dim DBO As New MSSqlServer
    DBO.ExecuteNonQuery(SQLDelete, _DBConn, 30)

    Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.StdDebug,
                          $"CouponCatTessFid ClearAll IDCoupon:{IDCoupon}", Nothing, Nothing)

  End Sub

  ''' <summary>
  ''' Unlike the other coupon tables, there is no type code here, so only IDCoupon can be forced for
  ''' every row.
  ''' </summary>
  Public Sub AddItems(ByVal Items As DataTable, Optional ByVal IDCoupon As Long = -1)

    Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.StdDebug,
                 $"CouponCatTessFid AddItems IDCoupon:{IDCoupon}", Nothing, Nothing)

    For i As Integer = 0 To Items.Rows.Count - 1
      Dim Item As CouponCatTessFidItem = DataRow2Item(Items.AsEnumerable()(i), IDCoupon)
      Me.AddItem(Item)
    Next

  End Sub

  Public Sub AddItem(ByRef Item As CouponCatTessFidItem)

    Dim SP As New MSSqlServer.SqlDBStoredProc("uspInsCouponCatTessFid", "@TimeStampCol", Nothing)

    SP.ParamNames = {"@IDCoupon", "@IDCategoriaTessFid", "@FLObbligatorio", "@TimeStampCol"}
    ' The trailing Nothing is the slot for the timestamp that the procedure returns.
    SP.ParamValues = {Item.IDCoupon, Item.IDCategoriaTessFid, Item.Obbligatorio, Nothing}

    Dim DBO As New MSSqlServer
    DBO.ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.None, 360)
    Item.TimeStamp = SP.TimeStampFieldValue

    Log.WriteSPLog(Log.LevelType.Debug, Log.LoggerType.StdDebug, "CouponCatTessFid AddItem", SP.ParamNames, SP.ParamValues, Nothing)

  End Sub

  Public Shared Function DataRow2Item(ByVal ItemRow As DataRow, Optional ByVal IDCoupon As Long = -1) As CouponCatTessFidItem

    ' With IDCoupon at -1, the row's IDCoupon column is used through CLng when that column exists.
    ' A row with IDCoupon 9 gives 9, while passing 5 gives 5 whatever the row holds.
    Return New CouponCatTessFidItem With {.IDCoupon = If(IDCoupon = -1, If(ItemRow.Table.Columns.Contains("IDCoupon"), CLng(ItemRow("IDCoupon")), IDCoupon), IDCoupon),
                                          .IDCategoriaTessFid = ItemRow("IDCategoriaTessFid"),
                                          .Obbligatorio = ItemRow("FLObbligatorio")}

  End Function

  Public Overloads Function ItemListVar() As DataTable

    ' The states are written into the IN list as numbers because of the :D format.
    Dim SQLQuery As String = $"SELECT * FROM viewCoupon_CatTessFid WHERE IDCoupon IN (SELECT IDCoupon FROM Coupon WHERE CodStato IN ({Enumerati.OffertaTestata_Stato.Approvata:D},{Enumerati.OffertaTestata_Stato.Pianificata:D},{Enumerati.OffertaTestata_Stato.InApprovazione:D}))"

    Dim DBO As New MSSqlServer
    Dim Result As DataTable = DBO.GetDataTable(SQLQuery, _DBConn, {"IDCoupon", "IDCategoriaTessFid"}, 360, Nothing)

    Return Result

  End Function

  Public Sub New(DBParams As MSSqlServer.DBParams)

    ' The key columns IDCoupon and IDCategoriaTessFid are the same pair that ItemListVar uses.
    MyBase.New(DBParams, "Coupon_CatTessFid", "viewCoupon_CatTessFid", {"IDCoupon", "IDCategoriaTessFid"})

  End Sub

End Class
