' Stores and reads the spending thresholds attached to a coupon, kept in the Coupon_SoglieSpesa
' table. Inserts and updates pass the CouponSogliaSpesa fields to stored procedures, read back the
' row timestamp and write it into the caller's item, so the next update can send it as the
' original timestamp. Each write is logged after it runs. ClearAll removes every threshold of one
' coupon with direct SQL, and ItemListVar reads thresholds only for coupons in three chosen
' states.
Imports System.Data.SqlClient
Imports Sydadex.Anag
Imports Sydadex.Base

' <Summary> Soglie di spesa Coupon
Public Class CouponSoglieSpesa
    Inherits AnagBase

    ' <Summary> Aggiunta valore
    Public Sub AddItem(ByRef Item As CouponSogliaSpesa)

        ' Creazione classe
        Dim storedProc As New Sydadex.DB.SqlServer.MSSqlServer.SqlDBStoredProc("uspInsCouponSogliaSpesa", "@TimeStampCol") With {
            .ParamNames = {"@IDCoupon", "@CodTipo", "@NumRiga", "@Valore", "@FLObbligatorio", "@TimeStampCol"},
            .ParamValues = {Item.IDCoupon, Item.CodTipo.ToString("D"), Item.NumRiga, Item.Valore, Item.Obbligatorio, Nothing}}

        ' Aggiunta record
        Call New Sydadex.DB.SqlServer.MSSqlServer().ExecStoredProcedure(storedProc, _DBConn, , 360)

        ' Recupero valori impostati
        Item.TimeStamp = storedProc.TimeStampFieldValue

        ' Log
        Sydadex.Shared.Log.WriteSPLog(, , "CouponSogliaSpesa AddItem", storedProc.ParamNames, storedProc.ParamValues)
    End Sub

    ' <Summary> Aggiornamento dato
    Public Sub UpdItem(ByRef Item As CouponSogliaSpesa)
        ' Creazione classe
        Dim storedProc As New Sydadex.DB.SqlServer.MSSqlServer.SqlDBStoredProc("uspUpdCouponSogliaSpesa", "@TimeStampCol") With {
            .ParamNames = {"@IDCoupon", "@CodTipo", "@NumRiga", "@Valore", "@FLObbligatorio", "@OriginalTimeStampCol", "@TimeStampCol"},
            .ParamValues = {Item.IDCoupon, Item.CodTipo.ToString("D"), Item.NumRiga, Item.Valore, Item.Obbligatorio, Item.TimeStamp, Nothing}}

        ' Aggiornamento record
        Call New Sydadex.DB.SqlServer.MSSqlServer().ExecStoredProcedure(storedProc, _DBConn, , 360)

        ' Recupero valori impostati
        Item.TimeStamp = storedProc.TimeStampFieldValue

        ' Log
        Sydadex.Shared.Log.WriteSPLog(, , "CouponSogliaSpesa UpdItem", storedProc.ParamNames, storedProc.ParamValues)
    End Sub

    ' <Summary> Pulizia totale del dato per offerta
    Public Sub ClearAll(ByVal IDCoupon As Int64)
        ' IDCoupon is an Int64, so the interpolated text is a plain number and needs no quoting.
        Dim sSQL As String = $"DELETE FROM Coupon_SoglieSpesa WHERE IDCoupon = {IDCoupon}"
        ' The timeout argument here is 30, while the stored-procedure calls and the list query in
        ' this class pass 360.
        Call New Sydadex.DB.SqlServer.MSSqlServer().ExecuteNonQuery(sSQL, _DBConn, 30)

        ' Log
        Sydadex.Shared.Log.WriteLog(, , $"CouponSoglieSpesa ClearAll IDCoupon:{IDCoupon}")
    End Sub

    ' <Summary> Restituisce tabella DB SQL dati coupon
    Public Function ItemListVar() As Data.DataTable
        ' The :D format writes each enum member as its integer value so it fits in the SQL IN
        ' list; thresholds of coupons in any other state are not returned.
        Dim sSQL As String = $"SELECT * FROM viewCoupon_SoglieSpesa WHERE IDCoupon IN (SELECT IDCoupon FROM Coupon WHERE CodStato IN ({Enumerati.OffertaTestata_Stato.Esportato:D},{Enumerati.OffertaTestata_Stato.Attivo:D},{Enumerati.OffertaTestata_Stato.InAttesaDiAttivazione:D}))"
        ' The key columns given here are the same three passed to the base constructor below.
        Return New Sydadex.DB.SqlServer.MSSqlServer().GetDataTable(sSQL, _DBConn, {"IDCoupon", "CodTipo", "NumRiga"}, 360)
    End Function

    ' <Summary> Coupon_SogliaSpesa
    Public Structure CouponSogliaSpesa
        Dim IDCoupon As Int64
        ''' <summary>
        ''' Sent to the stored procedures as numeric text through ToString("D"), not as the member
        ''' name.
        ''' </summary>
        Dim CodTipo As Enumerati.CouponSogliaSpesa_Tipo
        ''' <summary>
        ''' Together with IDCoupon and CodTipo this is one of the three key columns named for the
        ''' table.
        ''' </summary>
        Dim NumRiga As Int16
        Dim Valore As Decimal
        Dim Obbligatorio As Boolean
        Dim TimeStamp As Object

        ' <Summary> Default nuova soglia di spesa
        Public Sub SetDefault()
            ' -1 marks a threshold not yet tied to a coupon; NumRiga uses the same marker.
            IDCoupon = -1
            CodTipo = Enumerati.CouponSogliaSpesa_Tipo.Valore
            NumRiga = -1
            Valore = 0
            Obbligatorio = False
            ' Nothing here matches the Nothing sent for @TimeStampCol on insert.
            TimeStamp = Nothing
        End Sub
    End Structure

    ' < summary> Costruttore
    Public Sub New(ByVal DBParams As Sydadex.DB.SqlServer.MSSqlServer.DBParams)
        ' Passes the table name, the view name and the three key columns to the base class.
        MyBase.New(DBParams, "Coupon_SoglieSpesa", "viewCoupon_SoglieSpesa", {"IDCoupon", "CodTipo", "NumRiga"})
    End Sub

End Class
