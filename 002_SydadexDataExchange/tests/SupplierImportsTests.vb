Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization
Imports Sydadex.Anag
Imports Sydadex.DataExchange
Imports Xunit

Public Class SupplierImportsTests

    Private Shared Function Cartella() As String
        ' Creates a directory with a random name under the temp path and returns its full path.
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    End Function

    <Fact>
    Public Sub ImportExcel_PuliziaEControlli()
        ' ClearInfo, ValidateNormalizedInfo and the three fields are private and reached by
        ' reflection, so renaming any of them breaks this test only when it runs.
        Dim Imp = New ImportExcel(Nothing)
        Dim Priv = BindingFlags.NonPublic Or BindingFlags.Instance
        Dim Clear = Function(Tipo As ImpExcelAnagInfo.TipoAnag, Cod As String, S As String) CStr(GetType(ImportExcel).GetMethod("ClearInfo", Priv).Invoke(Imp, {Tipo, Cod, S}))
        ' Cleaning depends on type and field code. Article field 008 loses '%' and spaces, and
        ' article 006 loses spaces and dots. Offer field 009 loses the euro sign and space but
        ' keeps the decimal comma, and offer 006 is trimmed and upper-cased.
        Assert.Equal("22", Clear(ImpExcelAnagInfo.TipoAnag.Articolo, "008", " 22 %"))
        Assert.Equal("12345678", Clear(ImpExcelAnagInfo.TipoAnag.Articolo, "006", "12 345.678"))
        Assert.Equal("1,50", Clear(ImpExcelAnagInfo.TipoAnag.Offerta, "009", "€ 1,50"))
        Assert.Equal("PZ", Clear(ImpExcelAnagInfo.TipoAnag.Offerta, "006", " pz"))
        ' Each character of the CR LF pair becomes a space, hence the two spaces.
        Assert.Equal("Pasta  corta", Clear(ImpExcelAnagInfo.TipoAnag.Articolo, "003", "Pasta" & vbCrLf & "corta"))

        ' Profilo articoli: 001 e 008 obbligatori con default, 002 obbligatorio senza, 007 enumerato, 010 numerico positivo
        Dim Info As New DataTable
        ' Columns are added without a type, so they are String and the booleans are stored as
        ' their text.
        For Each C In {"Codice", "Descrizione", "FLObbligatoria", "FLNumerico", "FLNumericoPositivo", "Enumerato"}
            Info.Columns.Add(C)
        Next
        Info.Rows.Add("001", "Fornitore", True, False, False, "")
        Info.Rows.Add("002", "Codice", True, False, False, "")
        Info.Rows.Add("007", "Tipo", False, False, False, "|PESO|VOLUME|")
        Info.Rows.Add("008", "IVA", True, True, False, "")
        Info.Rows.Add("010", "Pezzi", False, False, True, "")
        Dim Norm As New DataTable
        For Each C In {"001", "002", "007", "008", "010", ImportExcel.TableField_ChkErrorMsg}
            Norm.Columns.Add(C)
        Next
        Norm.Columns.Add(ImportExcel.TableField_ChkResponse, GetType(Boolean))
        ' Row 0 lacks 001 and 008, which get the testata defaults F01 and 10, and its lower-case
        ' 'peso' passes the enumeration. Row 1 breaks four rules: empty 002, KG outside the list,
        ' 'abc' not numeric and 0 not positive.
        Norm.Rows.Add("", "A1", "peso", "", "6")
        Norm.Rows.Add("F9", "", "KG", "abc", "0")
        Dim Testata As New ImpExcelTestate.ImpExcelTestata
        Testata.SetDefault() : Testata.CodForn = "F01" : Testata.AliquotaIVA = 10
        GetType(ImportExcel).GetField("_ImpExcelTestata", Priv).SetValue(Imp, Testata)
        GetType(ImportExcel).GetField("_dtImpExcelAnagInfo", Priv).SetValue(Imp, Info)
        GetType(ImportExcel).GetField("_dtNormalize", Priv).SetValue(Imp, Norm)
        ' All three fields are set before the private validation is invoked, since it reads them
        ' from the instance.
        GetType(ImportExcel).GetMethod("ValidateNormalizedInfo", Priv).Invoke(Imp, Nothing)

        Assert.Equal({"F01", "10", True, ""}, {Norm.Rows(0)("001"), Norm.Rows(0)("008"), Norm.Rows(0)(ImportExcel.TableField_ChkResponse), Norm.Rows(0)(ImportExcel.TableField_ChkErrorMsg)})
        Assert.False(CBool(Norm.Rows(1)(ImportExcel.TableField_ChkResponse)))
        ' Messages are joined by CR LF in the order of the profile rows: 002, 007, 008, 010.
        Assert.Equal({"Informazione obbligatoria 'Codice' non valorizzata.", "'Tipo' valore non ammesso.", "'IVA' non numerico.", "'Pezzi' non numerico positivo."},
                     Norm.Rows(1)(ImportExcel.TableField_ChkErrorMsg).ToString.Split({vbCrLf}, StringSplitOptions.None))
    End Sub

    <Fact>
    Public Sub DocMaiorana_FileCodiciCassa()
        ' Il lettore Maiorana associa i barcode dal file T????????.TXT: codice fornitore [0,9], barcode da 10; EAN non validi scartati
        Dim Dir = Cartella(), T = Path.Combine(Dir, "T20240315.TXT")
        ' Of the five lines only the first and last give a row. The second is dropped for its EAN,
        ' the empty and short lines are skipped, and trailing spaces do not block the last.
        File.WriteAllLines(T, {"000012345 8001234567897", "000012346 8001234567890", "", "corta", "000012347 8012345678907  "})
        ' No constructor runs on this instance; the method is given only the file path.
        Dim Imp = FormatterServices.GetUninitializedObject(GetType(ImportDocAcqForn))
        Dim Dt = CType(GetType(ImportDocAcqForn).GetMethod("Renvivo_GetDataTableCodiciCassa", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Imp, {T}), DataTable)
        Directory.Delete(Dir, True)
        Assert.Equal({"000012345|8001234567897", "000012347|8012345678907"}, Dt.Rows.Cast(Of DataRow).Select(Function(R) R("CodArtForn") & "|" & R("CodiceCassa")))
        ' Called again after the directory is gone, it returns an empty table instead of throwing.
        Assert.Equal(0, CType(GetType(ImportDocAcqForn).GetMethod("Renvivo_GetDataTableCodiciCassa", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Imp, {T}), DataTable).Rows.Count)
    End Sub

    <Fact>
    Public Sub DocMaiorana_SceglieIlFileTScrittoPerUltimo()
        ' ReadDocMaiorana sceglie il T????????.TXT scritto per ultimo, poi si ferma alla connessione SQL Server.
        ' Date future: su Mono CreationTime è il minore tra scrittura e cambio di stato, cioè adesso.
        Dim Priv = BindingFlags.NonPublic Or BindingFlags.Instance
        ' Writes T20240100.TXT and T20240101.TXT with last-write years Anni(0) and Anni(1), then
        ' reads _dtCodiciCassa after ReadDocMaiorana fails. Its first code, 000000000 or
        ' 000000001, tells which file was loaded.
        Dim Scelto = Function(Anni As Integer()) As Object
                         Dim Dir = Cartella(), Imp = FormatterServices.GetUninitializedObject(GetType(ImportDocAcqForn))
                         For i = 0 To 1
                             File.WriteAllText(Path.Combine(Dir, $"T2024010{i}.TXT"), $"00000000{i} 8001234567897")
                             File.SetLastWriteTime(Path.Combine(Dir, $"T2024010{i}.TXT"), New Date(Anni(i), 1, 1))
                         Next
                         Assert.ThrowsAny(Of Exception)(Sub() GetType(ImportDocAcqForn).GetMethod("ReadDocMaiorana", Priv).Invoke(Imp, {Path.Combine(Dir, "dtmov44v.dat")}))
                         Directory.Delete(Dir, True)
                         Return CType(GetType(ImportDocAcqForn).GetField("_dtCodiciCassa", Priv).GetValue(Imp), DataTable).Rows(0)("CodArtForn")
                     End Function
        ' Nell'ordine in cui la cartella li elenca, in uno dei due casi il più recente viene dopo.
        Assert.Equal({"000000000", "000000001"}, {Scelto({2091, 2090}), Scelto({2090, 2091})})
    End Sub

End Class
