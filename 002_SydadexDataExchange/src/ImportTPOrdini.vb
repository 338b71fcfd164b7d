' Imports pipe-separated order files for each store and each billing customer and turns them into
' sales order documents. The public Execute first loops over every store, then over every billing
' customer. For each one it opens the lookup and document tables, reads every TPOrdini*.txt file
' in that entity's folder line by line and closes the tables in a Finally block. A 01 record
' writes an order header plus a reference row. The 02 records that follow attach priced article
' rows to that header. Each file is passed to a 7-Zip backup once it has been read.
Imports Sydadex.Shared.Log

''' <summary>
''' The table objects are held in fields, not passed as arguments. The folder-level Execute
''' overloads create them and the file-level overloads use them, so a file overload works only while
''' its folder overload is running.
''' </summary>
Public Class ImportTPOrdini

  ''' <summary>
  ''' Root folder for the import folders. Store folders sit directly under it, and customer folders
  ''' sit under its Clienti subfolder.
  ''' </summary>
  Private _RootPath As String
  ''' <summary>
  ''' Connection parameters given to the constructor. Every table object opened in this class is
  ''' created with them.
  ''' </summary>
  Private ReadOnly _DBParams As Sydadex.DB.SqlServer.MSSqlServer.DBParams

  ''' <summary>
  ''' Table fields that stay Nothing outside a folder-level Execute call. The folder overloads
  ''' create them and reset them to Nothing in their Finally blocks.
  ''' </summary>
  Private _PuntiVendita As Anag.PuntiVendita
  Private _ClientiFatt As Anag.ClientiFatt
  Private _ClienteFattDestinazioni As Anag.ClienteFattDestinazioni = Nothing
  Private _DocVendTestate As Doc.DocVendTestate
  Private _DocVendRighe As Doc.DocVendRighe
  Private _AliquoteIVA As Anag.AliquoteIVA = Nothing
  Private _UnitaMisura As Sydadex.Anag.UnitaMisura = Nothing
  Private _Articoli As Anag.Articoli.Articoli = Nothing
  ''' <summary>
  ''' Till-code lookup table. Only the customer import uses it, as a second way to find an article
  ''' when the article code field finds none.
  ''' </summary>
  Private _ArticoloCodiciCassa As Sydadex.Anag.Articoli.ArtCodiciCassa = Nothing
  Private _ArticoloPrezziVendCluster As Anag.Articoli.ArtPrezziVendCluster = Nothing

  ''' <summary>
  ''' Must be set before Execute runs. The store pass creates this folder when it is missing and
  ''' builds every import path from it.
  ''' </summary>
  Public Property RootPath As String
    Get
      Return _RootPath
    End Get
    Set(value As String)
      _RootPath = value
    End Set
  End Property

  ''' <summary>
  ''' Store ID written into every order header this class creates. The -1 default stays in effect
  ''' unless a caller sets it. The code reads it through the _IDPVRicezioneOrdini backing field that
  ''' VB generates for the auto property.
  ''' </summary>
  Public Property IDPVRicezioneOrdini As Integer = -1

  ''' <summary>
  ''' Imports one order file for a billing customer known in advance. Header customer data comes
  ''' from the ClienteFatt argument, and headers are not looked up per record.
  ''' </summary>
  Private Sub Execute(ClienteFatt As Anag.ClientiFatt.ClienteFatt, FileOrdine As String)

    WriteLog(LevelType.Info, LoggerType.File, $"Inizio importazione file TPOrdini '{FileOrdine}' Cliente '{ClienteFatt.Codice}'", Nothing, Nothing)

    ' These records are declared outside the read loop on purpose. Each 02 line uses the header
    ' that the latest 01 line left in oDocVendTestata, and the lines after that header attach to
    ' it.
    Dim oDocVendTestata As Doc.DocVendTestate.DocVendTestata = Nothing
    Dim oDocVendRiga As Doc.DocVendRighe.DocVendRiga = Nothing
    Dim oClienteFattDest As Anag.ClienteFattDestinazioni.ClienteFattDestinazione = Nothing
    Dim oAliquotaIVA As Sydadex.Anag.AliquoteIVA.AliquotaIVA = Nothing
    Dim oArticolo As Anag.Articoli.Articoli.Articolo = Nothing
    Dim oArticoloPrezzoClone As Anag.Articoli.ArtPrezziVendCluster.ArtPrezzoVendCluster = Nothing

    ' The file is read as UTF-8. The reader is closed at End Using, before the file is passed to
    ' the backup step.
    Using oStreamReader As New IO.StreamReader(FileOrdine, System.Text.Encoding.UTF8)

      Do

        Dim sLine As String = oStreamReader.ReadLine

        ' ReadLine returns Nothing only at end of file. That ends the loop, while an empty line is
        ' skipped below.
        If sLine Is Nothing Then
          Exit Do
        End If

        Try

          If Not String.IsNullOrEmpty(sLine) Then

            ' Fields are split on '|' and field 0 holds the record type. A line with fewer fields
            ' than a branch reads throws IndexOutOfRange, and the Catch below logs it. A record
            ' type other than 01 or 02 is ignored.
            Dim sCampi = sLine.Split("|"c)

            Select Case sCampi(0)
                '-----------------------------------------------------------------
              Case "01"

                ' Resets the header at the start of every 01 record. If the header is then
                ' rejected, later 02 lines see the reset header instead of the previous order.
                oDocVendTestata.SetDefault()

                oClienteFattDest.SetDefault()

                ' Field 1 is the destination code. A non-empty code is resolved to an ID and, when
                ' found, the full destination record is loaded in place of the reset one.
                If Not String.IsNullOrEmpty(sCampi(1)) Then
                  oClienteFattDest.ID = _ClienteFattDestinazioni.GetItemID(sCampi(1))
                  If oClienteFattDest.ID <> -1 Then
                    oClienteFattDest = _ClienteFattDestinazioni.GetItem(oClienteFattDest.ID)
                  End If
                End If

                ' The header is kept only if the destination's Codice equals field 1. An unknown
                ' code leaves the reset record in place, so its Codice differs from the field and
                ' the header is rejected. An empty field passes only if the reset Codice is empty
                ' or Nothing, because VB string comparison treats the two as equal.
                If oClienteFattDest.Codice <> sCampi(1) Then
                  WriteLog(LevelType.Warning, LoggerType.File, $"Record Testata Ordine Scartato 'Codice Destinazione NON Corretto': '{sLine}'", Nothing, Nothing)
                  Exit Select
                End If

                ' Customer data is copied into the header as values, so the order keeps the name,
                ' tax IDs and address the customer had at import time.
                oDocVendTestata.IDPV = _IDPVRicezioneOrdini
                oDocVendTestata.IDClienteFatt = ClienteFatt.ID
                oDocVendTestata.CodTipo = Sydadex.Base.Enumerati.DocVendTestata_Tipo.Ordine
                oDocVendTestata.CodStato = Sydadex.Base.Enumerati.DocVendTestata_Stato.DaElaborare
                oDocVendTestata.Cliente_Nominativo = ClienteFatt.RagioneSociale
                oDocVendTestata.Cliente_PartitaIVA = ClienteFatt.PartitaIVA
                oDocVendTestata.Cliente_CodiceFiscale = ClienteFatt.CodiceFiscale
                oDocVendTestata.Cliente_Indirizzo = ClienteFatt.Indirizzo
                oDocVendTestata.Cliente_Citta = ClienteFatt.Citta
                oDocVendTestata.Cliente_Provincia = ClienteFatt.Provincia
                oDocVendTestata.Cliente_CAP = ClienteFatt.CAP
                oDocVendTestata.Cliente_IndirizzoEMail = ClienteFatt.IndirizzoEMail
                oDocVendTestata.Cliente_Telefono = ClienteFatt.Telefono

                ' With no destination (ID -1), the ship-to address falls back to the customer's
                ' own address and IDClienteFattDest is left unset. Otherwise the destination
                ' address is used, and its province comes from SiglaProv.
                If oClienteFattDest.ID = -1 Then
                  oDocVendTestata.ClienteDest_Indirizzo = ClienteFatt.Indirizzo
                  oDocVendTestata.ClienteDest_Citta = ClienteFatt.Citta
                  oDocVendTestata.ClienteDest_Provincia = ClienteFatt.Provincia
                  oDocVendTestata.ClienteDest_CAP = ClienteFatt.CAP
                Else
                  oDocVendTestata.IDClienteFattDest = oClienteFattDest.ID
                  oDocVendTestata.ClienteDest_Indirizzo = oClienteFattDest.Indirizzo
                  oDocVendTestata.ClienteDest_Citta = oClienteFattDest.Citta
                  oDocVendTestata.ClienteDest_Provincia = oClienteFattDest.SiglaProv
                  oDocVendTestata.ClienteDest_CAP = oClienteFattDest.CAP
                End If

                ' The header is added before the description row is built. If field 2 or 3 is
                ' missing or the date is malformed, the header is already stored when the
                ' exception reaches the Catch.
                _DocVendTestate.AddItem(oDocVendTestata)

                oDocVendRiga.SetDefault()

                oDocVendRiga.IDDocVendTestata = oDocVendTestata.ID
                oDocVendRiga.NumRiga = -1
                oDocVendRiga.CodTipo = Sydadex.Base.Enumerati.DocVendRiga_Tipo.Descrizione

                ' Reference row text. Field 2 is the order number, and field 3 is an eight-digit
                ' year-month-day date that is parsed invariantly and printed as dd/MM/yyyy.
                oDocVendRiga.Descrizione = $"Riferimento Ordine Cliente '{ClienteFatt.Codice} - {ClienteFatt.RagioneSociale}' Num. {sCampi(2)} " +
                                          $"Del {Date.ParseExact(sCampi(3), "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture):dd/MM/yyyy}"

                _DocVendRighe.AddItem(oDocVendRiga)

                '-----------------------------------------------------------------
              Case "02"

                ' A detail line with no valid header in effect (ID -1) is logged and skipped.
                If oDocVendTestata.ID = -1 Then
                  WriteLog(LevelType.Warning, LoggerType.File, $"Record Riga Ordine Scartata: '{sLine}'", Nothing, Nothing)
                  Exit Select
                End If

                oDocVendRiga.SetDefault()

                oDocVendRiga.IDDocVendTestata = oDocVendTestata.ID
                oDocVendRiga.NumRiga = -1
                ' Field 1 is parsed as a Short and cast to the row type enum. A non-numeric value
                ' throws, and the line is logged by the Catch.
                oDocVendRiga.CodTipo = CType(Short.Parse(sCampi(1)), Sydadex.Base.Enumerati.DocVendRiga_Tipo)

                ' Only article rows are priced and added. A 02 line of any other type passes the
                ' header check but produces no row.
                If oDocVendRiga.CodTipo = Sydadex.Base.Enumerati.DocVendRiga_Tipo.Articolo Then

                  ' Field 3 is tried first as an article code. If it is empty or gives -1, field 4
                  ' is tried as a till code. A row is rejected only when both give -1.
                  If Not String.IsNullOrEmpty(sCampi(3)) Then
                    oDocVendRiga.IDArt = _Articoli.GetItemID(sCampi(3))
                  End If

                  If oDocVendRiga.IDArt = -1 AndAlso Not String.IsNullOrEmpty(sCampi(4)) Then
                    oDocVendRiga.IDArt = _ArticoloCodiciCassa.GetItemIDArt(sCampi(4))
                  End If

                  If oDocVendRiga.IDArt = -1 Then
                    WriteLog(LevelType.Warning, LoggerType.File, $"Record Riga Ordine Scartata 'Articolo NON identificato': '{sLine}'", Nothing, Nothing)
                    Exit Select
                  End If

                  oArticolo = _Articoli.GetItem(oDocVendRiga.IDArt)

                  oDocVendRiga.Descrizione = oArticolo.Descrizione

                  ' The VAT code and rate are taken from the article's configured rate, not from
                  ' the file.
                  oAliquotaIVA = _AliquoteIVA.GetItem(oArticolo.IDAliquotaIVA)
                  oDocVendRiga.CodAliquotaIVA = oAliquotaIVA.Codice
                  oDocVendRiga.AliquotaIVA = oAliquotaIVA.Aliquota

                  ' The price record is looked up by article and by the customer's price cluster.
                  ' PrezzoVend is the base price used when no tier applies.
                  oArticoloPrezzoClone = _ArticoloPrezziVendCluster.GetItem(oArticolo.ID, ClienteFatt.IDClusterPrezzi)

                  oDocVendRiga.Prezzo = oArticoloPrezzoClone.PrezzoVend

                  ' CodPrezzo values 2 to 5 select that price tier only when it is non-zero, and
                  ' any other value keeps the base. Example: base 10 with CodPrezzo 3 gives 10
                  ' when PrezzoVend3 is 0, and 8 when PrezzoVend3 is 8.
                  Select Case ClienteFatt.CodPrezzo
                    Case 2
                      If oArticoloPrezzoClone.PrezzoVend2 <> 0 Then
                        oDocVendRiga.Prezzo = oArticoloPrezzoClone.PrezzoVend2
                      End If
                    Case 3
                      If oArticoloPrezzoClone.PrezzoVend3 <> 0 Then
                        oDocVendRiga.Prezzo = oArticoloPrezzoClone.PrezzoVend3
                      End If
                    Case 4
                      If oArticoloPrezzoClone.PrezzoVend4 <> 0 Then
                        oDocVendRiga.Prezzo = oArticoloPrezzoClone.PrezzoVend4
                      End If
                    Case 5
                      If oArticoloPrezzoClone.PrezzoVend5 <> 0 Then
                        oDocVendRiga.Prezzo = oArticoloPrezzoClone.PrezzoVend5
                      End If
                  End Select

                  ' No discount is applied, so the net price equals the chosen price.
                  oDocVendRiga.PrezzoNetto = oDocVendRiga.Prezzo
                  oDocVendRiga.PezziImballo = oArticolo.PezziImballo

                  ' Field 5 is the unit symbol, upper-cased and trimmed before lookup. Field 6 is
                  ' the integer count of units.
                  oDocVendRiga.IDUnitaMisura = _UnitaMisura.GetItemIDBySigla(sCampi(5).ToUpper.Trim)
                  oDocVendRiga.Quantita = Integer.Parse(sCampi(6))
                  ' Field 7 is a measured quantity in thousandths. For example, 1500 becomes 1.5.
                  oDocVendRiga.QtaMisura = Decimal.Parse(sCampi(7)) / 1000

                  ' The taxable amount depends on the unit. For a packaging unit it is price times
                  ' units times pieces per pack (2 × 3 × 6 = 36). For a piece-sold article it is
                  ' price times units (2 × 3 = 6). Otherwise it is price times measured quantity
                  ' times units (10 × 1.5 × 2 = 30).
                  If _UnitaMisura.IsImballo(oDocVendRiga.IDUnitaMisura) Then
                    oDocVendRiga.Imponibile = oDocVendRiga.PrezzoNetto * (oDocVendRiga.Quantita * oDocVendRiga.PezziImballo)
                  Else
                    If oArticolo.CodTipoVendArt = Sydadex.Base.Enumerati.Articolo_TipoVend.Pezzo Then
                      oDocVendRiga.Imponibile = oDocVendRiga.PrezzoNetto * oDocVendRiga.Quantita
                    Else
                      oDocVendRiga.Imponibile = (oDocVendRiga.PrezzoNetto * oDocVendRiga.QtaMisura) * oDocVendRiga.Quantita
                    End If
                  End If

                  ' Tax is PiuIVA's result for the taxable amount and rate, called with 2 as its
                  ' last argument, minus the taxable amount.
                  oDocVendRiga.Imposta = Sydadex.Shared.MathFunctions.PiuIVA(oDocVendRiga.Imponibile, oDocVendRiga.AliquotaIVA, 2) - oDocVendRiga.Imponibile

                  _DocVendRighe.AddItem(oDocVendRiga)

                End If

            End Select
          End If

        Catch ex As Exception

          ' Any error in one record is logged three ways: the line to the file log, the message to
          ' the file log, and the exception to the other log. Reading then continues with the next
          ' line, so one bad record does not stop the file, and the file is still backed up
          ' afterwards.
          WriteLog(LevelType.Warning, LoggerType.File, $"Errore elaborazione record: '{sLine}'", Nothing, Nothing)
          WriteLog(LevelType.Warning, LoggerType.File, ex.Message, Nothing, Nothing)
          WriteLog(LevelType.Warning, LoggerType.Log, Nothing, ex, Nothing)

        End Try

      Loop

    End Using

    ' Runs after End Using has released the file. Every file that was read is passed to BackupFile
    ' with True, even when some of its records were rejected.
    Dim oSevenZipCompress As New Sydadex.Shared.SevenZipCompress

    oSevenZipCompress.BackupFile(FileOrdine, True)

    WriteLog(LevelType.Info, LoggerType.File, $"Fine importazione file TPOrdini '{FileOrdine}' Cliente '{ClienteFatt.Codice}'", Nothing, Nothing)

  End Sub

  ''' <summary>
  ''' Processes one billing customer's folder, RootPath\Clienti\&lt;code padded to 8 with zeros&gt;.
  ''' For example, code 123 becomes 00000123, and codes longer than 8 characters are left unchanged.
  ''' </summary>
  Private Sub Execute(ClienteFatt As Anag.ClientiFatt.ClienteFatt)

    Dim sClienteImportPath = IO.Path.Combine(IO.Path.Combine(_RootPath, "Clienti"), ClienteFatt.Codice.PadLeft(8, "0"c))

    ' CreateDirectory also creates the Clienti parent folder when it is missing.
    If Not IO.Directory.Exists(sClienteImportPath) Then
      IO.Directory.CreateDirectory(sClienteImportPath)
    End If

    ' Opens only the tables the customer import needs. The customer is already known, so
    ' _ClientiFatt and _PuntiVendita are not opened here.
    _ClienteFattDestinazioni = New Anag.ClienteFattDestinazioni(_DBParams)
    _DocVendTestate = New Doc.DocVendTestate(_DBParams)
    _DocVendRighe = New Doc.DocVendRighe(_DBParams)
    _AliquoteIVA = New Sydadex.Anag.AliquoteIVA(_DBParams)
    _UnitaMisura = New Sydadex.Anag.UnitaMisura(_DBParams)
    _Articoli = New Anag.Articoli.Articoli(_DBParams)
    _ArticoloCodiciCassa = New Anag.Articoli.ArtCodiciCassa(_DBParams)
    _ArticoloPrezziVendCluster = New Anag.Articoli.ArtPrezziVendCluster(_DBParams)

    ' Only top-level files matching TPOrdini*.txt are processed. The Finally block closes all
    ' tables even when a file-level call throws, for example when the file cannot be opened.
    Try
      For Each sFile In FileIO.FileSystem.GetFiles(sClienteImportPath, FileIO.SearchOption.SearchTopLevelOnly, "TPOrdini*.txt")
        Execute(ClienteFatt, sFile)
      Next
    Finally
      _ClienteFattDestinazioni.Dispose() : _ClienteFattDestinazioni = Nothing
      _DocVendTestate.Dispose() : _DocVendTestate = Nothing
      _DocVendRighe.Dispose() : _DocVendRighe = Nothing
      _AliquoteIVA.Dispose() : _AliquoteIVA = Nothing
      _UnitaMisura.Dispose() : _UnitaMisura = Nothing
      _Articoli.Dispose() : _Articoli = Nothing
      _ArticoloCodiciCassa.Dispose() : _ArticoloCodiciCassa = Nothing
      _ArticoloPrezziVendCluster.Dispose() : _ArticoloPrezziVendCluster = Nothing
    End Try

  End Sub

  ''' <summary>
  ''' Imports one order file for a store. Unlike the customer overload, each 01 record looks up the
  ''' billing customer and uses its data for the header and prices.
  ''' </summary>
  Private Sub Execute(PuntoVendita As Anag.PuntiVendita.PuntoVendita, FileOrdine As String)

    WriteLog(LevelType.Info, LoggerType.File, $"Inizio importazione file TPOrdini '{FileOrdine}' Punto Vendita '{PuntoVendita.Codice}'", Nothing, Nothing)

    Dim oDocVendTestata As Doc.DocVendTestate.DocVendTestata = Nothing
    Dim oDocVendRiga As Doc.DocVendRighe.DocVendRiga = Nothing
    Dim oClienteFatt As Anag.ClientiFatt.ClienteFatt = Nothing
    Dim oClienteFattDest As Anag.ClienteFattDestinazioni.ClienteFattDestinazione = Nothing
    Dim oAliquotaIVA As Sydadex.Anag.AliquoteIVA.AliquotaIVA = Nothing
    Dim oArticolo As Anag.Articoli.Articoli.Articolo = Nothing
    Dim oArticoloPrezzoClone As Anag.Articoli.ArtPrezziVendCluster.ArtPrezzoVendCluster = Nothing

    Using oStreamReader As New IO.StreamReader(FileOrdine, System.Text.Encoding.UTF8)

      Do

        Dim sLine As String = oStreamReader.ReadLine

        If sLine Is Nothing Then
          Exit Do
        End If

        Try

          If Not String.IsNullOrEmpty(sLine) Then

            Dim sCampi = sLine.Split("|"c)

            Select Case sCampi(0)
                '-----------------------------------------------------------------
              Case "01"

                oDocVendTestata.SetDefault()

                ' The store's billing customer is found by its VAT number and fiscal code. If no
                ' customer matches, the header is rejected before the destination is checked.
                oClienteFatt.SetDefault()
                oClienteFatt.ID = _ClientiFatt.GetItemID(PuntoVendita.PartitaIVA, PuntoVendita.CodiceFiscale)
                If oClienteFatt.ID <> -1 Then
                  oClienteFatt = _ClientiFatt.GetItem(oClienteFatt.ID)
                End If

                If oClienteFatt.ID = -1 Then
                  WriteLog(LevelType.Warning, LoggerType.File, $"Record Testata Ordine Scartato 'Cliente NON identificato': '{sLine}'", Nothing, Nothing)
                  Exit Select
                End If

                oClienteFattDest.SetDefault()

                If Not String.IsNullOrEmpty(sCampi(1)) Then
                  oClienteFattDest.ID = _ClienteFattDestinazioni.GetItemID(sCampi(1))
                  If oClienteFattDest.ID <> -1 Then
                    oClienteFattDest = _ClienteFattDestinazioni.GetItem(oClienteFattDest.ID)
                  End If
                End If

                If oClienteFattDest.Codice <> sCampi(1) Then
                  WriteLog(LevelType.Warning, LoggerType.File, $"Record Testata Ordine Scartato 'Codice Destinazione NON Corretto': '{sLine}'", Nothing, Nothing)
                  Exit Select
                End If

                oDocVendTestata.IDPV = _IDPVRicezioneOrdini
                oDocVendTestata.IDClienteFatt = oClienteFatt.ID
                oDocVendTestata.CodTipo = Sydadex.Base.Enumerati.DocVendTestata_Tipo.Ordine
                oDocVendTestata.CodStato = Sydadex.Base.Enumerati.DocVendTestata_Stato.DaElaborare
                oDocVendTestata.Cliente_Nominativo = oClienteFatt.RagioneSociale
                oDocVendTestata.Cliente_PartitaIVA = oClienteFatt.PartitaIVA
                oDocVendTestata.Cliente_CodiceFiscale = oClienteFatt.CodiceFiscale
                oDocVendTestata.Cliente_Indirizzo = oClienteFatt.Indirizzo
                oDocVendTestata.Cliente_Citta = oClienteFatt.Citta
                oDocVendTestata.Cliente_Provincia = oClienteFatt.Provincia
                oDocVendTestata.Cliente_CAP = oClienteFatt.CAP
                oDocVendTestata.Cliente_IndirizzoEMail = oClienteFatt.IndirizzoEMail
                oDocVendTestata.Cliente_Telefono = oClienteFatt.Telefono

                ' With no destination, the ship-to address falls back to the store's address, not
                ' the customer's.
                If oClienteFattDest.ID = -1 Then
                  oDocVendTestata.ClienteDest_Indirizzo = PuntoVendita.Indirizzo
                  oDocVendTestata.ClienteDest_Citta = PuntoVendita.Citta
                  oDocVendTestata.ClienteDest_Provincia = PuntoVendita.Provincia
                  oDocVendTestata.ClienteDest_CAP = PuntoVendita.CAP
                Else
                  oDocVendTestata.IDClienteFattDest = oClienteFattDest.ID
                  oDocVendTestata.ClienteDest_Indirizzo = oClienteFattDest.Indirizzo
                  oDocVendTestata.ClienteDest_Citta = oClienteFattDest.Citta
                  oDocVendTestata.ClienteDest_Provincia = oClienteFattDest.SiglaProv
                  oDocVendTestata.ClienteDest_CAP = oClienteFattDest.CAP
                End If

                _DocVendTestate.AddItem(oDocVendTestata)

                oDocVendRiga.SetDefault()

                oDocVendRiga.IDDocVendTestata = oDocVendTestata.ID
                oDocVendRiga.NumRiga = -1
                oDocVendRiga.CodTipo = Sydadex.Base.Enumerati.DocVendRiga_Tipo.Descrizione

                ' The reference row names the store, not the customer, and uses field 2 as the
                ' order number and field 3 as the date, as in the customer import.
                oDocVendRiga.Descrizione = $"Riferimento Ordine PV '{PuntoVendita.Codice} - {PuntoVendita.Descrizione}' Num. {sCampi(2)} " +
                                          $"Del {Date.ParseExact(sCampi(3), "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture):dd/MM/yyyy}"

                _DocVendRighe.AddItem(oDocVendRiga)

                '-----------------------------------------------------------------
              Case "02"

                ' Lines that follow a rejected or missing header are skipped here. A header
                ' rejected for an unknown customer also leaves the reset header in place.
                If oDocVendTestata.ID = -1 Then
                  WriteLog(LevelType.Warning, LoggerType.File, $"Record Riga Ordine Scartato: '{sLine}'", Nothing, Nothing)
                  Exit Select
                End If

                oDocVendRiga.SetDefault()

                oDocVendRiga.IDDocVendTestata = oDocVendTestata.ID
                oDocVendRiga.NumRiga = -1
                oDocVendRiga.CodTipo = CType(Short.Parse(sCampi(1)), Sydadex.Base.Enumerati.DocVendRiga_Tipo)

                If oDocVendRiga.CodTipo = Sydadex.Base.Enumerati.DocVendRiga_Tipo.Articolo Then

                  ' Store layout: the article code is field 3, with no till-code fallback.
                  oDocVendRiga.IDArt = _Articoli.GetItemID(sCampi(3))

                  If oDocVendRiga.IDArt = -1 Then
                    WriteLog(LevelType.Warning, LoggerType.File, $"Record Riga Ordine Scartata 'Articolo NON identificato': '{sLine}'", Nothing, Nothing)
                    Exit Select
                  End If

                  oArticolo = _Articoli.GetItem(oDocVendRiga.IDArt)

                  oDocVendRiga.Descrizione = oArticolo.Descrizione

                  oAliquotaIVA = _AliquoteIVA.GetItem(oArticolo.IDAliquotaIVA)
                  oDocVendRiga.CodAliquotaIVA = oAliquotaIVA.Codice
                  oDocVendRiga.AliquotaIVA = oAliquotaIVA.Aliquota

                  ' Prices use the cluster and tier of the customer found from the latest header,
                  ' not of the store.
                  oArticoloPrezzoClone = _ArticoloPrezziVendCluster.GetItem(oArticolo.ID, oClienteFatt.IDClusterPrezzi)

                  oDocVendRiga.Prezzo = oArticoloPrezzoClone.PrezzoVend

                  Select Case oClienteFatt.CodPrezzo
                    Case 2
                      If oArticoloPrezzoClone.PrezzoVend2 <> 0 Then
                        oDocVendRiga.Prezzo = oArticoloPrezzoClone.PrezzoVend2
                      End If
                    Case 3
                      If oArticoloPrezzoClone.PrezzoVend3 <> 0 Then
                        oDocVendRiga.Prezzo = oArticoloPrezzoClone.PrezzoVend3
                      End If
                    Case 4
                      If oArticoloPrezzoClone.PrezzoVend4 <> 0 Then
                        oDocVendRiga.Prezzo = oArticoloPrezzoClone.PrezzoVend4
                      End If
                    Case 5
                      If oArticoloPrezzoClone.PrezzoVend5 <> 0 Then
                        oDocVendRiga.Prezzo = oArticoloPrezzoClone.PrezzoVend5
                      End If
                  End Select

                  oDocVendRiga.PrezzoNetto = oDocVendRiga.Prezzo
                  oDocVendRiga.PezziImballo = oArticolo.PezziImballo

                  oDocVendRiga.IDUnitaMisura = _UnitaMisura.GetItemIDBySigla(sCampi(5).ToUpper.Trim)
                  oDocVendRiga.Quantita = Integer.Parse(sCampi(6))
                  oDocVendRiga.QtaMisura = Decimal.Parse(sCampi(7)) / 1000

                  If _UnitaMisura.IsImballo(oDocVendRiga.IDUnitaMisura) Then
                    oDocVendRiga.Imponibile = oDocVendRiga.PrezzoNetto * (oDocVendRiga.Quantita * oDocVendRiga.PezziImballo)
                  Else
                    If oArticolo.CodTipoVendArt = Sydadex.Base.Enumerati.Articolo_TipoVend.Pezzo Then
                      oDocVendRiga.Imponibile = oDocVendRiga.PrezzoNetto * oDocVendRiga.Quantita
                    Else
                      oDocVendRiga.Imponibile = (oDocVendRiga.PrezzoNetto * oDocVendRiga.QtaMisura) * oDocVendRiga.Quantita
                    End If
                  End If

                  oDocVendRiga.Imposta = Sydadex.Shared.MathFunctions.PiuIVA(oDocVendRiga.Imponibile, oDocVendRiga.AliquotaIVA, 2) - oDocVendRiga.Imponibile

                  _DocVendRighe.AddItem(oDocVendRiga)

                End If

            End Select
          End If

        Catch ex As Exception

          WriteLog(LevelType.Warning, LoggerType.File, $"Errore elaborazione record: '{sLine}'", Nothing, Nothing)
          WriteLog(LevelType.Warning, LoggerType.File, ex.Message, Nothing, Nothing)
          WriteLog(LevelType.Warning, LoggerType.Log, Nothing, ex, Nothing)

        End Try

      Loop

    End Using

    ' As in the customer import, the file goes to BackupFile after the reader is closed, whatever
    ' happened to its records.
    Dim oSevenZipCompress As New Sydadex.Shared.SevenZipCompress

    oSevenZipCompress.BackupFile(FileOrdine, True)

    WriteLog(LevelType.Info, LoggerType.File, $"Fine importazione file TPOrdini '{FileOrdine}' Punto Vendita '{PuntoVendita.Codice}'", Nothing, Nothing)

  End Sub

  ''' <summary>
  ''' Processes one store's folder, RootPath\&lt;store code padded to 8 with zeros&gt;. It creates
  ''' the root folder and the store folder when they are missing.
  ''' </summary>
  Private Sub Execute(PuntoVendita As Anag.PuntiVendita.PuntoVendita)

    If Not IO.Directory.Exists(_RootPath) Then
      IO.Directory.CreateDirectory(_RootPath)
    End If

    Dim sPuntoVenditaImportPath = IO.Path.Combine(_RootPath, PuntoVendita.Codice.PadLeft(8, "0"c))

    If Not IO.Directory.Exists(sPuntoVenditaImportPath) Then
      IO.Directory.CreateDirectory(sPuntoVenditaImportPath)
    End If

    ' Opens every table the store import uses, including _ClientiFatt for the per-header customer
    ' lookup. All of them are closed in the Finally block below.
    _PuntiVendita = New Anag.PuntiVendita(_DBParams)
    _ClientiFatt = New Anag.ClientiFatt(_DBParams)
    _ClienteFattDestinazioni = New Anag.ClienteFattDestinazioni(_DBParams)
    _DocVendTestate = New Doc.DocVendTestate(_DBParams)
    _DocVendRighe = New Doc.DocVendRighe(_DBParams)
    _AliquoteIVA = New Sydadex.Anag.AliquoteIVA(_DBParams)
    _UnitaMisura = New Sydadex.Anag.UnitaMisura(_DBParams)
    _Articoli = New Anag.Articoli.Articoli(_DBParams)
    _ArticoloCodiciCassa = New Anag.Articoli.ArtCodiciCassa(_DBParams)
    _ArticoloPrezziVendCluster = New Anag.Articoli.ArtPrezziVendCluster(_DBParams)

    Try
      For Each sFile In FileIO.FileSystem.GetFiles(sPuntoVenditaImportPath, FileIO.SearchOption.SearchTopLevelOnly, "TPOrdini*.txt")
        Execute(PuntoVendita, sFile)
      Next
    Finally
      _PuntiVendita.Dispose() : _PuntiVendita = Nothing
      _ClientiFatt.Dispose() : _ClientiFatt = Nothing
      _ClienteFattDestinazioni.Dispose() : _ClienteFattDestinazioni = Nothing
      _DocVendTestate.Dispose() : _DocVendTestate = Nothing
      _DocVendRighe.Dispose() : _DocVendRighe = Nothing
      _AliquoteIVA.Dispose() : _AliquoteIVA = Nothing
      _UnitaMisura.Dispose() : _UnitaMisura = Nothing
      _Articoli.Dispose() : _Articoli = Nothing
      _ArticoloCodiciCassa.Dispose() : _ArticoloCodiciCassa = Nothing
      _ArticoloPrezziVendCluster.Dispose() : _ArticoloPrezziVendCluster = Nothing
    End Try

  End Sub

  ''' <summary>
  ''' Entry point. It imports every store's folder first, then every billing customer's folder, in
  ''' the order GetItemIDs returns their IDs.
  ''' </summary>
  Public Sub Execute()

    Dim oIDs As Collections.ObjectModel.Collection(Of Integer)

    ' The store table stays open while the loop runs, so each store record is loaded on demand.
    ' The folder overload opens its own separate table objects.
    Using oPuntoVendita As New Anag.PuntiVendita(_DBParams)
      oIDs = oPuntoVendita.GetItemIDs(Nothing, Nothing, 0)
      For i = 0 To oIDs.Count - 1
        Execute(oPuntoVendita.GetItem(oIDs(i)))
      Next
    End Using

    ' The customer pass reuses oIDs after the store pass, and each customer record is loaded and
    ' passed to its folder overload.
    Using oClienteFatt As New Anag.ClientiFatt(_DBParams)
      oIDs = oClienteFatt.GetItemIDs(Nothing, Nothing, 0)
      For i = 0 To oIDs.Count - 1
        Execute(oClienteFatt.GetItem(oIDs(i)))
      Next
    End Using

  End Sub

  ''' <summary>
  ''' Only stores the connection parameters. RootPath and IDPVRicezioneOrdini are set through their
  ''' properties before Execute runs.
  ''' </summary>
  Public Sub New(DBParams As Sydadex.DB.SqlServer.MSSqlServer.DBParams)

    _DBParams = DBParams

  End Sub

End Class
