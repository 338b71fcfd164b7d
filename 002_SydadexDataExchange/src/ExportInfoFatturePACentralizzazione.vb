' Exports invoice data for points of sale that use the Cripto_Cassa till model and are neither
' external warehouses nor deposits. The constructor reads that list once into _dtPuntiVendita.
' Execute first writes the billing clients not yet exported to one temporary file, which is copied
' to every listed point of sale. Then, for each point of sale, it writes that point's flagged
' invoice documents to a temporary file that is copied only under that point's code. Each record
' is flagged right after its line is written, and SmistaTmpFile hands out and deletes every
' temporary file.
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports System.IO
Imports Sydadex.Anag
Imports Sydadex.Shared

Public Class ExportInfoFatturePACentralizzazione : Inherits ExportTracciatiBase : Implements IDisposable

    ''' <summary>
    ''' _PathRoot is the single output folder for every copy, so points of sale are told apart only
    ''' by the code inside the file name.
    ''' </summary>
    Private ReadOnly _DBParams As Sydadex.DB.SqlServer.MSSqlServer.DBParams, _PathRoot As String
    Private ReadOnly _dtPuntiVendita As DataTable

#Region "Private Methods"

    ''' <summary>
    ''' With no CodPV the file is copied once per row of _dtPuntiVendita; with a CodPV it is copied
    ''' once, under that code. An empty temporary file is not copied but is still deleted, and a
    ''' missing one is left alone.
    ''' </summary>
    Private Sub SmistaTmpFile(ByVal TmpFullFileName As String, Optional ByVal CodPV As String = Nothing)

        If FileIO.FileSystem.FileExists(TmpFullFileName) Then
            If (FileIO.FileSystem.GetFileInfo(TmpFullFileName).Length > 0L) Then
                If String.IsNullOrEmpty(CodPV) Then
                    For Each dr As DataRow In _dtPuntiVendita.Rows
                        ' The name suffix is the current time yyMMddHHmmssfff read as a Long
                        ' and written in base 36. A name already present in the folder is not
                        ' reused.
                        Dim DestFileName As String = GetDestFileName(dr("Codice").ToString())
                        FileIO.FileSystem.CopyFile(TmpFullFileName, DestFileName, True)
                    Next

                Else
                    Dim DestFileName As String = GetDestFileName(CodPV)
                    FileIO.FileSystem.CopyFile(TmpFullFileName, DestFileName, True)
                End If
            End If
            ' Deleting after all copies are made keeps one temporary file from piling up per call,
            ' and this also happens for a zero-length file.
            FileIO.FileSystem.DeleteFile(TmpFullFileName)
        End If
    End Sub

    ''' <summary>
    ''' Loops until the timestamped name is free. Sleep(1) lets the millisecond part of the clock
    ''' move on, so copies made in the same millisecond for the same code get different names. The
    ''' 15-digit stamp fits in a Long before it is encoded.
    ''' </summary>
    Private Function GetDestFileName(ByVal CodPV As String) As String
        Dim DestFileName As String
        Do
            DestFileName = IO.Path.Combine(_PathRoot, String.Format("TPDocSede_{0}_{1}.txt", CodPV, Stringhe.Base36Encode(Long.Parse(DateAndTime.Now.ToString("yyMMddHHmmssfff")))))
            If Not FileIO.FileSystem.FileExists(DestFileName) Then Return DestFileName
            System.Threading.Thread.Sleep(1)
        Loop
    End Function

    Private Sub ExportClientiFatt()

        Dim tmpFile As String = FileIO.FileSystem.GetTempFileName()

        Using swFileClientiFatt As New System.IO.StreamWriter(tmpFile, False, New System.Text.UTF8Encoding(False))

            Using clFatt As New ClientiFatt(_DBParams)
                ' Only clients with FLEsportato = 0 are read, and each one is passed to
                ' SetExportFlag as soon as its line is written.
                Dim Filtro As String = String.Concat("FLEsportato", " = 0")
                Dim ids As Collection(Of Integer) = clFatt.GetItemIDs(Filtro, Nothing, 0)
                For Each id As Integer In ids

                    swFileClientiFatt.WriteLine(GetRecordClientiFatt(clFatt.GetItem(id)))
                    clFatt.SetExportFlag(id)
                Next

            End Using
            swFileClientiFatt.Close()
        End Using

        SmistaTmpFile(tmpFile, Nothing)
    End Sub

    Private Sub ExportDocVendInfoFatturaPA(ByVal IDPV As Integer, ByVal CodPV As String)

        Dim tmpFile As String = FileIO.FileSystem.GetTempFileName()

        Using swFileInfoFatturaPA As New System.IO.StreamWriter(tmpFile, False, New System.Text.UTF8Encoding(False))

            Using docVend As New Doc.DocVendTestate(_DBParams)

                ' The three invoice kinds are turned into their numeric enum values as decimal
                ' strings, so they can be joined with commas into the SQL IN list of the filter.
                Dim arrCodTipoFatt As String() = {CInt(Base.Enumerati.DocVendTestata_Tipo.Fattura).ToString("D"), CInt(Base.Enumerati.DocVendTestata_Tipo.FatturaSempl).ToString("D"), CInt(Base.Enumerati.DocVendTestata_Tipo.FatturaDiff).ToString("D")}
                Dim Filtro As String =
                    String.Format("{0} = {1} AND {2} IN ({3}) AND {4} = 1", "IDPV", IDPV, "CodTipo", String.Join(",", arrCodTipoFatt), "FLEsportaInfoFatturaPA")
                ' Ordered by Data, so each point's file lists its documents by date.
                Dim ids As Collection(Of Long) = docVend.GetItemIDs(Filtro, "Data")

                Dim id As Long

                For i As Integer = 0 To ids.Count - 1
                    id = ids.Item(i)

                    swFileInfoFatturaPA.WriteLine(GetRecordInfoFatturaPA(docVend.GetItem(id)))
                    docVend.SetEsportaInfoFatturaPAFlag(id)

                Next
            End Using
            swFileInfoFatturaPA.Close()
        End Using

        ' Copied only under this point's code, unlike the client file, which goes to every point.
        SmistaTmpFile(tmpFile, CodPV)
    End Sub

#End Region

#Region "Public Methods"

    Public Sub Execute()

        ExportClientiFatt()

        ' Clients are exported once before this loop, so the shared client file is written before
        ' any point's document file.
        For Each dr As DataRow In _dtPuntiVendita.Rows
            ExportDocVendInfoFatturaPA(CInt(dr("IDPV")), dr("Codice").ToString())
        Next

    End Sub

#End Region

#Region "Constructors"

    Public Sub New(ByVal DBParams As Sydadex.DB.SqlServer.MSSqlServer.DBParams, ByVal PathRoot As String)
        _PathRoot = PathRoot
        _DBParams = DBParams

        Using pvAnag As New PuntiVendita(_DBParams)

            ' Keeps only points whose CodModelloCasse equals the Cripto_Cassa value and whose
            ' FLMagEsterno and FLDeposito are both 0. The list is ordered by Codice, which sets
            ' the order of the copies and of the document exports.
            Dim Filtro As String = String.Format("{0} = {1:D} AND ", "CodModelloCasse", Sydadex.Base.Enumerati.PuntoVendita_CodModelloCasse.Cripto_Cassa) &
                String.Format("{0} = 0 AND {1} = 0", "FLMagEsterno", "FLDeposito")
            _dtPuntiVendita = pvAnag.ItemList({"IDPV", "Codice"}, Filtro, "Codice", Nothing, Nothing)

        End Using

    End Sub

#End Region

#Region "IDisposable Support"

    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
