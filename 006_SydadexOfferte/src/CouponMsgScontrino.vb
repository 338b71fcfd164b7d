' Stores the numbered text lines of a coupon in Coupon_MsgScontrino, each with a style code and an
' alignment code. Items are written one at a time, with AddItem calling uspInsCouponMsgScontrino
' and UpdItem calling uspUpdCouponMsgScontrino. Both methods copy the returned timestamp into the
' caller's item, and UpdItem sends the timestamp the item already holds as the original. So an
' item must come from AddItem, or carry a timestamp that was read earlier, before it is updated.
' ClearAll deletes all lines of a coupon.
Imports Sydadex.Anag
Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared
Imports Sydadex.Base

Public Class CouponMsgScontrino
  Inherits AnagBase

  ''' <summary>
  ''' A line is identified by IDCoupon together with NumRiga, the same key the constructor and
  ''' ItemListVar use.
  ''' </summary>
  Structure CouponMsgScontrinoItem

    Dim IDCoupon As Long
    Dim NumRiga As Short
    Dim Testo As String
    Dim CodStile As Enumerati.CouponMsgScontrino_Stile
    Dim CodAllinea As Enumerati.CouponMsgScontrino_Allinea

    Dim TimeStamp

    ''' <summary>
    ''' A default line is empty text with style Normale and alignment Sinistro, and it has no coupon
    ''' or line number yet.
    ''' </summary>
    Sub SetDefault()

      Me.IDCoupon = -1
      Me.NumRiga = -1
      Me.Testo = String.Empty
      Me.CodStile = Enumerati.CouponMsgScontrino_Stile.Normale
      Me.CodAllinea = Enumerati.CouponMsgScontrino_Allinea.Sinistro

      Me.TimeStamp = Nothing

    End Sub

  End Structure

  Public Sub ClearAll(ByVal IDCoupon As Long)

    Dim SQLStr As String = $"DELETE FROM Coupon_MsgScontrino WHERE IDCoupon = {IDCoupon}"

    Dim DBO As New MSSqlServer
    DBO.ExecuteNonQuery(SQLStr, _DBConn, 30)

    Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.StdDebug,
                          $"CouponMsgScontrino ClearAll IDCoupon:{IDCoupon}", Nothing, Nothing)

  End Sub

  Public Sub AddItem(ByRef Item As CouponMsgScontrinoItem)

    Dim SP As New MSSqlServer.SqlDBStoredProc("uspInsCouponMsgScontrino", "@TimeStampCol", Nothing)

    SP.ParamNames = {"@IDCoupon", "@NumRiga", "@Testo", "@CodStile", "@CodAllinea", "@TimeStampCol"}
    ' The style and alignment codes are sent as numeric text, and the timestamp slot is left
    ' Nothing for the procedure to fill.
    SP.ParamValues = {Item.IDCoupon, Item.NumRiga, Item.Testo, Item.CodStile.ToString("D"), Item.CodAllinea.ToString("D"), Nothing}

    Dim DBO As New MSSqlServer
    DBO.ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.None, 360)
    Item.TimeStamp = SP.TimeStampFieldValue

    Log.WriteSPLog(Log.LevelType.Debug, Log.LoggerType.StdDebug, "CouponMsgScontrino AddItem", SP.ParamNames, SP.ParamValues, Nothing)

  End Sub

  Public Sub UpdItem(ByRef Item As CouponMsgScontrinoItem)

    Dim SP As New MSSqlServer.SqlDBStoredProc("uspUpdCouponMsgScontrino", "@TimeStampCol", Nothing)

    SP.ParamNames = {"@IDCoupon", "@NumRiga", "@Testo", "@CodStile", "@CodAllinea", "@OriginalTimeStampCol", "@TimeStampCol"}
    ' The current Item.TimeStamp is passed as @OriginalTimeStampCol. The new value then replaces
    ' it, so the next UpdItem sends the fresh one.
    SP.ParamValues = {Item.IDCoupon, Item.NumRiga, Item.Testo, Item.CodStile.ToString("D"), Item.CodAllinea.ToString("D"), Item.TimeStamp, Nothing}

    Dim DBO As New MSSqlServer
    DBO.ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.None, 360)
    Item.TimeStamp = SP.TimeStampFieldValue

    Log.WriteSPLog(Log.LevelType.Debug, Log.LoggerType.StdDebug, "CouponMsgScontrino UpdItem", SP.ParamNames, SP.ParamValues, Nothing)

  End Sub

  Public Overloads Function ItemListVar() As DataTable

    ' Only lines of coupons whose CodStato is Approvata, Pianificata or InApprovazione are
    ' returned, with the states written as numbers.
    Dim SQLQuery As String = $"SELECT * FROM viewCoupon_MsgScontrino WHERE IDCoupon IN (SELECT IDCoupon FROM Coupon WHERE CodStato IN ({Enumerati.OffertaTestata_Stato.Approvata:D},{Enumerati.OffertaTestata_Stato.Pianificata:D},{Enumerati.OffertaTestata_Stato.InApprovazione:D}))"

    Dim DBO As New MSSqlServer
    Dim Result As DataTable = DBO.GetDataTable(SQLQuery, _DBConn, {"IDCoupon", "NumRiga"}, 360, Nothing)

    Return Result

  End Function

  Public Sub New(DBParams As MSSqlServer.DBParams)

    MyBase.New(DBParams, "Coupon_MsgScontrino", "viewCoupon_MsgScontrino", {"IDCoupon", "NumRiga"})

  End Sub

End Class
