' Provides SQL Server data access for offer headers and lookup access for promotions and offer
' types. OfferteTestata reads one header from a view, writes through insert, update and delete
' stored procedures, validates a header before saving, and records the early label-printing time.
' The OffertaTestata structure carries the data between these calls: its point-of-sale list is
' stored as pipe-separated text, and its TimeStamp, filled by GetItem, AddItem or UpdItem, is sent
' back on the next update or delete. Promozioni and TipiOfferta only give the shared base class
' their table and column names.
Imports Sydadex.Anag
Imports Sydadex.Base.Enumerati
Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared
Imports System.Collections.ObjectModel

Public Class OfferteTestata
    Inherits AnagBaseItemWithInt64IDAndStrCode

    ''' <inheritdoc/>
    Public Overloads Function GetItemID(Codice As String, Descrizione As String) As Long
        ' Finds headers whose Codice starts with the trimmed code and whose Descrizione matches
        ' exactly. Single quotes are doubled so each value stays inside its literal. For example,
        ' code " AB " and description "Pane d'oro" become LIKE 'AB%' and = 'Pane d''oro'. A
        ' Nothing description is compared as an empty string.
        Dim strSQL As String = String.Format("SELECT {0} FROM {1} WHERE {2} LIKE '{3}%' AND {4} = '{5}'", "IDOffertaTestata", "OffertaTestata", "Codice", Codice.Trim.Replace("'", "''"), "Descrizione", If(Descrizione, String.Empty).Replace("'", "''"))
        Dim TempValue As Object = _MSSqlServer.ExecuteScalar(strSQL, _DBConn)
        ' When no value comes back, the result is -1, the same value SetDefault uses for an
        ' unsaved ID.
        If TempValue IsNot Nothing Then Return CLng(TempValue)
        Return -1
    End Function

    ''' <inheritdoc/>
    Public Overloads Function [GetItem](IDOffertaTestata As Long) As OffertaTestata
        ' Reads from the view rather than the table. The numeric ID needs no quoting.
        Dim strSQL As String = String.Format("SELECT * FROM {0} WHERE {1} = {2}", "viewOffertaTestata", "IDOffertaTestata", IDOffertaTestata)
        Dim TempReader As SqlClient.SqlDataReader = _MSSqlServer.ExecuteReader(strSQL, _DBConn, CommandBehavior.SingleResult, 360)
        ' The result starts from defaults. If no row is found, the caller gets ID -1 and an empty
        ' point-of-sale collection rather than unset fields.
        GetItem = Nothing
        GetItem.SetDefault()
        If TempReader.Read Then
            With GetItem
                .ID = TempReader.Item("IDOffertaTestata")
                .IDClusterPrezzi = TempReader.Item("IDClusterPrezzi")
                ' Points of sale are stored as one pipe-separated string, such as "3|7|12". It is
                ' split into "3", "7" and "12" before being turned into the integer collection.
                ' This mirrors the String.Join used by AddItem and UpdItem.
                .IDPVAttivazione = Extentions.ArrayStringToCollectionInt(TempReader.Item("IDPVAttivazione").ToString().Split("|"c))
                .Codice = TempReader.Item("Codice").ToString()
                .CodStato = TempReader.Item("CodStato")
                .Descrizione = TempReader.Item("Descrizione").ToString()
                .IDCategoriaTessFid = TempReader.Item("IDCategoriaTessFid")
                .IDRaccoltaFid = TempReader.Item("IDRaccoltaFid")
                .DataInizio = TempReader.Item("DataInizio")
                .DataFine = TempReader.Item("DataFine")
                .CodGGAttivazione = TempReader.Item("CodGGAttivazione")
                .IDTipoOfferta = TempReader.Item("IDTipoOfferta")
                .IDPromo = TempReader.Item("IDPromo")
                .Nota = TempReader.Item("Nota").ToString()
                .TimeStamp = TempReader.Item("TimeStampCol")
            End With
        End If
        ' Only the first row is read, then the reader is closed.
        TempReader.Close()
    End Function

    ''' <inheritdoc/>
    Public Overloads Sub AddItem(ByRef Item As OffertaTestata)
        Dim tmpStoredProc As MSSqlServer.SqlDBStoredProc

        ' The last two names are the parameters read back after execution as TimeStampFieldValue
        ' and IDFieldValue.
        tmpStoredProc = New MSSqlServer.SqlDBStoredProc("uspInsOffertaTestata", "@TimeStampCol", "@IDOffertaTestata")
        ' Names and values are matched by position, so both arrays must change together. Enums are
        ' sent as numeric strings through the "D" format. Points of sale are joined with "|", so
        ' {3, 7} becomes "3|7". The final Nothing and -1 fill the two returned parameters.
        tmpStoredProc.ParamNames = New String() {"@IDClusterPrezzi", "@IDPVAttivazione", "@Codice", "@CodStato", "@Descrizione", "@IDCategoriaTessFid", "@IDRaccoltaFid", "@DataInizio", "@DataFine", "@CodGGAttivazione", "@IDTipoOfferta", "@IDPromo", "@Nota", "@TimeStampCol", "@IDOffertaTestata"}
        tmpStoredProc.ParamValues = New Object() {Item.IDClusterPrezzi, String.Join("|", Item.IDPVAttivazione), Item.Codice, Item.CodStato.ToString("D"), Item.Descrizione, Item.IDCategoriaTessFid, Item.IDRaccoltaFid,
        Item.DataInizio, Item.DataFine, Item.CodGGAttivazione.ToString("D"), Item.IDTipoOfferta, Item.IDPromo, Item.Nota, Nothing, -1}

        _MSSqlServer.ExecStoredProcedure(tmpStoredProc, _DBConn, MSSqlServer.ReturnValueType.NoReturnValue, 360)

        ' Item is passed ByRef, so the caller's copy of the structure receives the new ID and
        ' timestamp.
        Item.ID = CLng(tmpStoredProc.IDFieldValue)
        Item.TimeStamp = tmpStoredProc.TimeStampFieldValue

        ' Logs the same name and value arrays that were sent to the procedure.
        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.Database, "OfferteTestata AddItem", tmpStoredProc.ParamNames, tmpStoredProc.ParamValues, Nothing)
    End Sub

    ''' <inheritdoc/>
    Public Overloads Sub UpdItem(ByRef Item As OffertaTestata)
        Dim tmpStoredProc As MSSqlServer.SqlDBStoredProc

        ' No ID is read back because the row already exists; only the new timestamp is.
        tmpStoredProc = New MSSqlServer.SqlDBStoredProc("uspUpdOffertaTestata", "@TimeStampCol", Nothing)
        tmpStoredProc.ParamNames = New String() {"@IDOffertaTestata", "@IDClusterPrezzi", "@IDPVAttivazione", "@Codice", "@CodStato", "@Descrizione", "@IDCategoriaTessFid", "@IDRaccoltaFid", "@DataInizio", "@DataFine", "@CodGGAttivazione", "@IDTipoOfferta", "@IDPromo", "@Nota", "@OriginalTimeStampCol", "@TimeStampCol"}
        ' The timestamp held by the item is sent as the original timestamp, with Nothing in the
        ' slot for the new one.
        tmpStoredProc.ParamValues = New Object() {Item.ID, Item.IDClusterPrezzi, String.Join("|", Item.IDPVAttivazione), Item.Codice, Item.CodStato.ToString("D"), Item.Descrizione, Item.IDCategoriaTessFid, Item.IDRaccoltaFid,
        Item.DataInizio, Item.DataFine, Item.CodGGAttivazione.ToString("D"), Item.IDTipoOfferta, Item.IDPromo, Item.Nota, Item.TimeStamp, Nothing}

        _MSSqlServer.ExecStoredProcedure(tmpStoredProc, _DBConn, MSSqlServer.ReturnValueType.NoReturnValue, 360)

        ' Storing the new timestamp lets the next UpdItem or DelItem send the row's current value.
        Item.TimeStamp = tmpStoredProc.TimeStampFieldValue

        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.Database, "OfferteTestata UpdItem", tmpStoredProc.ParamNames, tmpStoredProc.ParamValues, Nothing)
    End Sub

    ''' <inheritdoc/>
    Public Overloads Sub DelItem(ByRef Item As OffertaTestata)
        Dim tmpStoredProc As MSSqlServer.SqlDBStoredProc

        ' Nothing is read back, so the ByRef item is left unchanged.
        tmpStoredProc = New MSSqlServer.SqlDBStoredProc("uspDelOffertaTestata", Nothing, Nothing)
        tmpStoredProc.ParamNames = New String() {"@IDOffertaTestata", "@TimeStampCol"}
        tmpStoredProc.ParamValues = New Object() {Item.ID, Item.TimeStamp}

        _MSSqlServer.ExecStoredProcedure(tmpStoredProc, _DBConn, MSSqlServer.ReturnValueType.NoReturnValue, 360)

        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.Database, "OfferteTestata DelItem", tmpStoredProc.ParamNames, tmpStoredProc.ParamValues, Nothing)
    End Sub

    ''' <inheritdoc/>
    Public Overloads Function CheckItem(ByRef Item As OffertaTestata, CodRequired As Boolean) As OffertaTestata_CheckItemResult
        ' Checks run in order and the first failure is returned. For example, an empty description
        ' together with an end date before the start date returns DescriptionMissing.
        CheckItem = OffertaTestata_CheckItemResult.OK

        If (CodRequired AndAlso String.IsNullOrEmpty(Item.Codice)) Then Return OffertaTestata_CheckItemResult.CodeMissing
        ' An empty code skips the uniqueness check even when the code is not required.
        If (String.IsNullOrEmpty(Item.Codice) = False AndAlso CheckUniqueItemCod(Item.Codice, Item.ID) = False) Then Return OffertaTestata_CheckItemResult.CodeAlreadyExists
        If (String.IsNullOrEmpty(Item.Descrizione)) Then Return OffertaTestata_CheckItemResult.DescriptionMissing
        ' Equal start and end dates pass this check.
        If Item.DataFine < Item.DataInizio Then Return OffertaTestata_CheckItemResult.DateStartAfterDateEnd
        If (Item.IDPVAttivazione.Count = 0) Then Return OffertaTestata_CheckItemResult.POSMissing
        ' SetDefault uses AllDays, so this fails only when the day selection has been cleared.
        If (Item.CodGGAttivazione = GiorniSettimana.NoDay) Then Return OffertaTestata_CheckItemResult.DayOfWeekMissing
        ' The loyalty collection and the card category must be set together or both left at -1.
        If (Item.IDRaccoltaFid <> -1 AndAlso Item.IDCategoriaTessFid = -1) Then Return OffertaTestata_CheckItemResult.CardCategoryMissing
        If (Item.IDRaccoltaFid = -1 AndAlso Item.IDCategoriaTessFid <> -1) Then Return OffertaTestata_CheckItemResult.RaccoltaMissing
    End Function

    ''' <summary>
    ''' Memorizza la data attuale nel campo DataStampaAnticipataEtichette
    ''' </summary>
    ''' <param name="IDOffertaTestata">ID offerta</param>
    Public Sub SetDataStampaAnticipataEtichette(IDOffertaTestata As Long)
        Dim strSQL As String

        ' Now is written in local time as yyyyMMdd HH:mm, so seconds are dropped: 14:05:59 is
        ' stored as 14:05.
        strSQL = String.Format("UPDATE {0} SET {1} = '{2:yyyyMMdd HH:mm}' WHERE {3} = {4}", "OffertaTestata", "DataStampaAnticipataEtichette", Now, "IDOffertaTestata", IDOffertaTestata)

        _MSSqlServer.ExecuteNonQuery(strSQL, _DBConn, 30)

        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Database, String.Format("Memorizzata data stampa anticipata etichette offerta ID: {0}", IDOffertaTestata), Nothing, Nothing)
    End Sub

    Public Sub New(DBParams As MSSqlServer.DBParams)
        ' Passes the table, the view that GetItem reads, the ID column and the Codice column used
        ' throughout this class.
        MyBase.New(DBParams, "OffertaTestata", "viewOffertaTestata", "IDOffertaTestata", "Codice", {"IDOffertaTestata"})
    End Sub

    ''' <summary>
    ''' Because this is a value type, the data methods take it ByRef so that returned IDs and
    ''' timestamps reach the caller. A value of -1 marks an unset ID.
    ''' </summary>
    Public Structure OffertaTestata
        Public ID As Long
        Public IDClusterPrezzi As Integer
        Public IDPVAttivazione As Collection(Of Integer)
        Public Codice As String
        Public CodStato As OffertaTestata_Stato
        Public Descrizione As String
        Public IDCategoriaTessFid As Integer
        Public IDRaccoltaFid As Integer
        Public DataInizio As Date
        Public DataFine As Date
        Public CodGGAttivazione As GiorniSettimana
        Public IDTipoOfferta As Integer
        Public IDPromo As Integer
        Public Nota As String
        ''' <summary>
        ''' Holds the row timestamp returned by the database. It stays Nothing until the item is
        ''' read or inserted.
        ''' </summary>
        Public TimeStamp As Object

        ''' <summary>
        ''' Call this before filling a new structure. CheckItem reads IDPVAttivazione.Count, so the
        ''' collection must exist.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            IDClusterPrezzi = -1
            IDPVAttivazione = New Collection(Of Integer)
            Codice = String.Empty
            CodStato = OffertaTestata_Stato.[New]
            Descrizione = String.Empty
            IDCategoriaTessFid = -1
            IDRaccoltaFid = -1
            ' Both dates get the same value, so an untouched item passes the date-order check.
            DataInizio = New Date(1900, 1, 1)
            DataFine = New Date(1900, 1, 1)
            CodGGAttivazione = GiorniSettimana.AllDays
            IDTipoOfferta = -1
            IDPromo = -1
            Nota = String.Empty
            TimeStamp = Nothing
        End Sub
    End Structure
End Class

Public Class Promozioni
    Inherits AnagBaseItemWithIntIDAndStrCode

    ''' <summary>
    ''' Exposes the table and column names as constants. They match the strings passed to the base
    ''' constructor.
    ''' </summary>
    Public Const TableName As String = "Promozione"
    Public Const TableField_ID As String = "IDPromo"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"

    Sub New(DBParams As MSSqlServer.DBParams)
        ' The same table name is given twice because there is no separate view.
        MyBase.New(DBParams, "Promozione", "Promozione", "IDPromo", "Codice", {"IDPromo"})
    End Sub
End Class

''' <summary>
''' Servizio normalizzazione tipi offerta
''' </summary>
Public Class TipiOfferta
    Inherits AnagBaseItemWithIntIDAndStrCode

    Public Const TableName As String = "TipoOfferta"
    Public Const TableField_ID As String = "IDTipoOfferta"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"

    Sub New(DBParams As MSSqlServer.DBParams)
        ' As with Promozioni, the table serves as both the table and the view.
        MyBase.New(DBParams, "TipoOfferta", "TipoOfferta", "IDTipoOfferta", "Codice", {"IDTipoOfferta"})
    End Sub
End Class
