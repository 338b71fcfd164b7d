' Manages coupon records in the Coupon table: validation, reading by ID, insert, update and
' delete. A caller starts from GetItem or SetDefault, checks the Coupon with CheckItem, then
' passes it ByRef to AddItem or UpdItem. Those methods send every field to a stored procedure and
' copy the generated ID (insert only) and the row timestamp back into the caller's structure. That
' timestamp goes out as the original timestamp on update and as the timestamp on delete, so the
' caller must keep the value from the latest read or write. The list of IDPVAttivazione values is
' stored as one pipe-joined string and split again on read.
Imports System.Data.SqlClient
Imports Sydadex.Anag
Imports Sydadex.Base

' <Summary> Gestione Coupon
Public Class Coupons
    Inherits AnagBaseItemWithInt64IDAndStrCode

    ''' <summary>
    ''' CheckItem tests its rules in the same order as these members and returns the first one that
    ''' fails.
    ''' </summary>
    Public Enum CheckItemResult
        OK
        CodiceObbligatorio
        CodiceNonUnivoco
        DescrizioneObbligatoria
        DescrBreveObbligatoria
        CodRifContabCassaObbligatorio
    End Enum

    ' <Summary> Check dati articolo prima di aggiornamento su DB
    Public Function CheckItem(ByRef Item As Coupon, ByVal CodRequired As Boolean) As CheckItemResult
        ' With CodRequired False an empty code passes here, and the uniqueness test below
        ' skips it.
        If CodRequired AndAlso String.IsNullOrEmpty(Item.Codice) Then Return CheckItemResult.CodiceObbligatorio
        ' Uniqueness is tested only for a non-empty code, so with CodRequired False several
        ' coupons may have no code.
        If Not String.IsNullOrEmpty(Item.Codice) AndAlso Not CheckUniqueItemCod(Item.Codice, Item.ID) Then Return CheckItemResult.CodiceNonUnivoco
        ' String.IsNullOrEmpty treats both Nothing and "" as missing.
        If String.IsNullOrEmpty(Item.Descrizione) Then Return CheckItemResult.DescrizioneObbligatoria
        If String.IsNullOrEmpty(Item.DescrBreve) Then Return CheckItemResult.DescrBreveObbligatoria
        ' Zero counts as missing, and SetDefault sets this field to 0, so a new coupon fails here
        ' until a value is given.
        If Item.Redenzione_CodRifContabCassa = 0 Then Return CheckItemResult.CodRifContabCassaObbligatorio

        ' Reached only when every earlier check has passed.
        Return CheckItemResult.OK
    End Function

    ''' <summary>
    ''' Returns True when no other coupon row has the same trimmed code.
    ''' </summary>
    Private Function CheckUniqueItemCod(ByVal Codice As String, ByVal ItemID As Int64) As Boolean
        ' Lettura coupon con stesso codice
        Dim sSQL As String = $"SELECT COUNT(*) FROM Coupon WHERE {If(ItemID = -1, String.Empty, $"IDCoupon <> {ItemID} AND ")}Codice = '{Codice.Trim().Replace("'", "''")}'"
        ' For ItemID 5 and code "AB" the query counts rows with IDCoupon <> 5 AND Codice = 'AB',
        ' so an unchanged code on an existing row passes; a new item with ID -1 is compared with
        ' all rows. A count of 0 gives True. Single quotes are doubled, so O'K becomes 'O''K'
        ' inside the literal.
        Return CInt(New Sydadex.DB.SqlServer.MSSqlServer().ExecuteScalar(sSQL, _DBConn)) = 0
    End Function

    ' <Summary> Lettura Coupon
    Public Function GetItem(ByVal IDCoupon As Int64) As Coupon
        ' Opens a reader for a single result set with a 360 timeout; it is closed in the Finally
        ' block below.
        Dim reader As SqlDataReader = New Sydadex.DB.SqlServer.MSSqlServer().ExecuteReader(
            $"SELECT * FROM Coupon WHERE IDCoupon = {IDCoupon}",
            _DBConn, CommandBehavior.SingleResult, 360)

        ' The result starts from the defaults, so when no row matches, the returned coupon has ID
        ' -1 and the other default values.
        GetItem = New Coupon
        GetItem.SetDefault()

        ' Try/Finally closes the reader even when a cast or assignment below throws.
        Try
        ' Only the first row returned is read.
        If reader.Read Then
            GetItem.ID = reader.Item("IDCoupon")
            GetItem.Codice = reader.Item("Codice").ToString()
            ' The stored integer is cast straight to the enum type; the other Cod fields and the
            ' GGSettimana fields are read the same way.
            GetItem.CodTipo = CType(reader.Item("CodTipo"), Enumerati.Coupon_Tipo)
            GetItem.CodStato = CType(reader.Item("CodStato"), Enumerati.OffertaTestata_Stato)
            GetItem.Descrizione = reader.Item("Descrizione").ToString()
            GetItem.DescrBreve = reader.Item("DescrBreve").ToString()
            ' Reverses the String.Join("|") used on write: for example "3|7" gives {"3","7"}. An
            ' empty column gives a one-element array holding "", not the empty array that
            ' SetDefault sets.
            GetItem.IDPVAttivazione = reader.Item("IDPVAttivazione").ToString().Split("|"c)
            GetItem.Emissione_PrioritaCasse = reader.Item("Emissione_PrioritaCasse")
            GetItem.Emissione_GGValidita = reader.Item("Emissione_GGValidita")
            GetItem.Emissione_MaxScatti = reader.Item("Emissione_MaxScatti")
            GetItem.Emissione_MaxVal = reader.Item("Emissione_MaxVal")
            GetItem.Emissione_NumStampare = reader.Item("Emissione_NumStampare")
            GetItem.Emissione_FLAccorpaScatti = reader.Item("Emissione_FLAccorpaScatti")
            GetItem.Emissione_FLSoloPLUScontSubTot = reader.Item("Emissione_FLSoloPLUScontSubTot")
            GetItem.Emissione_FLAbilita = reader.Item("Emissione_FLAbilita")
            GetItem.Emissione_GGSettimana = CType(reader.Item("Emissione_GGSettimana"), Enumerati.GiorniSettimana)
            GetItem.Emissione_DataInizio = reader.Item("Emissione_DataInizio")
            GetItem.Emissione_DataFine = reader.Item("Emissione_DataFine")
            GetItem.Emissione_OraInizio = reader.Item("Emissione_OraInizio")
            GetItem.Emissione_OraFine = reader.Item("Emissione_OraFine")
            GetItem.Emissione_NumArtScontrino = reader.Item("Emissione_NumArtScontrino")
            GetItem.Emissione_FLEscludiArtConSconto = reader.Item("Emissione_FLEscludiArtConSconto")
            GetItem.Emissione_FLEscludiRepCassaConSconto = reader.Item("Emissione_FLEscludiRepCassaConSconto")
            GetItem.Redenzione_MaxScatti = reader.Item("Redenzione_MaxScatti")
            GetItem.Redenzione_MaxVal = reader.Item("Redenzione_MaxVal")
            GetItem.Redenzione_MinVal = reader.Item("Redenzione_MinVal")
            GetItem.Redenzione_FLSoloPLUScontSubTot = reader.Item("Redenzione_FLSoloPLUScontSubTot")
            GetItem.Redenzione_FLAbilita = reader.Item("Redenzione_FLAbilita")
            GetItem.Redenzione_GGSettimana = CType(reader.Item("Redenzione_GGSettimana"), Enumerati.GiorniSettimana)
            GetItem.Redenzione_DataInizio = reader.Item("Redenzione_DataInizio")
            GetItem.Redenzione_DataFine = reader.Item("Redenzione_DataFine")
            GetItem.Redenzione_OraInizio = reader.Item("Redenzione_OraInizio")
            GetItem.Redenzione_OraFine = reader.Item("Redenzione_OraFine")
            GetItem.Redenzione_CodTipo = CType(reader.Item("Redenzione_CodTipo"), Enumerati.Coupon_RedenzioneTipo)
            GetItem.Redenzione_CodRifContabCassa = reader.Item("Redenzione_CodRifContabCassa")
            GetItem.Redenzione_FLEscludiArtConSconto = reader.Item("Redenzione_FLEscludiArtConSconto")
            GetItem.Redenzione_FLEscludiRepCassaConSconto = reader.Item("Redenzione_FLEscludiRepCassaConSconto")
            GetItem.Beneficio_CodTipoImportoCalcolo = CType(reader.Item("Beneficio_CodTipoImportoCalcolo"), Enumerati.Coupon_Beneficio_CodTipoImportoCalcolo)
            GetItem.Beneficio_CodTipoCalcolo = CType(reader.Item("Beneficio_CodTipoCalcolo"), Enumerati.Coupon_Beneficio_CodTipoCalcolo)
            GetItem.Nota = reader.Item("Nota")
            ' The column is TimeStampCol; the value is kept so that UpdItem and DelItem can send
            ' it back.
            GetItem.TimeStamp = reader.Item("TimeStampCol")
        End If
        Finally
        reader.Close()
        End Try
    End Function

    ' <Summary> Aggiunta valore
    Public Sub AddItem(ByRef Item As Coupon)
        ' Creazione classe
        Dim storedProc As New Sydadex.DB.SqlServer.MSSqlServer.SqlDBStoredProc("uspInsCoupon", "@TimeStampCol", "@IDCoupon") With {
            .ParamNames = {"@Codice", "@CodTipo", "@CodStato", "@Descrizione", "@DescrBreve", "@IDPVAttivazione",
            "@Emissione_PrioritaCasse", "@Emissione_GGValidita", "@Emissione_MaxScatti", "@Emissione_MaxVal", "@Emissione_NumStampare", "@Emissione_FLAccorpaScatti", "@Emissione_FLSoloPLUScontSubTot", "@Emissione_FLAbilita", "@Emissione_GGSettimana", "@Emissione_DataInizio", "@Emissione_DataFine", "@Emissione_OraInizio", "@Emissione_OraFine", "@Emissione_NumArtScontrino", "@Emissione_FLEscludiArtConSconto", "@Emissione_FLEscludiRepCassaConSconto",
            "@Redenzione_MaxScatti", "@Redenzione_MaxVal", "@Redenzione_MinVal", "@Redenzione_FLSoloPLUScontSubTot", "@Redenzione_FLAbilita", "@Redenzione_GGSettimana", "@Redenzione_DataInizio", "@Redenzione_DataFine", "@Redenzione_OraInizio", "@Redenzione_OraFine", "@Redenzione_CodTipo", "@Redenzione_CodRifContabCassa", "@Redenzione_FLEscludiArtConSconto", "@Redenzione_FLEscludiRepCassaConSconto",
            "@Beneficio_CodTipoImportoCalcolo", "@Beneficio_CodTipoCalcolo",
            "@Nota", "@TimeStampCol", "@IDCoupon"},
            .ParamValues = {Item.Codice, Item.CodTipo.ToString("D"), Item.CodStato.ToString("D"), Item.Descrizione, Item.DescrBreve, String.Join("|", Item.IDPVAttivazione),
             Item.Emissione_PrioritaCasse, Item.Emissione_GGValidita, Item.Emissione_MaxScatti, Item.Emissione_MaxVal, Item.Emissione_NumStampare, Item.Emissione_FLAccorpaScatti, Item.Emissione_FLSoloPLUScontSubTot, Item.Emissione_FLAbilita, Item.Emissione_GGSettimana.ToString("D"), Item.Emissione_DataInizio, Item.Emissione_DataFine, Item.Emissione_OraInizio, Item.Emissione_OraFine, Item.Emissione_NumArtScontrino, Item.Emissione_FLEscludiArtConSconto, Item.Emissione_FLEscludiRepCassaConSconto,
             Item.Redenzione_MaxScatti, Item.Redenzione_MaxVal, Item.Redenzione_MinVal, Item.Redenzione_FLSoloPLUScontSubTot, Item.Redenzione_FLAbilita, Item.Redenzione_GGSettimana.ToString("D"), Item.Redenzione_DataInizio, Item.Redenzione_DataFine, Item.Redenzione_OraInizio, Item.Redenzione_OraFine, Item.Redenzione_CodTipo.ToString("D"), Item.Redenzione_CodRifContabCassa, Item.Redenzione_FLEscludiArtConSconto, Item.Redenzione_FLEscludiRepCassaConSconto,
             Item.Beneficio_CodTipoImportoCalcolo.ToString("D"), Item.Beneficio_CodTipoCalcolo.ToString("D"),
             Item.Nota, Nothing, -1}}

        ' Aggiunta record
        Call New Sydadex.DB.SqlServer.MSSqlServer().ExecStoredProcedure(storedProc, _DBConn, , 360)

        ' Recupero valori impostati
        Item.ID = CLng(storedProc.IDFieldValue)
        ' The ID just above and this timestamp come from the output parameters named in the
        ' constructor, @IDCoupon (sent as -1) and @TimeStampCol (sent as Nothing). Item is ByRef
        ' because Coupon is a structure, so without it the caller's copy would not receive them.
        Item.TimeStamp = storedProc.TimeStampFieldValue

        ' Log
        Sydadex.Shared.Log.WriteSPLog(, , "Coupons AddItem", storedProc.ParamNames, storedProc.ParamValues)
    End Sub

    ' <Summary> Aggiornamento dato
    Public Sub UpdItem(ByRef Item As Coupon)
        ' Creazione classe
        Dim storedProc As New Sydadex.DB.SqlServer.MSSqlServer.SqlDBStoredProc("uspUpdCoupon", "@TimeStampCol") With {
            .ParamNames = {"@IDCoupon", "@Codice", "@CodTipo", "@CodStato", "@Descrizione", "@DescrBreve", "@IDPVAttivazione",
            "@Emissione_PrioritaCasse", "@Emissione_GGValidita", "@Emissione_MaxScatti", "@Emissione_MaxVal", "@Emissione_NumStampare", "@Emissione_FLAccorpaScatti", "@Emissione_FLSoloPLUScontSubTot", "@Emissione_FLAbilita", "@Emissione_GGSettimana", "@Emissione_DataInizio", "@Emissione_DataFine", "@Emissione_OraInizio", "@Emissione_OraFine", "@Emissione_NumArtScontrino", "@Emissione_FLEscludiArtConSconto", "@Emissione_FLEscludiRepCassaConSconto",
            "@Redenzione_MaxScatti", "@Redenzione_MaxVal", "@Redenzione_MinVal", "@Redenzione_FLSoloPLUScontSubTot", "@Redenzione_FLAbilita", "@Redenzione_GGSettimana", "@Redenzione_DataInizio", "@Redenzione_DataFine", "@Redenzione_OraInizio", "@Redenzione_OraFine", "@Redenzione_CodTipo", "@Redenzione_CodRifContabCassa", "@Redenzione_FLEscludiArtConSconto", "@Redenzione_FLEscludiRepCassaConSconto",
            "@Beneficio_CodTipoImportoCalcolo", "@Beneficio_CodTipoCalcolo",
            "@Nota", "@OriginalTimeStampCol", "@TimeStampCol"},
            .ParamValues = {Item.ID, Item.Codice, Item.CodTipo.ToString("D"), Item.CodStato.ToString("D"), Item.Descrizione, Item.DescrBreve, String.Join("|", Item.IDPVAttivazione),
             Item.Emissione_PrioritaCasse, Item.Emissione_GGValidita, Item.Emissione_MaxScatti, Item.Emissione_MaxVal, Item.Emissione_NumStampare, Item.Emissione_FLAccorpaScatti, Item.Emissione_FLSoloPLUScontSubTot, Item.Emissione_FLAbilita, Item.Emissione_GGSettimana.ToString("D"), Item.Emissione_DataInizio, Item.Emissione_DataFine, Item.Emissione_OraInizio, Item.Emissione_OraFine, Item.Emissione_NumArtScontrino, Item.Emissione_FLEscludiArtConSconto, Item.Emissione_FLEscludiRepCassaConSconto,
             Item.Redenzione_MaxScatti, Item.Redenzione_MaxVal, Item.Redenzione_MinVal, Item.Redenzione_FLSoloPLUScontSubTot, Item.Redenzione_FLAbilita, Item.Redenzione_GGSettimana.ToString("D"), Item.Redenzione_DataInizio, Item.Redenzione_DataFine, Item.Redenzione_OraInizio, Item.Redenzione_OraFine, Item.Redenzione_CodTipo, Item.Redenzione_CodRifContabCassa, Item.Redenzione_FLEscludiArtConSconto, Item.Redenzione_FLEscludiRepCassaConSconto,
             Item.Beneficio_CodTipoImportoCalcolo, Item.Beneficio_CodTipoCalcolo,
             Item.Nota, Item.TimeStamp, Nothing}}

        ' Aggiornamento record
        Call New Sydadex.DB.SqlServer.MSSqlServer().ExecStoredProcedure(storedProc, _DBConn, , 360)

        ' Recupero valori impostati
        Item.TimeStamp = storedProc.TimeStampFieldValue

        ' Log
        Sydadex.Shared.Log.WriteSPLog(, , "Coupons UpdItem", storedProc.ParamNames, storedProc.ParamValues)
    End Sub

    ' <Summary> Eliminazione dato
    Public Sub DelItem(ByRef Item As Coupon)
        ' No timestamp field name is given, so nothing is read back, and Item is left unchanged
        ' even though it is passed ByRef.
        Dim storedProc As New Sydadex.DB.SqlServer.MSSqlServer.SqlDBStoredProc("uspDelCoupon") With {
            .ParamNames = {"@IDCoupon", "@TimeStampCol"},
            .ParamValues = {Item.ID, Item.TimeStamp}}

        ' Eliminazione record
        Call New Sydadex.DB.SqlServer.MSSqlServer().ExecStoredProcedure(storedProc, _DBConn, , 360)

        ' Log
        Sydadex.Shared.Log.WriteSPLog(, , "Coupons DelItem", storedProc.ParamNames, storedProc.ParamValues)
    End Sub

    ' <Summary> Struttura Coupon
    Public Structure Coupon
        ' <Sammary> Valori tabella
        Dim ID As Int64
        ''' <summary>
        ''' Optional unless CheckItem is called with CodRequired True; when set, it must not match
        ''' another coupon's code after trimming.
        ''' </summary>
        Dim Codice As String
        Dim CodTipo As Enumerati.Coupon_Tipo
        Dim CodStato As Enumerati.OffertaTestata_Stato
        Dim Descrizione As String
        Dim DescrBreve As String
        ''' <summary>
        ''' Written as one string joined with "|" and split on "|" when read, so a single value must
        ''' not itself contain "|".
        ''' </summary>
        Dim IDPVAttivazione() As String

        Dim Emissione_PrioritaCasse As Int16
        Dim Emissione_GGValidita As Int16
        Dim Emissione_MaxScatti As Int16
        Dim Emissione_MaxVal As Decimal
        Dim Emissione_NumStampare As Int16
        Dim Emissione_FLAccorpaScatti As Boolean
        Dim Emissione_FLSoloPLUScontSubTot As Boolean
        Dim Emissione_FLAbilita As Boolean
        Dim Emissione_GGSettimana As Enumerati.GiorniSettimana
        ''' <summary>
        ''' SetDefault sets both dates to today's date with no time part.
        ''' </summary>
        Dim Emissione_DataInizio As Date
        Dim Emissione_DataFine As Date
        ''' <summary>
        ''' SetDefault makes the time window run from 00:00 to 23:59.
        ''' </summary>
        Dim Emissione_OraInizio As TimeSpan
        Dim Emissione_OraFine As TimeSpan
        Dim Emissione_NumArtScontrino As Int16
        Dim Emissione_FLEscludiArtConSconto As Boolean
        Dim Emissione_FLEscludiRepCassaConSconto As Boolean

        Dim Redenzione_MaxScatti As Int16
        Dim Redenzione_MaxVal As Decimal
        Dim Redenzione_MinVal As Decimal
        Dim Redenzione_FLSoloPLUScontSubTot As Boolean
        Dim Redenzione_FLAbilita As Boolean
        Dim Redenzione_GGSettimana As Enumerati.GiorniSettimana
        Dim Redenzione_DataInizio As Date
        Dim Redenzione_DataFine As Date
        Dim Redenzione_OraInizio As TimeSpan
        Dim Redenzione_OraFine As TimeSpan
        Dim Redenzione_CodTipo As Enumerati.Coupon_RedenzioneTipo
        ''' <summary>
        ''' Must be non-zero for CheckItem to return OK.
        ''' </summary>
        Dim Redenzione_CodRifContabCassa As Int16
        Dim Redenzione_FLEscludiArtConSconto As Boolean
        Dim Redenzione_FLEscludiRepCassaConSconto As Boolean

        Dim Beneficio_CodTipoImportoCalcolo As Enumerati.Coupon_Beneficio_CodTipoImportoCalcolo
        Dim Beneficio_CodTipoCalcolo As Enumerati.Coupon_Beneficio_CodTipoCalcolo

        Dim Nota As String

        ''' <summary>
        ''' Opaque value from the TimeStampCol column or from the stored procedures; Nothing until
        ''' the coupon is read or saved.
        ''' </summary>
        Dim TimeStamp As Object

        ' <Summary> Default nuovo Coupon
        Public Sub SetDefault()
            ' -1 marks a coupon not yet saved, and CheckUniqueItemCod then compares it against
            ' every row.
            ID = -1
            Codice = String.Empty
            CodTipo = Enumerati.Coupon_Tipo.Standard
            CodStato = Enumerati.OffertaTestata_Stato.Creato
            Descrizione = String.Empty
            DescrBreve = String.Empty
            ' An empty array, which String.Join turns into an empty string on save.
            IDPVAttivazione = {}

            Emissione_PrioritaCasse = 0
            Emissione_GGValidita = 0
            Emissione_MaxScatti = 0
            Emissione_MaxVal = 0
            ' Defaults to 1, while the other count and amount fields default to 0.
            Emissione_NumStampare = 1
            Emissione_FLAccorpaScatti = False
            Emissione_FLSoloPLUScontSubTot = False
            Emissione_FLAbilita = False
            Emissione_GGSettimana = Enumerati.GiorniSettimana.Tutti
            ' Now.Date uses the local clock, so a default coupon is valid for a single day.
            Emissione_DataInizio = Now.Date
            Emissione_DataFine = Now.Date
            Emissione_OraInizio = New TimeSpan(0, 0, 0)
            ' 23:59:00, not 23:59:59; the redemption end time uses the same value.
            Emissione_OraFine = New TimeSpan(23, 59, 0)
            Emissione_NumArtScontrino = 0
            Emissione_FLEscludiArtConSconto = False
            Emissione_FLEscludiRepCassaConSconto = False

            Redenzione_MaxScatti = 0
            Redenzione_MaxVal = 0
            Redenzione_MinVal = 0
            Redenzione_FLSoloPLUScontSubTot = False
            Redenzione_FLAbilita = False
            Redenzione_GGSettimana = Enumerati.GiorniSettimana.Tutti
            Redenzione_DataInizio = Now.Date
            Redenzione_DataFine = Now.Date
            Redenzione_OraInizio = New TimeSpan(0, 0, 0)
            Redenzione_OraFine = New TimeSpan(23, 59, 0)
            Redenzione_CodTipo = Enumerati.Coupon_RedenzioneTipo.SconRegza
            ' Left at 0, so CheckItem rejects a default coupon until this is set.
            Redenzione_CodRifContabCassa = 0
            Redenzione_FLEscludiArtConSconto = False
            Redenzione_FLEscludiRepCassaConSconto = False

            Beneficio_CodTipoImportoCalcolo = Enumerati.Coupon_Beneficio_CodTipoImportoCalcolo.Valore
            Beneficio_CodTipoCalcolo = Enumerati.Coupon_Beneficio_CodTipoCalcolo.RegOffAssCoupon

            Nota = String.Empty

            ' Nothing matches the Nothing sent for @TimeStampCol on insert.
            TimeStamp = Nothing
        End Sub

    End Structure

    ' < summary> Costruttore
    Public Sub New(ByVal DBParams As Sydadex.DB.SqlServer.MSSqlServer.DBParams)
        ' Passes the table Coupon, the view viewCoupon, the ID column IDCoupon, the code column
        ' Codice and the key column list to the base class.
        MyBase.New(DBParams, "Coupon", "viewCoupon", "IDCoupon", "Codice", {"IDCoupon"})
    End Sub

End Class
