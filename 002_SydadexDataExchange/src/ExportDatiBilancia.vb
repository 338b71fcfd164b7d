' Builds the article-change export files for two kinds of scale from the variations and offers
' datasets by appending fixed-width text records to a file under _PathExport. Each class overrides
' ApplicaVarArticolo with the same two passes. The first pass covers the article lines of offers
' in the selected states, priced with the offer value. The second covers every variation article
' not met in the first pass, with 0 as the offer value. The article IDs collected in the first
' pass are what keep offer articles out of the second, so the passes must run in that order.
' Mettler_WinShop writes up to thirteen typed records per scale code, while Omega writes one long
' record per scale code.
Imports System.IO
Imports Sydadex.Base.Enumerati

''' <summary>
''' Every record this class writes starts with the same header: counter padded to 4, code padded to
''' 6, then a two-digit record type.
''' </summary>
Public Class Mettler_WinShop
    Inherits ExportsBilanceBase

    ''' <summary>
    ''' ApplicaVarArticolo appends to this file name inside _PathExport rather than replacing it.
    ''' </summary>
    Public Const VarArtFileName As String = "4PLU-SEQ"

    Public Sub New(VariazioniArt As DataSet, Offerte As DataSet, IDClusterPrezzi As Integer)
        MyBase.New(VariazioniArt, Offerte, IDClusterPrezzi)
    End Sub

    ''' <summary>
    ''' Record type 1 is 128 characters: counter 4, code 6, type 2, description 100, counter
    ''' again 4, then 1+2+1+7+1. For any other CodTipo than the two weight types the weight
    ''' character is a space.
    ''' </summary>
    Private Function GetRecordTipo1(ByRef drArt As DataRow, ByRef drArtPLUBilancia As DataRow) As String
        Dim sb As New Text.StringBuilder

        ' PadLeft only widens, so a counter longer than four digits or a code longer than six is
        ' written whole and shifts every later field; the same holds for every padded field in the
        ' builders below.
        sb.Append(drArtPLUBilancia("NumBancoBilancia").ToString.PadLeft(4, "0"))
        sb.Append(drArtPLUBilancia("Codice").ToString.PadLeft(6, "0"))
        sb.Append("01")

        ' The description comes from the base helper with 100 as its limit, and PadRight then
        ' fills a shorter result with spaces up to exactly 100.
        Dim tmp As String = GetDescrArtBreve(drArtPLUBilancia("Descrizione").ToString, drArt("Descrizione").ToString, drArt("DescrBreve").ToString, 100, False)
        sb.Append(tmp.PadRight(100))

        sb.Append(drArtPLUBilancia("NumBancoBilancia").ToString.PadLeft(4, "0"))

        Select Case CType(drArtPLUBilancia("CodTipo"), ArtCodiceBilancia_Tipo)
            Case ArtCodiceBilancia_Tipo.Peso_NETTO
                sb.Append("0")

            Case ArtCodiceBilancia_Tipo.Peso_LORDOP
                sb.Append("1")

            Case Else
                sb.Append(Space(1))

        End Select

        sb.Append("00")
        sb.Append("F")
        sb.Append(Space(7))
        sb.Append("I")

        Return sb.ToString
    End Function

    Private Function GetRecordTipo2(ByRef drArtPLUBilancia As DataRow, PrezziVenditaCluster() As DataRow, PrezzoVendOff As Decimal) As String
        Dim sb As New Text.StringBuilder

        sb.Append(drArtPLUBilancia("NumBancoBilancia").ToString.PadLeft(4, "0"))
        sb.Append(drArtPLUBilancia("Codice").ToString.PadLeft(6, "0"))
        sb.Append("02")
        ' The cash code is right-aligned in 13 characters with spaces, not zeros.
        sb.Append(drArtPLUBilancia("ArtCodiceCassa").ToString.PadLeft(13))
        ' Tare is cut to its integer part and zero-padded to two, for example 5.8 becomes "05".
        sb.Append(Math.Truncate(CDec(drArtPLUBilancia("Tara"))).ToString.PadLeft(2, "0"))

        ' The base class works out the price from the article's cluster price rows, the scale
        ' price, the discount value and the offer price; the non-offer pass always passes 0 as the
        ' offer price.
        Dim PrezzoVend As Decimal = GetPrezzoVendita(PrezziVenditaCluster, CDec(drArtPLUBilancia("Prezzo")), CDec(drArtPLUBilancia("ScontoVal")), PrezzoVendOff)

        ' The sign gets its own character ahead of the digits, and a price of zero counts as
        ' positive.
        If PrezzoVend >= 0 Then
            sb.Append("+")
        Else
            sb.Append("-")
        End If

        ' The price goes into cents, truncated rather than rounded, as seven digits, for
        ' example 12.345 becomes "0001234".
        sb.Append(Math.Truncate(PrezzoVend * 100).ToString("0000000"))

        ' The remaining price and amount fields are sent as fixed zero values, each with a plus
        ' sign.
        sb.Append("+0000000+0000000+0000000000000000000000000000000000+0000000")
        sb.Append(Space(33))
        sb.Append("I")

        Return sb.ToString
    End Function

    Private Function GetRecordTipo5(ByRef drArtPLUBilancia As DataRow) As String
        ' Layout 0 means no type 5 record; the empty string returned is skipped by the writer, so
        ' no line appears.
        If CInt(drArtPLUBilancia("CodLayout")) = 0 Then
            Return String.Empty
        End If

        Dim sb As New Text.StringBuilder

        sb.Append(drArtPLUBilancia("NumBancoBilancia").ToString.PadLeft(4, "0"))
        sb.Append(drArtPLUBilancia("Codice").ToString.PadLeft(6, "0"))
        sb.Append("05")
        ' Layout takes two digits and shelf-life days take three, for example layout 3 with 10
        ' days gives "03" and "010"; the fields add up to 4+6+2+2+1+26+3+2+3+79 = 128 characters.
        sb.Append(CInt(drArtPLUBilancia("CodLayout")).ToString("00"))
        sb.Append("0")
        sb.Append(Space(26))
        sb.Append(CInt(drArtPLUBilancia("GGConservazione")).ToString("000"))
        sb.Append(Space(2))
        sb.Append("111")
        sb.Append(Space(79))

        Return sb.ToString
    End Function

    Private Function GetRecordTipo6(ByRef drArtPLUBilancia As DataRow) As String
        ' The type 6 record is written only when the traceability flag is set, and apart from the
        ' header its content is fixed.
        If CBool(drArtPLUBilancia("FLTracciabilita")) = False Then
            Return String.Empty
        End If

        Dim sb As New Text.StringBuilder

        sb.Append(drArtPLUBilancia("NumBancoBilancia").ToString.PadLeft(4, "0"))
        sb.Append(drArtPLUBilancia("Codice").ToString.PadLeft(6, "0"))
        sb.Append("06")
        sb.Append(Space(20))
        sb.Append("102")
        sb.Append(Space(93))

        Return sb.ToString
    End Function

    Private Function GetRecordTipo11(ByRef drArt As DataRow, ByRef drArtPLUBilancia As DataRow) As String
        ' Unlike types 12 to 19, type 11 is always produced, because a blank Etichetta1 falls back
        ' to the same short description used in record type 1.
        Dim tmpEtichetta1 As String = drArtPLUBilancia("Etichetta1").ToString.Trim
        If String.IsNullOrEmpty(tmpEtichetta1) Then
            tmpEtichetta1 = GetDescrArtBreve(drArtPLUBilancia("Descrizione").ToString, drArt("Descrizione").ToString, drArt("DescrBreve").ToString, 100, False)
        End If

        Dim sb As New Text.StringBuilder

        sb.Append(drArtPLUBilancia("NumBancoBilancia").ToString.PadLeft(4, "0"))
        sb.Append(drArtPLUBilancia("Codice").ToString.PadLeft(6, "0"))
        sb.Append("11")
        sb.Append(tmpEtichetta1.PadRight(100))
        sb.Append(Space(16))

        Return sb.ToString
    End Function

    Private Function GetRecordTipo12(ByRef drArtPLUBilancia As DataRow) As String
        ' A blank or whitespace-only label gives an empty string and therefore no line; a filled
        ' one yields 4+6+2+100+16 = 128 characters, and types 13 to 19 repeat this pattern for
        ' Etichetta3 to Etichetta9.
        Dim tmp As String = drArtPLUBilancia("Etichetta2").ToString.Trim
        If String.IsNullOrEmpty(tmp) Then
            Return String.Empty
        End If

        Dim sb As New Text.StringBuilder

        sb.Append(drArtPLUBilancia("NumBancoBilancia").ToString.PadLeft(4, "0"))
        sb.Append(drArtPLUBilancia("Codice").ToString.PadLeft(6, "0"))
        sb.Append("12")
        sb.Append(tmp.PadRight(100))
        sb.Append(Space(16))

        Return sb.ToString
    End Function

    Private Function GetRecordTipo13(ByRef drArtPLUBilancia As DataRow) As String
        Dim tmp As String = drArtPLUBilancia("Etichetta3").ToString.Trim
        If String.IsNullOrEmpty(tmp) Then
            Return String.Empty
        End If

        Dim sb As New Text.StringBuilder

        sb.Append(drArtPLUBilancia("NumBancoBilancia").ToString.PadLeft(4, "0"))
        sb.Append(drArtPLUBilancia("Codice").ToString.PadLeft(6, "0"))
        sb.Append("13")
        sb.Append(tmp.PadRight(100))
        sb.Append(Space(16))

        Return sb.ToString
    End Function

    Private Function GetRecordTipo14(ByRef drArtPLUBilancia As DataRow) As String
        Dim tmp As String = drArtPLUBilancia("Etichetta4").ToString.Trim
        If String.IsNullOrEmpty(tmp) Then
            Return String.Empty
        End If

        Dim sb As New Text.StringBuilder

        sb.Append(drArtPLUBilancia("NumBancoBilancia").ToString.PadLeft(4, "0"))
        sb.Append(drArtPLUBilancia("Codice").ToString.PadLeft(6, "0"))
        sb.Append("14")
        sb.Append(tmp.PadRight(100))
        sb.Append(Space(16))

        Return sb.ToString
    End Function

    Private Function GetRecordTipo15(ByRef drArtPLUBilancia As DataRow) As String
        Dim tmp As String = drArtPLUBilancia("Etichetta5").ToString.Trim
        If String.IsNullOrEmpty(tmp) Then
            Return String.Empty
        End If

        Dim sb As New Text.StringBuilder

        sb.Append(drArtPLUBilancia("NumBancoBilancia").ToString.PadLeft(4, "0"))
        sb.Append(drArtPLUBilancia("Codice").ToString.PadLeft(6, "0"))
        sb.Append("15")
        sb.Append(tmp.PadRight(100))
        sb.Append(Space(16))

        Return sb.ToString
    End Function

    Private Function GetRecordTipo16(ByRef drArtPLUBilancia As DataRow) As String
        Dim tmp As String = drArtPLUBilancia("Etichetta6").ToString.Trim
        If String.IsNullOrEmpty(tmp) Then
            Return String.Empty
        End If

        Dim sb As New Text.StringBuilder

        sb.Append(drArtPLUBilancia("NumBancoBilancia").ToString.PadLeft(4, "0"))
        sb.Append(drArtPLUBilancia("Codice").ToString.PadLeft(6, "0"))
        sb.Append("16")
        sb.Append(tmp.PadRight(100))
        sb.Append(Space(16))

        Return sb.ToString
    End Function

    Private Function GetRecordTipo17(ByRef drArtPLUBilancia As DataRow) As String
        Dim tmp As String = drArtPLUBilancia("Etichetta7").ToString.Trim
        If String.IsNullOrEmpty(tmp) Then
            Return String.Empty
        End If

        Dim sb As New Text.StringBuilder

        sb.Append(drArtPLUBilancia("NumBancoBilancia").ToString.PadLeft(4, "0"))
        sb.Append(drArtPLUBilancia("Codice").ToString.PadLeft(6, "0"))
        sb.Append("17")
        sb.Append(tmp.PadRight(100))
        sb.Append(Space(16))

        Return sb.ToString
    End Function

    Private Function GetRecordTipo18(ByRef drArtPLUBilancia As DataRow) As String
        Dim tmp As String = drArtPLUBilancia("Etichetta8").ToString.Trim
        If String.IsNullOrEmpty(tmp) Then
            Return String.Empty
        End If

        Dim sb As New Text.StringBuilder

        sb.Append(drArtPLUBilancia("NumBancoBilancia").ToString.PadLeft(4, "0"))
        sb.Append(drArtPLUBilancia("Codice").ToString.PadLeft(6, "0"))
        sb.Append("18")
        sb.Append(tmp.PadRight(100))
        sb.Append(Space(16))

        Return sb.ToString
    End Function

    Private Function GetRecordTipo19(ByRef drArtPLUBilancia As DataRow) As String
        ' Mettler stops at the ninth label, while Omega below also writes Etichetta10.
        Dim tmp As String = drArtPLUBilancia("Etichetta9").ToString.Trim
        If String.IsNullOrEmpty(tmp) Then
            Return String.Empty
        End If

        Dim sb As New Text.StringBuilder

        sb.Append(drArtPLUBilancia("NumBancoBilancia").ToString.PadLeft(4, "0"))
        sb.Append(drArtPLUBilancia("Codice").ToString.PadLeft(6, "0"))
        sb.Append("19")
        sb.Append(tmp.PadRight(100))
        sb.Append(Space(16))

        Return sb.ToString
    End Function

    Private Function GetRecordVariazioneArticolo(Art As DataRow, ArtPLUBilancia As DataRow, Optional PrezzoVendOff As Decimal = 0) As String()
        ' Thirteen slots in a fixed order, types 1, 2, 5, 6 and 11 to 19, which is the order the
        ' lines are written in; slots for absent optional records hold empty strings.
        Dim res(12) As String

        res(0) = GetRecordTipo1(Art, ArtPLUBilancia)
        ' The price rows are the article's child rows through the Articoli_PrezziVendita relation
        ' and are passed to the base price calculation.
        res(1) = GetRecordTipo2(ArtPLUBilancia, Art.GetChildRows("Articoli_PrezziVendita"), PrezzoVendOff)
        res(2) = GetRecordTipo5(ArtPLUBilancia)
        res(3) = GetRecordTipo6(ArtPLUBilancia)
        res(4) = GetRecordTipo11(Art, ArtPLUBilancia)
        res(5) = GetRecordTipo12(ArtPLUBilancia)
        res(6) = GetRecordTipo13(ArtPLUBilancia)
        res(7) = GetRecordTipo14(ArtPLUBilancia)
        res(8) = GetRecordTipo15(ArtPLUBilancia)
        res(9) = GetRecordTipo16(ArtPLUBilancia)
        res(10) = GetRecordTipo17(ArtPLUBilancia)
        res(11) = GetRecordTipo18(ArtPLUBilancia)
        res(12) = GetRecordTipo19(ArtPLUBilancia)

        ' Every scale code that goes through this method, offer or not, is marked DaEliminare as
        ' the numeric string of the enum.
        ArtPLUBilancia("CodStato") = CType(ArtCodiceBilancia_Stato.DaEliminare, Integer).ToString("D")

        Return res
    End Function

    Public Overrides Sub ApplicaVarArticolo()
        ' Opening with append set to True keeps the file's existing lines, and StreamWriter writes
        ' UTF-8 when no encoding is given.
        Dim FullPath As String = Path.Combine(_PathExport, VarArtFileName)
        Dim riga As String
        ' Starts empty, with upper bound -1, and collects the IDs of articles written with offer
        ' prices.
        Dim IDArts(-1) As Integer

        Using sw As New StreamWriter(FullPath, True)
            'Ciclo gli articoli OFF che sono inseriti nelle Offerte nello stato attuale
            Dim OffStati() As String = CType({OffertaTestata_Stato.Attiva.ToString("D"), OffertaTestata_Stato.InPromozione.ToString("D"), OffertaTestata_Stato.DaEliminare.ToString("D")}, String())
            ' The states are turned into their numeric values through "D", giving a filter of the
            ' form "CodStato IN (n,n,n)" for DataTable.Select.
            Dim filtroOff As String = "CodStato" & " IN (" & String.Join(",", OffStati) & ")"

            For Each OffTes As DataRow In _dsOfferte.Tables("OffertaTestata").Select(filtroOff)
                Dim tmpCodStato As OffertaTestata_Stato = CType(OffTes("CodStato"), OffertaTestata_Stato)

                For Each OffDet As DataRow In OffTes.GetChildRows("TestateOff_DettaglioOff")
                    Dim tmpCodTipoOff As Short = CShort(OffDet("CodTipo"))
                    Dim tmpCodTipoEntitaAnag As OffertaDettaglio_CodTipoEntitaAnag = CType(OffDet("CodTipoEntitaAnag"), OffertaDettaglio_CodTipoEntitaAnag)

                    'Riga di offerta ARTICOLO
                    If tmpCodTipoOff = 1 AndAlso tmpCodTipoEntitaAnag = OffertaDettaglio_CodTipoEntitaAnag.Articolo Then
                        For Each ArtInOff As DataRow In OffDet.GetChildRows("TableRelName_DettaglioOff_Articoli")
                            For Each SingoloCodiceBilancia As DataRow In ArtInOff.GetChildRows("Articoli_CodiciBilancia")
                                ' The array grows by one for each scale code, so an article with
                                ' two scale codes is added twice; Array.IndexOf below copes with
                                ' duplicates.
                                ReDim Preserve IDArts(IDArts.GetUpperBound(0) + 1)
                                IDArts(IDArts.GetUpperBound(0)) = CInt(ArtInOff("IDArt"))

                                Dim PrezzoVendOff As Decimal
                                ' An ended offer passes 0, the same offer value the non-offer pass
                                ' uses, so the article gets the same price input as an article
                                ' with no offer.
                                If tmpCodStato = OffertaTestata_Stato.DaEliminare Then
                                    'Off terminata
                                    PrezzoVendOff = 0
                                Else
                                    'Off attiva/scaduta/svenduta
                                    PrezzoVendOff = CDec(OffDet("ValRicompensa"))
                                End If

                                ' Each non-empty record becomes its own line, so one scale code
                                ' yields from five to thirteen lines.
                                For Each riga In GetRecordVariazioneArticolo(ArtInOff, SingoloCodiceBilancia, PrezzoVendOff)
                                    If String.IsNullOrEmpty(riga) = False Then
                                        sw.WriteLine(riga)
                                    End If
                                Next
                            Next
                        Next
                    End If
                Next
            Next

            'Articoli che non sono parte in un'offerta (con prezzo pieno)
            For Each ArtInVariazione As DataRow In _dsVariazioniArt.Tables("Articolo").Rows
                ' Articles already written in the offer pass are skipped, which stops a full-price
                ' line from following their offer line in the same file.
                If Array.IndexOf(IDArts, CInt(ArtInVariazione("IDArt"))) = -1 Then
                    'Articolo MONO-CODICE-BILANCIA
                    For Each SingoloCodiceBilancia As DataRow In ArtInVariazione.GetChildRows("Articoli_CodiciBilancia")
                        For Each riga In GetRecordVariazioneArticolo(ArtInVariazione, SingoloCodiceBilancia, 0)
                            If String.IsNullOrEmpty(riga) = False Then
                                sw.WriteLine(riga)
                            End If
                        Next
                    Next
                End If

                'Sempre
                ArtInVariazione("CodStato") = CType(Articolo_CodStato.DaEliminare, Integer).ToString("D")
            Next
        End Using
    End Sub
End Class

''' <summary>
''' Writes one record per scale code, with ten 50-character label fields, each followed by Chr(29),
''' and a "|" before the trailing fields.
''' </summary>
Public Class Omega
    Inherits ExportsBilanceBase

    Public Const VarArtFileName As String = "MANBIL.DAT"

    ''' <summary>
    ''' Gives the same path that ApplicaVarArticolo builds and appends to.
    ''' </summary>
    Public ReadOnly Property VarArtFullFileName As String
        Get
            Return Path.Combine(_PathExport, VarArtFileName)
        End Get
    End Property

    Public Sub New(VariazioniArt As DataSet, Offerte As DataSet, IDClusterPrezzi As Integer)
        MyBase.New(VariazioniArt, Offerte, IDClusterPrezzi)
    End Sub

    Private Function GetRecordVariazioneArticolo(Art As DataRow, ArtPLUBilancia As DataRow, Optional PrezzoVendOff As Decimal = 0) As String
        Dim NumBanco As Integer = CInt(ArtPLUBilancia("NumBancoBilancia"))
        ' The PLU is a one-digit counter followed by a three-digit code, so counters above 9
        ' produce no record and nothing is written for them.
        If NumBanco > 9 Then Return String.Empty

        Dim sb As New Text.StringBuilder

        Dim tmp As String = ArtPLUBilancia("Codice").ToString.Trim
        ' A four-character code is used as it stands; otherwise counter 3 with code "42" gives
        ' "3042".
        If tmp.Length = 4 Then
            sb.Append(tmp)
        Else
            sb.Append(NumBanco.ToString.Trim)
            sb.Append(tmp.PadLeft(3, "0"))
        End If

        ' A scale code in state DaEliminare_ManoBilancia gets a blanking record with zero values
        ' and empty labels, which keeps only the PLU.
        If CInt(ArtPLUBilancia("CodStato")) = ArtCodiceBilancia_Stato.DaEliminare_ManoBilancia Then
            'cancelliamo l'ingresso/plu
            sb.Append("0000")
            sb.Append("00")
            sb.Append("00")
            sb.Append("1")
            sb.Append("0")
            sb.Append("000000")
            sb.Append("0000")
            sb.Append("~")
            sb.Append("0")
            sb.Append(Space(5))
            sb.Append("000")
            sb.Append("000")
            sb.Append(Space(6))
            sb.Append("1")
            sb.Append("00")
            sb.Append(Space(5))
            sb.Append("01")
            sb.Append(Space(6))
            sb.Append(Space(6))
            sb.Append("000000")
            sb.Append(Space(6))
            ' The ten blank label fields match the ten in the update branch, so both kinds of
            ' record keep the same field positions.
            sb.Append(Space(50) & Chr(29))
            sb.Append(Space(50) & Chr(29))
            sb.Append(Space(50) & Chr(29))
            sb.Append(Space(50) & Chr(29))
            sb.Append(Space(50) & Chr(29))
            sb.Append(Space(50) & Chr(29))
            sb.Append(Space(50) & Chr(29))
            sb.Append(Space(50) & Chr(29))
            sb.Append(Space(50) & Chr(29))
            sb.Append(Space(50) & Chr(29))
            sb.Append("|")
            sb.Append("0665")
            sb.Append("0")
            sb.Append("000000000000")
            sb.Append(Space(49))
            sb.Append("0")
            sb.Append(Space(6))
            sb.Append("00")

        Else

            ' The update record fills the same positions as the blanking record with the real
            ' values.
            sb.Append("0000")

            ' The VAT rate is cut to its integer part in two digits, for example 22.5 becomes "22"
            ' and 4 becomes "04".
            sb.Append(Math.Truncate(CDec(Art("AliquotaIVA"))).ToString("00"))

            sb.Append("00")
            ' CodTipo is written without padding in the single position where the blanking record
            ' has "1".
            sb.Append(ArtPLUBilancia("CodTipo").ToString)

            sb.Append("0")

            Dim PrezzoVend As Decimal = GetPrezzoVendita(Art.GetChildRows("Articoli_PrezziVendita"), CDec(ArtPLUBilancia("Prezzo")), CDec(ArtPLUBilancia("ScontoVal")), PrezzoVendOff)
            ' The price in cents is truncated into six unsigned digits, for example 3.999 becomes
            ' 399 and then "000399".
            sb.Append(Math.Truncate(PrezzoVend * 100).ToString("000000"))

            ' Tare is cut to an integer and zero-padded to four digits.
            sb.Append(Math.Truncate(CDec(ArtPLUBilancia("Tara"))).ToString("0000"))

            sb.Append("~")
            sb.Append("0")
            sb.Append(Space(5))
            sb.Append("000")
            sb.Append("000")
            sb.Append(Space(6))
            sb.Append("1")
            ' Layout takes two digits and shelf life takes six, twice the width Mettler uses.
            sb.Append(CShort(ArtPLUBilancia("CodLayout")).ToString("00"))
            sb.Append(Space(5))
            sb.Append("01")
            sb.Append(Space(6))
            sb.Append(Space(6))
            sb.Append(CShort(ArtPLUBilancia("GGConservazione")).ToString("000000"))
            sb.Append(Space(6))

            ' A blank first label falls back to the full article description, not the short one
            ' Mettler uses.
            tmp = ArtPLUBilancia("Etichetta1").ToString.Trim
            If String.IsNullOrEmpty(tmp) Then
                tmp = Art("Descrizione").ToString
            End If
            ' Text is uppercased, "!" and "'" become spaces, and it is padded to 50; PadRight does
            ' not cut longer text.
            sb.Append(tmp.ToUpper.Replace("!", Space(1)).Replace("'", Space(1)).PadRight(50) & Chr(29))

            ' Labels 2 to 10 are written even when blank, which keeps the number of label fields
            ' at ten.
            sb.Append(ArtPLUBilancia("Etichetta2").ToString.ToUpper.Replace("!", Space(1)).Replace("'", Space(1)).PadRight(50) & Chr(29))
            sb.Append(ArtPLUBilancia("Etichetta3").ToString.ToUpper.Replace("!", Space(1)).Replace("'", Space(1)).PadRight(50) & Chr(29))
            sb.Append(ArtPLUBilancia("Etichetta4").ToString.ToUpper.Replace("!", Space(1)).Replace("'", Space(1)).PadRight(50) & Chr(29))
            sb.Append(ArtPLUBilancia("Etichetta5").ToString.ToUpper.Replace("!", Space(1)).Replace("'", Space(1)).PadRight(50) & Chr(29))
            sb.Append(ArtPLUBilancia("Etichetta6").ToString.ToUpper.Replace("!", Space(1)).Replace("'", Space(1)).PadRight(50) & Chr(29))
            sb.Append(ArtPLUBilancia("Etichetta7").ToString.ToUpper.Replace("!", Space(1)).Replace("'", Space(1)).PadRight(50) & Chr(29))
            sb.Append(ArtPLUBilancia("Etichetta8").ToString.ToUpper.Replace("!", Space(1)).Replace("'", Space(1)).PadRight(50) & Chr(29))
            sb.Append(ArtPLUBilancia("Etichetta9").ToString.ToUpper.Replace("!", Space(1)).Replace("'", Space(1)).PadRight(50) & Chr(29))
            sb.Append(ArtPLUBilancia("Etichetta10").ToString.ToUpper.Replace("!", Space(1)).Replace("'", Space(1)).PadRight(50) & Chr(29))

            sb.Append("|")
            sb.Append("0665")
            sb.Append("0")
            ' The cash code is trimmed and zero-padded to 12, unlike Mettler's 13 characters with
            ' space padding.
            sb.Append(ArtPLUBilancia("ArtCodiceCassa").ToString.Trim.PadLeft(12, "0"))
            sb.Append(Space(49))

            ' A single digit records the traceability flag, 1 when set and 0 otherwise.
            If CBool(ArtPLUBilancia("FLTracciabilita")) Then
                sb.Append("1")
            Else
                sb.Append("0")
            End If

            sb.Append(Space(6))
            sb.Append("00")
        End If

        Return sb.ToString
    End Function

    Public Overrides Sub ApplicaVarArticolo()
        Dim FullPath As String = Path.Combine(_PathExport, VarArtFileName)
        Dim IDArts(-1) As Integer

        Dim riga As String

        ' The file is opened for appending with ASCII encoding, so .NET's replacement fallback
        ' writes any non-ASCII character, such as an accented letter, as "?".
        Using sw As New StreamWriter(FullPath, True, Text.Encoding.ASCII)
            'Ciclo gli articoli OFF che sono inseriti nelle Offerte nello stato attuale
            Dim OffStati() As String = CType({OffertaTestata_Stato.Attiva.ToString("D"), OffertaTestata_Stato.InPromozione.ToString("D"), OffertaTestata_Stato.DaEliminare.ToString("D")}, String())
            Dim filtroOff As String = "CodStato" & " IN (" & String.Join(",", OffStati) & ")"

            For Each OffTes As DataRow In _dsOfferte.Tables("OffertaTestata").Select(filtroOff)
                Dim tmpCodStato As OffertaTestata_Stato = CType(OffTes("CodStato"), OffertaTestata_Stato)

                For Each OffDet As DataRow In OffTes.GetChildRows("TestateOff_DettaglioOff")
                    Dim tmpCodTipoOff As Short = CShort(OffDet("CodTipo"))
                    Dim tmpCodTipoEntitaAnag As OffertaDettaglio_CodTipoEntitaAnag = CType(OffDet("CodTipoEntitaAnag"), OffertaDettaglio_CodTipoEntitaAnag)

                    'Riga di offerta ARTICOLO
                    If tmpCodTipoOff = 1 AndAlso tmpCodTipoEntitaAnag = OffertaDettaglio_CodTipoEntitaAnag.Articolo Then
                        For Each ArtInOff As DataRow In OffDet.GetChildRows("TableRelName_DettaglioOff_Articoli")
                            For Each SingoloCodiceBilancia As DataRow In ArtInOff.GetChildRows("Articoli_CodiciBilancia")
                                ' As in Mettler, the ID is added once per scale code, and this
                                ' array alone keeps offer articles out of the second pass.
                                ReDim Preserve IDArts(IDArts.GetUpperBound(0) + 1)
                                IDArts(IDArts.GetUpperBound(0)) = CInt(ArtInOff("IDArt"))

                                Dim PrezzoVendOff As Decimal
                                If tmpCodStato = OffertaTestata_Stato.DaEliminare Then
                                    'Off terminata
                                    PrezzoVendOff = 0
                                Else
                                    'Off attiva/scaduta/svenduta
                                    PrezzoVendOff = CDec(OffDet("ValRicompensa"))
                                End If

                                ' Each scale code yields at most one line, and an empty result
                                ' means counter above 9.
                                riga = GetRecordVariazioneArticolo(ArtInOff, SingoloCodiceBilancia, PrezzoVendOff)

                                If String.IsNullOrEmpty(riga) = False Then
                                    sw.WriteLine(riga)
                                End If
                            Next
                        Next
                    End If
                Next
            Next

            'Articoli che non sono parte in un'offerta (con prezzo pieno)
            For Each ArtInVariazione As DataRow In _dsVariazioniArt.Tables("Articolo").Rows
                If Array.IndexOf(IDArts, CInt(ArtInVariazione("IDArt"))) = -1 Then
                    'Articolo MONO-CODICE-BILANCIA
                    For Each SingoloCodiceBilancia As DataRow In ArtInVariazione.GetChildRows("Articoli_CodiciBilancia")
                        riga = GetRecordVariazioneArticolo(ArtInVariazione, SingoloCodiceBilancia, 0)

                        If String.IsNullOrEmpty(riga) = False Then
                            sw.WriteLine(riga)
                        End If

                        ' Only scale codes of non-offer articles are marked here, and only after
                        ' their line is built, so the deletion check in the builder sees the
                        ' earlier state; scale codes in offers keep their CodStato.
                        SingoloCodiceBilancia("CodStato") = CType(ArtCodiceBilancia_Stato.DaEliminare, Integer).ToString("D")
                    Next
                End If

                'Sempre
                ArtInVariazione("CodStato") = CType(Articolo_CodStato.DaEliminare, Integer).ToString("D")
            Next
        End Using
    End Sub
End Class
