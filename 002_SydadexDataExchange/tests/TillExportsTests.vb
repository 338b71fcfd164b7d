Imports System.IO
Imports Sydadex.Anag
Imports Sydadex.Base.Enumerati
Imports Sydadex.DataExchange
Imports Xunit

' Dati delle esportazioni verso casse, bilance ed etichette: i DataSet come li costruisce VarArt.
Friend Module DatiExport

    ' Colonne "Nome:Tipo=Default" (I Int32, H Int16, D Decimal, B Boolean, T Date, S String).
    Private Const ColArt = "IDArt:I,IDOffertaDettaglio:I,Codice:S,Descrizione:S,DescrBreve:S,CodStato:H=1,Selection:B=True,CodTipoVendArt:H,AliquotaIVA:D=4,CodNaturaAliquotaIVA:S,CodAliquotaIVA:S=4,CodRepartoCassa:I=3,DescrRepartoCassa:S=FRUTTA,CodTipoLayoutEtichettaStandard:H=2,UnitaMisuraConf:S=PZ,UnitaMisuraConfRef:S=KG,QtaConf:D=1,CoefConvUnitaMisuraConfRef:D=1,OpzioniVendita_CodImpostaPrezzo:S=0,OpzioniVendita_CodImpostaQuantita:S=0,OpzioniVendita_ObbligoCodiceAccessorio:B,OpzioniVendita_ResoConsentito:B=True,OpzioniVendita_ScontiSubtotale:B=True,OpzioniVendita_Scontabile:B=True,OpzioniVendita_EseguiScript:B,OpzioniVendita_FinalizzaScontrino:B"
    Private Const ColCassa = "IDArt:I,IDOffertaDettaglio:I,IDArtCodCassa:I,Codice:S,CodTipo:H=1,CodStato:H=1,Descrizione:S,NumPezzi:I=1,Prezzo:D,ScontoVal:D,ScontoPerc:D,CodOffertaCassa:H,CodRaccoltaFid:S,CodCategoriaTessFid:S,CostoPunti:I,RaccoltaFidelity_DataInizio:T,RaccoltaFidelity_DataFine:T,RaccoltaFidelity_DataFineRitiroPremi:T"
    Private Const ColPrezzi = "IDArt:I,IDOffertaDettaglio:I,IDClusterPrezzi:I=1,PrezzoVendIvato:D,PrezzoVendIvato2:D,PrezzoVendIvato3:D,PrezzoVendIvato4:D,PrezzoVendIvato5:D,PrezzoAcq:D,CodStatoAssortimento:H=1"
    Private Const ColBil = "IDArt:I,IDOffertaDettaglio:I,IDArtCodCassa:I,Codice:S,CodTipo:H,CodStato:H=1,NumBancoBilancia:I=1,DescrBancoBilancia:S=BANCO,Descrizione:S,Prezzo:D,ScontoVal:D,Tara:D,ArtCodiceCassa:S,CodLayout:H,GGConservazione:I,FLTracciabilita:B,Etichetta1:S,Etichetta2:S,Etichetta3:S,Etichetta4:S,Etichetta5:S,Etichetta6:S,Etichetta7:S,Etichetta8:S,Etichetta9:S,Etichetta10:S,Origine:S,Categoria:S,Calibro:S,CodTasto:S"
    Private Const ColTestata = "IDOffertaTestata:I,Codice:S=OFF1,Descrizione:S=OFFERTA,CodStato:H,IDClusterPrezzi:I=1,IDPVAttivazione:S=1|7,DataInizio:T,DataFine:T,CodGGAttivazione:H=127,CodRaccoltaFid:S,CodCategoriaTessFid:S"
    Private Const ColDettaglio = "IDOffertaDettaglio:I,IDOffertaTestata:I,CodOffertaCassa:H,CodTipo:H,CodStato:H=1,CodTipoEntitaAnag:H=1,CodTipoValAtt:H,Descrizione:S=DETTAGLIO,DataInizio:T,DataFine:T,ValAttStep:D,ValAtt:D,ValAtt2:D,ValAtt3:D,ValAtt4:D,ValRicompensa:D,ValRicompensa2:D,ValRicompensa3:D,ValRicompensa4:D,SogliaSubtotale:D,SogliaAtt:D,PrezzoVend:D"

    ''' <summary>
    ''' Parses one spec item per column. For example, 'CodStato:H=1' splits on ':' and '=' into
    ''' CodStato, H, 1; 'IHDBTS'.IndexOf("H") = 1 picks Short, and the default becomes 1. Without
    ''' '=' the default is "" for String, 1/1/1900 for Date, and zero converted to the type
    ''' otherwise (False for Boolean). A letter outside IHDBTS gives index -1 and throws.
    ''' </summary>
    Private Function Tabella(ds As DataSet, Nome As String, Colonne As String) As DataTable
        Dim T = ds.Tables.Add(Nome)
        For Each C In Colonne.Split(","c)
            Dim P = C.Split(":"c, "="c)
            Dim Tipo = {GetType(Integer), GetType(Short), GetType(Decimal), GetType(Boolean), GetType(Date), GetType(String)}("IHDBTS".IndexOf(P(1)))
            T.Columns.Add(P(0), Tipo).DefaultValue = If(P.Length > 2, Convert.ChangeType(P(2), Tipo, Globalization.CultureInfo.InvariantCulture),
                If(Tipo Is GetType(String), "", If(Tipo Is GetType(Date), CObj(#1/1/1900#), Convert.ChangeType(0, Tipo))))
        Next
        Return T
    End Function

    ' Aggiunge una riga con i valori dati a coppie nome, valore.
    Friend Function Riga(T As DataTable, ParamArray Valori As Object()) As DataRow
        ' Valori alternates column name and value, so it needs an even count. Columns not named
        ' keep the defaults set by Tabella, and the row is added to T before it is returned.
        Dim R = T.NewRow()
        For i = 0 To Valori.Length - 1 Step 2
            R(CStr(Valori(i))) = Valori(i + 1)
        Next
        T.Rows.Add(R)
        Return R
    End Function

    ''' <summary>
    ''' Links parent and child on the pair IDOffertaDettaglio, IDArt. Relations.Add also creates a
    ''' unique constraint on the parent pair and a foreign key on the child, so each child row needs
    ''' a matching parent row.
    ''' </summary>
    Private Sub Relazione(ds As DataSet, Nome As String, Padre As String, Figlio As String)
        ds.Relations.Add(Nome, {ds.Tables(Padre).Columns("IDOffertaDettaglio"), ds.Tables(Padre).Columns("IDArt")},
                         {ds.Tables(Figlio).Columns("IDOffertaDettaglio"), ds.Tables(Figlio).Columns("IDArt")})
    End Sub

    ' Articolo 1 MELE (2.50, EAN 8001234567890), articolo 2 PANE (1.20, codice 200123 a peso su bilancia);
    ' in un DataSet di offerte gli articoli stanno sotto la riga IDDettaglio.
    Private Function Articoli(Optional IDDettaglio As Integer = 0, Optional Solo As Integer = 0) As DataSet
        ' Solo = 1 keeps only MELE and Solo = 2 only PANE; any other value, 0 by default, keeps
        ' both. Every row gets IDOffertaDettaglio = IDDettaglio, which is how Offerte hangs the
        ' articles under detail row 10.
        Dim ds As New DataSet
        Dim Art = Tabella(ds, "Articolo", ColArt), Cas = Tabella(ds, "Articolo_CodiciCassa", ColCassa)
        Dim Prz = Tabella(ds, "Articolo_PrezzoVendCluster", ColPrezzi), Bil = Tabella(ds, "Articolo_CodiciBilancia", ColBil)
        If Solo <> 2 Then
            Riga(Art, "IDArt", 1, "IDOffertaDettaglio", IDDettaglio, "Codice", "A1", "Descrizione", "MELE GOLDEN", "DescrBreve", "MELE")
            Riga(Cas, "IDArt", 1, "IDOffertaDettaglio", IDDettaglio, "IDArtCodCassa", 11, "Codice", "8001234567890")
            Riga(Prz, "IDArt", 1, "IDOffertaDettaglio", IDDettaglio, "PrezzoVendIvato", 2.5D, "PrezzoVendIvato2", 2.3D)
        End If
        If Solo <> 1 Then
            Riga(Art, "IDArt", 2, "IDOffertaDettaglio", IDDettaglio, "Codice", "A2", "Descrizione", "PANE", "CodTipoVendArt", Articolo_TipoVend.Peso, "AliquotaIVA", 10D, "CodAliquotaIVA", "10")
            Riga(Cas, "IDArt", 2, "IDOffertaDettaglio", IDDettaglio, "IDArtCodCassa", 21, "Codice", "200123", "CodTipo", ArtCodiceCassa_Tipo.CodiceRidotto)
            Riga(Prz, "IDArt", 2, "IDOffertaDettaglio", IDDettaglio, "PrezzoVendIvato", 1.2D)
            ' Only PANE has a scale row, priced 3.90 against its list price 1.20, with two label
            ' texts.
            Riga(Bil, "IDArt", 2, "IDOffertaDettaglio", IDDettaglio, "IDArtCodCassa", 21, "Codice", "123", "Descrizione", "PANE CASERECCIO", "Prezzo", 3.9D,
                 "Tara", 0.01D, "ArtCodiceCassa", "200123", "CodLayout", 2S, "GGConservazione", 3, "FLTracciabilita", True, "Etichetta1", "FARINA", "Etichetta2", "ACQUA;SALE")
        End If
        Relazione(ds, "Articoli_CodiciCassa", "Articolo", "Articolo_CodiciCassa")
        Relazione(ds, "Articoli_PrezziVendita", "Articolo", "Articolo_PrezzoVendCluster")
        Relazione(ds, "Articoli_CodiciBilancia", "Articolo", "Articolo_CodiciBilancia")
        Return ds
    End Function

    ''' <summary>
    ''' Articles for a variation export, outside any offer (IDOffertaDettaglio 0).
    ''' </summary>
    Friend Function VarArt() As DataSet
        Return Articoli()
    End Function

    ' Un'offerta (testata 1, riga 10, codice cassa 12, dal 1/12/2026 al 31/12/2026, lun+mer) sull'articolo IDArt.
    Friend Function Offerte(Stato As OffertaTestata_Stato, Tipo As OffertaDettaglio_Tipo, Optional Entita As OffertaDettaglio_CodTipoEntitaAnag = OffertaDettaglio_CodTipoEntitaAnag.Articolo,
                            Optional ValRicompensa As Decimal = 1.99D, Optional PrezzoVend As Decimal = 1.99D, Optional IDArt As Integer = 1) As DataSet
        ' IDArt is passed as Solo, so only that article sits under the offer: 1 is MELE, 2 is
        ' PANE.
        Dim ds = Articoli(10, IDArt)
        Dim Tes = Tabella(ds, "OffertaTestata", ColTestata), Det = Tabella(ds, "OffertaDettaglio", ColDettaglio)
        ' Only the start carries a time, 8:30, which the offer records print as minute and hour.
        Riga(Tes, "IDOffertaTestata", 1, "CodStato", Stato, "DataInizio", #12/1/2026 8:30:00 AM#, "DataFine", #12/31/2026#, "CodGGAttivazione", CShort(GiorniSettimana.Lun Or GiorniSettimana.Mer))
        Riga(Det, "IDOffertaDettaglio", 10, "IDOffertaTestata", 1, "CodOffertaCassa", 12S, "CodTipo", Tipo, "CodTipoEntitaAnag", Entita,
             "ValAtt", 2D, "ValRicompensa", ValRicompensa, "PrezzoVend", PrezzoVend)
        ds.Relations.Add("TestateOff_DettaglioOff", Tes.Columns("IDOffertaTestata"), Det.Columns("IDOffertaTestata"))
        ' False skips the constraints, so this relation only lets the detail row reach its
        ' articles, with no unique key required.
        ds.Relations.Add("TableRelName_DettaglioOff_Articoli", Det.Columns("IDOffertaDettaglio"), ds.Tables("Articolo").Columns("IDOffertaDettaglio"), False)
        Return ds
    End Function

    Friend Function Negozio() As PuntiVendita.PuntoVendita
        Dim PV As New PuntiVendita.PuntoVendita
        PV.SetDefault()
        ' ID 7 is the store named by the default IDPVAttivazione '1|7' of ColTestata.
        PV.ID = 7 : PV.Codice = "007" : PV.IDClusterPrezzi = 1
        Return PV
    End Function

    Friend Function NuovaCartella() As String
        Dim Dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Dir)
        Return Dir
    End Function

    ' Campi di un record separato da Sep (il separatore finale non fa un campo).
    Friend Function Campi(Riga As String, Optional Sep As Char = "!"c) As String()
        ' TrimEnd strips every trailing separator, so trailing empty fields vanish too: 'I!A!!'
        ' gives I, A, while 'I!!A!' gives I, an empty field, A.
        Return Riga.TrimEnd(Sep).Split(Sep)
    End Function

End Module

Public Class TillExportsTests

    <Fact>
    Public Sub DitronNetPos_ScriveArticoliEOfferte()
        Dim Dir = NuovaCartella()
        ' The offer covers MELE only, so PANE is written at list price with no offer code.
        Dim Art = VarArt(), Off = Offerte(OffertaTestata_Stato.DaImportare, OffertaDettaglio_Tipo.TipoPrima, OffertaDettaglio_CodTipoEntitaAnag.ArticoloNormale)
        Dim Export As New Ditron_NetPos With {.PuntoVendita = Negozio(), .VarArt = Art, .Offerte = Off, .PathExport = Dir}
        Export.ApplicaVarArt()

        ' The file names are read back from the exporter's properties after the run.
        Dim Righe = File.ReadAllLines(Export.VarArtFullFileName).Select(Function(R) Campi(R)).ToArray()
        ' L'articolo in offerta viene scritto al prezzo d'offerta ("*" davanti), poi solo l'altro articolo.
        Assert.Equal({"I", "8001234567890", "1", "*MELE".PadRight(20), "000000199", "04.00000000", "999999999", "0", "12"}, Righe(0).Take(9))
        Assert.Equal("1", Righe(0)(28)) ' un codice d'offerta per quantità
        ' PANE: 1.20 → 000000120, rate 10 → 10.00000000, and 0 in the offer code field.
        Assert.Equal({"200123", "PANE".PadRight(20), "000000120", "10.00000000", "0"}, {Righe(1)(1), Righe(1)(3), Righe(1)(4), Righe(1)(5), Righe(1)(8)})
        Assert.Equal(2, Righe.Length)
        Dim O = Campi(File.ReadAllLines(Export.OfferteFullFileName).Single())
        ' Inizio e fine come mm!HH!dd!MM!yy, giorni lun (1) + mer (4), tipo 11 con ricompensa in centesimi.
        Assert.Equal({"I", "12", "1", "Offerta", "30", "08", "01", "12", "26", "00", "00", "31", "12", "26", "5"}, O.Take(15))
        ' From field 28: type 11, an empty field, 1 and the reward 1.99 in cents.
        Assert.Equal({"11", "", "1", "000000199"}, O.Skip(28).Take(4))
        ' Stati riscritti nelle righe passate.
        Assert.Equal(CShort(OffertaTestata_Stato.InCorso), Off.Tables("OffertaTestata").Rows(0)("CodStato"))
        Assert.Equal(CShort(Articolo_CodStato.Cancellazione), Art.Tables("Articolo").Rows(1)("CodStato"))
        ' Un codice raccolta a prezzo negativo diventa un'offerta in valuta: la ricompensa è il prezzo in centesimi.
        Art = VarArt()
        ' This adds a third cash code for PANE with type RaccoltaFid, price -0.50 and cash offer
        ' 13; the sign is dropped in 000000050.
        Riga(Art.Tables("Articolo_CodiciCassa"), "IDArt", 2, "IDArtCodCassa", 22, "Codice", "990001", "CodTipo", ArtCodiceCassa_Tipo.RaccoltaFid, "Prezzo", -0.5D, "CodOffertaCassa", 13S, "CodRaccoltaFid", "4")
        Export = New Ditron_NetPos With {.PuntoVendita = Negozio(), .VarArt = Art, .Offerte = Offerte(OffertaTestata_Stato.DaImportare, OffertaDettaglio_Tipo.TipoPrima), .PathExport = Dir}
        Export.ApplicaVarArt()
        Assert.Equal({"", "", "1", "000000050"}, File.ReadAllLines(Export.OfferteFullFileName).Select(Function(R) Campi(R)).Single(Function(C) C(1) = "13").Skip(28).Take(4))
        Directory.Delete(Dir, True)
    End Sub

    ' Offerta a prezzo fisso 3.49 sul PANE (codice bilancia 123, banco 1) negli stati che ogni bilancia trasmette.
    Private Shared Function OffertaBilancia(Stato As OffertaTestata_Stato) As DataSet
        ' Skipped arguments keep their defaults (entity Articolo, PrezzoVend 1.99); ValRicompensa
        ' is 3.49, and IDArt 2 puts only PANE under the offer.
        Return Offerte(Stato, OffertaDettaglio_Tipo.Taglio_prezzo, , 3.49D, , 2)
    End Function

    <Fact>
    Public Sub MettlerWinShop_ScriveIRecordPLU()
        Dim Dir = NuovaCartella(), Art = VarArt()
        ' The scale exporters take the article and offer datasets in their constructor rather than
        ' through properties.
        Dim M As New Mettler_WinShop(Art, OffertaBilancia(OffertaTestata_Stato.Attiva), 1)
        M.SetPathExport(Dir) : M.ApplicaVarArticolo()
        Dim R = File.ReadAllLines(Path.Combine(Dir, Mettler_WinShop.VarArtFileName))
        ' Chiave banco(4) + codice(6) + tipo record; il 02 porta codice cassa, tara e prezzo d'offerta in centesimi.
        Assert.Equal({"01", "02", "05", "06", "11", "12"}, R.Select(Function(X) X.Substring(10, 2)))
        Assert.StartsWith("000100012301" & "PANE CASERECCIO".PadRight(100) & "0001" & "000F", R(0))
        ' The cash code is right-aligned in 13 characters, and the offer price 3.49 appears as
        ' 0000349.
        Assert.StartsWith("000100012302" & "200123".PadLeft(13) & "00+0000349+", R(1))
        Assert.Equal("000100012311FARINA", R(4).TrimEnd())
        Assert.Equal(CStr(CInt(Articolo_CodStato.DaEliminare)), CStr(Art.Tables("Articolo").Rows(1)("CodStato")))
        ' Prezzo 0 (né in bilancia né a listino, nessuna offerta): "+" come gli altri campi a zero.
        Art = VarArt() : Art.Tables("Articolo_CodiciBilancia").Rows(0)("Prezzo") = 0D : Art.Tables("Articolo_PrezzoVendCluster").Rows(1)("PrezzoVendIvato") = 0D
        M = New Mettler_WinShop(Art, OffertaBilancia(OffertaTestata_Stato.Creato), 1)
        M.SetPathExport(Dir) : M.ApplicaVarArticolo()
        Assert.StartsWith("000100012302" & "200123".PadLeft(13) & "00+0000000+", File.ReadAllLines(Path.Combine(Dir, Mettler_WinShop.VarArtFileName))(7))
        Art.Tables("Articolo_CodiciBilancia").Rows(0)("CodTipo") = ArtCodiceBilancia_Tipo.Fisso
        M = New Mettler_WinShop(Art, OffertaBilancia(OffertaTestata_Stato.Creato), 1)
        M.SetPathExport(Dir) : M.ApplicaVarArticolo()
        ' With the scale code of type Fisso, the last 01 record is 128 characters long.
        Assert.Equal(128, File.ReadAllLines(Path.Combine(Dir, Mettler_WinShop.VarArtFileName)).Last(Function(X) X.Substring(10, 2) = "01").Length)
        Directory.Delete(Dir, True)
    End Sub

    <Fact>
    Public Sub Omega_ScriveManBil()
        Dim Dir = NuovaCartella()
        Dim O As New Omega(VarArt(), OffertaBilancia(OffertaTestata_Stato.InPromozione), 1)
        O.SetPathExport(Dir) : O.ApplicaVarArticolo()
        ' The export writes exactly one line, for PANE.
        Dim R = File.ReadAllLines(Path.Combine(Dir, Omega.VarArtFileName)).Single()
        ' Banco + codice, IVA, tipo, prezzo in centesimi, tara; etichette di 50 caratteri chiuse da GS; codice cassa a 12.
        Assert.StartsWith("1123" & "0000" & "10" & "00" & "0" & "0" & "000349" & "0000" & "~0", R)
        ' Chr(29) is the ASCII group separator that closes each 50-character label.
        Assert.Contains("FARINA".PadRight(50) & Chr(29) & "ACQUA;SALE".PadRight(50) & Chr(29), R)
        Assert.Contains("|06650000000200123" & Space(49) & "1", R)
        Directory.Delete(Dir, True)
    End Sub

    <Fact>
    Public Sub BizerbaWinSWGX_ScriveVarpEVate()
        Dim Dir = NuovaCartella()
        Dim B As New Bizerba_WinSWGX(VarArt(), OffertaBilancia(OffertaTestata_Stato.InVigore), 1)
        B.SetPathExport(Dir) : B.ApplicaVarArticolo()
        Dim P = File.ReadAllLines(Path.Combine(Dir, Bizerba_WinSWGX.VarpFileName)).Single()
        ' After bank and code come the offer price 000349 and the cash code padded with zeros on
        ' the right to 11 digits.
        Assert.StartsWith("001123" & "0001" & "000349" & "20012300000" & "11" & "51" & "PANE", P)
        ' The record ends with today's date, so the expected text is built from Now.
        Assert.EndsWith("H" & Now.ToString("ddMMyy") & "A", P)
        Dim V = File.ReadAllLines(Path.Combine(Dir, Bizerba_WinSWGX.VateFileName)).Single()
        ' Each label is padded to 50 characters and followed by 3.
        Assert.StartsWith("0011235" & "FARINA".PadRight(50) & "3" & "ACQUA;SALE".PadRight(50) & "3", V)
        Directory.Delete(Dir, True)
    End Sub

    <Fact>
    Public Sub LibroIngredientiDSG_ScriveRepartiPLUEIngredienti()
        Dim Dir = NuovaCartella()
        Dim L As New LibroIngredientiDSG(VarArt()) With {.CodDitta = 5}
        L.SetPathExport(Dir) : L.Execute()
        ' CodDitta 5 prints as 0005 in every record. The PLU carries the cash code extended to 13
        ' digits. The ingredients join the labels with a comma, and the semicolon inside
        ' ACQUA;SALE becomes a space.
        Assert.Equal({"I;REP;0005;1;BANCO", "I;FAM;0005;01;BANCO;1", "I;PLU;0005;1;1;01;123;A2;2001230000000;PANE CASERECCIO",
                      "I;ING;0005;1;1;01;123;FARINA,ACQUA SALE;2;1;0;"}, File.ReadAllLines(Path.Combine(Dir, LibroIngredientiDSG.VarArtFileName)))
        Directory.Delete(Dir, True)
    End Sub

    <Fact>
    Public Sub BelteNix_ScriveArticoliEOfferte()
        Dim Dir = NuovaCartella()
        ' The ImportoFisso offer starts in state Inserita; the check at the end expects Storno.
        Dim Off = Offerte(OffertaTestata_Stato.Inserita, OffertaDettaglio_Tipo.ImportoFisso)
        Dim B As New BelteNix With {.PuntoVendita = Negozio(), .VarArt = VarArt(), .Offerte = Off, .PathExport = Dir}
        B.ApplicaVarArt()
        Dim A = File.ReadAllLines(Path.Combine(Dir, BelteNix.VarArtFileName)).Select(Function(R) Campi(R)).ToArray()
        ' Solo l'offerta Documentale passa un prezzo: l'articolo resta a listino, legato all'offerta 12.
        Assert.Equal({"I", "8001234567890", "1", "MELE".PadRight(20), "000000250", "04.00000000", "999999999", "0", "12"}, A(0).Take(9))
        Assert.Equal({"200123", "000000120"}, {A(1)(1), A(1)(4)})
        Assert.Equal(A(1).Length, A(0).Length) ' il tipo vendita ha il suo campo anche per l'articolo a pezzo
        Dim O = Campi(File.ReadAllLines(Path.Combine(Dir, BelteNix.OfferteFileName)).Single())
        Assert.Equal({"I", "12", "1", "Offerta", "30", "08", "01", "12", "26", "00", "00", "31", "12", "26", "5"}, O.Take(15))
        Assert.Equal({"11", "", "1", "000000199"}, O.Skip(28).Take(4))
        Assert.Equal(CShort(OffertaTestata_Stato.Storno), Off.Tables("OffertaTestata").Rows(0)("CodStato"))
        Directory.Delete(Dir, True)
    End Sub

    <Fact>
    Public Sub WincorUgalaxy_ScriveManextEFidoff()
        Dim Dir = NuovaCartella(), Art = VarArt()
        ' A value discount of 0.50 on the Articoli entity, covering MELE only.
        Dim Off = Offerte(OffertaTestata_Stato.Nuova, OffertaDettaglio_Tipo.SconoValore, OffertaDettaglio_CodTipoEntitaAnag.Articoli, 0.5D)
        Dim W As New Wincor_Ugalaxy With {.PuntoVendita = Negozio(), .VarArt = Art, .Offerte = Off, .PathExport = Dir}
        W.ApplicaVarArt()
        ' One line per article.
        Dim A = File.ReadAllLines(Path.Combine(Dir, Wincor_Ugalaxy.VarArtFileName))
        Assert.Equal(2, A.Length)
        ' The EAN appears twice, zero-padded to 20, followed by the description on 40, the short
        ' description on 21, department 003 and the offer price 1.99 in cents on 8 digits.
        Assert.Contains("A 00000008001234567890" & Space(20) & "00000008001234567890" & Space(7) & "MELE GOLDEN".PadRight(40) & "MELE".PadRight(21) & "003" &
                        Space(16) & "4" & Space(13) & "00000199", A(0))
        ' Cancellazione, testata e riga dell'offerta: date, giorni lunedì e mercoledì, sconto a valore in centesimi.
        Dim O = File.ReadAllLines(Path.Combine(Dir, Wincor_Ugalaxy.OfferteFileName))
        ' Record kinds are told apart by their first five characters.
        Assert.Equal({"INZDI", "TININ", "INZIN"}, O.Select(Function(R) R.Substring(0, 5)))
        ' Start and end dates as ddMMyyyy, then 0000 and 2400, then the day pattern.
        Assert.Contains("01122026" & "31122026" & "0000" & "2400" & "1010000", O(0))
        Assert.StartsWith("TININOFF1       OFFERTA", O(1))
        Assert.StartsWith("INZIN" & Space(10) & "ART" & "00000008001234567890" & "OFF1", O(2))
        ' The 0.50 discount appears in cents on 8 digits as 00000050.
        Assert.Contains("1010000" & "BQ" & "00000002" & "99999999" & "00000000" & "00000050", O(2))
        Assert.Equal(CShort(OffertaTestata_Stato.Variata), Off.Tables("OffertaTestata").Rows(0)("CodStato"))
        Assert.Equal(CShort(Articolo_CodStato.DaEscludereDaVarianti), Art.Tables("Articolo").Rows(1)("CodStato"))
        ' Sconto percentuale in centesimi: 12.5 % va come 1250.
        W.Offerte = Offerte(OffertaTestata_Stato.Nuova, OffertaDettaglio_Tipo.SconPerc, OffertaDettaglio_CodTipoEntitaAnag.Articoli, 12.5D)
        W.ApplicaVarArt()
        Assert.Contains("LQ" & "00000000" & "99999999" & "00000001" & "00001250", File.ReadAllLines(Path.Combine(Dir, Wincor_Ugalaxy.OfferteFileName)).Last())
        ' Sconto a valore sulla somma: 1.50 in centesimi come lo sconto a valore.
        W.Offerte = Offerte(OffertaTestata_Stato.Nuova, OffertaDettaglio_Tipo.SommaValore, OffertaDettaglio_CodTipoEntitaAnag.Articoli, 1.5D)
        W.ApplicaVarArt()
        Assert.Contains("SQ" & "00000002" & "99999999" & "00000000" & "00000150", File.ReadAllLines(Path.Combine(Dir, Wincor_Ugalaxy.OfferteFileName)).Last())
        Directory.Delete(Dir, True)
    End Sub

    <Fact>
    Public Sub TeldarioProfimax_ScriveEtichette()
        ' This exporter is given no export path; its file is found under Agg/Etichette in the base
        ' directory, read, and the folder removed.
        Dim Dir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Agg", "Etichette")
        Dim T As New TeldarioProfimax(VarArt(), Offerte(OffertaTestata_Stato.Attiva, OffertaDettaglio_Tipo.Taglio_prezzo), 7, 1)
        T.ApplicaVarArticolo()
        Dim R = File.ReadAllLines(Directory.GetFiles(Dir, "Import_*.txt").Single()).Select(Function(X) X.Split(";"c)).ToArray()
        Directory.Delete(Dir, True)
        ' 53 campi; prezzi it-IT, date dd-MM-yyyy; la riga in offerta è marcata 1, la bilancia dà codice e modello.
        Assert.Equal({53, 53}, R.Select(Function(X) X.Length))
        ' Field 16 is today's date and fields 17 and 18 the offer dates. Field 22 holds the offer
        ' price 1,99, field 24 the list price 2,50, and field 33 the offer flag.
        Assert.Equal({"A1", "8001234567890", "MELE GOLDEN", "FRUTTA", Now.ToString("dd-MM-yyyy"), "01-12-2026", "31-12-2026", "1,99", "2,50", "1"},
                     {0, 1, 3, 13, 16, 17, 18, 22, 24, 33}.Select(Function(i) R(0)(i)))
        ' The offer dataset holds only MELE, so PANE shows its list price and flag 0; fields 43
        ' and 46 come from its scale data.
        Assert.Equal({"A2", "200123", "1,20", "0", "123", "Q"}, {0, 1, 22, 33, 43, 46}.Select(Function(i) R(1)(i)))
    End Sub

End Class
