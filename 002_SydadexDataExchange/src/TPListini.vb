' Writes the price-list files for each price cluster. Export first loads all articles, their till
' codes and their cluster sale prices into one DataSet linked by IDArt. Then, for each cluster, it
' writes five folders, one per price list, each holding an article file and a till-code file.
' Article rows are reached from price rows through one relation and till codes from articles
' through the other, so both relations must exist before the per-cluster Export runs. A failure in
' one cluster is logged and the next cluster is still processed.
Imports System.Text
Imports Sydadex.Base.Enumerati
Imports System.IO
Imports Sydadex.Shared

Public Class TPListini

#Region "Constants"

    ''' <summary>
    ''' These relation names are shared by FillInfoExportDS and Export, and renaming one in only one
    ''' place breaks GetParentRow and GetChildRows.
    ''' </summary>
    Private Const TableRelName_Articoli_CodiciCassa As String = "Articoli_CodiciCassa"
    Private Const TableRelName_Articoli_PrezziVendita As String = "Articoli_PrezziVendita"

#End Region

#Region "Fields"

    Private _DBParams As DB.SqlServer.MSSqlServer.DBParams
    ''' <summary>
    ''' _IDsRepartiEsclusi holds till department IDs as strings, compared with the text of
    ''' IDRepartoCassa. It must be set before Export, because Array.IndexOf throws on Nothing; an
    ''' empty array excludes nothing.
    ''' </summary>
    Private _RootFlussi As String = Nothing, _IDsRepartiEsclusi As String()

    ''' <summary>
    ''' Filled once by Export and reused for every cluster and price list.
    ''' </summary>
    Private _dsInfoExport As New DataSet

    ''' <summary>
    ''' Both writers are opened and closed within a single price-list pass of Export.
    ''' </summary>
    Private _swFileArticoli As StreamWriter, _swFileCodiciCassa As StreamWriter

#End Region

#Region "Properties"

    Public Property RootFlussi As String
        Get
            Return _RootFlussi
        End Get

        Set(value As String)
            _RootFlussi = value
        End Set
    End Property

    Public Property IDsRepartiEsclusi As String()
        Get
            Return _IDsRepartiEsclusi
        End Get

        Set(value As String())
            _IDsRepartiEsclusi = value
        End Set
    End Property

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Builds a pipe-separated line that ends with a pipe, with pipes in the descriptions turned
    ''' into spaces so the field count holds. Values are scaled and truncated: QtaConf 1.5 gives
    ''' 1500, AliquotaIVA 22 gives 2200, a list price of 2.3456 gives 2345, and a suggested price of
    ''' 3.999 gives 399.
    ''' </summary>
    Private Function GetRecordArticolo(Articolo As DataRow, PrezzoListino As Decimal, PrezzoVendConsigliato As Decimal) As String

        Dim strRec As New StringBuilder(400)

        strRec.Clear()
        strRec.Append(Articolo("Codice").ToString() & "|")
        strRec.Append(Articolo("Descrizione").ToString().Replace("|", Space(1)).Trim() & "|")
        strRec.Append(Articolo("DescrBreve").ToString().Replace("|", Space(1)).Trim() & "|")
        strRec.Append(Articolo("CodTipoVendArt").ToString().Trim() & "|")
        strRec.Append(Articolo("UnitaMisuraConf").ToString().Trim() & "|")
        strRec.Append(Math.Truncate(CDec(Articolo("QtaConf")) * 1000).ToString() & "|")
        strRec.Append(Math.Truncate(CDec(Articolo("AliquotaIVA")) * 100).ToString() & "|")
        strRec.Append(Articolo("CodCategoria").ToString().Trim() & "|")
        strRec.Append(Articolo("CodClasse").ToString().Trim() & "|")
        strRec.Append(Articolo("CodSottoClasse").ToString().Trim() & "|")
        strRec.Append(Articolo("CodRepartoCassa").ToString().Trim() & "|")
        ' Writes an empty field between the till department and the list price.
        strRec.Append("|")
        strRec.Append(Math.Truncate(PrezzoListino * 1000) & "|")
        strRec.Append(Math.Truncate(PrezzoVendConsigliato * 100) & "|")

        Return strRec.ToString()

    End Function

    ''' <summary>
    ''' Returns one line per till code of type Codice_Cassa, as CodArt|Codice|NumPezzi|. Other types
    ''' are left out, and an article with no such codes yields an empty array, not Nothing.
    ''' </summary>
    Public Function GetRecordCodiciCassa(ByVal CodiciCassa() As DataRow) As String()

        Dim strRec As New StringBuilder(400), TmpCodiciCassa As String() = {}

        For Each CodiceCassa As DataRow In CodiciCassa
            If CShort(CodiceCassa("CodTipo")) = ArtCodiceCassa_Tipo.Codice_Cassa Then
                ' Codice di tipo cassa
                ' solo se il tipo codice lo consente lo comunico
                ' i codici interni, quelli di bilancia etc. non mi interessano
                strRec.Clear()
                strRec.Append(CodiceCassa("CodArt").ToString() & "|")
                strRec.Append(CodiceCassa("Codice").ToString() & "|")
                strRec.Append(CodiceCassa("NumPezzi").ToString() & "|")
                ReDim Preserve TmpCodiciCassa(TmpCodiciCassa.GetUpperBound(0) + 1)
                TmpCodiciCassa(TmpCodiciCassa.GetUpperBound(0)) = strRec.ToString()
                ' Marks the row as exported in the in-memory DataSet, and this repeats for every
                ' price list that writes the article.
                CodiceCassa("CodStato") = CInt(ArtCodiceCassa_Stato.CodiceCassaEsportato).ToString("D")
            End If
        Next

        Return TmpCodiciCassa

    End Function

    ''' <summary>
    ''' The three lists are read with no filter except IDArt &gt; 0 on the prices.
    ''' </summary>
    Private Sub FillInfoExportDS()

        Using articolo As New Anag.Articoli.Articoli(_DBParams)

            Using codCassa As New Anag.Articoli.ArtCodiciCassa(_DBParams)

                Using prezzovend As New Anag.Articoli.ArtPrezziVendCluster(_DBParams)

                    Dim dtArticoli As DataTable = articolo.ItemList(Nothing, Nothing, Nothing)
                    dtArticoli.TableName = "Articolo"

                    Dim dtArticoliCodCassa As DataTable = codCassa.ItemList(Nothing, Nothing, Nothing, Nothing, Nothing)
                    dtArticoliCodCassa.TableName = "Articolo_CodiciCassa"

                    Dim dtArticoliPrezzoVend As DataTable = prezzovend.ItemList(Nothing, "IDArt" & " > 0 ", Nothing, Nothing, Nothing)
                    dtArticoliPrezzoVend.TableName = "Articolo_PrezzoVendCluster"

                    _dsInfoExport.Tables.Add(dtArticoli)
                    _dsInfoExport.Tables.Add(dtArticoliCodCassa)
                    _dsInfoExport.Tables.Add(dtArticoliPrezzoVend)

                    ' Adding a relation over two columns also creates a unique constraint on
                    ' Articolo.IDArt and a foreign key on the child, so a till code or price whose
                    ' IDArt is missing from Articolo makes the add throw.
                    _dsInfoExport.Relations.Add(TableRelName_Articoli_CodiciCassa, _dsInfoExport.Tables("Articolo").Columns("IDArt"), _dsInfoExport.Tables("Articolo_CodiciCassa").Columns("IDArt"))
                    _dsInfoExport.Relations.Add(TableRelName_Articoli_PrezziVendita, _dsInfoExport.Tables("Articolo").Columns("IDArt"), _dsInfoExport.Tables("Articolo_PrezzoVendCluster").Columns("IDArt"))

                End Using
            End Using
        End Using

    End Sub

    Private Sub Export(ClusterPuntiVendita As Anag.ClusterPrezzi.ClusterPrezzi)

        Dim FilePath As String, ArtFileName As String, ArtCodistinteFileName As String, PrezzoListino As Decimal, PrezzoVendConsigliato As Decimal
        ' Keeps this cluster's prices for articles whose CodStatoArt is not 2, 998 or 999 and
        ' whose CodStatoAssortimento is 1. Sorting by CodArt makes all five lists write articles
        ' in the same order.
        Dim ArtFilter As String = String.Concat("IDClusterPrezzi", " = ", ClusterPuntiVendita.ID, " AND NOT ", "CodStatoArt", " IN (2,998,999) AND ", "CodStatoAssortimento", " = 1")
        Dim listini() As DataRow = _dsInfoExport.Tables("Articolo_PrezzoVendCluster").Select(ArtFilter, "CodArt")
        Dim ArtDR As DataRow

        For intListino As Integer = 1 To 5

            ' Example: cluster code "7" and list 2 give <RootFlussi>\007\02, whose TPListinoA.txt
            ' and TPListinoC.txt are overwritten on each run.
            FilePath = Path.Combine(Path.Combine(_RootFlussi, ClusterPuntiVendita.Codice.PadLeft(3, "0"c)), intListino.ToString().PadLeft(2, "0"c))

            If Not (Directory.Exists(FilePath)) Then
                Directory.CreateDirectory(FilePath)
            End If

            ArtFileName = Path.Combine(FilePath, "TPListinoA.txt")
            ArtCodistinteFileName = Path.Combine(FilePath, "TPListinoC.txt")

            _swFileArticoli = New StreamWriter(ArtFileName, False, New UTF8Encoding(False))
            Try
            _swFileCodiciCassa = New StreamWriter(ArtCodistinteFileName, False, New UTF8Encoding(False))

            For Each drPrezziVend As DataRow In listini

                ' List 1 uses PrezzoVend with a suggested price of 0, while lists 2 to 5 use
                ' PrezzoVend2 to PrezzoVend5 with PrezzoVendIvato as the suggested price.
                Select Case intListino
                    Case 1

                        PrezzoListino = CDec(drPrezziVend("PrezzoVend"))
                        PrezzoVendConsigliato = 0

                    Case 2

                        PrezzoListino = CDec(drPrezziVend("PrezzoVend2"))
                        PrezzoVendConsigliato = CDec(drPrezziVend("PrezzoVendIvato"))

                    Case 3

                        PrezzoListino = CDec(drPrezziVend("PrezzoVend3"))
                        PrezzoVendConsigliato = CDec(drPrezziVend("PrezzoVendIvato"))

                    Case 4

                        PrezzoListino = CDec(drPrezziVend("PrezzoVend4"))
                        PrezzoVendConsigliato = CDec(drPrezziVend("PrezzoVendIvato"))

                    Case 5

                        PrezzoListino = CDec(drPrezziVend("PrezzoVend5"))
                        PrezzoVendConsigliato = CDec(drPrezziVend("PrezzoVendIvato"))

                End Select

                ' A zero price leaves the article out of this list only, so it may still appear in
                ' the others.
                If Not PrezzoListino = 0 Then
                    ' recupero la riga articolo associata al prezzo
                    ArtDR = drPrezziVend.GetParentRow(TableRelName_Articoli_PrezziVendita)
                    ' Articles in an excluded till department are left out of both files.
                    If Not Array.IndexOf(_IDsRepartiEsclusi, ArtDR("IDRepartoCassa").ToString()) <> -1 Then
                        ' scrivo il record
                        _swFileArticoli.WriteLine(GetRecordArticolo(ArtDR, PrezzoListino, PrezzoVendConsigliato))
                        ' scrivo il record dei codici cassa che sono associati
                        For Each CodRow As String In GetRecordCodiciCassa(ArtDR.GetChildRows(TableRelName_Articoli_CodiciCassa))
                            _swFileCodiciCassa.WriteLine(CodRow)
                        Next
                    End If

                End If

            Next
            Finally
            ' Closing in Finally releases both files before an exception reaches the cluster loop
            ' in Export(), which then skips this cluster's remaining lists.
            _swFileArticoli.Close()
            _swFileArticoli.Dispose()
            _swFileCodiciCassa.Close()
            _swFileCodiciCassa.Dispose()
            End Try

        Next

    End Sub

#End Region

#Region "Export"

    Public Sub Export()

        ' The DataSet is filled before the clusters are read, so every cluster shares one snapshot
        ' of articles and prices.
        FillInfoExportDS()

        Using CluseterPuntiVendita As New Anag.ClusterPrezzi(_DBParams)

            For Each id As Integer In CluseterPuntiVendita.GetItemIDs(Nothing, Nothing, 0)
                Try
                    Export(CluseterPuntiVendita.GetItem(id))

                Catch ex As Exception
                    Log.WriteLog(Log.LevelType.Error, Log.LoggerType.Console, ex.Message, Nothing, Nothing)
                    Log.WriteLog(Log.LevelType.Error, Log.LoggerType.File, Nothing, ex, Nothing)
                End Try

            Next

        End Using

    End Sub

#End Region

#Region "Constructors"

    ''' <summary>
    ''' RootFlussi and IDsRepartiEsclusi are not set here and must be assigned before Export.
    ''' </summary>
    Public Sub New(DBParams As DB.SqlServer.MSSqlServer.DBParams)
        _DBParams = DBParams
    End Sub

#End Region

End Class
