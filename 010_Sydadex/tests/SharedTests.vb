Imports Sydadex.Shared
Imports Xunit

Public Class SharedTests

    <Fact>
    Public Sub IVA_ScorporoEAggiunta()
        ' Removing 22% VAT from 122 divides by 1.22, which gives 100.
        Assert.Equal(100D, MathFunctions.MenoIVA(122D, 22D, 2))
        Assert.Equal(8.2D, MathFunctions.MenoIVA(10D, 22D)) ' 8.1967..: senza decimali arrotonda a 2
        Assert.Equal(8.196721D, Math.Round(MathFunctions.MenoIVA(10D, 22D, 0), 6)) ' 0 = nessun arrotondamento
        ' ImportTPOrdini: Imposta = PiuIVA(Imponibile) - Imponibile; 10.01 * 1.22 = 12.2122
        Assert.Equal(2.2D, MathFunctions.PiuIVA(10.01D, 22D, 2) - 10.01D)
        Assert.Equal(0.055D, MathFunctions.PiuIVA(0.05D, 10D, 3)) ' arrotondamento per eccesso sul 5
        ' Taking 10% off 5 gives 4.5, kept to three decimals.
        Assert.Equal(4.5D, MathFunctions.MenoPercentuale(5D, 10D, 3)) ' aggio tabacchi
    End Sub

    <Fact>
    Public Sub ImportoNetto_ScontiInCascata()
        ' The discounts apply in cascade: 100 less 10% is 90, then less 5% is 85.5, not 85.
        Assert.Equal(85.5D, MathFunctions.ImportoNetto(100D, 0D, 0D, 0D, "10+5"))
        ' 100 - 10% - 3 + 2% di 100 + 1
        Assert.Equal(90D, MathFunctions.ImportoNetto(100D, 1D, 2D, 3D, "10", String.Empty, 0, MathFunctions.TipoFormula.Standard))
        ' Commas and dots are both accepted as decimal separators in the discounts, and 10 becomes
        ' 9 and then 8.55.
        Assert.Equal(8.55D, MathFunctions.ImportoNetto(10D, 0, 0, 0, "10,00+5.00", "", 3, MathFunctions.TipoFormula.Sconto_1_Sconto_2))
        ' With no discounts, the value is only rounded to 3 decimals, and 1.2345 becomes 1.235, so
        ' the midpoint rounds up.
        Assert.Equal(1.235D, MathFunctions.ImportoNetto(1.2345D, 0, 0, 0, "", "", 3))
        ' A Nothing discount string counts as no discount and leaves 12 unchanged.
        Assert.Equal(12D, MathFunctions.ImportoNetto(12D, 0, 0, 0, Nothing))
        ' ImportoLordo è l'inverso: dal netto risale al costo di listino
        Assert.Equal(100D, MathFunctions.ImportoLordo(90D, 1D, 2D, 3D, "10", "", 2, MathFunctions.TipoFormula.Moltiplicazione))
        ' The cascade is undone step by step: 85.5 / 0.95 is 90, and 90 / 0.9 is 100.
        Assert.Equal(100D, MathFunctions.ImportoLordo(85.5D, 0, 0, 0, "10+5", "", 2))
    End Sub

    <Fact>
    Public Sub ImportoRiga_APesoAPezziEScorporo()
        ' A weighed line multiplies the price by the weight: 2.5 × 1.234 is 3.085, which rounds to
        ' 3.09.
        Assert.Equal(3.09D, MathFunctions.ImportoRiga(2.5D, 1D, 1.234D, 22D, False, False).Totale) ' 3.085 al kg
        ' With the fifth argument True, the total is price × quantity, 2.5 × 3 = 7.5, and the zero
        ' weight is ignored.
        Assert.Equal(7.5D, MathFunctions.ImportoRiga(2.5D, 3D, 0D, 22D, True, False).Totale)
        ' The sixth argument True takes 22% VAT out of 12.2, which leaves 10.
        Assert.Equal(10D, MathFunctions.ImportoRiga(12.2D, 1D, 0D, 22D, True, True).Totale)
    End Sub

    <Fact>
    Public Sub eBarCode_CifraDiControlloECodiciBilancia()
        ' Valid codes of 13, 8 and 12 digits pass the check digit test.
        For Each Ok In {"4006381333931", "96385074", "036000291452"}
            Assert.True(eBarCode.IsUpcEanOK(Ok), Ok)
        Next
        ' These are rejected: a changed last digit, a letter, a wrong length, an empty string,
        ' Nothing, and a seven-digit code starting with 2.
        For Each Ko In {"4006381333932", "96385075", "400638133393A", "12345", "", Nothing, "2123456"}
            Assert.False(eBarCode.IsUpcEanOK(Ko), Ko)
        Next
        ' A seven-digit all-numeric code starting with 2 is a scale code. A 13-digit code, a
        ' leading 1 or a letter fails.
        Assert.True(eBarCode.ISBilanciaBarCode("2123456"))
        Assert.False(eBarCode.ISBilanciaBarCode("2123456000000"))
        Assert.False(eBarCode.ISBilanciaBarCode("1123456"))
        Assert.False(eBarCode.ISBilanciaBarCode("21234A6"))
    End Sub

    <Fact>
    Public Sub Base36Encode_ProgressivoInvio()
        Assert.Equal("0", Stringhe.Base36Encode(0))
        Assert.Equal("Z", Stringhe.Base36Encode(35))
        ' The digits run 0-9 and then A-Z, so 250 = 6×36 + 34 gives "6Y".
        Assert.Equal("6Y", Stringhe.Base36Encode(250))
        Assert.Equal("FR5HUGNF", Stringhe.Base36Encode(1234567890123L))
    End Sub

    <Fact>
    Public Sub SevenZipCompress_CompressUncompressBackup()
        ' A fresh folder per run holds every input, archive and extraction, and the Finally block
        ' removes it.
        Dim Dir = IO.Path.Combine(IO.Path.GetTempPath(), "sz" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(Dir)
        Try
            Dim A = IO.Path.Combine(Dir, "VEN00001"), B = IO.Path.Combine(Dir, "DATIGIOR.TXT")
            IO.File.WriteAllText(A, "riga 1" & vbCrLf & "riga 2")
            IO.File.WriteAllText(B, "!15122026!000123456!000087!")
            Dim Zip = IO.Path.Combine(Dir, "TRASMIS_20261215.zip")
            Dim Z As New SevenZipCompress
            ' With the third argument True, the source files are deleted after being added, as the
            ' next assert checks.
            Z.Compress({A, B}, Zip, True, SevenZipCompress.CompressionLevel.Normal, SevenZipCompress.CompressionMethod.Deflate,
                       SevenZipCompress.OutArchiveFormat.Zip, False, False)
            Assert.False(IO.File.Exists(A))
            Dim Out = IO.Path.Combine(Dir, "Temp")
            Assert.True(Z.Uncompress(Zip, Out))
            Assert.Equal("riga 1" & vbCrLf & "riga 2", IO.File.ReadAllText(IO.Path.Combine(Out, "VEN00001")))
            Assert.Equal("!15122026!000123456!000087!", IO.File.ReadAllText(IO.Path.Combine(Out, "DATIGIOR.TXT")))

            ' Compress senza nome archivio: file + ".zip"; BackupFile: sottocartella Backup, sorgente rimosso
            IO.File.WriteAllText(B, "!15122026!000123456!000087!")
            ' With no archive name, the archive is the source path plus ".zip". False keeps the
            ' source.
            Z.Compress(B, Nothing, False)
            Assert.True(IO.File.Exists(B & ".zip"))
            ' BackupFile zips the file into a Backup subfolder under a name ending in
            ' "_DATIGIOR.TXT.zip", and True removes the source.
            Z.BackupFile(B, True)
            Assert.False(IO.File.Exists(B))
            Dim Backup = IO.Directory.GetFiles(IO.Path.Combine(Dir, "Backup"), "*_DATIGIOR.TXT.zip").Single()
            Assert.True(Z.Uncompress(Backup, Out & "2"))
            Assert.Equal("!15122026!000123456!000087!", IO.File.ReadAllText(IO.Path.Combine(Out & "2", "DATIGIOR.TXT")))

            ' A file that is not an archive makes Uncompress return False instead of extracting.
            Assert.False(Z.Uncompress(IO.Path.Combine(Out, "VEN00001"), Out & "3")) ' non è un archivio
        Finally
            IO.Directory.Delete(Dir, True)
        End Try
    End Sub

End Class
