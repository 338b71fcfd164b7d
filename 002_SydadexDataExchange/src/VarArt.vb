' Builds ADO.NET DataSets of article master data, lookup tables, offers and coupons from SQL
' Server for a data exchange, and afterwards writes state changes back or deletes rows whose
' stored state marks them as deleted. Each public method opens the component classes it needs
' inside a Using block with the shared connection parameters. It fetches one DataTable per
' component, renames it, adds it to a new DataSet and links the tables with named DataRelations.
' The relation-name constants tie builders to consumers: ResetCodStatoVarArt walks a dataset
' shaped like GetDSVarArt's output through those names, and ResetStatoOfferta does the same with
' the datasets of GetDSOffApplicare and GetDSCouponApplicare. Filters are assembled as SQL text
' from state codes that are always reduced to plain digits first.
Imports Sydadex.Base, Sydadex.Base.Enumerati
Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared
Imports Sydadex.Anag
Imports Sydadex.Anag.Articoli
Imports Sydadex.Offerte


''' <summary>
''' An instance holds only the connection parameters. Every method creates and disposes its own
''' components, so the methods can be called in any order on one instance. The exception is the
''' reset methods, which need datasets built by the matching Get methods.
''' </summary>
Public Class VarArt
    Implements IDisposable

    ''' <summary>
    ''' Connection parameters handed unchanged to every component constructor; assigned once in the
    ''' constructor and never replaced.
    ''' </summary>
    Private ReadOnly _DBParams As MSSqlServer.DBParams

#Region "Funzioni base"

    ''' <summary>
    ''' Relation names are used both when the DataSets are built and when child rows are read back
    ''' with GetChildRows, so a builder and its consumer must share the same constant. A name only
    ''' has to be unique within one DataSet. That is why the same constant, such as the cash-code
    ''' one, is reused in GetDSVarArtSchema, GetDSVarArt and GetDSOffApplicare with different key
    ''' columns.
    ''' </summary>
    Public Const TableRelName_Articoli_CodiciCassa As String = "Articoli_CodiciCassa"
    Public Const TableRelName_Articoli_CodiciBilancia As String = "Articoli_CodiciBilancia"
    Public Const TableRelName_Articoli_PrezziVendita As String = "Articoli_PrezziVendita"
    Public Const TableRelName_Articoli_DiBaVend As String = "Articoli_DiBaVend"
    Public Const TableRelName_Articoli_ImgEComm As String = "Articoli_ImgEComm"
    ''' <summary>
    ''' Read back by ResetStatoOfferta to reach the detail rows of each offer header, so the builder
    ''' and the reader always agree on the name.
    ''' </summary>
    Public Const TableRelName_TestateOff_DettaglioOff As String = "TestateOff_DettaglioOff"
    Public Const TableRelName_Articoli_ArticoliFornitori As String = "Articoli_ArticoliFornitori"
    Public Const TableRelName_Articoli_ArticoliFornitoriPV As String = "Articoli_ArticoliFornitoriPV"
    Public Const TableRelName_ArtForn_ArtFornPrzListino As String = "ArtForn_ArtFornPrzListino"
    Public Const TableRelName_DettaglioOff_Articoli As String = "TableRelName_DettaglioOff_Articoli"
    Public Const TableRelName_Articolo_ArtPVHoReCa As String = "Articolo_ArtPVHoreCa"
    Public Const TableRelName_ArtPVHoReCa_ArtPVHoReCaArtComposto As String = "Articolo_ArtPVHoReCaArtComposto"
    Public Const TableRelName_Coupon_CouponMsgScontrino As String = "Coupon_CouponMsgScontrino"
    Public Const TableRelName_Coupon_CouponSoglieSpesa As String = "Coupon_CouponSoglieSpesa"
    Public Const TableRelName_Coupon_CouponValoriBeneficio As String = "Coupon_CouponValoriBeneficioconst"
    Public Const TableRelName_Coupon_CouponArts As String = "Coupon_CouponArts"
    Public Const TableRelName_Coupon_CouponArts_CodArtCassa As String = "Coupon_CouponArts_CodArtCassa"
    Public Const TableRelName_Coupon_CouponRepsCassa As String = "Coupon_CouponRepsCassa"
    Public Const TableRelName_Coupon_CouponCatTessFid As String = "Coupon_CouponCatTessFid"

#End Region


#Region "Varie"

    ''' <summary>
    ''' The only lookup with no state filter: every price-cluster row is returned, sorted by Codice,
    ''' whether or not any article references it.
    ''' </summary>
    Private Function GetAnagArtSecondarie_ClusterPrezzi() As DataTable
        Dim DT As DataTable

        Using Anag As New ClusterPrezzi(Me._DBParams)
            DT = Anag.ItemList(Nothing, Nothing, "Codice")
            ' Table names are how consumers find tables in the DataSet, and DataSet.Tables.Add
            ' throws DuplicateNameException when two tables share one. For that reason each lookup
            ' below sets a name no other lookup uses.
            DT.TableName = "ClusterPrezzi"
        End Using
        GetAnagArtSecondarie_ClusterPrezzi = DT
    End Function

    ''' <summary>
    ''' Returns only the cash departments referenced by at least one article whose state is in
    ''' CodiciStatoArt, ordered by Codice. The codes are joined into the SQL text unquoted, so they
    ''' must be numeric strings and the array must hold at least one element: an empty array yields
    ''' "IN ()", which SQL Server rejects.
    ''' </summary>
    Private Function GetAnagArtSecondarie_RepartiCassa(CodiciStatoArt() As String) As DataTable
        Dim DT As DataTable
        Dim wc As String

        Using Anag As New RepartiCassa(Me._DBParams)
            ' With CodiciStatoArt = {"1","4"} the condition reads "<department ID column> IN
            ' (SELECT DISTINCT <same column> FROM <article table> WHERE <CodStato column> IN
            ' (1,4))". The sibling lookups below build the same shape on their own ID column.
            wc = $"{ConstTableFields.IDRepartoCassa} IN " &
                 $"(SELECT DISTINCT {ConstTableFields.IDRepartoCassa} FROM {ConstTableNames.Articolo} " &
                  "WHERE " & $"{ConstTableFields.CodStato} IN ({String.Join(",", CodiciStatoArt)}))"
            DT = Anag.ItemList(WhereCondition:=wc, FieldOrderBy:="Codice")
            DT.TableName = "RepartiCassa"
        End Using
        GetAnagArtSecondarie_RepartiCassa = DT
    End Function

    ''' <summary>
    ''' Same subquery pattern on the article-group ID column; note the resulting table is named
    ''' "GruppoArticoli", which consumers must use.
    ''' </summary>
    Private Function GetAnagArtSecondarie_GruppiArticolo(CodiciStatoArt() As String) As DataTable
        Dim DT As DataTable
        Dim wc As String

        Using Anag As New GruppiArticoli(Me._DBParams)
            wc = $"{ConstTableFields.IDGruppoArt} IN (SELECT DISTINCT {ConstTableFields.IDGruppoArt} " &
                 $"FROM {ConstTableNames.Articolo} WHERE " &
                 $"{ConstTableFields.CodStato} IN ({String.Join(",", CodiciStatoArt)}))"
            DT = Anag.ItemList(WhereCondition:=wc, FieldOrderBy:="Codice")
            DT.TableName = "GruppoArticoli"
        End Using
        GetAnagArtSecondarie_GruppiArticolo = DT
    End Function

    ''' <summary>
    ''' Origins referenced by articles in the given states, sorted by Codice; the origin ID must
    ''' exist as a column of the article table for the subquery to run.
    ''' </summary>
    Private Function GetAnagArtSecondarie_Provenienze(CodiciStatoArt() As String) As DataTable
        Dim DT As DataTable
        Dim wc As String

        Using Anag As New Provenienze(Me._DBParams)
            wc = $"{ConstTableFields.IDProvenienza} IN " &
                 $"(SELECT DISTINCT {ConstTableFields.IDProvenienza} " &
                  "FROM " & $"{ConstTableNames.Articolo} " &
                  "WHERE " & $"{ConstTableFields.CodStato} IN ({String.Join(",", CodiciStatoArt)}))"
            DT = Anag.ItemList(WhereCondition:=wc, FieldOrderBy:="Codice")
            DT.TableName = "Provenienza"
        End Using
        GetAnagArtSecondarie_Provenienze = DT
    End Function

    ''' <summary>
    ''' Compositions referenced by articles in the given states, sorted by Codice, with the same
    ''' empty-array precondition as the other lookups.
    ''' </summary>
    Private Function GetAnagArtSecondarie_Composizioni(CodiciStatoArt() As String) As DataTable
        Dim DT As DataTable
        Dim wc As String

        Using Anag As New Composizioni(Me._DBParams)
            wc = $"{ConstTableFields.IDComposizione} IN " &
                 $"(SELECT DISTINCT {ConstTableFields.IDComposizione} " &
                  "FROM " & $"{ConstTableNames.Articolo} " &
                  "WHERE " & $"{ConstTableFields.CodStato} IN ({String.Join(",", CodiciStatoArt)}))"
            DT = Anag.ItemList(WhereCondition:=wc, FieldOrderBy:="Codice")
            DT.TableName = "Composizione"
        End Using
        GetAnagArtSecondarie_Composizioni = DT
    End Function

    ''' <summary>
    ''' Categories referenced by articles in the given states, sorted by Codice.
    ''' </summary>
    Private Function GetAnagArtSecondarie_Categorie(CodiciStatoArt() As String) As DataTable
        Dim DT As DataTable
        Dim wc As String

        Using Anag As New Categorie(Me._DBParams)
            wc = $"{ConstTableFields.IDCategoria} IN " &
                 $"(SELECT DISTINCT {ConstTableFields.IDCategoria} FROM {ConstTableNames.Articolo} " &
                  "WHERE " & $"{ConstTableFields.CodStato} IN ({String.Join(",", CodiciStatoArt)}))"
            DT = Anag.ItemList(WhereCondition:=wc, FieldOrderBy:="Codice")
            DT.TableName = "Categoria"
        End Using
        GetAnagArtSecondarie_Categorie = DT
    End Function

    ''' <summary>
    ''' Classes are sorted by category code first, then by their own code, so rows of the same
    ''' category come out together.
    ''' </summary>
    Private Function GetAnagArtSecondarie_Classi(CodiciStatoArt() As String) As DataTable
        Dim DT As DataTable
        Dim wc As String

        Using Anag As New Classi(Me._DBParams)
            wc = $"{ConstTableFields.IDClasse} IN " &
                 $"(SELECT DISTINCT {ConstTableFields.IDClasse} FROM {ConstTableNames.Articolo} " &
                  "WHERE " & $"{ConstTableFields.CodStato} IN ({String.Join(",", CodiciStatoArt)}))"
            DT = Anag.ItemList(WhereCondition:=wc,
                               FieldOrderBy:=$"{ConstTableFields.CodCategoria}, {ConstTableFields.Codice}")
            DT.TableName = "Classe"
        End Using
        GetAnagArtSecondarie_Classi = DT
    End Function

    ''' <summary>
    ''' Sub-classes referenced by articles in the given states, sorted on three levels.
    ''' </summary>
    Private Function GetAnagArtSecondarie_SottoClassi(CodiciStatoArt() As String) As DataTable
        Dim DT As DataTable
        Dim wc As String
        Dim FieldOrderBy() As String

        Using Anag As New SottoClassi(Me._DBParams)
            wc = $"{ConstTableFields.IDSottoClasse} IN " &
                 $"(SELECT DISTINCT {ConstTableFields.IDSottoClasse} FROM {ConstTableNames.Articolo} " &
                  "WHERE " & $"{ConstTableFields.CodStato} IN ({String.Join(",", CodiciStatoArt)}))"
            ' The array order is the sort priority; String.Join turns it into one ORDER BY list
            ' such as "<category code>,<class code>,<code>".
            FieldOrderBy = {ConstTableFields.CodCategoria,
                            ConstTableFields.CodClasse,
                            ConstTableFields.Codice}
            DT = Anag.ItemList(
                WhereCondition:=wc,
                FieldOrderBy:=String.Join(",", FieldOrderBy)
                )
            DT.TableName = "SottoClasse"
        End Using
        GetAnagArtSecondarie_SottoClassi = DT
    End Function

    ''' <summary>
    ''' Producers referenced by articles in the given states, sorted by Codice.
    ''' </summary>
    Private Function GetAnagArtSecondarie_Produttori(CodiciStatoArt() As String) As DataTable
        Dim DT As DataTable
        Dim wc As String

        Using Anag As New Produttori(Me._DBParams)
            wc = $"{ConstTableFields.IDProduttore} IN " &
                 $"(SELECT DISTINCT {ConstTableFields.IDProduttore} FROM {ConstTableNames.Articolo} " &
                  "WHERE " & $"{ConstTableFields.CodStato} IN ({String.Join(",", CodiciStatoArt)}))"
            DT = Anag.ItemList(WhereCondition:=wc, FieldOrderBy:="Codice")
            DT.TableName = "Produttore"
        End Using
        GetAnagArtSecondarie_Produttori = DT
    End Function

    ''' <summary>
    ''' Label layouts referenced by articles in the given states; the table is named
    ''' "Etichetta_Layout".
    ''' </summary>
    Private Function GetAnagArtSecondarie_LayoutEtichette(CodiciStatoArt() As String) As DataTable
        Dim DT As DataTable
        Dim wc As String

        Using Anag As New LayoutEtichette(Me._DBParams)
            wc = $"{ConstTableFields.IDLayoutEtichetta} IN " &
                $"(SELECT DISTINCT {ConstTableFields.IDLayoutEtichetta} FROM {ConstTableNames.Articolo} " &
                 "WHERE " & $"{ConstTableFields.CodStato} IN ({String.Join(",", CodiciStatoArt)}))"
            DT = Anag.ItemList(WhereCondition:=wc, FieldOrderBy:="Codice")
            DT.TableName = "Etichetta_Layout"
        End Using
        GetAnagArtSecondarie_LayoutEtichette = DT
    End Function

    ''' <summary>
    ''' Unlike the other lookups, the supplier subquery reads viewFornitore_Articoli and filters on
    ''' its CodStatoArt column, so a supplier is included when it is linked there to at least one
    ''' article in the given states. No sort column is passed, so row order is left to ItemList.
    ''' </summary>
    Private Function GetAnagArtSecondarie_Fornitori(CodiciStatoArt() As String) As DataTable
        Dim DT As DataTable
        Dim wc As String

        Using Anag As New Fornitori(Me._DBParams)
            wc = $"{ConstTableFields.IDFornitore} IN " &
                 $"(SELECT DISTINCT {ConstTableFields.IDFornitore} FROM viewFornitore_Articoli " &
                  "WHERE " & $"CodStatoArt IN ({String.Join(",", CodiciStatoArt)}))"
            DT = Anag.ItemList(WhereCondition:=wc)
            DT.TableName = "Fornitore"
        End Using
        GetAnagArtSecondarie_Fornitori = DT
    End Function

#End Region


#Region "HoReCa"

    ''' <summary>
    ''' An article-store row can reference two preparation centres, one in each of two columns, so
    ''' the subquery unions both. A centre used only in the second column is still returned.
    ''' Duplicates from UNION ALL are harmless inside IN, and a NULL in the list does not stop the
    ''' other IDs from matching.
    ''' </summary>
    Private Function GetAnagArtSecondarie_HoReCaCentriPreparazione(CodiciStatoArt() As String) As DataTable
        Dim DT As DataTable
        Dim wc As String

        Using Anag As New HoReCaCentriPrep(Me._DBParams)
            ' Placeholders: {0} and {1} are the first centre column (outer and inner), {2} the
            ' second centre column, {3} the HoReCa article-store view, {4} its article-state
            ' column and {5} the joined codes. With codes {"1","4"}, {5} becomes "1,4" in both
            ' branches of the union.
            wc = "{0} IN (SELECT DISTINCT {1} FROM {3} WHERE {4} IN ({5}) " &
                 "UNION ALL SELECT DISTINCT {2} FROM {3} WHERE {4} IN ({5}))"
            wc = String.Format(wc,
                               ConstTableFields.IDHoReCaCentroPrep, ConstTableFields.IDHoReCaCentroPrep, ConstTableFields.IDHoReCaCentroPrep2,
                               ConstTableNames.ViewArticolo_PuntoVendita_HoReCa, ConstTableFields.CodStatoArt, String.Join(",", CodiciStatoArt))
            DT = Anag.ItemList(WhereCondition:=wc, FieldOrderBy:="Codice")
            DT.TableName = "HoReCa_CentroPreparazione"
        End Using
        GetAnagArtSecondarie_HoReCaCentriPreparazione = DT
    End Function

    ''' <summary>
    ''' HoReCa departments referenced in the article-store view by articles in the given states,
    ''' sorted by Codice.
    ''' </summary>
    Private Function GetAnagArtSecondarie_HoReCaReparti(CodiciStatoArt() As String) As DataTable
        Dim DT As DataTable
        Dim wc As String

        Using Anag As New HoReCaReparti(Me._DBParams)
            ' {0} fills both the outer column and the subquery column, so the department ID must
            ' carry the same name in the department table and in the view.
            wc = "{0} IN (SELECT DISTINCT {0} FROM {1} WHERE {2} IN ({3}))"
            wc = String.Format(wc,
                               ConstTableFields.IDHoReCaReparto,
                               ConstTableNames.ViewArticolo_PuntoVendita_HoReCa,
                               ConstTableFields.CodStatoArt,
                               String.Join(",", CodiciStatoArt))
            DT = Anag.ItemList(WhereCondition:=wc, FieldOrderBy:="Codice")
            DT.TableName = "HoReCa_Reparto"
        End Using
        GetAnagArtSecondarie_HoReCaReparti = DT
    End Function

#End Region


#Region "Metodi pubblici"

    ''' <summary>
    ''' Dataset I/O e SBAr per importazione e masterizzazione
    ''' </summary>
    ''' <param name="CodStato">Stato articolo</param>
    ''' <returns></returns>
    Public Function GetDSAnagArtSecondarie(Optional CodStato() As String = Nothing) As DataSet
        ' Returns a DataSet of thirteen standalone lookup tables with no relations between them.
        ' Each table, except the price clusters, is limited to entries referenced by articles in
        ' the requested states. Passing Nothing selects the Attivo, Disattivato and Cancellato
        ' states.
        Dim DS As DataSet

        Log.WriteLog(Log.LevelType.DebugInfos, , "Inizio Metodo 'GetDSAnagArtSecondarie'")
        ' Only Nothing triggers the default; an empty array passes through unchanged and reaches
        ' the IN lists empty.
        If CodStato Is Nothing Then
            CodStato = {CType(Articolo_CodStato.Attivo, Integer).ToString("D"),
                        CType(Articolo_CodStato.Disattivato, Integer).ToString("D"),
                        CType(Articolo_CodStato.Cancellato, Integer).ToString("D")}
        End If
        ' Each code is converted with CLng and written back as plain digits, so "04" becomes "4"
        ' and a non-numeric string throws before any query runs. The converted array is what every
        ' helper joins into its SQL.
        CodStato = Array.ConvertAll(CodStato, Function(Codice) CLng(Codice).ToString())
        DS = New DataSet
        ' Tables are added in this order, but nothing depends on it because no relations join
        ' them; building the DataSet takes thirteen separate ItemList calls, one per component.
        DS.Tables.Add(GetAnagArtSecondarie_ClusterPrezzi())
        DS.Tables.Add(GetAnagArtSecondarie_RepartiCassa(CodStato))
        DS.Tables.Add(GetAnagArtSecondarie_GruppiArticolo(CodStato))
        DS.Tables.Add(GetAnagArtSecondarie_Provenienze(CodStato))
        DS.Tables.Add(GetAnagArtSecondarie_Composizioni(CodStato))
        DS.Tables.Add(GetAnagArtSecondarie_HoReCaCentriPreparazione(CodStato))
        DS.Tables.Add(GetAnagArtSecondarie_HoReCaReparti(CodStato))
        DS.Tables.Add(GetAnagArtSecondarie_Categorie(CodStato))
        DS.Tables.Add(GetAnagArtSecondarie_Classi(CodStato))
        DS.Tables.Add(GetAnagArtSecondarie_SottoClassi(CodStato))
        DS.Tables.Add(GetAnagArtSecondarie_Produttori(CodStato))
        DS.Tables.Add(GetAnagArtSecondarie_LayoutEtichette(CodStato))
        DS.Tables.Add(GetAnagArtSecondarie_Fornitori(CodStato))
        Log.WriteLog(Log.LevelType.DebugInfos, , "Fine Metodo 'GetDSAnagArtSecondarie'")

        Return DS
    End Function

    ''' <summary>
    ''' Recupera struttura del DataSet delle variazioni articolo dal DB
    ''' </summary>
    ''' <returns></returns>
    Public Function GetDSVarArtSchema() As DataSet
        ' Builds the same table names and relations as GetDSVarArt called with
        ' AcqInfoFlussiCentralizzazione = True, minus the sales-BOM and HoReCa tables. Each table
        ' is taken from ItemListSchema instead of ItemList. Because the names match, data read in
        ' either shape can be matched table by table and relation by relation.
        Dim DS As DataSet
        Dim T As DataTable
        Dim R As DataColumn

        Log.WriteLog(Log.LevelType.DebugInfos, , "Inizio Metodo 'GetDSVariazioniArticoloSchema'")
        DS = New DataSet
        Using Art As New Anag.Articoli.Articoli(_DBParams), ArtCodCassa As New ArtCodiciCassa(_DBParams),
              ArtCodBilancia As New ArtCodiciBilancia(_DBParams), ArtPrzVendCluster As New ArtPrezziVendCluster(_DBParams),
              ArtForn As New ArticoliForn(_DBParams), ArtFornPrzListino As New ArtFornPrezziListino(_DBParams),
              ArtFornPV As New ArticoliFornPV(_DBParams)
            T = Art.ItemListSchema()
            T.TableName = "Articolo"
            ' Selection is a client-side column not present in the database; its DefaultValue of
            ' True makes every row added later start selected unless the caller sets it otherwise.
            R = New DataColumn("Selection", GetType(Boolean))
            R.DefaultValue = True
            T.Columns.Add(R)
            DS.Tables.Add(T)
            T = ArtCodCassa.ItemListSchema()
            T.TableName = "Articolo_CodiciCassa"
            DS.Tables.Add(T)
            T = ArtCodBilancia.ItemListSchema()
            T.TableName = "Articolo_CodiciBilancia"
            DS.Tables.Add(T)
            T = ArtPrzVendCluster.ItemListSchema()
            T.TableName = "Articolo_PrezzoVendCluster"
            DS.Tables.Add(T)
            T = ArtForn.ItemListSchema()
            T.TableName = "Fornitore_Articoli"
            DS.Tables.Add(T)
            T = ArtFornPV.ItemListSchema()
            T.TableName = "Fornitore_PuntoVendita_Articoli"
            DS.Tables.Add(T)
            T = ArtFornPrzListino.ItemListSchema()
            T.TableName = "Fornitore_Articoli_PrezziListino"
            DS.Tables.Add(T)
            ' This overload of Relations.Add also creates a unique constraint on the parent column
            ' and a foreign-key constraint on the child column, so child rows need a matching
            ' parent row. All tables must therefore be in the DataSet before their relations are
            ' added.
            DS.Relations.Add(TableRelName_Articoli_CodiciCassa,
                             DS.Tables("Articolo").Columns(ConstTableFields.IDArt),
                             DS.Tables("Articolo_CodiciCassa").Columns(ConstTableFields.IDArt))
            DS.Relations.Add(TableRelName_Articoli_CodiciBilancia,
                             DS.Tables("Articolo").Columns(ConstTableFields.IDArt),
                             DS.Tables("Articolo_CodiciBilancia").Columns("IDart"))
            DS.Relations.Add(TableRelName_Articoli_PrezziVendita,
                             DS.Tables("Articolo").Columns(ConstTableFields.IDArt),
                             DS.Tables("Articolo_PrezzoVendCluster").Columns(ConstTableFields.IDArt))
            DS.Relations.Add(TableRelName_Articoli_ArticoliFornitori,
                             DS.Tables("Articolo").Columns(ConstTableFields.IDArt),
                             DS.Tables("Fornitore_Articoli").Columns(ConstTableFields.IDArt))
            ' The supplier tables form a second level: store-specific rows and list prices hang
            ' from Fornitore_Articoli through IDArtForn rather than from Articolo, so IDArtForn
            ' must be unique in Fornitore_Articoli.
            DS.Relations.Add(TableRelName_Articoli_ArticoliFornitoriPV,
                             DS.Tables("Fornitore_Articoli").Columns(ConstTableFields.IDArtForn),
                             DS.Tables("Fornitore_PuntoVendita_Articoli").Columns(ConstTableFields.IDArtForn))
            DS.Relations.Add(TableRelName_ArtForn_ArtFornPrzListino,
                             DS.Tables("Fornitore_Articoli").Columns(ConstTableFields.IDArtForn),
                             DS.Tables("Fornitore_Articoli_PrezziListino").Columns(ConstTableFields.IDArtForn))
        End Using
        Log.WriteLog(Log.LevelType.DebugInfos, , "Fine Metodo 'GetDSVariazioniArticoloSchema'")

        Return DS
    End Function

    ''' <summary>
    ''' Recupera variazioni articolo
    ''' </summary>
    ''' <param name="CodStato">Stato variazione articolo</param>
    ''' <returns></returns>
    Public Function GetDSVarArt(Optional CodStato As Articolo_CodStato = Articolo_CodStato.None,
                                Optional AcqInfoFlussiCentralizzazione As Boolean = False) _
        As DataSet
        ' Loads the articles in the requested state together with their cash codes, scale codes,
        ' cluster prices, sales BOM, HoReCa store rows and composed-article rows, and links them
        ' by article ID. When AcqInfoFlussiCentralizzazione is set, the supplier tables and their
        ' relations are added as well. The result is the shape ResetCodStatoVarArt expects.
        Dim DS As DataSet
        Dim DT_Art As DataTable
        Dim DT_ArtCodiciCassa As DataTable
        Dim DT_ArtCodiciBilancia As DataTable
        Dim DT_ArtPrezziVendita As DataTable
        Dim DT_ArtDiBaVend As DataTable
        Dim DT_ArtPVHoReCa As DataTable
        Dim DT_ArtPVHoReCaArtComposto As DataTable
        Dim DT_ArtForn As DataTable
        Dim DT_ArtFornPV As DataTable
        Dim DT_ArtFornPrzListino As DataTable
        Dim CodiciStatoArt() As String
        Dim R As DataColumn
        Dim wc As String

        Log.WriteLog(Log.LevelType.DebugInfos, , "Inizio Metodo 'GetDSVariazioniArticolo'")
        DS = New DataSet

        Using Art As New Anag.Articoli.Articoli(_DBParams), ArtCodCassa As New ArtCodiciCassa(_DBParams),
              ArtCodBilancia As New ArtCodiciBilancia(_DBParams), ArtPrzVendCluster As New ArtPrezziVendCluster(_DBParams),
              ArtDiBaVend As New ArtDiBaVend(_DBParams),
              ArtPVHoReCa As New ArtPVHoReCa(_DBParams),
              ArtPVHoReCaArtComposto As New ArtPVHoReCaArtComposto(_DBParams)
            ' None, the default, expands to Attivo, Disattivato and Cancellato; any other value
            ' selects only that state, giving a one-element list holding its numeric code.
            If CodStato = Articolo_CodStato.None Then
                CodiciStatoArt = {CType(Articolo_CodStato.Attivo, Integer).ToString("D"),
                                  CType(Articolo_CodStato.Disattivato, Integer).ToString("D"),
                                  CType(Articolo_CodStato.Cancellato, Integer).ToString("D")}
            Else
                CodiciStatoArt = {CType(CodStato, Integer).ToString("D")}
            End If
            ' The article table is filtered on its own state column; the child tables below are
            ' filtered through CodStatoArt instead.
            wc = $"{ConstTableFields.CodStato} IN ({String.Join(",", CodiciStatoArt)})"
            DT_Art = Art.ItemList(WhereCondition:=wc)
            DT_Art.TableName = "Articolo"
            ' Added after the rows are loaded: a column added with a DefaultValue fills that value
            ' into the existing rows too, so every loaded article starts with Selection = True.
            R = New DataColumn("Selection", GetType(Boolean))
            R.DefaultValue = True
            DT_Art.Columns.Add(R)
            DS.Tables.Add(DT_Art)
            ' Every child table is filtered with the same state codes as the article table,
            ' through its CodStatoArt column, which keeps the child rows aligned with the articles
            ' just loaded. The same wc is reused for the supplier tables further down.
            wc = $"{ConstTableFields.CodStatoArt} IN ({String.Join(",", CodiciStatoArt)})"
            DT_ArtCodiciCassa = ArtCodCassa.ItemList(WhereCondition:=wc)
            DT_ArtCodiciCassa.TableName = "Articolo_CodiciCassa"
            DS.Tables.Add(DT_ArtCodiciCassa)
            DT_ArtCodiciBilancia = ArtCodBilancia.ItemList(WhereCondition:=wc)
            DT_ArtCodiciBilancia.TableName = "Articolo_CodiciBilancia"
            DS.Tables.Add(DT_ArtCodiciBilancia)
            DT_ArtPrezziVendita = ArtPrzVendCluster.ItemList(WhereCondition:=wc)
            DT_ArtPrezziVendita.TableName = "Articolo_PrezzoVendCluster"
            DS.Tables.Add(DT_ArtPrezziVendita)
            DT_ArtDiBaVend = ArtDiBaVend.ItemList(WhereCondition:=wc)
            DT_ArtDiBaVend.TableName = "Articolo_DistintaBaseVend"
            DS.Tables.Add(DT_ArtDiBaVend)
            DT_ArtPVHoReCa = ArtPVHoReCa.ItemList(WhereCondition:=wc)
            DT_ArtPVHoReCa.TableName = "Articolo_PuntoVendita_HoReCa"
            DS.Tables.Add(DT_ArtPVHoReCa)
            DT_ArtPVHoReCaArtComposto = ArtPVHoReCaArtComposto.ItemList(WhereCondition:=wc)
            DT_ArtPVHoReCaArtComposto.TableName = "Articolo_PuntoVendita_HoReCaArtComposto"
            DS.Tables.Add(DT_ArtPVHoReCaArtComposto)
            ' The tables already hold their rows when the relations are added, so a child row
            ' whose IDArt is missing from Articolo makes the Add call throw instead of being
            ' silently dropped.
            DS.Relations.Add(TableRelName_Articoli_CodiciCassa,
                             DS.Tables("Articolo").Columns(ConstTableFields.IDArt),
                             DS.Tables("Articolo_CodiciCassa").Columns(ConstTableFields.IDArt))
            DS.Relations.Add(TableRelName_Articoli_CodiciBilancia,
                             DS.Tables("Articolo").Columns(ConstTableFields.IDArt),
                             DS.Tables("Articolo_CodiciBilancia").Columns(ConstTableFields.IDArt))
            DS.Relations.Add(TableRelName_Articoli_PrezziVendita,
                             DS.Tables("Articolo").Columns(ConstTableFields.IDArt),
                             DS.Tables("Articolo_PrezzoVendCluster").Columns(ConstTableFields.IDArt))
            DS.Relations.Add(TableRelName_Articoli_DiBaVend,
                             DS.Tables("Articolo").Columns(ConstTableFields.IDArt),
                             DS.Tables("Articolo_DistintaBaseVend").Columns(ConstTableFields.IDArt))
            DS.Relations.Add(TableRelName_Articolo_ArtPVHoReCa,
                             DS.Tables("Articolo").Columns(ConstTableFields.IDArt),
                             DS.Tables("Articolo_PuntoVendita_HoReCa").Columns(ConstTableFields.IDArt))
            ' Composite relation: composed-article rows are linked to a store-article row by the
            ' pair (IDPV, IDArt), matched by array position. The same article in two stores
            ' therefore keeps separate children, and the pair must be unique in
            ' Articolo_PuntoVendita_HoReCa.
            DS.Relations.Add(TableRelName_ArtPVHoReCa_ArtPVHoReCaArtComposto,
                             {DS.Tables("Articolo_PuntoVendita_HoReCa").Columns("IDPV"),
                              DS.Tables("Articolo_PuntoVendita_HoReCa").Columns(ConstTableFields.IDArt)},
                             {DS.Tables("Articolo_PuntoVendita_HoReCaArtComposto").Columns("IDPV"),
                              DS.Tables("Articolo_PuntoVendita_HoReCaArtComposto").Columns(ConstTableFields.IDArt)})

            ' Without the flag, the three supplier tables and their three relations are absent, so
            ' consumers must check for them by name before use.
            If AcqInfoFlussiCentralizzazione Then
                DT_ArtForn = Nothing
                DT_ArtFornPV = Nothing
                DT_ArtFornPrzListino = Nothing
                Using ArtForn As New ArticoliForn(_DBParams), ArtFornPrzListino As New ArtFornPrezziListino(_DBParams),
                      ArtFornPV As New ArticoliFornPV(_DBParams)
                    DT_ArtForn = ArtForn.ItemList(WhereCondition:=wc)
                    DT_ArtForn.TableName = "Fornitore_Articoli"
                    DT_ArtFornPV = ArtFornPV.ItemList(WhereCondition:=wc)
                    DT_ArtFornPV.TableName = "Fornitore_PuntoVendita_Articoli"

                    ' Runs after the supplier and store-supplier tables were read, so only the
                    ' list-price query gets the extra date filter. For example, wc becomes
                    ' "<CodStatoArt> IN (1,4) AND DataInizioValidita >= '<date 180 days before
                    ' today as yyyyMMdd>'". SQL Server reads a yyyyMMdd literal the same way under
                    ' any language setting. Now.Date is the local date with the time cut off.
                    wc = String.Format("{0} AND {1} >= '{2:yyyyMMdd}'", wc, "DataInizioValidita", Now.Date.AddDays(-180))
                    DT_ArtFornPrzListino = ArtFornPrzListino.ItemList(WhereCondition:=wc)
                    DT_ArtFornPrzListino.TableName = "Fornitore_Articoli_PrezziListino"
                End Using
                DS.Tables.Add(DT_ArtForn)
                DS.Tables.Add(DT_ArtFornPV)
                DS.Tables.Add(DT_ArtFornPrzListino)
                ' Fornitore_Articoli is linked to Articolo first; the next two relations then hang
                ' store rows and list prices from it by IDArtForn.
                DS.Relations.Add(TableRelName_Articoli_ArticoliFornitori,
                                 DS.Tables("Articolo").Columns(ConstTableFields.IDArt),
                                 DS.Tables("Fornitore_Articoli").Columns(ConstTableFields.IDArt))
                DS.Relations.Add(TableRelName_Articoli_ArticoliFornitoriPV,
                                 DS.Tables("Fornitore_Articoli").Columns(ConstTableFields.IDArtForn),
                                 DS.Tables("Fornitore_PuntoVendita_Articoli").Columns(ConstTableFields.IDArtForn))
                DS.Relations.Add(TableRelName_ArtForn_ArtFornPrzListino,
                                 DS.Tables("Fornitore_Articoli").Columns(ConstTableFields.IDArtForn),
                                 DS.Tables("Fornitore_Articoli_PrezziListino").Columns(ConstTableFields.IDArtForn))
            End If
        End Using
        Log.WriteLog(Log.LevelType.DebugInfos, , "Fine Metodo 'GetDSVariazioniArticolo'")
        Return DS
    End Function

    ''' <summary>
    ''' Dataset E.Comm per importazione e masterizzazione
    ''' </summary>
    ''' <returns></returns>
    Public Function GetDSArtEComm() As DataSet
        ' Reads every article and every e-commerce image with no condition, links both the images
        ' and the cluster prices to Articolo by IDArt, and returns the three tables.
        Dim DS As DataSet
        Dim DT_Articolo As DataTable
        Dim DT_Articolo_ECommImg As DataTable
        Dim DT_Articolo_PrezzoVendCluster As DataTable

        Log.WriteLog(Log.LevelType.DebugInfos, , "Inizio Metodo 'GetDSArticoliECommerce'")
        DS = New DataSet
        Using Art As New Anag.Articoli.Articoli(_DBParams), ArtCodCassa As New Anag.Articoli.ArtCodiciCassa(_DBParams),
              ArtPrezziVend As New Anag.Articoli.ArtPrezziVendCluster(_DBParams),
              ArtImgEComm As New Anag.Articoli.ArtImgEComm(_DBParams)
            DT_Articolo = Art.ItemList()
            DT_Articolo.TableName = "Articolo"
            DT_Articolo_ECommImg = ArtImgEComm.ItemList()
            DT_Articolo_ECommImg.TableName = "Articolo_ECommImg"
            ' Price rows with IDArt -1 are left out. Every price row that is kept needs a matching
            ' Articolo row, because the relation added below enforces a foreign key on IDArt.
            DT_Articolo_PrezzoVendCluster = ArtPrezziVend.ItemList(WhereCondition:=$"{ConstTableFields.IDArt} <> -1")
            DT_Articolo_PrezzoVendCluster.TableName = "Articolo_PrezzoVendCluster"
            DS.Tables.Add(DT_Articolo)
            DS.Tables.Add(DT_Articolo_ECommImg)
            DS.Tables.Add(DT_Articolo_PrezzoVendCluster)
            DS.Relations.Add(TableRelName_Articoli_ImgEComm,
                             DS.Tables("Articolo").Columns(ConstTableFields.IDArt),
                             DS.Tables("Articolo_ECommImg").Columns(ConstTableFields.IDArt))
            DS.Relations.Add(TableRelName_Articoli_PrezziVendita,
                             DS.Tables("Articolo").Columns(ConstTableFields.IDArt),
                             DS.Tables("Articolo_PrezzoVendCluster").Columns(ConstTableFields.IDArt))
        End Using
        Log.WriteLog(Log.LevelType.DebugInfos, , "Fine Metodo 'GetDSArticoliECommerce'")

        Return DS
    End Function

    ''' <summary>
    ''' Builds the offers dataset. It loads headers in the four listed states, then details,
    ''' articles, cash codes, scale codes and prices from the ItemListVarOfferte queries, chained
    ''' header → detail → article → code and price tables. The article-level tables carry
    ''' IDOffertaDettaglio next to IDArt, so an article can appear once per offer detail and the
    ''' lower relations join on that pair. ResetStatoOfferta consumes this dataset.
    ''' </summary>
    Public Function GetDSOffApplicare() As DataSet
        Dim DS As DataSet
        Dim DT_OfferteTestata As DataTable
        Dim DT_OfferteDettaglio As DataTable
        Dim DT_Art As DataTable
        Dim DT_ArtCodCassa As DataTable
        Dim DT_ArtCodBilancia As DataTable
        Dim DT_ArtPrezziVend As DataTable
        Dim wc As String

        Log.WriteLog(Log.LevelType.DebugInfos, , "Inizio Metodo 'GetDSOfferteDaApplicare'")
        DS = New DataSet
        ' Each enum value is cast to Integer and formatted with "D", giving plain decimal digits,
        ' so the condition reads "<CodStato> IN (a,b,c,d)" with four numbers.
        wc = $"{ConstTableFields.CodStato} IN " &
             $"({CType(OffertaTestata_Stato.AttivatoAutomaticamente, Integer).ToString("D")}," &
             $"{CType(OffertaTestata_Stato.AttivatoManualmente, Integer).ToString("D")}," &
             $"{CType(OffertaTestata_Stato.AttivatoInMasterizzazione, Integer).ToString("D")}," &
             $"{CType(OffertaTestata_Stato.CancellatoInMasterizzazione, Integer).ToString("D")})"
        Using _Off_OfferteTestata As New OfferteTestata(_DBParams), _Off_OfferteDettaglio As New OfferteDettaglio(_DBParams),
              _Art_Articoli As New Anag.Articoli.Articoli(_DBParams), _Art_ArtCodiciCassa As New Anag.Articoli.ArtCodiciCassa(_DBParams),
              _Art_ArtCodiciBilancia As New Anag.Articoli.ArtCodiciBilancia(_DBParams),
              _Art_ArtPrezziVend As New Anag.Articoli.ArtPrezziVendCluster(_DBParams)
            DT_OfferteTestata = _Off_OfferteTestata.ItemList(WhereCondition:=wc)
            DT_OfferteTestata.TableName = "OffertaTestata"
            ' The debug messages between queries show in the log which step was running when a
            ' query is slow or fails.
            Log.WriteLog(Log.LevelType.DebugInfos, , "Dettaglio Offerte")
            ' The detail and article queries take no condition from this method, so each row they
            ' return must belong to a header in the four states; otherwise the relations below
            ' throw when they are added.
            DT_OfferteDettaglio = _Off_OfferteDettaglio.ItemListVarOfferte()
            DT_OfferteDettaglio.TableName = "OffertaDettaglio"
            Log.WriteLog(Log.LevelType.DebugInfos, , "Articoli")
            DT_Art = _Art_Articoli.ItemListVarOfferte()
            DT_Art.TableName = "Articolo"
            Log.WriteLog(Log.LevelType.DebugInfos, , "Codici Cassa")
            DT_ArtCodCassa = _Art_ArtCodiciCassa.ItemListVarOfferte()
            DT_ArtCodCassa.TableName = "Articolo_CodiciCassa"
            Log.WriteLog(Log.LevelType.DebugInfos, , "Codici Bilancia")
            DT_ArtCodBilancia = _Art_ArtCodiciBilancia.ItemListVarOfferte()
            DT_ArtCodBilancia.TableName = "Articolo_CodiciBilancia"
            Log.WriteLog(Log.LevelType.DebugInfos, , "Prezzi Vendita")
            DT_ArtPrezziVend = _Art_ArtPrezziVend.ItemListVarOfferte()
            DT_ArtPrezziVend.TableName = "Articolo_PrezzoVendCluster"
            Log.WriteLog(Log.LevelType.DebugInfos, , "Popolamento Dataset")
            DS.Tables.Add(DT_OfferteTestata)
            DS.Tables.Add(DT_OfferteDettaglio)
            DS.Tables.Add(DT_Art)
            DS.Tables.Add(DT_ArtCodCassa)
            DS.Tables.Add(DT_ArtCodBilancia)
            DS.Tables.Add(DT_ArtPrezziVend)
            ' Each relation puts a unique constraint on its parent columns: IDOffertaTestata in
            ' the headers, IDOffertaDettaglio in the details, and the pair (IDOffertaDettaglio,
            ' IDArt) in Articolo. Those values must not repeat in the rows returned.
            DS.Relations.Add(TableRelName_TestateOff_DettaglioOff,
                             DS.Tables("OffertaTestata").Columns(ConstTableFields.IDOffertaTestata),
                             DS.Tables("OffertaDettaglio").Columns(ConstTableFields.IDOffertaTestata))
            ' Here Articolo is a child of the detail table, unlike the other datasets, where it is
            ' the root.
            DS.Relations.Add(TableRelName_DettaglioOff_Articoli,
                             DS.Tables("OffertaDettaglio").Columns(ConstTableFields.IDOffertaDettaglio),
                             DS.Tables("Articolo").Columns(ConstTableFields.IDOffertaDettaglio))
            DS.Relations.Add(TableRelName_Articoli_CodiciCassa,
                             {DS.Tables("Articolo").Columns(ConstTableFields.IDOffertaDettaglio),
                              DS.Tables("Articolo").Columns(ConstTableFields.IDArt)},
                             {DS.Tables("Articolo_CodiciCassa").Columns(ConstTableFields.IDOffertaDettaglio),
                              DS.Tables("Articolo_CodiciCassa").Columns(ConstTableFields.IDArt)})
            DS.Relations.Add(TableRelName_Articoli_CodiciBilancia,
                             {DS.Tables("Articolo").Columns(ConstTableFields.IDOffertaDettaglio),
                              DS.Tables("Articolo").Columns(ConstTableFields.IDArt)},
                             {DS.Tables("Articolo_CodiciBilancia").Columns(ConstTableFields.IDOffertaDettaglio),
                              DS.Tables("Articolo_CodiciBilancia").Columns("IDart")})
            DS.Relations.Add(TableRelName_Articoli_PrezziVendita,
                             {DS.Tables("Articolo").Columns(ConstTableFields.IDOffertaDettaglio),
                              DS.Tables("Articolo").Columns(ConstTableFields.IDArt)},
                             {DS.Tables("Articolo_PrezzoVendCluster").Columns(ConstTableFields.IDOffertaDettaglio),
                              DS.Tables("Articolo_PrezzoVendCluster").Columns(ConstTableFields.IDArt)})
        End Using
        Log.WriteLog(Log.LevelType.DebugInfos, , "Fine Metodo 'GetDSOfferteDaApplicare'")

        Return DS
    End Function

    ''' <summary>
    ''' Builds the coupons dataset. It loads coupon headers in three states, six child tables filled
    ''' by ItemListVar and each linked to Coupon by IDCoupon, and the cash codes from
    ''' ItemListVarCoupons, which hang from Coupon_Articoli by IDArt. ResetStatoOfferta consumes the
    ''' Coupon table of this dataset.
    ''' </summary>
    Public Function GetDSCouponApplicare() As DataSet
        Dim DS As DataSet
        Dim DT_CouponsTestata As DataTable
        Dim DT_CouponsMsgScontrino As DataTable
        Dim DT_CouponsSoglieSpesa As DataTable
        Dim DT_CouponsBeneficioVal As DataTable
        Dim DT_CouponsArticoli As DataTable
        Dim DT_CouponRepCassa As DataTable
        Dim DT_CouponsCatTessFid As DataTable
        Dim DT_Coupon_CodiciCassa As DataTable
        Dim wc As String

        Log.WriteLog(Log.LevelType.DebugInfos, , "Inizio Metodo 'GetDSCouponAttivare'")
        DS = New DataSet
        ' Same state list as the offer headers minus AttivatoAutomaticamente.
        wc = $"{ConstTableFields.CodStato} IN " &
             $"({CType(OffertaTestata_Stato.AttivatoManualmente, Integer).ToString("D")}," &
             $"{CType(OffertaTestata_Stato.AttivatoInMasterizzazione, Integer).ToString("D")}," &
             $"{CType(OffertaTestata_Stato.CancellatoInMasterizzazione, Integer).ToString("D")})"
        Using _Off_Coupons As New Coupons(_DBParams), _Off_CouponsMsgScontrino As New CouponMsgScontrino(_DBParams),
              _Off_CouponsSoglieSpesa As New CouponSoglieSpesa(_DBParams), _Off_CouponsBeneficio As New CouponValoriBeneficio(_DBParams),
              _Off_CouponsArts As New CouponArts(_DBParams), _Off_CouponsRepsCassa As New CouponRepsCassa(_DBParams),
              _Off_CouponsCatTessFid As New CouponCatTessFid(_DBParams), Art_ArtCodiciCassa As New ArtCodiciCassa(_DBParams)
            DT_CouponsTestata = _Off_Coupons.ItemList(WhereCondition:=wc)
            DT_CouponsTestata.TableName = "Coupon"
            ' The child queries take no condition from this method, so every child row must
            ' reference a coupon loaded by the filtered header query, or the relations below throw
            ' when they are added.
            DT_CouponsMsgScontrino = _Off_CouponsMsgScontrino.ItemListVar()
            DT_CouponsMsgScontrino.TableName = "Coupon_MsgScontrino"
            DT_CouponsSoglieSpesa = _Off_CouponsSoglieSpesa.ItemListVar()
            DT_CouponsSoglieSpesa.TableName = "Coupon_SoglieSpesa"
            DT_CouponsBeneficioVal = _Off_CouponsBeneficio.ItemListVar()
            DT_CouponsBeneficioVal.TableName = "Coupon_BeneficioVal"
            DT_CouponsCatTessFid = _Off_CouponsCatTessFid.ItemListVar()
            DT_CouponsCatTessFid.TableName = "Coupon_CatTessFid"
            DT_CouponsArticoli = _Off_CouponsArts.ItemListVar()
            DT_CouponsArticoli.TableName = "Coupon_Articoli"

            ' Cash codes here come from ItemListVarCoupons and are reached through the coupon
            ' article rows, not through an Articolo table.
            DT_Coupon_CodiciCassa = Art_ArtCodiciCassa.ItemListVarCoupons()
            DT_Coupon_CodiciCassa.TableName = "Articolo_CodiciCassa"
            DT_CouponRepCassa = _Off_CouponsRepsCassa.ItemListVar()
            DT_CouponRepCassa.TableName = "Coupon_RepCassa"
            DS.Tables.Add(DT_CouponsTestata)
            DS.Tables.Add(DT_CouponsMsgScontrino)
            DS.Tables.Add(DT_CouponsSoglieSpesa)
            DS.Tables.Add(DT_CouponsBeneficioVal)
            DS.Tables.Add(DT_CouponsCatTessFid)
            DS.Tables.Add(DT_CouponsArticoli)

            DS.Tables.Add(DT_CouponRepCassa)
            DS.Tables.Add(DT_Coupon_CodiciCassa)
            DS.Relations.Add(TableRelName_Coupon_CouponMsgScontrino,
                             DS.Tables("Coupon").Columns(ConstTableFields.IDCoupon),
                             DS.Tables("Coupon_MsgScontrino").Columns(ConstTableFields.IDCoupon))
            DS.Relations.Add(TableRelName_Coupon_CouponSoglieSpesa,
                             DS.Tables("Coupon").Columns(ConstTableFields.IDCoupon),
                             DS.Tables("Coupon_SoglieSpesa").Columns(ConstTableFields.IDCoupon))
            DS.Relations.Add(TableRelName_Coupon_CouponValoriBeneficio,
                             DS.Tables("Coupon").Columns(ConstTableFields.IDCoupon),
                             DS.Tables("Coupon_BeneficioVal").Columns(ConstTableFields.IDCoupon))
            DS.Relations.Add(TableRelName_Coupon_CouponCatTessFid,
                             DS.Tables("Coupon").Columns(ConstTableFields.IDCoupon),
                             DS.Tables("Coupon_CatTessFid").Columns(ConstTableFields.IDCoupon))
            DS.Relations.Add(TableRelName_Coupon_CouponArts,
                             DS.Tables("Coupon").Columns(ConstTableFields.IDCoupon),
                             DS.Tables("Coupon_Articoli").Columns(ConstTableFields.IDCoupon))
            ' Coupon_Articoli is the parent of this relation, so its IDArt column receives a
            ' unique constraint; for the call to succeed, an article may appear there only once.
            DS.Relations.Add(TableRelName_Coupon_CouponArts_CodArtCassa,
                             DS.Tables("Coupon_Articoli").Columns(ConstTableFields.IDArt),
                             DS.Tables("Articolo_CodiciCassa").Columns(ConstTableFields.IDArt))
            DS.Relations.Add(TableRelName_Coupon_CouponRepsCassa,
                             DS.Tables("Coupon").Columns(ConstTableFields.IDCoupon),
                             DS.Tables("Coupon_RepCassa").Columns(ConstTableFields.IDCoupon))
        End Using
        Log.WriteLog(Log.LevelType.DebugInfos, , "Fine Metodo 'GetDSCouponAttivare'")

        Return DS
    End Function

    ''' <summary>
    ''' Writes back the state of the articles, cash codes and scale codes listed in a dataset shaped
    ''' like GetDSVarArt's output, which must contain the Articolo table and the two code relations.
    ''' Nothing, or an empty Articolo table, returns at once without touching the database.
    ''' </summary>
    Public Sub ResetCodStatoVarArt(ByVal DSVariazioni As DataSet)
        Dim DT As DataTable
        Dim DR As DataRow
        Dim DRC() As DataRow

        If (DSVariazioni Is Nothing) OrElse (DSVariazioni.Tables("Articolo").Rows.Count = 0) Then
            Exit Sub
        End If
        Log.WriteLog(Log.LevelType.WorkflowMessages, , "Reset stato variazione articoli.")
        Using Art As New Anag.Articoli.Articoli(Me._DBParams), ArtCodCassa As New Anag.Articoli.ArtCodiciCassa(Me._DBParams),
              ArtCodBilancia As New Anag.Articoli.ArtCodiciBilancia(Me._DBParams)
            DT = DSVariazioni.Tables("Articolo")
            For DR_Index As Integer = 0 To DT.Rows.Count - 1
                DR = DT.Rows(DR_Index)
                'Art Dati Base
                If CType(DR(ConstTableFields.CodStato), Short) = CType(Articolo_CodStato.Importato, Integer) Then
                    ' Only rows whose CodStato in the dataset equals Importato are reset. The
                    ' value compared is the in-memory one, not re-read from the database, and a
                    ' DBNull state throws on the cast.
                    Art.ResetCodStato(CType(DR(ConstTableFields.IDArt), Integer))
                End If
                'ArtCodCassa
                DRC = DR.GetChildRows(TableRelName_Articoli_CodiciCassa)
                ' Child rows are checked on their own state, independently of the article: a cash
                ' code marked Importato is reset even when its article was not. GetChildRows
                ' throws if the dataset lacks the relation name.
                For Each ChildDR In DRC
                    If CType(ChildDR(ConstTableFields.CodStato), Short) = CType(ArtCodiceCassa_Stato.Importato, Integer) Then
                        ArtCodCassa.ResetCodStato(CType(ChildDR(ConstTableFields.IDArtCodCassa), Integer))
                    End If
                Next
                'ArtCodB
                DRC = DR.GetChildRows(TableRelName_Articoli_CodiciBilancia)
                ' Scale codes follow the same rule through the scale-code relation; their state is
                ' cast to Integer instead of Short, which compares the same for any value in Short
                ' range.
                For Each ChildDR In DRC
                    If CType(ChildDR(ConstTableFields.CodStato), Integer) = CType(ArtCodiceBilancia_Stato.Importato, Integer) Then
                        ArtCodBilancia.ResetCodStato(CType(ChildDR(ConstTableFields.IDArtCodBilancia), Integer))
                    End If
                Next
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Either argument may be Nothing. An offers dataset with no header rows skips the offers
    ''' only; the coupons are reset whenever their dataset is given.
    ''' </summary>
    Public Sub ResetStatoOfferta(DSOfferte As DataSet, DSCoupons As DataSet)
        Dim DT As DataTable
        Dim DR As DataRow
        Dim Offerta As OfferteTestata.OffertaTestata
        Dim Coupon As Coupons.Coupon

        ' ''-------- offerte
        If (DSOfferte IsNot Nothing) AndAlso (DSOfferte.Tables("OffertaTestata").Rows.Count <> 0) Then
            ' Offers are processed only when the dataset is given and has header rows; details are
            ' reached through the header-detail relation built by GetDSOffApplicare.
            Log.WriteLog(Log.LevelType.WorkflowMessages, , "Reset stato attivazione Offerte.")
            Using Off_OfferteTestata As New OfferteTestata(Me._DBParams), Off_OfferteDettaglio As New OfferteDettaglio(Me._DBParams)
                DT = DSOfferte.Tables("OffertaTestata")
                For DR_Index As Integer = 0 To DT.Rows.Count - 1
                    DR = DT.Rows(DR_Index)
                    ' Loads the stored record by ID and overwrites only CodStato with the value
                    ' held in the dataset, so every other field keeps its database value.
                    Offerta = Off_OfferteTestata.GetItem(CType(DR(ConstTableFields.IDOffertaTestata), Long))
                    Offerta.CodStato = CType(DR(ConstTableFields.CodStato), Short)
                    ' A header whose dataset state is CancellatoDefinitivamente is not written,
                    ' and its detail rows are skipped as well.
                    If Offerta.CodStato <> OffertaTestata_Stato.CancellatoDefinitivamente Then
                        Off_OfferteTestata.UpdItem(Offerta)
                        For Each ChildDR In DR.GetChildRows(TableRelName_TestateOff_DettaglioOff)
                            ' Only detail rows in the Dati_variati state are reset; the state
                            ' compared is the one in the in-memory child row.
                            If CType(ChildDR(ConstTableFields.CodStato), Short) = CType(OffertaDettaglio_CodStato.Dati_variati, Integer) Then
                                Off_OfferteDettaglio.ResetCodStato(CType(ChildDR(ConstTableFields.IDOffertaDettaglio), Long))
                            End If
                        Next
                    End If
                Next
            End Using
        End If
        ' ''-------- Coupons
        If DSCoupons IsNot Nothing Then
            ' No row-count test is needed here: with no Coupon rows the loop runs zero times. The
            ' dataset must still contain a table named Coupon.
            Log.WriteLog(Log.LevelType.WorkflowMessages, , "Reset stato attivazione Coupons.")
            Using Off_Coupons As New Coupons(Me._DBParams)
                DT = DSCoupons.Tables("Coupon")
                For DR_Index As Integer = 0 To DT.Rows.Count - 1
                    DR = DT.Rows(DR_Index)
                    Coupon = Off_Coupons.GetItem(CType(DR(ConstTableFields.IDCoupon), Long))
                    Coupon.CodStato = CType(DR(ConstTableFields.CodStato), Short)
                    ' Coupons are compared against the offer-header state enum, so a coupon whose
                    ' dataset state is CancellatoDefinitivamente is left unwritten, as offer
                    ' headers are.
                    If Coupon.CodStato <> OffertaTestata_Stato.CancellatoDefinitivamente Then
                        Off_Coupons.UpdItem(Coupon)
                    End If
                Next
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Deletes, in three independent passes, the cash codes, scale codes and offer details whose
    ''' stored state is DeletedOnPdC. Each pass first collects the matching IDs, then loads and
    ''' deletes each item one at a time, so the work grows with the number of flagged rows. No
    ''' dataset is needed.
    ''' </summary>
    Public Sub EliminaCancellazioniApplicate()
        Log.WriteLog(Log.LevelType.WorkflowMessages, , "Eliminazione da DB codici cassa cancellati.")
        Using ArtCodCassa As New Anag.Articoli.ArtCodiciCassa(_DBParams)
            ' The ":D" format inside the interpolation writes the enum's numeric value, so the
            ' condition reads "<CodStato> = n" with n as plain digits.
            For Each IDArtCodCassa In ArtCodCassa.GetItemIDs($"{ConstTableFields.CodStato} = {CType(ArtCodiceCassa_Stato.DeletedOnPdC, Integer):D}")
                ArtCodCassa.DelItem(ArtCodCassa.GetItem(IDArtCodCassa))
            Next
        End Using

        Log.WriteLog(Log.LevelType.WorkflowMessages, , "Eliminazione da DB codici bilancia cancellati.")
        Using ArtCodB As New Anag.Articoli.ArtCodiciBilancia(_DBParams)
            For Each IDArtCodB In ArtCodB.GetItemIDs($"{ConstTableFields.CodStato} = {CType(ArtCodiceBilancia_Stato.DeletedOnPdC, Integer):D}")
                ArtCodB.DelItem(ArtCodB.GetItem(IDArtCodB))
            Next
        End Using

        Log.WriteLog(Log.LevelType.WorkflowMessages, , "Eliminazione da DB dettagli offerte cancellati.")
        Using OfferteDettaglio As New OfferteDettaglio(_DBParams)
            For Each IDOffertaDettaglio In OfferteDettaglio.GetItemIDs($"{ConstTableFields.CodStato} = {CType(OffertaDettaglio_CodStato.DeletedOnPdC, Integer):D}")
                OfferteDettaglio.DelItem(OfferteDettaglio.GetItem(IDOffertaDettaglio))
            Next
        End Using
    End Sub

#End Region

    ''' <summary>
    ''' Only stores the parameters; no database work happens until a method is called.
    ''' </summary>
    Public Sub New(ByVal DBParams As MSSqlServer.DBParams)

        _DBParams = DBParams
    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' Set by Dispose; no other member reads it.
    ''' </summary>
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Nothing is released here: the class owns no disposable fields, because every component
        ' is created and disposed inside the method that uses it.
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare il codice aggiungendolo al metodo Dispose(disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
