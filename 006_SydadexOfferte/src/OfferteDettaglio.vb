' Reads, writes and lists offer detail rows, each linking an offer header (IDOffertaTestata) to
' one registry entity by type and ID, along with its price, activation thresholds, reward tiers
' and discount-exclusion flags. Single reads and lists go through viewOffertaDettaglio with inline
' SQL. Inserts, updates and deletes go through stored procedures that return the generated ID and
' row timestamp into the caller's structure, so that structure stays usable for the next update or
' delete. The OffertaDettaglio structure is the in-memory form, and Item2DataRow and DataRow2Item
' move it to and from DataTable rows such as those returned by ItemListVarOfferte.
Imports System.Data.SqlClient
Imports Sydadex.DB.SqlServer
Imports Sydadex.Base.Enumerati
Imports Sydadex.Shared

Public Class OfferteDettaglio
    Inherits Anag.AnagBaseItemWithInt64ID
    Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
        ' The three-column array is the same header/entity-type/entity-ID triple that GetItemID
        ' filters on and that ItemListVarOfferte passes to GetDataTable.
        MyBase.New(DBParams, "OffertaDettaglio", "viewOffertaDettaglio", "IDOffertaDettaglio",
                   New String() {"IDOffertaTestata", "CodTipoEntitaAnag", "IDEntitaAnag"})
    End Sub
    ''' <summary>
    ''' Every method in this class returns or takes this structure as its unit of data. Always call
    ''' SetDefault after declaring one, because a bare Nothing leaves IDs at 0 rather than the -1
    ''' the rest of the class treats as no record.
    ''' </summary>
    Public Structure OffertaDettaglio
        Public ID As Long
        Public IDOffertaTestata As Long
        Public CodTipo As OffertaDettaglio_Tipo
        Public CodStato As OffertaDettaglio_CodStato
        Public CodTipoEntitaAnag As OffertaDettaglio_CodTipoEntitaAnag
        Public IDEntitaAnag As Integer
        Public DataInizio As Date
        Public DataFine As Date
        Public PrezzoVend As Decimal
        Public CodTipoValAtt As OffertaDettaglio_CodTipoValoreAttivazione
        Public ValAtt As Decimal
        Public ValAttStep As Decimal
        Public SogliaAtt As Decimal
        Public SogliaSubtotale As Decimal
        Public ValRicompensa As Decimal
        Public CodOffertaCasse As Short
        Public CodiceMIX As Integer
        Public ValAtt2 As Decimal
        Public ValRicompensa2 As Decimal
        Public ValAtt3 As Decimal
        Public ValRicompensa3 As Decimal
        Public ValAtt4 As Decimal
        Public ValRicompensa4 As Decimal
        Public CalcolaValOffSuNetto As Boolean
        Public EscludiArtConSconto As Boolean
        Public EscludiRepCassaConSconto As Boolean
        Public EscludiArtNonScontabili As Boolean
        Public Nota As String
        Public TimeStamp As Object
        Public Codice As String
        Public Descrizione As String
        ''' <summary>
        ''' Fills the sentinel values: -1 for IDs and CodOffertaCasse, 1 Jan 1900 for both dates,
        ''' and 1 for ValAtt and ValAttStep, with every other number at 0. A structure that GetItem
        ''' could not fill keeps ID = -1, which callers can test.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            IDOffertaTestata = -1
            CodTipo = OffertaDettaglio_Tipo.Standard
            CodStato = OffertaDettaglio_CodStato.DaElaborare
            CodTipoEntitaAnag = OffertaDettaglio_CodTipoEntitaAnag.Articolo
            IDEntitaAnag = -1
            DataInizio = #1/1/1900#
            DataFine = #1/1/1900#
            PrezzoVend = 0D
            CodTipoValAtt = OffertaDettaglio_CodTipoValoreAttivazione.Quantita
            ValAtt = 1D
            ValAttStep = 1D
            SogliaAtt = 0D
            SogliaSubtotale = 0D
            ValRicompensa = 0D
            CodOffertaCasse = -1
            CodiceMIX = 0
            CalcolaValOffSuNetto = False
            EscludiArtConSconto = False
            EscludiRepCassaConSconto = False
            EscludiArtNonScontabili = False
            Nota = String.Empty
            TimeStamp = Nothing
            ValAtt2 = 0D
            ValRicompensa2 = 0D
            ValAtt3 = 0D
            ValRicompensa3 = 0D
            ValAtt4 = 0D
            ValRicompensa4 = 0D
            Codice = String.Empty
            Descrizione = String.Empty
        End Sub
    End Structure
    ''' <summary>
    ''' Replaces the base connection setup with its own timeout pair. Every query and procedure call
    ''' below uses the resulting _DBConn.
    ''' </summary>
    Public Shadows Sub InitDBConn(ByVal DBParams As MSSqlServer.DBParams)
        _DBConn = New MSSqlServer().OpenDBConn(DBParams, 400, 120)
    End Sub
    ''' <summary>
    ''' Looks up the detail ID for a header plus entity. The result is -1 when no row matches or the
    ''' column is DBNull, so callers can tell whether the entity is already in the offer.
    ''' </summary>
    Public Overloads Function GetItemID(ByVal IDOffertaTestata As Long, ByVal CodTipoEntitaAnag As OffertaDettaglio_CodTipoEntitaAnag,
                               ByVal IDEntitaAnag As Integer) As Long
        ' The enum is formatted with :D so its numeric value reaches SQL instead of its name. The
        ' values are numbers interpolated straight into the text.
        Dim strSQL As String = $"SELECT IDOffertaDettaglio FROM OffertaDettaglio " &
                                $"WHERE IDOffertaTestata = {IDOffertaTestata} AND CodTipoEntitaAnag = {CodTipoEntitaAnag:D} AND IDEntitaAnag = {IDEntitaAnag}"
        Dim oRes As Object = New MSSqlServer().ExecuteScalar(strSQL, _DBConn)
        If oRes IsNot Nothing AndAlso Not IsDBNull(oRes) Then Return CLng(oRes)
        Return -1
    End Function
    ''' <summary>
    ''' Loads one row from the view, including the view-only Codice and Descrizione columns. If the
    ''' ID does not exist, Read returns False and the caller gets the SetDefault values with ID =
    ''' -1.
    ''' </summary>
    Public Function GetItem(ByVal IDOffertaDettaglio As Long) As OffertaDettaglio
        Dim strSQL As String = $"SELECT * FROM viewOffertaDettaglio WHERE IDOffertaDettaglio = {IDOffertaDettaglio}"
        Dim objDBReader As SqlDataReader = New MSSqlServer().ExecuteReader(strSQL, _DBConn, CommandBehavior.SingleResult, 360)
        ' Nothing zeroes the structure, and SetDefault then replaces those zeros with the sentinel
        ' values before any column is read.
        Dim oRVT As OffertaDettaglio = Nothing
        oRVT.SetDefault()
        If objDBReader.Read Then
            oRVT.ID = objDBReader("IDOffertaDettaglio")
            oRVT.IDOffertaTestata = objDBReader("IDOffertaTestata")
            oRVT.CodTipo = objDBReader("CodTipo")
            oRVT.CodStato = objDBReader("CodStato")
            oRVT.CodTipoEntitaAnag = objDBReader("CodTipoEntitaAnag")
            oRVT.IDEntitaAnag = objDBReader("IDEntitaAnag")
            oRVT.DataInizio = objDBReader("DataInizio")
            oRVT.DataFine = objDBReader("DataFine")
            oRVT.PrezzoVend = objDBReader("PrezzoVend")
            oRVT.CodTipoValAtt = CType(objDBReader("CodTipoValAtt"), OffertaDettaglio_CodTipoValoreAttivazione)
            oRVT.ValAtt = objDBReader("ValAtt")
            oRVT.ValAttStep = objDBReader("ValAttStep")
            oRVT.SogliaAtt = objDBReader("SogliaAtt")
            oRVT.SogliaSubtotale = objDBReader("SogliaSubtotale")
            oRVT.ValRicompensa = objDBReader("ValRicompensa")
            ' The column is singular (CodOffertaCassa) while the field is plural. Keep both
            ' spellings when renaming.
            oRVT.CodOffertaCasse = objDBReader("CodOffertaCassa")
            oRVT.CodiceMIX = objDBReader("CodiceMIX")
            oRVT.ValAtt2 = objDBReader("ValAtt2")
            oRVT.ValRicompensa2 = objDBReader("ValRicompensa2")
            oRVT.ValAtt3 = objDBReader("ValAtt3")
            oRVT.ValRicompensa3 = objDBReader("ValRicompensa3")
            oRVT.ValAtt4 = objDBReader("ValAtt4")
            oRVT.ValRicompensa4 = objDBReader("ValRicompensa4")
            oRVT.CalcolaValOffSuNetto = objDBReader("FLCalcolaValOffSuNetto")
            oRVT.EscludiArtConSconto = objDBReader("FLEscludiArtConSconto")
            oRVT.EscludiRepCassaConSconto = objDBReader("FLEscludiRepCassaConSconto")
            oRVT.EscludiArtNonScontabili = objDBReader("FLEscludiArtNonScontabili")
            oRVT.Nota = objDBReader("Nota").ToString.Trim
            ' The timestamp is kept as an opaque object, because UpdItem and DelItem only hand it
            ' back to the stored procedures.
            oRVT.TimeStamp = objDBReader("TimeStampCol")
            oRVT.Codice = objDBReader("Codice").ToString
            oRVT.Descrizione = objDBReader("Descrizione").ToString
        End If
        ' The reader is closed before returning so the shared _DBConn is free for the next
        ' command.
        objDBReader.Close()
        Return oRVT
    End Function
    ''' <summary>
    ''' Inserts through uspInsOffertaDettaglio. Item is ByRef because the generated ID and the new
    ''' timestamp are written back into the caller's copy of the structure.
    ''' </summary>
    Public Sub AddItem(ByRef Item As OffertaDettaglio)
        ' The two extra constructor arguments name the output parameters whose results are read
        ' back below through TimeStampFieldValue and IDFieldValue.
        Dim cmdSPDesc As New MSSqlServer.SqlDBStoredProc("uspInsOffertaDettaglio",
                                                         "@TimeStampCol", "@IDOffertaDettaglio")
        ' ParamNames and ParamValues are matched by position, so an added column needs an entry at
        ' the same index in both arrays.
        cmdSPDesc.ParamNames = {"@IDOffertaTestata", "@CodTipo", "@CodStato", "@CodTipoEntitaAnag", "@IDEntitaAnag", "@Descrizione",
                                "@DataInizio", "@DataFine", "@PrezzoVend", "@CodTipoValAtt", "@ValAtt", "@ValAttStep", "@SogliaAtt", "@SogliaSubtotale", "@ValRicompensa",
                                "@CodiceMIX", "@ValAtt2", "@ValRicompensa2", "@ValAtt3", "@ValRicompensa3", "@ValAtt4", "@ValRicompensa4",
                                "@FLCalcolaValOffSuNetto", "@FLEscludiArtConSconto", "@FLEscludiRepCassaConSconto", "@FLEscludiArtNonScontabili",
                                "@Nota", "@TimeStampCol", "@IDOffertaDettaglio"}
        ' Enums are sent as their numeric strings via ToString("D"). The last two values, Nothing
        ' and -1, only occupy the output slots for the timestamp and ID.
        cmdSPDesc.ParamValues = {Item.IDOffertaTestata, Item.CodTipo.ToString("D"), Item.CodStato.ToString("D"), Item.CodTipoEntitaAnag.ToString("D"), Item.IDEntitaAnag, Item.Descrizione,
                                 Item.DataInizio, Item.DataFine, Item.PrezzoVend, Item.CodTipoValAtt.ToString("D"), Item.ValAtt, Item.ValAttStep, Item.SogliaAtt, Item.SogliaSubtotale, Item.ValRicompensa,
                                 Item.CodiceMIX, Item.ValAtt2, Item.ValRicompensa2, Item.ValAtt3, Item.ValRicompensa3, Item.ValAtt4, Item.ValRicompensa4,
                                 Item.CalcolaValOffSuNetto, Item.EscludiArtConSconto, Item.EscludiRepCassaConSconto, Item.EscludiArtNonScontabili,
                                 Item.Nota, Nothing, -1}
        Dim objMSSQLDB As New MSSqlServer()
        objMSSQLDB.ExecStoredProcedure(cmdSPDesc, Me._DBConn, MSSqlServer.ReturnValueType.None, 360)
        Item.ID = CLng(cmdSPDesc.IDFieldValue)
        Item.TimeStamp = cmdSPDesc.TimeStampFieldValue
        ' The log line runs only after the procedure returns, so an exception from
        ' ExecStoredProcedure leaves no Info entry.
        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.Database, "OfferteDettaglio AddItem",
                       cmdSPDesc.ParamNames, cmdSPDesc.ParamValues, Nothing)
    End Sub
    ''' <summary>
    ''' Updates through uspUpdOffertaDettaglio. Only a timestamp output is named, so Item.ID is sent
    ''' but never changed.
    ''' </summary>
    Public Sub UpdItem(ByRef Item As OffertaDettaglio)
        Dim cmdSPDesc As New MSSqlServer.SqlDBStoredProc("uspUpdOffertaDettaglio", "@TimeStampCol", Nothing)
        cmdSPDesc.ParamNames = {"@IDOffertaDettaglio", "@IDOffertaTestata", "@CodTipo", "@CodStato", "@CodTipoEntitaAnag", "@IDEntitaAnag", "@Descrizione",
                                "@DataInizio", "@DataFine", "@PrezzoVend", "@CodTipoValAtt", "@ValAtt", "@ValAttStep", "@SogliaAtt", "@SogliaSubtotale", "@ValRicompensa",
                                "@CodiceMIX", "@ValAtt2", "@ValRicompensa2", "@ValAtt3", "@ValRicompensa3", "@ValAtt4", "@ValRicompensa4",
                                "@FLCalcolaValOffSuNetto", "@FLEscludiArtConSconto", "@FLEscludiRepCassaConSconto", "@FLEscludiArtNonScontabili",
                                "@Nota", "@OriginalTimeStampCol", "@TimeStampCol"}
        ' Item.TimeStamp goes in as @OriginalTimeStampCol, and the fresh value returned in
        ' @TimeStampCol replaces it below. Item therefore has to carry the timestamp from its last
        ' GetItem, AddItem or UpdItem call.
        cmdSPDesc.ParamValues = {Item.ID, Item.IDOffertaTestata, Item.CodTipo.ToString("D"), Item.CodStato.ToString("D"), Item.CodTipoEntitaAnag.ToString("D"), Item.IDEntitaAnag, Item.Descrizione,
                                 Item.DataInizio, Item.DataFine, Item.PrezzoVend, Item.CodTipoValAtt.ToString("D"), Item.ValAtt, Item.ValAttStep, Item.SogliaAtt, Item.SogliaSubtotale, Item.ValRicompensa,
                                 Item.CodiceMIX, Item.ValAtt2, Item.ValRicompensa2, Item.ValAtt3, Item.ValRicompensa3, Item.ValAtt4, Item.ValRicompensa4,
                                 Item.CalcolaValOffSuNetto, Item.EscludiArtConSconto, Item.EscludiRepCassaConSconto, Item.EscludiArtNonScontabili,
                                 Item.Nota, Item.TimeStamp, Nothing}
        Dim objMSSQLDB As New MSSqlServer()
        objMSSQLDB.ExecStoredProcedure(cmdSPDesc, Me._DBConn, MSSqlServer.ReturnValueType.None, 360)
        Item.TimeStamp = cmdSPDesc.TimeStampFieldValue
        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.Database, "OfferteDettaglio UpdItem",
                       cmdSPDesc.ParamNames, cmdSPDesc.ParamValues, Nothing)
    End Sub
    ''' <summary>
    ''' Deletes by ID together with the timestamp held in Item. Nothing is written back, so Item
    ''' keeps its old values after the call.
    ''' </summary>
    Public Sub DelItem(ByRef Item As OffertaDettaglio)
        Dim cmdSPDesc As New MSSqlServer.SqlDBStoredProc("uspDelOffertaDettaglio", Nothing, Nothing)
        cmdSPDesc.ParamNames = {"@IDOffertaDettaglio", "@TimeStampCol"}
        cmdSPDesc.ParamValues = {Item.ID, Item.TimeStamp}
        Dim objMSSQLDB As New MSSqlServer()
        objMSSQLDB.ExecStoredProcedure(cmdSPDesc, Me._DBConn, MSSqlServer.ReturnValueType.None, 360)
        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.Database, "OfferteDettaglio DelItem",
                       cmdSPDesc.ParamNames, cmdSPDesc.ParamValues, Nothing)
    End Sub
    ''' <summary>
    ''' Returns every detail row whose header is in one of four states (Programmata, InAttesa,
    ''' InCorso, Preparazione), using the header query as a subquery. The key columns passed to
    ''' GetDataTable match the lookup triple used in GetItemID.
    ''' </summary>
    Public Function ItemListVarOfferte() As DataTable
        Dim strSQL As String = $"SELECT IDOffertaTestata FROM OffertaTestata " &
                               $"WHERE CodStato IN ({OffertaTestata_Stato.Programmata:D},{OffertaTestata_Stato.InAttesa:D},{OffertaTestata_Stato.InCorso:D},{OffertaTestata_Stato.Preparazione:D})"
        ' The first query becomes the IN list, so the final text reads SELECT * FROM
        ' viewOffertaDettaglio WHERE IDOffertaTestata IN (SELECT IDOffertaTestata FROM
        ' OffertaTestata WHERE CodStato IN (...)).
        strSQL = $"SELECT * FROM viewOffertaDettaglio WHERE IDOffertaTestata IN ({strSQL})"
        Dim dtRVT As DataTable = New MSSqlServer().GetDataTable(strSQL, _DBConn, New String() {"IDOffertaTestata", "CodTipoEntitaAnag", "IDEntitaAnag"}, 360, Nothing)
        Return dtRVT
    End Function
    ''' <summary>
    ''' Hands the state reset for one detail row to uspResetCodStatoOffertaDettaglio. Unlike the
    ''' insert, update and delete methods, it writes no log entry.
    ''' </summary>
    Public Sub ResetCodStato(ByVal IDOffertaDettaglio As Long)
        Dim cmdSPDesc As New MSSqlServer.SqlDBStoredProc("uspResetCodStatoOffertaDettaglio", Nothing, Nothing)
        cmdSPDesc.ParamNames = {"@IDOffertaDettaglio"}
        cmdSPDesc.ParamValues = {IDOffertaDettaglio}
        Dim objMSSQLDB As New MSSqlServer()
        objMSSQLDB.ExecStoredProcedure(cmdSPDesc, Me._DBConn, MSSqlServer.ReturnValueType.None, 360)
    End Sub
    ''' <summary>
    ''' Sets the same state on every detail row of one header, not on a single detail. For example,
    ''' header 42 with three details updates all three rows.
    ''' </summary>
    Public Sub SetStato(ByVal IDOffertaTestata As Long, ByVal Stato As OffertaDettaglio_CodStato)
        Dim strSQL As String = $"UPDATE OffertaDettaglio SET CodStato = {Stato:D} WHERE IDOffertaTestata = {IDOffertaTestata}"
        Dim objMSSQLDB As New MSSqlServer()
        objMSSQLDB.ExecuteNonQuery(strSQL, _DBConn, 30)
    End Sub
    ''' <summary>
    ''' Copies every field into an existing row, including the view columns Codice and Descrizione.
    ''' The row must already have all these columns, such as a row from the table ItemListVarOfferte
    ''' returns.
    ''' </summary>
    Public Sub Item2DataRow(ByVal Item As OffertaDettaglio, ByRef ItemRow As DataRow)
        ItemRow("IDOffertaDettaglio") = Item.ID : ItemRow("Codice") = Item.Codice
        ItemRow("IDOffertaTestata") = Item.IDOffertaTestata
        ' Enums are stored as their numeric strings, matching the form used for the stored
        ' procedure parameters.
        ItemRow("CodTipo") = Item.CodTipo.ToString("D")
        ItemRow("CodStato") = Item.CodStato.ToString("D")
        ItemRow("CodTipoEntitaAnag") = Item.CodTipoEntitaAnag.ToString("D")
        ItemRow("IDEntitaAnag") = Item.IDEntitaAnag
        ItemRow("Descrizione") = Item.Descrizione
        ItemRow("DataInizio") = Item.DataInizio
        ItemRow("DataFine") = Item.DataFine
        ItemRow("PrezzoVend") = Item.PrezzoVend
        ItemRow("CodTipoValAtt") = Item.CodTipoValAtt.ToString("D")
        ItemRow("ValAtt") = Item.ValAtt
        ItemRow("ValAttStep") = Item.ValAttStep
        ItemRow("SogliaAtt") = Item.SogliaAtt
        ItemRow("SogliaSubtotale") = Item.SogliaSubtotale
        ItemRow("ValRicompensa") = Item.ValRicompensa
        ItemRow("CodOffertaCassa") = Item.CodOffertaCasse
        ItemRow("CodiceMIX") = Item.CodiceMIX
        ItemRow("ValAtt2") = Item.ValAtt2
        ItemRow("ValRicompensa2") = Item.ValRicompensa2
        ItemRow("ValAtt3") = Item.ValAtt3
        ItemRow("ValRicompensa3") = Item.ValRicompensa3
        ItemRow("ValAtt4") = Item.ValAtt4
        ItemRow("ValRicompensa4") = Item.ValRicompensa4
        ItemRow("FLCalcolaValOffSuNetto") = Item.CalcolaValOffSuNetto
        ItemRow("FLEscludiArtConSconto") = Item.EscludiArtConSconto
        ItemRow("FLEscludiRepCassaConSconto") = Item.EscludiRepCassaConSconto
        ItemRow("FLEscludiArtNonScontabili") = Item.EscludiArtNonScontabili
        ' Nota is trimmed on the way into the row, just as GetItem and DataRow2Item trim it on the
        ' way out.
        ItemRow("Nota") = Item.Nota.Trim
        ItemRow("TimeStampCol") = Item.TimeStamp
    End Sub
    ''' <summary>
    ''' Rebuilds a structure from a view-shaped row, the reverse of Item2DataRow. It is Shared
    ''' because it touches no connection.
    ''' </summary>
    Public Shared Function DataRow2Item(ByVal ItemRow As DataRow) As OffertaDettaglio
        Dim oResult As OffertaDettaglio = Nothing
        oResult.SetDefault()
        oResult.ID = ItemRow("IDOffertaDettaglio")
        oResult.IDOffertaTestata = ItemRow("IDOffertaTestata")
        oResult.CodTipo = ItemRow("CodTipo")
        oResult.CodStato = ItemRow("CodStato")
        oResult.CodTipoEntitaAnag = ItemRow("CodTipoEntitaAnag")
        oResult.IDEntitaAnag = ItemRow("IDEntitaAnag")
        oResult.DataInizio = ItemRow("DataInizio")
        oResult.DataFine = ItemRow("DataFine")
        oResult.PrezzoVend = ItemRow("PrezzoVend")
        oResult.CodTipoValAtt = ItemRow("CodTipoValAtt")
        oResult.ValAtt = ItemRow("ValAtt")
        oResult.ValAttStep = ItemRow("ValAttStep")
        oResult.SogliaAtt = ItemRow("SogliaAtt")
        oResult.SogliaSubtotale = ItemRow("SogliaSubtotale")
        oResult.ValRicompensa = ItemRow("ValRicompensa")
        oResult.CodOffertaCasse = ItemRow("CodOffertaCassa")
        oResult.CodiceMIX = ItemRow("CodiceMIX")
        oResult.ValAtt2 = ItemRow("ValAtt2")
        oResult.ValRicompensa2 = ItemRow("ValRicompensa2")
        oResult.ValAtt3 = ItemRow("ValAtt3")
        oResult.ValRicompensa3 = ItemRow("ValRicompensa3")
        oResult.ValAtt4 = ItemRow("ValAtt4")
        oResult.ValRicompensa4 = ItemRow("ValRicompensa4")
        ' The flag columns may hold DBNull. AndAlso short-circuits, so a DBNull flag becomes False
        ' without ever being converted to Boolean.
        oResult.CalcolaValOffSuNetto = Not IsDBNull(ItemRow("FLCalcolaValOffSuNetto")) AndAlso ItemRow("FLCalcolaValOffSuNetto")
        oResult.EscludiArtConSconto = Not IsDBNull(ItemRow("FLEscludiArtConSconto")) AndAlso ItemRow("FLEscludiArtConSconto")
        oResult.EscludiRepCassaConSconto = Not IsDBNull(ItemRow("FLEscludiRepCassaConSconto")) AndAlso ItemRow("FLEscludiRepCassaConSconto")
        oResult.EscludiArtNonScontabili = Not IsDBNull(ItemRow("FLEscludiArtNonScontabili")) AndAlso ItemRow("FLEscludiArtNonScontabili")
        oResult.Nota = ItemRow("Nota").ToString.Trim
        ' The timestamp is copied unchanged, so a structure built from the row can go straight to
        ' UpdItem or DelItem.
        oResult.TimeStamp = ItemRow("TimeStampCol")
        oResult.Codice = ItemRow("Codice").ToString.Trim
        oResult.Descrizione = ItemRow("Descrizione").ToString.Trim
        Return oResult
    End Function
    ''' <summary>
    ''' Outcome codes for validating a detail. OK is the first member and therefore 0.
    ''' </summary>
    Public Enum CheckItemResult As Integer
        OK
        ValRicompensaZero
        IDEntitaAnagObbligatorio
        EntitaGiaPresenteOfferta
    End Enum
End Class
