' Exports one sales point's daily takings for a list of days as an indented XML document with root
' ns2:DatiFattura, then files it in a folder named after the point's VAT number. Execute does the
' whole run: it loads the settings, advances the stored send counter, writes the XML to a temp
' file with one body per day from SQL Server, closes the writer and then calls
' DistribuisciFileXML. The fields _Configurazioni and _xtw exist only during Execute and are
' cleared at its end, so DistribuisciFileXML works only when called from inside Execute.
Imports System.Xml
Imports Sydadex.Anag.PuntiVendita
Imports Sydadex.DB.SqlServer
Imports Sydadex.Settings
Imports Sydadex.Shared

Public Class CorrispettiviTelematici_Export

    Private ReadOnly _DBParams As MSSqlServer.DBParams
    Private _Configurazioni As Configurazioni
    Private _xtw As XmlTextWriter

    ''' <summary>
    ''' Moves the temp file into the DirContabile setting's path plus the VAT number, creating the
    ''' folder if needed. The name is "IT" + PartitaIVA + "_DF_" + the encoded counter, left-padded
    ''' with zeros to 5 characters, so "1Z" becomes "0001Z". MoveFile does not overwrite, so a file
    ''' that already exists there makes it throw.
    ''' </summary>
    Private Sub DistribuisciFileXML(PuntoVendita As PuntoVendita, ProgressivoInvio As String, XMLTempFile As String)
        Dim DirContabile As String = System.IO.Path.Combine(_Configurazioni.GetValString(Configurazioni.TipoConf.DefaultValues, DBC_DefaultValues.DirContabile), PuntoVendita.PartitaIVA)
        If Not IO.Directory.Exists(DirContabile) Then
            IO.Directory.CreateDirectory(DirContabile)
        End If
        Microsoft.VisualBasic.FileIO.FileSystem.MoveFile(XMLTempFile, IO.Path.Combine(DirContabile, "IT" & PuntoVendita.PartitaIVA & "_DF_" & ProgressivoInvio.PadLeft(5, "0"c) & ".xml"))
    End Sub

    Public Sub Execute(PuntoVendita As PuntoVendita, [Date] As Date())

        Dim SqlServerDB As New MSSqlServer
        _Configurazioni = New Configurazioni(_DBParams)

        ' The counter is incremented and saved before any XML is written, so if the export fails
        ' later, that number stays used and is not issued again.
        Dim ProgressivoInvio As Integer = _Configurazioni.GetValInt32(Configurazioni.TipoConf.DefaultValues, DBC_DefaultValues.ProgressivoInvioCorrispettivi) + 1
        _Configurazioni.UpdNum(Configurazioni.TipoConf.DefaultValues, DBC_DefaultValues.ProgressivoInvioCorrispettivi, ProgressivoInvio)

        ' The encoded string, not the integer, goes into both the ProgressivoInvio element and the
        ' file name.
        Dim SProgressivoInvio As String = Stringhe.Base36Encode(ProgressivoInvio)

        Dim XMLTempFile As String = FileIO.FileSystem.GetTempFileName()

        ' UTF8Encoding(False) writes the file without a byte-order mark.
        _xtw = New XmlTextWriter(XMLTempFile, New Text.UTF8Encoding(False))

        With _xtw
            .Formatting = Formatting.Indented
            .Indentation = 2
            .QuoteChar = ControlChars.Quote
        End With

        _xtw.WriteStartDocument()
        _xtw.WriteStartElement("ns2:DatiFattura")

        _xtw.WriteAttributeString("versione", "DAT20")

        _xtw.WriteAttributeString("xmlns:ns2", "http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v2.0")

        Dim Imponibile, ImportoTotale As Decimal

        Dim DT As DataTable

        Using DBConn As SqlClient.SqlConnection = SqlServerDB.OpenDBConn(_DBParams, 400, 120)

            Dim SQL As String

            ' With ventilation each day yields one summed total, written with zero VAT and nature
            ' N7. Otherwise each day yields one row per VAT rate, whose taxable base is taken out
            ' of the gross amount.
            If PuntoVendita.CorrispettiviVentilazioneIVA Then
                SQL = "SELECT SUM(Corrispettivo) As Totale " &
                      "FROM viewRegistratoreCassa_EOD " &
                      "WHERE IDPV = {0} AND CONVERT(CHAR(8), Data, 112) = '{1:yyyyMMdd}'"
            Else
                ' Example: Totale 122.00 at rate 22 gives 12200 / 122 = 100.00 as Imponibile, and
                ' Imposta is later 22.00.
                SQL = "SELECT AliquotaIVA, Totale, ROUND(((Totale * 100) / (100 + AliquotaIVA)), 2) AS Imponibile " &
                      "FROM ConsolidatoAliquotaIVA " &
                      "WHERE IDPV = {0} AND Data = '{1:yyyyMMdd}' ORDER BY AliquotaIVA"
            End If

            _xtw.WriteStartElement("DatiFatturaHeader")
            _xtw.WriteElementString("ProgressivoInvio", SProgressivoInvio)
            _xtw.WriteEndElement()

            _xtw.WriteStartElement("DTE")

            _xtw.WriteStartElement("CedentePrestatoreDTE")
            _xtw.WriteStartElement("IdentificativiFiscali")
            _xtw.WriteStartElement("IdFiscaleIVA")
            _xtw.WriteElementString("IdPaese", "IT")
            _xtw.WriteElementString("IdCodice", PuntoVendita.PartitaIVA)
            _xtw.WriteEndElement()
            _xtw.WriteElementString("CodiceFiscale", PuntoVendita.CodiceFiscale)
            _xtw.WriteEndElement()
            _xtw.WriteEndElement()

            ' This element stays open while the day bodies are written, so every
            ' DatiFatturaBodyDTE ends up nested inside it. It is closed only after the loop.
            _xtw.WriteStartElement("CessionarioCommittenteDTE")
            _xtw.WriteStartElement("IdentificativiFiscali")
            _xtw.WriteStartElement("IdFiscaleIVA")
            _xtw.WriteElementString("IdPaese", "XX")
            _xtw.WriteElementString("IdCodice", "COR10")
            _xtw.WriteEndElement()
            _xtw.WriteEndElement()

            ' An empty date array still produces a file with the header and party data but no
            ' bodies, and the counter is still consumed.
            For Each FileDate As Date In [Date]
                ' {1:yyyyMMdd} gives an eight-digit day string. The first query compares it with
                ' Data converted through style 112, and the second compares it with Data directly.
                DT = SqlServerDB.GetDataTable(String.Format(SQL, PuntoVendita.ID, FileDate), DBConn, Nothing, 360, Nothing)

                _xtw.WriteStartElement("DatiFatturaBodyDTE")

                _xtw.WriteStartElement("DatiGenerali")
                _xtw.WriteElementString("TipoDocumento", "TD12")
                _xtw.WriteElementString("Data", FileDate.ToString("yyyy-MM-dd"))
                _xtw.WriteElementString("Numero", "1")
                _xtw.WriteEndElement()

                If PuntoVendita.CorrispettiviVentilazioneIVA Then
                    ' A day without closures sums to NULL: it is written as 0.00.
                    Dim Totale As Object = DT.Compute("SUM(Totale)", Nothing)
                    ImportoTotale = If(IsDBNull(Totale), 0D, Totale)

                    _xtw.WriteStartElement("DatiRiepilogo")
                    ' "##0.00" with the invariant culture always gives a dot and two decimals: 0
                    ' becomes "0.00" and 1234.5 becomes "1234.50".
                    _xtw.WriteElementString("ImponibileImporto", ImportoTotale.ToString("##0.00", System.Globalization.CultureInfo.InvariantCulture))
                    _xtw.WriteStartElement("DatiIVA")
                    _xtw.WriteElementString("Imposta", "0.00")
                    _xtw.WriteElementString("Aliquota", "0.00")
                    _xtw.WriteEndElement()
                    _xtw.WriteElementString("Natura", "N7")
                    _xtw.WriteEndElement()

                Else
                    ' A day with no rate rows gets a body with DatiGenerali only and no
                    ' DatiRiepilogo.
                    For Each DR As DataRow In DT.Rows
                        ImportoTotale = DR("Totale")
                        Imponibile = DR("Imponibile")

                        _xtw.WriteStartElement("DatiRiepilogo")
                        _xtw.WriteElementString("ImponibileImporto", Imponibile.ToString("##0.00", System.Globalization.CultureInfo.InvariantCulture))
                        _xtw.WriteStartElement("DatiIVA")
                        ' Imposta is taken as the difference, so Imponibile plus Imposta always
                        ' equals the stored gross Totale, even after rounding.
                        _xtw.WriteElementString("Imposta", (ImportoTotale - Imponibile).ToString("##0.00", System.Globalization.CultureInfo.InvariantCulture))
                        _xtw.WriteElementString("Aliquota", CType(DR("AliquotaIVA"), Decimal).ToString("#0.00", System.Globalization.CultureInfo.InvariantCulture))
                        _xtw.WriteEndElement()
                        _xtw.WriteEndElement()
                    Next
                End If

                _xtw.WriteEndElement() ' DatiFatturaBodyDTE

            Next

            _xtw.WriteEndElement() ' CessionarioCommittenteDTE
            _xtw.WriteEndElement() ' DTE

        End Using

        _xtw.WriteEndElement() ' ns2:DatiFattura

        ' The writer must be closed so the file is flushed and released before it is moved.
        _xtw.Close()
        _xtw.Dispose()
        _xtw = Nothing

        ' Eseguo la copia del file XML
        DistribuisciFileXML(PuntoVendita, SProgressivoInvio, XMLTempFile)

        ' Disposed only after the move, because DistribuisciFileXML reads the DirContabile setting
        ' through it.
        _Configurazioni.Dispose()
        _Configurazioni = Nothing

    End Sub

    ''' <summary>
    ''' Only the connection parameters are kept. The settings object is created anew on each
    ''' Execute.
    ''' </summary>
    Public Sub New(DBParams As MSSqlServer.DBParams)
        _DBParams = DBParams
    End Sub

End Class
