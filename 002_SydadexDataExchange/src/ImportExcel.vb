' Loads an Excel import configuration by ID, finds the Excel file, reads one sheet and returns a
' DataTable with one string column per info code configured for the configuration's type. It also
' adds two check columns to each row. The public NormalizeInfo(ID) sets the shared fields
' (configuration, file path, validity dates) and can hand control to the host through events. It
' then calls the private NormalizeInfo, which runs InitNormalizeTable, FillNormalizeTable and
' ValidateNormalizedInfo in that order over _dtNormalize and _dtImpExcelAnagInfo. Nothing is
' returned when the host cancels, and ImportExcelException is thrown for a missing file or sheet.
Imports Sydadex.Shared
Imports Sydadex.Anag
Imports Sydadex.DB.SqlServer
Imports System.Data
Imports System.Data.Common
Imports System.Globalization
Imports System.IO

Public Class ImportExcel

    ''' <summary>
    ''' These two columns are added after all the info-code columns and hold the outcome of
    ''' validation for each row.
    ''' </summary>
    Public Const TableField_ChkResponse As String = "ChkResponse"
    Public Const TableField_ChkErrorMsg As String = "ChkErrorMsg"

    ''' <summary>
    ''' These connection parameters are passed to every data-access object this class creates.
    ''' </summary>
    Private ReadOnly _DBParams As MSSqlServer.DBParams
    ''' <summary>
    ''' Raised only when the configuration asks for file selection. The handler writes the path back
    ''' through FullFileName and must set FileSelected to True, or the import returns Nothing.
    ''' </summary>
    Public Event SelectFile(ByVal Message As String, ByRef FullFileName As String, ByRef FileSelected As Boolean)
    ''' <summary>
    ''' Raised only when the configuration asks for validity dates. The handler overwrites
    ''' DataInizio/DataFine and must set DateIntervalSetted to True, or the import returns Nothing.
    ''' </summary>
    Public Event SetDateValidita(ByVal Message As String, ByRef DataInizio As Date, ByRef DataFine As Date, ByRef DateIntervalSetted As Boolean)
    Public Property ExcelFullFileName As String = String.Empty
    ''' <summary>
    ''' Replaced by the configuration loaded in the public NormalizeInfo. Until then it is an empty
    ''' instance.
    ''' </summary>
    Private _ImpExcelTestata As ImpExcelTestate.ImpExcelTestata = New ImpExcelTestate.ImpExcelTestata
    Private _ExcelFile As ExcelFiles
    Private _dtNormalize As DataTable
    ''' <summary>
    ''' Info definitions for the configuration's type, ordered by Codice. They set the column layout
    ''' and the loop order for both filling and validating.
    ''' </summary>
    Private _dtImpExcelAnagInfo As DataTable
    ''' <summary>
    ''' Both dates default to today. Only a SetDateValidita handler changes them, and they stay as
    ''' set for later calls on the same instance.
    ''' </summary>
    Private _dtaInizio As Date = Now.Date
    Private _dtaFine As Date = Now.Date

    Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
        _DBParams = DBParams
    End Sub

    ''' <summary>
    ''' Cleans a cell value with character removals chosen by type and code. For example, Articolo
    ''' code "008" turns "22 %" into "22", and code "006" turns "1.234 567" into "1234567".
    ''' </summary>
    Private Function ClearInfo(ByVal TipoAnag As ImpExcelAnagInfo.TipoAnag, ByVal CodInfoAnag As String, ByVal Info As String) As String

        Select Case TipoAnag

            Case ImpExcelAnagInfo.TipoAnag.Articolo

                Select Case CodInfoAnag
                    Case "008"
                        Info = Info.Replace("%", String.Empty).Trim
                    Case "002"
                        Info = Info.Replace(Chr(34), String.Empty).Trim
                    Case "026", "009", "007"
                        Info = Info.ToUpper.Trim
                    Case "014", "027", "029", "030", "031", "032", "033"
                        Info = Info.Replace("€", String.Empty).Trim
                    Case "006"
                        Info = Info.Replace(Space(1), String.Empty).Replace(".", String.Empty)
                End Select

            Case ImpExcelAnagInfo.TipoAnag.Offerta

                Select Case CodInfoAnag
                    Case "008"
                        Info = Info.Replace("%", String.Empty).Trim
                    Case "001"
                        Info = Info.Replace(Chr(34), String.Empty).Trim
                    Case "006", "004"
                        Info = Info.ToUpper.Trim
                    Case "019", "009"
                        Info = Info.Replace("€", String.Empty).Trim
                    Case "002"
                        Info = Info.Replace(Space(1), String.Empty).Replace(".", String.Empty)
                    Case "021"
                        Info = Info.Replace("€", String.Empty).Trim
                End Select

        End Select

        ' Applied to every type and code, so a multi-line cell becomes one line. "A" CR LF "B"
        ' becomes "A  B" (two spaces), because only the outer spaces are trimmed.
        Info = Info.Replace(vbCr, Space(1))
        Info = Info.Replace(vbLf, Space(1))

        Return Info.Trim

    End Function

    ''' <summary>
    ''' Puts a configuration-level default into InfoAnag for certain codes. Any other code leaves
    ''' InfoAnag as passed in, which is empty from the only caller. The return value tells the
    ''' caller whether a usable value now exists.
    ''' </summary>
    Private Function ReplaceEmptyInfoWithDefault(ByVal TipoAnag As ImpExcelAnagInfo.TipoAnag, ByVal CodInfoAnag As String, ByRef InfoAnag As String) As Boolean

        Select Case TipoAnag

            Case ImpExcelAnagInfo.TipoAnag.Articolo

                Select Case CodInfoAnag
                    Case "001"
                        InfoAnag = _ImpExcelTestata.CodForn
                    Case "011"
                        InfoAnag = _ImpExcelTestata.CodRepCassa
                    Case "012"
                        InfoAnag = _ImpExcelTestata.CodCategoria
                    Case "013"
                        InfoAnag = _ImpExcelTestata.CodClasse
                    Case "008"
                        ' An AliquotaIVA of -1 yields an empty string, so the function returns
                        ' False for this code.
                        InfoAnag = If(_ImpExcelTestata.AliquotaIVA = -1, String.Empty, _ImpExcelTestata.AliquotaIVA.ToString)
                    Case "005"
                        ' Equal dates give a single "dd/MM/yyyy" value. Different dates give
                        ' "dd/MM/yyyy - dd/MM/yyyy".
                        InfoAnag = If(_dtaInizio = _dtaFine, $"{_dtaInizio:dd/MM/yyyy}", $"{_dtaInizio:dd/MM/yyyy} - {_dtaFine:dd/MM/yyyy}")
                    Case "028", "010"
                        InfoAnag = "1"
                End Select

            Case ImpExcelAnagInfo.TipoAnag.Offerta

                Select Case CodInfoAnag
                    Case "022"
                        InfoAnag = _ImpExcelTestata.CodRepCassa
                    Case "006"
                        InfoAnag = _ImpExcelTestata.SiglaUMAcq
                    Case "008"
                        InfoAnag = If(_ImpExcelTestata.AliquotaIVA = -1, String.Empty, _ImpExcelTestata.AliquotaIVA.ToString)
                End Select

        End Select

        Return Not String.IsNullOrEmpty(InfoAnag)

    End Function

    ''' <summary>
    ''' The CodTipo filter uses the enum's numeric value (format D). Each Codice becomes a column
    ''' name, so duplicate codes would make Columns.Add throw.
    ''' </summary>
    Private Sub InitNormalizeTable()

        Using dAnagInfo As New ImpExcelAnagInfo(_DBParams)
            _dtImpExcelAnagInfo = dAnagInfo.ItemList(Nothing, $"{ImpExcelAnagInfo.Fields.CodTipo} = {_ImpExcelTestata.CodTipo:D}", ImpExcelAnagInfo.Fields.Codice)
        End Using

        _dtNormalize = New DataTable(_ImpExcelTestata.CodTipo.ToString)

        With _dtNormalize

            .BeginInit()

            With .Columns

                Dim _DataRow As DataRow

                For i As Integer = 0 To _dtImpExcelAnagInfo.Rows.Count - 1

                    _DataRow = _dtImpExcelAnagInfo.Rows(i)

                    .Add(New DataColumn(_DataRow(ImpExcelAnagInfo.Fields.Codice).ToString, Type.GetType("System.String")))

                Next

                ' Rows start out valid with no message. ValidateNormalizedInfo overwrites both
                ' values for every row.
                .Add(New DataColumn(TableField_ChkResponse, Type.GetType("System.Boolean")) With {.DefaultValue = True})
                .Add(New DataColumn(TableField_ChkErrorMsg, Type.GetType("System.String")) With {.DefaultValue = String.Empty})

            End With

            .EndInit()

        End With

    End Sub

    ''' <summary>
    ''' Copies each data row of the sheet into _dtNormalize, using the column mapping stored for the
    ''' configuration.
    ''' </summary>
    Private Sub FillNormalizeTable(ByVal SheetName As String)

        ' The first data row index is OffSetRighe plus one when there is a header row. For
        ' example, OffSetRighe 2 with RigaTestata True starts reading at index 3.
        Dim offSet As Integer = _ImpExcelTestata.OffSetRighe

        If _ImpExcelTestata.RigaTestata Then
            offSet += 1
        End If

        Dim CodInfoImp As String
        Dim CodInfoAnag As String
        Dim InfoAnag As String

        Using _ImpExcelMapColonne As New ImpExcelMapColonne(_DBParams)

            Using ExcelFileContentDataTable As DataTable = _ExcelFile.LoadExcelFileContent(SheetName)

                For i As Integer = offSet To ExcelFileContentDataTable.Rows.Count - 1

                    Dim ExcelFileContentDataRow As DataRow = ExcelFileContentDataTable.Rows(i)
                    Dim NormalizeDataRow As DataRow = _dtNormalize.NewRow

                    For Each ImpExcelAnagInfoDataRow As DataRow In _dtImpExcelAnagInfo.Rows

                        CodInfoAnag = ImpExcelAnagInfoDataRow(ImpExcelAnagInfo.Fields.Codice).ToString
                        ' An empty mapping means the info has no source column in the sheet, so
                        ' the value stays empty and is left to validation defaults.
                        CodInfoImp = _ImpExcelMapColonne.GetItemCode(_ImpExcelTestata.ID, CodInfoAnag)

                        If String.IsNullOrEmpty(CodInfoImp) Then
                            InfoAnag = String.Empty
                        Else
                            ' The mapped code is used as the column name of the sheet's DataTable.
                            ' A name the sheet lacks makes the DataRow indexer throw.
                            InfoAnag = ClearInfo(_ImpExcelTestata.CodTipo, CodInfoAnag, ExcelFileContentDataRow(CodInfoImp).ToString.Trim)
                        End If

                        ' A new row holds DBNull, which reads as empty, so the first value is
                        ' assigned. A value already present is joined to the new one with one
                        ' space.
                        If String.IsNullOrEmpty(NormalizeDataRow(CodInfoAnag).ToString) Then
                            NormalizeDataRow(CodInfoAnag) = InfoAnag
                        Else
                            NormalizeDataRow(CodInfoAnag) = NormalizeDataRow(CodInfoAnag).ToString & Space(1) & InfoAnag
                        End If

                    Next

                    ' Every row is added, even one that is fully empty. Validation then flags its
                    ' missing mandatory values.
                    _dtNormalize.Rows.Add(NormalizeDataRow)

                Next

            End Using

        End Using

    End Sub

    ''' <summary>
    ''' Checks each row and gathers every problem into an array, then writes the joined messages and
    ''' the pass flag.
    ''' </summary>
    Private Sub ValidateNormalizedInfo()

        For Each dr As DataRow In _dtNormalize.Rows

            Dim CodInfoAnag As String
            Dim DescrInfoAnag As String
            Dim FLObbligatoria As Boolean
            Dim InfoAnag As String
            Dim ChkErrorMsg As String
            Dim demo As String() = New String() {}

            For i As Integer = 0 To _dtImpExcelAnagInfo.Rows.Count - 1

                Dim ImpExcelAnagInfoDataRow As DataRow = _dtImpExcelAnagInfo.Rows(i)

                CodInfoAnag = ImpExcelAnagInfoDataRow(ImpExcelAnagInfo.Fields.Codice).ToString
                DescrInfoAnag = ImpExcelAnagInfoDataRow(ImpExcelAnagInfo.Fields.Descrizione).ToString.Trim
                FLObbligatoria = CBool(ImpExcelAnagInfoDataRow(ImpExcelAnagInfo.Fields.FLObbligatoria))
                InfoAnag = dr(CodInfoAnag).ToString

                If String.IsNullOrEmpty(InfoAnag) Then

                    If FLObbligatoria Then

                        If ReplaceEmptyInfoWithDefault(_ImpExcelTestata.CodTipo, CodInfoAnag, InfoAnag) Then
                            dr(CodInfoAnag) = InfoAnag
                        Else
                            ' GetUpperBound(0) of the empty array is -1, so the first ReDim makes
                            ' an array of length 1 and puts the message at index 0.
                            ReDim Preserve demo(demo.GetUpperBound(0) + 1)
                            demo(demo.GetUpperBound(0)) = $"Informazione obbligatoria '{DescrInfoAnag}' non valorizzata."
                        End If

                    Else

                        If ReplaceEmptyInfoWithDefault(_ImpExcelTestata.CodTipo, CodInfoAnag, InfoAnag) Then
                            dr(CodInfoAnag) = InfoAnag
                        End If

                    End If

                    ' Skips the type checks, so a value taken from a default is never checked as
                    ' numeric or enumerated.
                    Continue For

                End If

                Dim FLNumerico As Boolean = CBool(ImpExcelAnagInfoDataRow(ImpExcelAnagInfo.Fields.FLNumerico))
                Dim FLNumericoPositivo As Boolean = CBool(ImpExcelAnagInfoDataRow(ImpExcelAnagInfo.Fields.FLNumericoPositivo))
                Dim LstEnumerato As String = ImpExcelAnagInfoDataRow(ImpExcelAnagInfo.Fields.Enumerato).ToString.Trim
                Dim ValoreNumerico As Decimal

                ChkErrorMsg = String.Empty

                ' Only the first true flag is applied, in the order numeric, then positive
                ' numeric, then enumerated list.
                If FLNumerico Then

                    Try

                        ' NumberStyles.Any with the current culture also accepts currency symbols,
                        ' group separators and signs. Under an Italian culture, "1.234,5" parses
                        ' as 1234.5.
                        If Not Decimal.TryParse(InfoAnag, System.Globalization.NumberStyles.Any, CultureInfo.CurrentCulture, ValoreNumerico) Then
                            ChkErrorMsg = $"'{DescrInfoAnag}' non numerico."
                        End If

                    Catch ex As Exception
                        ChkErrorMsg = $"'{DescrInfoAnag}' non numerico."
                    End Try

                ElseIf FLNumericoPositivo Then

                    Try

                        If Decimal.TryParse(InfoAnag, System.Globalization.NumberStyles.Any, CultureInfo.CurrentCulture, ValoreNumerico) Then
                            ' Zero fails this check as well as negative values.
                            If ValoreNumerico <= 0 Then
                                ChkErrorMsg = $"'{DescrInfoAnag}' non numerico positivo."
                            End If
                        Else
                            ChkErrorMsg = $"'{DescrInfoAnag}' non numerico."
                        End If

                    Catch ex As Exception
                        ChkErrorMsg = $"'{DescrInfoAnag}' non numerico."
                    End Try

                ElseIf Not String.IsNullOrEmpty(LstEnumerato) Then

                    ' The list is expected as "|A|B|". The value is uppercased but the list is
                    ' not, so "s" matches "|S|N|" only because "S" is stored in uppercase.
                    If LstEnumerato.IndexOf("|" & InfoAnag.ToUpper & "|") = -1 Then
                        ChkErrorMsg = $"'{DescrInfoAnag}' valore non ammesso."
                    End If

                End If

                If Not String.IsNullOrEmpty(ChkErrorMsg) Then
                    ReDim Preserve demo(demo.GetUpperBound(0) + 1)
                    demo(demo.GetUpperBound(0)) = ChkErrorMsg
                End If

            Next

            dr(TableField_ChkErrorMsg) = String.Join(vbCrLf, demo)
            ' A row passes only if it collected no messages.
            dr(TableField_ChkResponse) = demo.Length = 0

        Next

    End Sub

    ''' <summary>
    ''' Relies on fields set by the public overload. Init must come before Fill, because the columns
    ''' must exist, and Validate reads what Fill wrote.
    ''' </summary>
    Private Function NormalizeInfo() As DataTable

        _ExcelFile = New ExcelFiles(_ExcelFullFileName, False)

        Dim SheetName As String

        If _ImpExcelTestata.UsaPrimoFoglio Then
            ' Uses TABLE_NAME from the first row of the workbook's sheet list.
            SheetName = _ExcelFile.LoadExcelFileInfo.Rows(0).Item("TABLE_NAME").ToString.Trim
        Else
            SheetName = _ImpExcelTestata.NomeFoglio
            If Not _ExcelFile.SheetExist(SheetName) Then
                Throw New ImportExcelException($"Il foglio '{SheetName}' non esiste nel file Excel '{_ExcelFullFileName}'.")
            End If
        End If

        InitNormalizeTable()
        FillNormalizeTable(SheetName)
        ValidateNormalizedInfo()
        ' Returns the shared field itself, which is rebuilt on every call.
        Return _dtNormalize

    End Function

    ''' <summary>
    ''' Entry point. Loads the configuration, picks the file path and dates, and then normalizes.
    ''' </summary>
    Public Function NormalizeInfo(ByVal IDImpExcelTestata As Integer) As DataTable

        Using ImpExcelTestata As New ImpExcelTestate(_DBParams)
            _ImpExcelTestata = ImpExcelTestata.GetItem(IDImpExcelTestata)
        End Using

        _ExcelFullFileName = _ImpExcelTestata.FullFileName

        If _ImpExcelTestata.SelFile Then

            Dim FileSelected As Boolean = False

            ' With no handler attached, FileSelected stays False and the method returns Nothing.
            ' No existence check is made on a path chosen here.
            RaiseEvent SelectFile("Selezionare il file Excel da cui importare i dati.", _ExcelFullFileName, FileSelected)

            If Not FileSelected Then
                Return Nothing
            End If

        Else

            If Not File.Exists(_ExcelFullFileName) Then
                Throw New ImportExcelException($"File '{_ExcelFullFileName}' non trovato.")
            End If

        End If

        If _ImpExcelTestata.ChiediDateValidita Then

            Dim ValoriSettati As Boolean = False

            ' The handler writes directly into _dtaInizio/_dtaFine. These later become the default
            ' text for Articolo code "005".
            RaiseEvent SetDateValidita("Impostare un periodo di validità", _dtaInizio, _dtaFine, ValoriSettati)

            If Not ValoriSettati Then Return Nothing

        End If

        Return NormalizeInfo()

    End Function

End Class

''' <summary>
''' Thrown when the file or the configured sheet is missing. The constructors only pass their
''' arguments on to Exception.
''' </summary>
<Serializable>
Public Class ImportExcelException
    Inherits Exception
    Public Sub New()
    End Sub
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
    Public Sub New(ByVal message As String, ByVal inner As Exception)
        MyBase.New(message, inner)
    End Sub
End Class
