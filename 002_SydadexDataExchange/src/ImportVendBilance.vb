' Imports scale sales from fixed-width text files in a folder into the database, with one
' stored-procedure call per sale row. Start finds the matching files and sends each one to the
' parser for the store's scale model. It then renames the file with a timestamp prefix and
' compresses it, logging any failure and moving on to the next file. The parser looks up the scale
' counter and article IDs and passes each row to AddItem. AddItem uses the single connection
' opened in the constructor and closed in Dispose. PuntoVendita and PathRootFile must be set
' before Start.
Imports Sydadex.Anag
Imports Sydadex.Anag.Articoli
Imports Sydadex.Anag.PuntiVendita
Imports Sydadex.Base
Imports Sydadex.Shared
Imports System.IO

Public Class ImportVendBilance
    Implements IDisposable

    Private _DBConn As SqlClient.SqlConnection = Nothing
    Private _DBParams As Sydadex.DB.SqlServer.MSSqlServer.DBParams
    Private _PuntoVendita As Anag.PuntiVendita.PuntoVendita
    Private _PathRootFile As String
    Public Property PuntoVendita As Anag.PuntiVendita.PuntoVendita
        Get
            PuntoVendita = _PuntoVendita
        End Get
        Set(value As Anag.PuntiVendita.PuntoVendita)
            _PuntoVendita = value
        End Set
    End Property
    Public Property PathRootFile As String
        Get
            PathRootFile = _PathRootFile
        End Get
        Set(value As String)
            _PathRootFile = value
        End Set
    End Property

    ''' <summary>
    ''' Inserts one sale through uspInsVendPluBilancia on the shared connection; the code type is
    ''' sent as its numeric enum value through ToString("D"), not as its name.
    ''' </summary>
    Private Sub AddItem(ByVal IDPV As Integer, ByVal [Data] As Date, ByVal IDBancoBilancia As Integer,
                        ByVal CodPLU As String, ByVal IDArt As Integer,
                        ByVal Quantita As Decimal, ByVal NumPezzi As Integer, ByVal Importo As Decimal,
                        ByVal CodiceCassa As String, ByVal CodTipo As Enumerati.ArtCodiceBilancia_Tipo)

        Dim StoredProc As New Sydadex.DB.SqlServer.MSSqlServer.SqlDBStoredProc("uspInsVendPluBilancia", Nothing, Nothing) With {
            .ParamNames = {"@IDPV", "@Data", "@IDBancoBilancia", "@CodPLU", "@IDArt", "@Quantita", "@NumPezzi", "@Importo", "@CodiceCassa", "@CodTipoArt"},
            .ParamValues = {IDPV, [Data], IDBancoBilancia, CodPLU, IDArt, Quantita, NumPezzi, Importo, CodiceCassa, CodTipo.ToString("D")}
        }
        Dim DBObj As New Sydadex.DB.SqlServer.MSSqlServer
        DBObj.ExecStoredProcedure(StoredProc, _DBConn, DB.SqlServer.MSSqlServer.ReturnValueType.RowsAffected)

    End Sub

    ''' <summary>
    ''' Reads lines until ReadLine returns Nothing and cuts every field by fixed position, so a line
    ''' shorter than 58 characters throws and stops the rest of the file; Start catches and logs it.
    ''' </summary>
    Private Sub ImportVendZenith(ByVal FullFileName As String)
        Dim DataRow As String
        Dim VendData As Date
        Dim IDBancoBilancia As Integer
        Dim CodPLU As String, IDArt As Integer, Quantita As Decimal, NumPezzi As Integer, Importo As Decimal, CodiceCassa As String
        Dim ArtCodBil_Tipo As Enumerati.ArtCodiceBilancia_Tipo
        Using BancoBilancia As New BanchiBilancia(_DBParams)
            Using ArtCodBilancia As New ArtCodiciBilancia(_DBParams)
                Using SR As New StreamReader(FullFileName)
                    Do
                        DataRow = SR.ReadLine()
                        If DataRow Is Nothing Then
                            Exit Do
                        End If
                        ' The character at offset 53 picks the code type: "0" means PLU, and any
                        ' other character means GS1.
                        ArtCodBil_Tipo = If(DataRow.Substring(53, 1).Equals("0"), Enumerati.ArtCodiceBilancia_Tipo.CodArtPLU, Enumerati.ArtCodiceBilancia_Tipo.CodArtGS1)
                        VendData = Date.ParseExact(DataRow.Substring(0, 8), "ddMMyyyy", Globalization.CultureInfo.InvariantCulture)
                        ' The four characters at offset 54 are parsed as a Byte, so a value above
                        ' 255 throws an OverflowException.
                        IDBancoBilancia = BancoBilancia.GetItemID(Byte.Parse(DataRow.Substring(54, 4)), False)
                        CodPLU = DataRow.Substring(8, 6) '6 cifre 
                        Quantita = Decimal.Parse(DataRow.Substring(15, 8)) '8 cifre
                        ' Only PLU rows are rescaled, so "00001250" becomes 1.25; GS1 quantities
                        ' are kept as read.
                        If ArtCodBil_Tipo = Enumerati.ArtCodiceBilancia_Tipo.CodArtPLU Then
                            'Nel caso di prezzo al KG, il peso deve essere diviso per 1000
                            Quantita = decimal.Divide(Quantita, 1000)
                        End If
                        NumPezzi = Integer.Parse(DataRow.Substring(23, 6)) '6 cifre
                        ' The amount has two implied decimals, so "0000001999" becomes 19.99.
                        Importo = Decimal.Divide(Decimal.Parse(DataRow.Substring(29, 10)), 100) '10 cifre
                        CodiceCassa = DataRow.Substring(39, 13)  '13 cifre
                        ' Rows whose scale counter lookup returns -1 are skipped without being
                        ' inserted.
                        If IDBancoBilancia <> -1 Then
                            If Not String.IsNullOrEmpty(CodPLU) Then
                                IDArt = ArtCodBilancia.GetItemIDArt(CodPLU)
                                AddItem(Me.PuntoVendita.ID, VendData, IDBancoBilancia, CodPLU, IDArt, Quantita, NumPezzi, Importo, CodiceCassa, ArtCodBil_Tipo)
                            End If
                        End If
                    Loop
                End Using
            End Using
        End Using

    End Sub
    Public Sub Start()
        Dim Files() As String
        Dim ExportFileName As String
        If Not Directory.Exists(_PathRootFile) Then
            Directory.CreateDirectory(_PathRootFile)
        End If
        ' Only top-level files are searched; renamed files start with "E", so they no longer match
        ' the pattern on later runs.
        Files = Directory.GetFiles(_PathRootFile, "VendBilance*.TXT", SearchOption.TopDirectoryOnly)
        For Each FullFilePath As String In Files
            Try
                ' For any model other than Zenith nothing is imported, but the file is still
                ' renamed and compressed.
                Select Case Me.PuntoVendita.CodModelloBilance
                    Case Enumerati.PuntoVendita_CodModelloBilance.Zenith
                        ImportVendZenith(FullFilePath)
                End Select
                ' The name becomes "E", the timestamp, "_" and the original name without its
                ' extension, in upper case; for example, VendBilance01.txt becomes
                ' E<yyyyMMddHHmmss>_VENDBILANCE01.
                ExportFileName = ("E" & Now.ToString("yyyyMMddHHmmss_") & Path.GetFileNameWithoutExtension(FullFilePath)).ToUpper()
                ' RenameFile takes only a new name, so the file stays in its folder; this is why
                ' the compress call rebuilds the path from the original directory.
                Microsoft.VisualBasic.FileIO.FileSystem.RenameFile(FullFilePath, ExportFileName)
                Dim SevenzipComp As New SevenZipCompress
                SevenzipComp.Compress(Path.Combine(Path.GetDirectoryName(FullFilePath), ExportFileName), Nothing, True)
            Catch ex As Exception
                Log.WriteLog(Log.LevelType.Error, Log.LoggerType.Log, "Errore elaborazione file venduto bilance " & FullFilePath)
                Log.WriteLog(Log.LevelType.Error, Log.LoggerType.Event, Nothing, ex)
            End Try
        Next
    End Sub

    Public Sub New(ByVal DBParams As DB.SqlServer.MSSqlServer.DBParams)
        _DBParams = DBParams
        ' One connection is opened here and reused by every AddItem call until Dispose.
        _DBConn = New Sydadex.DB.SqlServer.MSSqlServer().OpenDBConn(_DBParams, 400, 120)
    End Sub


#Region "IDisposable Support"
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' The connection is closed and released only if it is still open.
                If _DBConn.State = ConnectionState.Open Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    _DBConn = Nothing
                End If
            End If
        End If
        ' Set even when disposing is False, so any later call does nothing.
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
