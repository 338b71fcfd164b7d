Imports System.Data.SqlClient
Imports System.Runtime.Serialization
Imports Sydadex.Base.Enumerati
Imports Sydadex.DB.SqlServer
Imports Sydadex.Offerte
Imports Xunit

''' <summary>
''' Each test runs without a database server. Tests either parse strings, fill DataTables in memory,
''' or use instances made without a constructor.
''' </summary>
Public Class OfferteTests

    ' Nothing listens on this port: every connection attempt fails.
    Private Shared ReadOnly Unreachable As New MSSqlServer.DBParams With {.DBServer = "127.0.0.1,1", .DBName = "Sydadex", .DBUserName = "sa", .DBUserPwd = "pw"}

    <Fact>
    Public Sub ConnectionString_FromDBParams()
        Dim Csb As New SqlConnectionStringBuilder(MSSqlServer.ConnectionString(Unreachable, 2))
        Assert.Equal({"127.0.0.1,1", "Sydadex", "sa", "pw"}, {Csb.DataSource, Csb.InitialCatalog, Csb.UserID, Csb.Password})
        Assert.Equal(2, Csb.ConnectTimeout)
        Assert.False(Csb.IntegratedSecurity)
        ' No user name: Windows authentication.
        Csb = New SqlConnectionStringBuilder(MSSqlServer.ConnectionString(New MSSqlServer.DBParams With {.DBServer = "srv", .DBName = "db"}))
        Assert.True(Csb.IntegratedSecurity)
    End Sub

    <Fact>
    Public Sub StoredProc_PairsNamesAndValues_AndReadsOutputs()
        ' As OfferteTestata.UpdItem builds it: the time stamp is an output, the original one an input.
        Dim SP As New MSSqlServer.SqlDBStoredProc("uspUpdOffertaTestata", "@TimeStampCol", Nothing) With {
            .ParamNames = {"@IDOffertaTestata", "@Nota", "@OriginalTimeStampCol", "@TimeStampCol"},
            .ParamValues = {5L, Nothing, New Byte() {1, 2, 3, 4, 5, 6, 7, 8}, Nothing}}
        ' No connection is passed. The 360 becomes the command timeout.
        Dim Cmd = SP.GetCommand(Nothing, 360)
        Assert.Equal(CommandType.StoredProcedure, Cmd.CommandType)
        Assert.Equal("uspUpdOffertaTestata", Cmd.CommandText)
        Assert.Equal(360, Cmd.CommandTimeout)
        Assert.Equal(5L, Cmd.Parameters("@IDOffertaTestata").Value)
        ' A Nothing value is sent as DBNull.
        Assert.Equal(DBNull.Value, Cmd.Parameters("@Nota").Value)
        Assert.Equal(ParameterDirection.Input, Cmd.Parameters("@OriginalTimeStampCol").Direction)
        ' Only the parameter whose name matches the time stamp field given to the constructor is
        ' InputOutput. The original time stamp stays Input.
        Assert.Equal(ParameterDirection.InputOutput, Cmd.Parameters("@TimeStampCol").Direction)
        ' 002 names the ID output without "@"; the values come back after execution.
        SP = New MSSqlServer.SqlDBStoredProc("uspInsWSCodaSincAnag", "TimeStampCol", "IDCodaSincAnag") With {
            .ParamNames = {"@TimeStampCol", "@IDCodaSincAnag"}, .ParamValues = {Nothing, -1}}
        ' Here the field names are given without "@" but still match the parameters. The default
        ' timeout is used.
        Cmd = SP.GetCommand(Nothing)
        Assert.Equal(ParameterDirection.InputOutput, Cmd.Parameters("@IDCodaSincAnag").Direction)
        ' Sets the output values by hand, as if the procedure had run. 3000000000 is larger than
        ' Int32 allows, so IDFieldValue must keep a Long.
        Cmd.Parameters("@IDCodaSincAnag").Value = 3000000000L
        ' New Byte(7) {} has upper bound 7, which makes 8 bytes.
        Cmd.Parameters("@TimeStampCol").Value = New Byte(7) {}
        SP.ReadOutputs(Cmd)
        Assert.Equal(3000000000L, SP.IDFieldValue)
        Assert.Equal(8, CType(SP.TimeStampFieldValue, Byte()).Length)
    End Sub

    <Fact>
    Public Sub ArrayStringToCollectionInt_EmptyColumnGivesNoStores()
        ' "".Split gives one empty string, which must produce no IDs rather than a zero. "3|7|12"
        ' gives 3, 7, 12.
        Assert.Empty(Sydadex.Shared.Extentions.ArrayStringToCollectionInt("".Split("|"c)))
        Assert.Equal({3, 7, 12}, Sydadex.Shared.Extentions.ArrayStringToCollectionInt("3|7|12".Split("|"c)))
    End Sub

    <Fact>
    Public Sub OffertaTestata_CheckItem_ReportsFirstFailingRule()
        ' CheckItem needs no query while the code is empty, so the rules run on an instance without a connection.
        Dim Testate = CType(FormatterServices.GetUninitializedObject(GetType(OfferteTestata)), OfferteTestata)
        Dim Item As OfferteTestata.OffertaTestata = Nothing
        Item.SetDefault()
        ' With True the code is checked first, and an empty code fails. With False the code is
        ' skipped, so the next rule, the description, fails.
        Assert.Equal(OffertaTestata_CheckItemResult.CodeMissing, Testate.CheckItem(Item, True))
        Assert.Equal(OffertaTestata_CheckItemResult.DescriptionMissing, Testate.CheckItem(Item, False))
        Item.Descrizione = "Volantino"
        ' An end date one day before the start fails. The next line shows that equal dates pass.
        Item.DataFine = Item.DataInizio.AddDays(-1)
        Assert.Equal(OffertaTestata_CheckItemResult.DateStartAfterDateEnd, Testate.CheckItem(Item, False))
        Item.DataFine = Item.DataInizio
        Assert.Equal(OffertaTestata_CheckItemResult.POSMissing, Testate.CheckItem(Item, False))
        Item.IDPVAttivazione.Add(3)
        Item.CodGGAttivazione = GiorniSettimana.NoDay
        Assert.Equal(OffertaTestata_CheckItemResult.DayOfWeekMissing, Testate.CheckItem(Item, False))
        ' Days are flags and combine with Or; NoDay alone fails.
        Item.CodGGAttivazione = GiorniSettimana.Lun Or GiorniSettimana.Sab
        ' A collection ID of 2 with no card category fails. A category of 4 with the collection ID
        ' at -1 fails the other way. Only both set together gives OK.
        Item.IDRaccoltaFid = 2
        Assert.Equal(OffertaTestata_CheckItemResult.CardCategoryMissing, Testate.CheckItem(Item, False))
        Item.IDRaccoltaFid = -1
        Item.IDCategoriaTessFid = 4
        Assert.Equal(OffertaTestata_CheckItemResult.RaccoltaMissing, Testate.CheckItem(Item, False))
        Item.IDRaccoltaFid = 2
        Assert.Equal(OffertaTestata_CheckItemResult.OK, Testate.CheckItem(Item, False))
    End Sub

    <Fact>
    Public Sub OffertaDettaglio_DataRowRoundTrip()
        Dim Dt As New DataTable()
        For Each Col In {"IDOffertaDettaglio", "Codice", "IDOffertaTestata", "CodTipo", "CodStato", "CodTipoEntitaAnag", "IDEntitaAnag", "Descrizione",
                         "DataInizio", "DataFine", "PrezzoVend", "CodTipoValAtt", "ValAtt", "ValAttStep", "SogliaAtt", "SogliaSubtotale", "ValRicompensa",
                         "CodOffertaCassa", "CodiceMIX", "ValAtt2", "ValRicompensa2", "ValAtt3", "ValRicompensa3", "ValAtt4", "ValRicompensa4",
                         "FLCalcolaValOffSuNetto", "FLEscludiArtConSconto", "FLEscludiRepCassaConSconto", "FLEscludiArtNonScontabili", "Nota", "TimeStampCol"}
            ' Object columns accept any value that Item2DataRow writes.
            Dt.Columns.Add(Col, GetType(Object))
        Next
        Dim Item As OfferteDettaglio.OffertaDettaglio = Nothing
        Item.SetDefault()
        ' Nota has leading and trailing spaces, which must come back trimmed.
        Item.ID = 9 : Item.IDOffertaTestata = 4 : Item.CodOffertaCasse = 12 : Item.PrezzoVend = 1.99D : Item.Nota = " promo "
        Dim Row = Dt.NewRow()
        ' Item2DataRow is an instance method, so it needs an instance, but one without a
        ' connection is enough.
        Dim Dettaglio = CType(FormatterServices.GetUninitializedObject(GetType(OfferteDettaglio)), OfferteDettaglio)
        Dettaglio.Item2DataRow(Item, Row)
        ' A NULL in a flag column must read back as False.
        Row("FLEscludiArtConSconto") = DBNull.Value
        Dim Back = OfferteDettaglio.DataRow2Item(Row)
        Assert.Equal({9L, 4L}, {Back.ID, Back.IDOffertaTestata})
        Assert.Equal(CShort(12), Back.CodOffertaCasse)
        Assert.Equal(1.99D, Back.PrezzoVend)
        ' CodStato was never set explicitly and comes back as DaElaborare.
        Assert.Equal(OffertaDettaglio_CodStato.DaElaborare, Back.CodStato)
        Assert.Equal("promo", Back.Nota)
        Assert.False(Back.EscludiArtConSconto)
    End Sub

    <Fact>
    Public Sub CouponArts_DataRow2Item_ArgumentsWinOverRow()
        Dim Dt As New DataTable()
        For Each Col In {"IDCoupon", "CodTipo", "IDArt", "NumRiga", "SogliaQta", "SogliaVal", "FLObbligatorio"}
            ' Columns added without a type are String columns. DataRow2Item must therefore convert
            ' text such as "7" to Long and to the enum.
            Dt.Columns.Add(Col)
        Next
        Dim Row = Dt.Rows.Add(7, 2, 100, 1, 0, 5, True)
        Dim FromRow = CouponArts.DataRow2Item(Row)
        Assert.Equal(7L, FromRow.IDCoupon)
        Assert.Equal(2S, CShort(FromRow.CodTipo))
        ' Explicit arguments 42 and 3 override the row's 7 and 2.
        Dim Given = CouponArts.DataRow2Item(Row, 42, CType(3, CouponArt_Tipo))
        Assert.Equal(42L, Given.IDCoupon)
        Assert.Equal(3S, CShort(Given.CodTipo))
        ' Without the columns the sentinels stay.
        Dt.Columns.Remove("IDCoupon") : Dt.Columns.Remove("CodTipo")
        ' With the columns removed, the fields keep -1 and CouponArt_Tipo.NULL.
        Dim Bare = CouponArts.DataRow2Item(Dt.Rows(0))
        Assert.Equal(-1L, Bare.IDCoupon)
        Assert.Equal(CouponArt_Tipo.NULL, Bare.CodTipo)
    End Sub

    <Fact>
    Public Sub GetDataTable_KeyFieldsBecomePrimaryKey()
        Dim Dt As New DataTable()
        Dt.Columns.Add("IDCoupon") : Dt.Columns.Add("NumRiga") : Dt.Columns.Add("Valore")
        ' The key columns keep the given order.
        MSSqlServer.SetPrimaryKey(Dt, {"IDCoupon", "NumRiga"})
        Assert.Equal({"IDCoupon", "NumRiga"}, Dt.PrimaryKey.Select(Function(C) C.ColumnName))
        ' 002 passes a single key field as a String.
        MSSqlServer.SetPrimaryKey(Dt, "Valore")
        ' The single field replaces the previous two-column key.
        Assert.Equal("Valore", Dt.PrimaryKey.Single().ColumnName)
    End Sub

End Class
