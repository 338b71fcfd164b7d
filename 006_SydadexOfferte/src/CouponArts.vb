' Stores the article rows of a coupon in the Coupon_Articoli table, using the table name, view
' name and key columns passed to AnagBase in the constructor. AddItems turns each row of a
' DataTable into a CouponArt value with DataRow2Item, then AddItem inserts it through the
' uspInsCouponArt stored procedure and writes the returned timestamp back into the value. ClearAll
' deletes every row of one coupon, and AddItems deletes nothing, so a coupon's set is replaced by
' calling ClearAll first. ItemListVar reads the view, but only for coupons in three states.
Imports Sydadex.Anag
Imports Sydadex.Base
Imports Sydadex.Shared
Imports Sydadex.DB.SqlServer

Public Class CouponArts
  Inherits AnagBase

  ''' <summary>
  ''' One Coupon_Articoli row. TimeStamp is declared without a type, so it is Object and holds
  ''' whatever the stored procedure returns.
  ''' </summary>
  Structure CouponArt

    Dim IDCoupon As Long
    Dim CodTipo As Enumerati.CouponArt_Tipo
    Dim IDArt As Integer
    Dim NumRiga As Integer
    Dim SogliaQta As Decimal
    Dim SogliaVal As Decimal
    Dim Obbligatorio As Boolean

    Dim TimeStamp

    Sub SetDefault()

      ' The -1 and NULL values here are the same "not set" markers that DataRow2Item and AddItems
      ' test for.
      Me.IDCoupon = -1
      Me.CodTipo = Enumerati.CouponArt_Tipo.NULL
      Me.IDArt = -1
      Me.NumRiga = -1
      Me.SogliaQta = 0
      Me.SogliaVal = 0
      Me.Obbligatorio = True

      Me.TimeStamp = Nothing

    End Sub

  End Structure

  Public Sub AddItems(ByVal Items As DataTable, Optional ByVal IDCoupon As Long = -1, Optional ByVal CodTipo As Enumerati.CouponArt_Tipo = Enumerati.CouponArt_Tipo.NULL)

    Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.StdDebug,
                          $"CouponArts AddItems IDCoupon:{IDCoupon} CodTipo:{CodTipo:D}", Nothing, Nothing)

    ' Rows are read by index, in table order, and an empty table inserts nothing.
    For i As Integer = 0 To Items.Rows.Count - 1
      Dim Item As CouponArt = DataRow2Item(Items.AsEnumerable()(i), IDCoupon, CodTipo)
      Me.AddItem(Item)
    Next

  End Sub

  Public Shared Function DataRow2Item(ByVal ItemRow As DataRow, Optional ByVal IDCoupon As Long = -1, Optional ByVal CodTipo As Enumerati.CouponArt_Tipo = Enumerati.CouponArt_Tipo.NULL) As CouponArt

    ' An argument other than -1 or NULL wins over the row. AddItems(t, 42) gives IDCoupon 42 on
    ' every row. AddItems(t) takes the row's IDCoupon column, or keeps -1 when that column is
    ' missing. CodTipo follows the same rule, and every other column must be present in the row.
    Return New CouponArt With {.IDCoupon = If(IDCoupon = -1, If(ItemRow.Table.Columns.Contains("IDCoupon"), ItemRow("IDCoupon"), IDCoupon), IDCoupon),
                                        .CodTipo = If(CodTipo = Enumerati.CouponArt_Tipo.NULL, If(ItemRow.Table.Columns.Contains("CodTipo"), ItemRow("CodTipo"), CodTipo), CodTipo),
                                        .IDArt = ItemRow("IDArt"),
                                        .NumRiga = ItemRow("NumRiga"),
                                        .SogliaQta = ItemRow("SogliaQta"),
                                        .SogliaVal = ItemRow("SogliaVal"),
                                        .Obbligatorio = ItemRow("FLObbligatorio")}

  End Function

  Public Sub ClearAll(ByVal IDCoupon As Long)

    Dim SQLDelete As String = $"DELETE FROM Coupon_Articoli WHERE IDCoupon = {IDCoupon}"

    Dim DBO As New MSSqlServer
    DBO.ExecuteNonQuery(SQLDelete, _DBConn, 30)

    Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.StdDebug,
                          $"CouponArts ClearAll IDCoupon:{IDCoupon}", Nothing, Nothing)

  End Sub

  Public Sub AddItem(ByRef Item As CouponArt)

    Dim SP As New MSSqlServer.SqlDBStoredProc("uspInsCouponArt", "@TimeStampCol", Nothing)

    SP.ParamNames = {"@IDCoupon", "@CodTipo", "@IDArt", "@NumRiga", "@SogliaQta", "@SogliaVal", "@FLObbligatorio", "@TimeStampCol"}
    ' CodTipo is sent as its numeric value in text form. The last slot stays Nothing so the
    ' procedure can fill in the timestamp.
    SP.ParamValues = {Item.IDCoupon, Item.CodTipo.ToString("D"), Item.IDArt, Item.NumRiga, Item.SogliaQta, Item.SogliaVal, Item.Obbligatorio, Nothing}

    Dim DBO As New MSSqlServer

    DBO.ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.None, 360)
    ' Because Item is ByRef, the caller's copy of the structure receives the new timestamp.
    Item.TimeStamp = SP.TimeStampFieldValue

    Log.WriteSPLog(Log.LevelType.Debug, Log.LoggerType.StdDebug, "CouponArts AddItem", SP.ParamNames, SP.ParamValues, Nothing)

  End Sub

  Public Shadows Function ItemListVar() As DataTable

    ' The :D format writes the three states into the IN list as numbers.
    Dim SQLQuery As String = $"SELECT * FROM viewCoupon_Articoli WHERE IDCoupon IN (SELECT IDCoupon FROM Coupon WHERE CodStato IN ({Enumerati.OffertaTestata_Stato.Approvata:D},{Enumerati.OffertaTestata_Stato.Pianificata:D},{Enumerati.OffertaTestata_Stato.InApprovazione:D}))"

    Dim DBO As New MSSqlServer
    Dim Result As DataTable = DBO.GetDataTable(SQLQuery, _DBConn, {"IDCoupon", "CodTipo", "IDArt"}, 360, Nothing)

    Return Result

  End Function

  Public Sub New(DBParams As MSSqlServer.DBParams)

    ' The key columns IDCoupon, CodTipo and IDArt match the key columns that ItemListVar passes to
    ' GetDataTable.
    MyBase.New(DBParams, "Coupon_Articoli", "viewCoupon_Articoli", {"IDCoupon", "CodTipo", "IDArt"})

  End Sub

End Class
