' Pushes fidelity card data from SQL Server to the till system of each point of sale, then flags
' the card movements that were sent as exported. The parameterless Execute chooses the points of
' sale and loads the fidelity dataset through Logica. It hands each store to the per-store
' Execute, which dispatches on the till model code to a NetPos file exporter or to a System
' database writer. TessereNonDomiciliate switches between two modes: one dataset shared by every
' store and flagged once at the end, or a dataset per store flagged right after that store's
' export.
Imports System.Collections.ObjectModel
Imports Sydadex.Shared
Imports Sydadex.DB.SqlServer
Imports Sydadex.Base.Enumerati
Imports Sydadex.Anag
Imports Sydadex.Base
Imports Sydadex.Fidelity

Public Class ExportInfoFidelity

    Private ReadOnly _DBParams As MSSqlServer.DBParams
    Private ReadOnly _strPassPhrase As String

    Private _PathExportTPVariazioni As String
    Public Property PathExportTPVariazioni() As String
        Get
            Return _PathExportTPVariazioni
        End Get
        Set(ByVal Value As String)
            _PathExportTPVariazioni = Value
        End Set
    End Property

    Private _PathExportCasse As String
    Public Property PathExportCasse() As String
        Get
            Return _PathExportCasse
        End Get
        Set(ByVal Value As String)
            _PathExportCasse = Value
        End Set
    End Property

    ''' <summary>
    ''' When True, card data is not tied to a store: one dataset loaded with ID -1 is reused for
    ''' every store and flagged only once.
    ''' </summary>
    Private _TessereNonDomiciliate As Boolean
    Public Property TessereNonDomiciliate() As Boolean
        Get
            Return _TessereNonDomiciliate
        End Get
        Set(ByVal Value As Boolean)
            _TessereNonDomiciliate = Value
        End Set
    End Property

    ''' <summary>
    ''' Marks each movement row as exported using its IDTessFidMov column. A missing or empty table
    ''' returns before the TessFidMovs object is created.
    ''' </summary>
    Private Sub SetFlagExportMovTessFid(ByVal MovsTessFid As DataTable)

        If MovsTessFid Is Nothing OrElse MovsTessFid.Rows.Count = 0 Then Return

        Using TessereFid_Movs As New TessFidMovs(Me._DBParams)
            For Each TF_MovRow As DataRow In MovsTessFid.Rows
                TessereFid_Movs.SetExportFlag(CLng(TF_MovRow("IDTessFidMov")))
            Next
        End Using

    End Sub

    Public Sub Execute(ByVal PuntoVendita As PuntiVendita.PuntoVendita,
                       ByVal InfoFidelity As DataSet)

        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Source, _
                     String.Format("Inizio scrittura informazioni Fidelity PV ID: {0}", PuntoVendita.ID), Nothing, Nothing)

        ' Only codes 1, 3 and 7 have an exporter. Any other code applies nothing, yet the flagging
        ' after the Select still runs for that store.
        Select Case PuntoVendita.CodModelloCasse
            Case 1 'NetPos
                Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Source, _
                             "Inizio export informazioni Fidelity per NetPos.", Nothing, Nothing)
                Dim exp As New Ditron_NetPos
                exp.PuntoVendita = PuntoVendita
                ' Only the NetPos exporter receives a path, PathExportCasse; the System writers
                ' take just the store and the dataset.
                exp.PathExport = _PathExportCasse
                exp.ApplicaInfoFidelity(InfoFidelity)
                Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Source, _
                             "Fine export informazioni Fidelity per NetPos.", Nothing, Nothing)
            Case 3 'Sys
                Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Source, _
                             "Inizio scrittura informazioni Fidelity su DB System.", Nothing, Nothing)
                Dim sys As New SysEVO
                sys.PuntoVendita = PuntoVendita
                sys.ApplicaInfoFidelity(InfoFidelity)
                Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Source, _
                             "Fine scrittura informazioni Fidelity su DB System.", Nothing, Nothing)
            Case 7 'Evolution SQLite
                Dim sys As New SysEVOSQLite
                sys.PuntoVendita = PuntoVendita
                sys.ApplicaInfoFidelity(InfoFidelity)
        End Select

        ' In per-store mode the dataset holds this store's movements, so they are flagged here. In
        ' shared mode the same rows reach every store, so the parameterless Execute flags them
        ' once after its loop.
        If Not Me._TessereNonDomiciliate Then
            SetFlagExportMovTessFid(InfoFidelity.Tables("TesseraFidelity_Movimenti"))
        End If

        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Source, _
                     "Fine scrittura informazioni Fidelity PV ID: " & PuntoVendita.ID, Nothing, Nothing)

    End Sub

    Public Sub Execute()

        Dim Logica As New Logica(Me._DBParams, Me._strPassPhrase)

        Using PuntiVendita As New PuntiVendita(Me._DBParams)

            Dim InfoFidelity As DataSet = Nothing

            ' Shared mode loads the data once before the loop, passing -1 instead of a store ID.
            If Me._TessereNonDomiciliate Then
                InfoFidelity = Logica.GetDatasetTessereFid(-1, Me._strPassPhrase)
            End If

            ' The D format writes the enum members as integers, giving SQL such as "FLMagEsterno =
            ' 0 AND NOT CodModelloCasse IN (n,n,n)". Stores with external warehouse flag set or
            ' those three till models are skipped.
            Dim Where As String = String.Format("{0} = 0 AND NOT {1} IN ({2:D},{3:D},{4:D})", _
                                                "FLMagEsterno", _
                                                "CodModelloCasse", _
                                                PuntoVendita_CodModelloCasse.Epos_3G, _
                                                PuntoVendita_CodModelloCasse.TomprintBill, _
                                                PuntoVendita_CodModelloCasse.SeicentoDl _
                                                )

            Dim IDs As Collection(Of Integer) = PuntiVendita.GetItemIDs(Where, Nothing, 0)

            For i As Integer = 0 To IDs.Count - 1
                Dim IDPuntoVendita As Integer = IDs(i)

                ' In per-store mode each pass replaces the previous store's dataset before
                ' exporting.
                If Not Me._TessereNonDomiciliate Then
                    InfoFidelity = Logica.GetDatasetTessereFid(IDPuntoVendita, Me._strPassPhrase)
                End If

                Me.Execute(PuntiVendita.GetItem(IDPuntoVendita), InfoFidelity)
            Next

            ' This runs even when no store matched, because the shared dataset was loaded before
            ' the loop.
            If Me._TessereNonDomiciliate Then
                SetFlagExportMovTessFid(InfoFidelity.Tables("TesseraFidelity_Movimenti"))
            End If

        End Using

    End Sub

    ''' <summary>
    ''' Both values are kept for building Logica, PuntiVendita and TessFidMovs, and the passphrase
    ''' is also passed to each dataset load.
    ''' </summary>
    Sub New(ByVal DBParams As MSSqlServer.DBParams,
            ByVal PassPhrase As String)
        Me._strPassPhrase = PassPhrase
        Me._DBParams = DBParams
    End Sub

    Public Sub New()

    End Sub

End Class
