' Imports till receipt data for stores by choosing a format-specific ImportDC parser for each till
' model. The parser turns each source file, or a single receipt string, into a dsScontrini
' dataset, which MemorizzaScontrini then stores. The public Execute overloads are the entry
' points. The per-store Execute finds the folder and file pattern, loads the till article codes
' into the parser, then stores and renames each file in turn. Every database call shares one
' DBParams and one MSSqlServer helper, and folders, command settings and store flags come from
' Config, which callers must assign first.
Imports Sydadex.DB.SqlServer
Imports Sydadex.Anag

Public Class ImportDatacollect

    ''' <summary>
    ''' Connection parameters shared by every database call in the class; being ReadOnly, they can
    ''' only come from the constructor that takes DBParams.
    ''' </summary>
    Private ReadOnly _DBParams As MSSqlServer.DBParams
    ''' <summary>
    ''' Neither constructor sets this, yet the Execute paths and the extraction command read
    ''' folders, timeouts and flags from it, so it must be assigned through Config before they run.
    ''' </summary>
    Private _Config As Settings.Configurazioni
    Private _MSSQLServer As MSSqlServer

    Public Property Config() As Settings.Configurazioni
        Get
            Return _Config
        End Get
        Set
            _Config = Value
        End Set
    End Property

    ''' <summary>
    ''' Parses one transaction from the current day's till copy file, whose name carries a six-digit
    ''' yyMMdd stamp of today. Only the eSystem model is handled; any other model is logged and the
    ''' function returns Nothing.
    ''' </summary>
    Public Function GetScontrinoCassa(ByVal ModelloCasse As Base.Enumerati.PuntoVendita_CodModelloCasse,
                                      ByVal NumTransazione As Integer) As dsScontrini
        Dim PathOrigineDC As String = Nothing
        Dim objImportDC As ImportDC = Nothing

        Select Case ModelloCasse
            Case Base.Enumerati.PuntoVendita_CodModelloCasse.eSystem
                objImportDC = New ImportSystemDC()
                PathOrigineDC = $"C:\PPos\RUN\CP{Now:yyMMdd}.dc"

            Case Else
                [Shared].Log.WriteLog([Shared].Log.LevelType.ERROR_, [Shared].Log.LoggerType.MGR_EVENT, $"Funzione NON implementata per il modello cassa.")

        End Select

        Dim dsScontrini As dsScontrini = Nothing

        If objImportDC IsNot Nothing Then
            objImportDC.NormalizzaScontrino(PathOrigineDC, NumTransazione)
            dsScontrini = objImportDC.dsScontrini
        End If

        Return dsScontrini
    End Function

    ''' <summary>
    ''' Sets neither _DBParams nor _MSSQLServer, so members that open connections need the other
    ''' constructor.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub ConsolidaVendite()

        ' The Using block closes the connection once the stored procedure returns or throws.
        Using objConn As SqlClient.SqlConnection = _MSSQLServer.OpenDBConn(_DBParams)
            Dim ConsolidaScontrini As New MSSqlServer.SqlDBStoredProc("uspConsolidaScontrini")

            _MSSQLServer.ExecStoredProcedure(ConsolidaScontrini, objConn)
        End Using

    End Sub

    Public Sub ConsolidaInfoFidelity(ByVal PassPhrase As String)

        Using objConn As SqlClient.SqlConnection = _MSSQLServer.OpenDBConn(_DBParams)
            ' The pass phrase travels as the @PassPhrase parameter of the procedure rather than as
            ' part of SQL text.
            Dim ConsolidaDatacollect As New MSSqlServer.SqlDBStoredProc("uspFillTessFidMovFromDatacollect") With {
                .ParamNames = {"@PassPhrase"},
                .ParamValues = {PassPhrase}
            }
            _MSSQLServer.ExecStoredProcedure(ConsolidaDatacollect, objConn)
        End Using

    End Sub

    ''' <summary>
    ''' Returns one row per till register of the store, holding the latest Inizio among its
    ''' receipts. The realtime import hands this table to the parser before normalizing, and the
    ''' connection is disposed after the table is returned.
    ''' </summary>
    Private Function GetInfoScontriniImportRealTime(ByVal IDPV As Integer) As DataTable
        Dim strCampi = String.Empty

        Using objConn As SqlClient.SqlConnection = _MSSQLServer.OpenDBConn(_DBParams)
            strCampi = $"SELECT CodRegCassa, MAX(Inizio) AS Inizio FROM viewScontrino " &
                       $"WHERE IDPV = {IDPV} GROUP BY CodRegCassa"
            Return _MSSQLServer.GetDataTable(strCampi, objConn, "CodRegCassa")
        End Using

    End Function


    Private Sub ExecCmdExtractDCRealTime()
        Dim strPathFileBatExp As String = _Config.GetValString(Settings.Configurazioni.TipoConf.ImportDatacollect, Settings.Configurazioni.Conf_ImportDatacollect.PathFileBatEsportaDC)
        Dim TimeOutSecondi As Integer = _Config.GetValInt32(Settings.Configurazioni.TipoConf.ImportDatacollect, Settings.Configurazioni.Conf_ImportDatacollect.TimeOutSecondiComandoEstraiDC)
        Dim WorkDirectory As String = _Config.GetValString(Settings.Configurazioni.TipoConf.ImportDatacollect, Settings.Configurazioni.Conf_ImportDatacollect.DirectoryWorkComandoEstraiDC)

        ' The timeout is configured in seconds and passed in milliseconds, so 30 becomes 30000.
        ' The command runs minimized in the configured work directory before Execute lists any
        ' files.
        Sydadex.Shared.Processes.ExecExtCmd(strPathFileBatExp, Nothing, AppWinStyle.MinimizedNoFocus, TimeOutSecondi * 1000, True, WorkDirectory)

    End Sub

    Private Sub Execute(ByVal PuntoVendita As PuntiVendita.PuntoVendita, ByVal ImportRealtime As Boolean)
        Dim PathPV As String

        ' Tags the following log lines with the store code so per-file errors can be traced back
        ' to a store.
        [Shared].Log.MDCSet("PuntoVendita", $"PV {PuntoVendita.Codice}")

        ' 1/1/1900 marks an unset deactivation date. A store deactivated today is still imported;
        ' only a date before today skips it.
        If PuntoVendita.DataDisattivazione <> #1/1/1900# AndAlso PuntoVendita.DataDisattivazione < Now.Date Then
            [Shared].Log.WriteLog([Shared].Log.LevelType.INFO, [Shared].Log.LoggerType.EVENT_LOG, $"Punto vendita disattivato.")
            Exit Sub
        End If

        If ImportRealtime Then
            ' Realtime mode runs the external extraction first, then reads from a single
            ' configured directory that is not per store.
            ExecCmdExtractDCRealTime()

            PathPV = _Config.GetValString(Settings.Configurazioni.TipoConf.ImportDatacollect, Settings.Configurazioni.Conf_ImportDatacollect.DirectoryDatacollectRealTime)

            If Not IO.Directory.Exists(PathPV) Then
                IO.Directory.CreateDirectory(PathPV)
            End If
        Else
            ' Batch mode reads <WorkPath>\DataDC\<store code left-padded with zeros to eight
            ' characters>, so code 123 gives ...\DataDC\00000123. The folder is created when
            ' absent so the file listing below finds a directory.
            PathPV = IO.Path.Combine(IO.Path.Combine(_Config.GetValString(Settings.Configurazioni.TipoConf.ImportDatacollect,
                                                                          Settings.Configurazioni.Conf_ImportDatacollect.DirectoryWorkPath),
                                                     "DataDC"),
                                                     PuntoVendita.Codice.PadLeft(8, "0"c))

            If Not IO.Directory.Exists(PathPV) Then
                IO.Directory.CreateDirectory(PathPV)
            End If
        End If

        Dim objImportDC As ImportDC = Nothing
        Dim arrFiles As IReadOnlyCollection(Of String) = Nothing
        Dim FileCompressi As Boolean = False

        ' Each till model maps to a parser and a top-level file pattern; only the LeonardoWin and
        ' System batch imports read zip archives.
        Select Case PuntoVendita.CodModelloCasse
            Case Base.Enumerati.PuntoVendita_CodModelloCasse.eLeonardoWin 'LeonardoWin/NetPOS
                objImportDC = New ImportNetPosDC()

                If ImportRealtime Then
                    arrFiles = Microsoft.VisualBasic.FileIO.FileSystem.GetFiles(PathPV, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "DCASCII.???")
                    FileCompressi = False
                Else
                    arrFiles = Microsoft.VisualBasic.FileIO.FileSystem.GetFiles(PathPV, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "DA*.zip")
                    FileCompressi = True
                End If

            Case Base.Enumerati.PuntoVendita_CodModelloCasse.eSystem,
                 Base.Enumerati.PuntoVendita_CodModelloCasse.eSystemOrafo
                objImportDC = New ImportSystemDC()

                If ImportRealtime Then
                    arrFiles = Microsoft.VisualBasic.FileIO.FileSystem.GetFiles(PathPV, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "CopiaSct.???")
                    FileCompressi = False
                Else
                    arrFiles = Microsoft.VisualBasic.FileIO.FileSystem.GetFiles(PathPV, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "DC*.Zip")
                    FileCompressi = True
                End If

            Case Base.Enumerati.PuntoVendita_CodModelloCasse.eProcas
                objImportDC = New ImportBelteNix()

                If ImportRealtime Then
                    arrFiles = Microsoft.VisualBasic.FileIO.FileSystem.GetFiles(PathPV, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "Cassa.all")
                    FileCompressi = False
                Else
                    arrFiles = Microsoft.VisualBasic.FileIO.FileSystem.GetFiles(PathPV, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "Vendite*.txt")
                    FileCompressi = False
                End If
            ' LeonardoMicro and MPoint set no parser, so their stores import nothing, just like
            ' unlisted models.
            Case Base.Enumerati.PuntoVendita_CodModelloCasse.eLeonardoMicro

            Case Base.Enumerati.PuntoVendita_CodModelloCasse.eMPoint

            Case Else
                objImportDC = Nothing

        End Select

        ' Import runs only with a parser and at least one matching file; otherwise neither the
        ' start nor the end message is logged.
        If objImportDC IsNot Nothing AndAlso arrFiles IsNot Nothing AndAlso arrFiles.Count > 0 Then
            Using objArtCodiciCassa As New Articoli.ArtCodiciCassa(_DBParams)
                Dim Campi() As String = {"Codice",
                                         "AliquotaIVA",
                                         "CodRepCassa",
                                         "CodRaccoltaFid"
                                        }

                ' The parser gets the till article list before any file is normalized, and the
                ' list is loaded once per store.
                objImportDC.ArtCodiciCassa = objArtCodiciCassa.ItemList(Campi)

            End Using

            ' One store object serves every file of this store; its dsScontrini is replaced for
            ' each file before Execute.
            Using objMemorizzaScontrini As New MemorizzaScontrini(_DBParams) With {
                .PuntoVendita = PuntoVendita,
                .IDNF = _Config.GetValArrayString(Settings.Configurazioni.TipoConf.ImportDatacollect, Settings.Configurazioni.Conf_ImportDatacollect.IDNFArray),
                .ImportaScontriniNF = _Config.GetValBoolean(Settings.Configurazioni.TipoConf.ImportDatacollect, Settings.Configurazioni.Conf_ImportDatacollect.ImportaScontriniNF, False)
                }
                ' Only realtime imports supply the latest receipt start per till register.
                If ImportRealtime Then
                    objImportDC.InfoScontriniImportRealTime = GetInfoScontriniImportRealTime(PuntoVendita.ID)
                End If

                [Shared].Log.WriteLog([Shared].Log.LevelType.INFO, [Shared].Log.LoggerType.EVENT_LOG, $"Avvio importazione DC Modello Casse: '{PuntoVendita.CodModelloCasse}'")

                For Each FileDC As String In arrFiles
                    Try
                        ' The same parser is reused, so each file's dataset replaces the previous
                        ' file's before it is stored.
                        objImportDC.Normalizza(FileDC, -1, FileCompressi)
                        objMemorizzaScontrini.dsScontrini = objImportDC.dsScontrini
                        objMemorizzaScontrini.Execute()

                        ' Only uncompressed batch files, here the Procas Vendite*.txt files, are
                        ' renamed and compressed; realtime files stay in place. Vendite01.txt
                        ' becomes E<yyyyMMddHHmmss>_Vendite01 with no extension, which
                        ' Vendite*.txt no longer matches.
                        If Not ImportRealtime AndAlso Not FileCompressi Then
                            Dim NuovoFileDC As String = "E" & Now.ToString("yyyyMMddHHmmss_") & IO.Path.GetFileNameWithoutExtension(FileDC)

                            Microsoft.VisualBasic.FileIO.FileSystem.RenameFile(FileDC, NuovoFileDC) 'Cambio l'estensione per non poterlo più sviluppare

                            Dim p7z As New Sydadex.Shared.SevenZipCompress
                            p7z.Compress(IO.Path.Combine(IO.Path.GetDirectoryName(FileDC), NuovoFileDC), Nothing, True)
                        ElseIf FileCompressi Then
                            Dim NuovoFileDC As String = "E" & Now.ToString("yyyyMMddHHmmss_") & IO.Path.GetFileName(FileDC)

                            Microsoft.VisualBasic.FileIO.FileSystem.RenameFile(FileDC, NuovoFileDC)
                        End If
                    Catch ex As Exception
                        ' A failure is logged and the loop moves on to the next file. If it
                        ' happened before the rename, the file keeps its name and is picked up
                        ' again on the next run.
                        [Shared].Log.WriteLog([Shared].Log.LevelType.ERROR_, [Shared].Log.LoggerType.EVENT_LOG, $"Errore elaborazione file: {FileDC}")
                        [Shared].Log.WriteLog([Shared].Log.LevelType.ERROR_, [Shared].Log.LoggerType.EVENT_LOG, ex.Message)
                        [Shared].Log.WriteLog([Shared].Log.LevelType.ERROR_, [Shared].Log.LoggerType.MGR_EVENT, Nothing, ex)

                    End Try
                Next

            End Using

            [Shared].Log.WriteLog([Shared].Log.LevelType.INFO, [Shared].Log.LoggerType.EVENT_LOG, $"Termine importazione DC")

        End If

    End Sub

    Public Sub Execute(Optional ByVal ImportRealtime As Boolean = False)
        ' ToString("D") gives each enum's numeric value, so the IN list holds integers. Stores
        ' flagged as external warehouse and these two till models are excluded, and the remaining
        ' stores are processed one after another.
        Dim NoModelloCasse As String() = {Base.Enumerati.PuntoVendita_CodModelloCasse.eMagazzinoEsterno.ToString("D"),
                                          Base.Enumerati.PuntoVendita_CodModelloCasse.eShopDirector.ToString("D")}
        Dim Where0 As String = $"FLMagEsterno = 0 AND NOT CodModelloCasse IN ({String.Join(",", NoModelloCasse)})"

        Using PuntiVendita As New PuntiVendita(_DBParams)
            For Each ID As Integer In PuntiVendita.GetItemIDs(Where0)
                Execute(PuntiVendita.GetItem(ID), ImportRealtime)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Imports one receipt passed as text, always parsed in the System format. It uses the same
    ''' deactivation check as the file import, but supplies no realtime register info and touches no
    ''' files.
    ''' </summary>
    Public Sub Execute(ByVal PuntoVendita As PuntiVendita.PuntoVendita, ByVal ReceiptContent As String)
        [Shared].Log.MDCSet("PuntoVendita", $"PV {PuntoVendita.Codice}")

        If PuntoVendita.DataDisattivazione <> #1/1/1900# AndAlso PuntoVendita.DataDisattivazione < Now.Date Then
            [Shared].Log.WriteLog([Shared].Log.LevelType.INFO, [Shared].Log.LoggerType.EVENT_LOG, $"Punto vendita disattivato.")
            Exit Sub
        End If

        Dim objImportDC As ImportDC = New ImportSystemDC()
        ' Prize bookings look their till code up here, as in the batch import.
        Using objArtCodiciCassa As New Articoli.ArtCodiciCassa(_DBParams)
            objImportDC.ArtCodiciCassa = objArtCodiciCassa.ItemList({"Codice", "AliquotaIVA", "CodRepCassa", "CodRaccoltaFid"})
        End Using

        Using objMemorizzaScontrini As New MemorizzaScontrini(_DBParams) With {
              .PuntoVendita = PuntoVendita,
              .IDNF = _Config.GetValArrayString(Settings.Configurazioni.TipoConf.ImportDatacollect, Settings.Configurazioni.Conf_ImportDatacollect.IDNFArray),
              .ImportaScontriniNF = _Config.GetValBoolean(Settings.Configurazioni.TipoConf.ImportDatacollect, Settings.Configurazioni.Conf_ImportDatacollect.ImportaScontriniNF, False),
              .dsScontrini = objImportDC.NormalizzaScontrino(ReceiptContent)
              }
            ' Stores the dataset that NormalizzaScontrino produced in the initializer, which ran
            ' after the article codes were loaded above.
            objMemorizzaScontrini.Execute()

        End Using

    End Sub

    ''' <summary>
    ''' The only place _DBParams and _MSSQLServer are set; Config still has to be assigned
    ''' separately.
    ''' </summary>
    Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
        _DBParams = DBParams
        _MSSQLServer = New MSSqlServer()
    End Sub

End Class
