' Converts several fixed-width supplier files into rows of the staging tables DocAcqTestata and
' DocAcqRighe held in _dsDocAcq, with one reader per file layout. Each reader goes line by line
' and starts a header row when the document number or date differs from the previous header. One
' reader instead makes a single header per file, numbered from the file name. Every line becomes
' one detail row linked to the current header through IDDocAcqTestata. InitAnagArt must run before
' each row is built, because the code after it reads _Articolo and _ArticoloFornitore, and
' CreaArticoloNonCensito is called first when _Articolo.ID is -1. All readers share the dataset,
' _IDPV, _IDFornitore and the _FornitorePV defaults, and the first reader keeps a code transcoding
' table in _dtCodiciCassa across calls.
Imports System.ComponentModel
Imports System.IO
Imports Sydadex.Anag
Imports Sydadex.Base
Imports Sydadex.Contabilita
Imports Sydadex.FTP
Imports Sydadex.Shared
Imports Telerik.Windows.Documents.Spreadsheet.Expressions.Functions
Imports LibUtility
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports Sydadex.DB.OleDB.OleDBManager

Partial Public Class ImportDocAcqForn
  Implements IDisposable

#Region " Membri "

#End Region  'Membri

#Region " Private Methods "

#Region " Read..."


#Region " Maiorana incrociato "

  'Ex dwr/crd
  Private Sub ReadDocMaiorana(ByVal FullFileName As String)

    ' La regola è : faccio un solo documento per ciascun file con tutte le fatture purché siano relative ad 1 solo fornitore
    ' Complicato perché i prezzi possono essere differenti per ciascun articolo a seconda del pdv/fornitore
    'Provvisoriamente lo schema è il seguente:
    'FullFilename = C:\crdccdinterc\dtmov44v.dat   Magazzini  di destinazione
    'Apre    C:\crdccd\dtacq44v.dat    Magazzini  fatture di acquisto
    'Apre    C:\crdccd\ddmov44v.dat                      codici marchio
    'apre    C:\crdccde\anart44v.dat    Centrale             articoli navigazione
    'e Apre   C:\crdccde\anazz44v.dat   Centrale       Anagrafe x magazzini

    Dim drT As DataRow = Nothing

    ' The transcoding table is cached in the field, so the directory is searched only while it is
    ' still Nothing. Files matching "T????????.TXT" sit next to the input file: a T followed by
    ' exactly eight characters.
    If _dtCodiciCassa Is Nothing Then
      'ddmov44v.dat La fornitura degli EAN viene fatta mediante un file di nome DDMOVxx.DAT. 
      'Il file è intabellato su un qualsiasi Supporto su cui il Fornitore lo renderà disponibile. 
      'Il tracciato record è il seguente: 
      '   Codice di Marchio 4 CH Formato 999999 (ULTIMA E’ LA VERSIONE) 
      '   Codice articoli interno a Maiorana 5 CH Formato 9 
      '   Description 6 CH 
      '   Codice Articolo fornitore 7 CH Formato 9(9) 
      '   EAN di  7 CH  Allineamento Sinistro 

      Dim fileTrovati() As String = FileIO.FileSystem.GetFiles(Path.GetDirectoryName(FullFileName), FileIO.SearchOption.SearchTopLevelOnly, "T????????.TXT").ToArray()
      ' Picks the most recently written matching file. The strict comparison means that when two
      ' files have the same timestamp, the one listed first is kept.
      Dim fileTObj As FileInfo
      Dim FullFileName_DDMOV As String = Nothing 'Path completo del file di transcodifica ddmovxx.dat
      ' The 1900-01-01 starting value makes any real file timestamp newer, so the first match is
      ' always taken.
      Dim fileTObj_MaxDateTime As DateTime = New DateTime(1900, 1, 1)
      For Each fileT As String In fileTrovati
        fileTObj = FileIO.FileSystem.GetFileInfo(fileT)
        If fileTObj.LastWriteTime > fileTObj_MaxDateTime Then
          FullFileName_DDMOV = fileT
          fileTObj_MaxDateTime = fileTObj.LastWriteTime
        End If
        fileTObj = Nothing
      Next
      ' If no file matched, _dtCodiciCassa stays Nothing. The code lookup below is then skipped,
      ' and the next call searches the directory again.
      If Not String.IsNullOrEmpty(FullFileName_DDMOV) Then
        _dtCodiciCassa = Renvivo_GetDataTableCodiciCassa(FullFileName_DDMOV)
      End If
    End If

    ' These start empty or at 1900-01-01 and are overwritten by every accepted line before the
    ' first header is created.
    Dim NumDocAcq As String = String.Empty
    Dim TmpDataDocAcq As DateTime = New DateTime(1900, 1, 1)
    'dtacq44v.dat Il tracciato record è il seguente: 
    '  Codice Fornitore                             2     CH 
    '  Numero di Riferimento Fornitore              3     CH 
    '  Numero progressivo  documento                7     CH 
    '  Tipo documento                               2     CH 
    '  Data Trasmissione                            8     CH 
    '  Data documento di acquisto (TR44)            8     CH 
    '  Ragione sociale                             35     CH 
    '  Codice Articolo                             13     CH 
    '  Codice marchio                               4     CH 
    '  Serie documento di acquisto                  2     CH 
    '  Numero documento di acquisto                 7     CH 
    '  Partite residue (TR46)                       2     CH 
    '  Anno documento                               2     CH
    '  Descrizione Articolo                        35     CH 
    '  Lotto Articolo                               7     CH 
    '  Prezzo unitario                             11     CH 999999,99 
    '  Quantità  continenti                         9     CH Formato 999999999 Continente=Conf 1000
    '  Codice Unità                                 2     CH 
    '  Coef.Unitàdi misura                          2     CH W=Numeratore,M=Denominatore,A=1000 
    '  Aliquota IVA                                 3     CH 999,9 
    '  Numero protocollo                            3     CH 
    '  Codice articolo  fornitore                   9     CH 
    '  Numero prodotti per cartone                  3     CH Allineamento Destro 
    '  Prezzo di costo unitario, al netto degli  11     CH 99999,99999 sconti riportati in fattura 
    'fatture fornitore 65 TR65 Gestione fatture fornitore 46 TR46 
    ' Lettura file "tracciato record fatture FORNITORE"
    Using objAliquoteIVA As New AliquoteIVA(_DBParams), objUnitaMisura As New UnitaMisura(_DBParams), SR As StreamReader = New StreamReader(FullFileName)
      Dim UM As UnitaMisura.UnitaMisura
      Dim sLine As String
      ' Reads to end of stream. Blank lines and lines shorter than 163 characters are passed over
      ' without error.
      Do
        sLine = SR.ReadLine()
        If sLine Is Nothing Then Exit Do
        If Not String.IsNullOrEmpty(sLine) Then
          ' Every field read from a line lies within the first 150 characters (the price at offset
          ' 139 spans 11), so this length check guards all the Substring calls below.
          If sLine.Length >= 163 Then
            '" Testata Doc. Acq. nella tabella di appoggio (DocAcqTestata).
            NumDocAcq = sLine.Substring(12, 7).TrimStart("0"c)
            ' The number comes from offset 12 (7 chars) with leading zeros stripped, e.g.
            ' "0001234" becomes "1234". The date comes from offset 47 as yyyyMMdd. A malformed
            ' date throws, ending the read. The Using block still closes the file, and rows
            ' already added stay in the dataset.
            TmpDataDocAcq = DateTime.ParseExact(sLine.Substring(47, 8), "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
            '" (appoggio per qualche normale numeraz. di più documenti nello stesso file).
            If drT Is Nothing OrElse Not drT.Item("Numero").ToString = NumDocAcq OrElse CType(drT.Item("Data"), DateTime) <> TmpDataDocAcq Then

              ' A new header is made only when number or date differ from the last header created.
              ' Consecutive lines of one invoice share a header, but an invoice number that
              ' reappears after a different one gets a second header.
              drT = _dsDocAcq.Tables("DocAcqTestata").NewRow
              ' The temporary ID is what each detail row copies into its own IDDocAcqTestata,
              ' linking row to header.
              drT.Item("IDDocAcqTestata") = GetTemporaryID()
              drT.Item("IDPV") = _IDPV
              drT.Item("IDFornitore") = _IDFornitore
              drT.Item("CodIDMercato") = String.Empty
              ' CodStato is stored as the enum's numeric text via ToString("D"), while CodTipo
              ' receives the enum value itself.
              drT.Item("CodStato") = Enumerati.DocAcqTestata_Stato.Acquisito.ToString("D")
              drT.Item("CodTipo") = Enumerati.DocAcqTestata_Tipo.Fattura
              drT.Item("Numero") = NumDocAcq
              drT.Item("Data") = TmpDataDocAcq
              drT.Item("DataMov") = TmpDataDocAcq
              ' Header-level surcharges, discounts and transport costs are not in the file. They
              ' are copied from the supplier/store defaults in _FornitorePV.
              drT.Item("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc
              drT.Item("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal
              drT.Item("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc
              drT.Item("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal
              drT.Item("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc
              drT.Item("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal
              drT.Item("SpeseTrasportoIVA") = 0D
              drT.Item("FLMultiForn") = False
              ' 1900-01-01 is the date value these readers use where the file provides none.
              drT.Item("DataTrasmissione") = New DateTime(1900, 1, 1)
              drT.Item("Nota") = String.Empty
              drT.Item("TimeStampCol") = Nothing

              ' The header is added before its lines, so rows created later can reference its ID.
              _dsDocAcq.Tables("DocAcqTestata").Rows.Add(drT)
            End If


            ' Offset 67, 9 chars, trimmed but with leading zeros kept for the transcoding lookup.
            ' The zeros are stripped only afterwards.
            Dim CodiceArticoloFornitore = sLine.Substring(67, 9).Trim
            Dim listCodiciGenerici() As String = New String() {}
            If _dtCodiciCassa IsNot Nothing Then
              ' Each transcoding row whose CodArtForn matches the code contributes its
              ' CodiceCassa. The filter has no quotes, so the value is compared as a number.
              For Each ElemCodice As DataRow In _dtCodiciCassa.Select("CodArtForn = " & CodiceArticoloFornitore)
                ' The array starts empty (upper bound -1), so each match grows it by one. The
                ' first match gives one element. With no match, or no transcoding file, an empty
                ' list is passed on.
                ReDim Preserve listCodiciGenerici(listCodiciGenerici.GetUpperBound(0) + 1)
                listCodiciGenerici(listCodiciGenerici.GetUpperBound(0)) = ElemCodice("CodiceCassa").ToString
              Next
            End If
            ' Stripping happens after the lookup: "000012345" is matched as it stands, then
            ' "12345" is passed to InitAnagArt and written to the row.
            CodiceArticoloFornitore = CodiceArticoloFornitore.TrimStart("0"c)
            ''*** inserimento dell'articolo se non esiste
            InitAnagArt(CodiceArticoloFornitore, listCodiciGenerici, 1)
            ' Description is taken untrimmed, so trailing padding spaces are kept in the row.
            Dim Descrizione = sLine.Substring(76, 35)
            ' Three digits with one implied decimal: "220" gives 22.0.
            Dim PercIVA As Decimal = Decimal.Divide(Decimal.Parse(sLine.Substring(118, 3)), 10)
            ' A rate not found in the IVA table is replaced by _decAliquotaDefault, so every row
            ' carries a known rate.
            If objAliquoteIVA.GetItemID(PercIVA, Nothing, False) = -1 Then
              PercIVA = _decAliquotaDefault
            End If
            ' Eleven digits with two implied decimals: "00000012345" gives 123.45.
            Dim PrezzoUnit As Decimal = Decimal.Parse(sLine.Substring(139, 11)) / 100
            ' ID -1 means InitAnagArt found no article. A new one is created as sold per piece,
            ' with the transcoded codes, and the fields below then read _Articolo.
            If _Articolo.ID = -1 Then
              'CODICE cassa inesistente: 
              CreaArticoloNonCensito(CodiceArticoloFornitore, listCodiciGenerici, Descrizione, PercIVA, PrezzoUnit, 1, -1, 0D, Enumerati.Articolo_TipoVend.ACollo, -1)
            End If

            'Qtà conf già inclusa in PrezzoUnit
            Dim drI = _dsDocAcq.Tables("DocAcqRighe").NewRow
            ' Links the row to whichever header the current line's number and date selected above.
            drI.Item("IDDocAcqTestata") = drT.Item("IDDocAcqTestata")
            ' Row numbers come from GetNumRiga, not from the file.
            drI.Item("NumRiga") = GetNumRiga()
            drI.Item("CodTipo") = Enumerati.DocAcqRiga_Tipo.ArticoloARigoConLotti.ToString("D")
            drI.Item("IDArt") = _Articolo.ID
            drI.Item("IDFornitore") = _IDFornitore
            drI.Item("IDDeposito") = -1
            drI.Item("CodOmaggio") = 0S
            drI.Item("CodArtForn") = CodiceArticoloFornitore
            drI.Item("CodVendita") = String.Empty
            drI.Item("CodLetturaTerm") = String.Empty
            ' Pack size, pack unit and pieces per carton come from the article record loaded by
            ' InitAnagArt, not from the file.
            drI.Item("QtaConf") = _Articolo.QtaConf
            drI.Item("Descrizione") = Descrizione
            drI.Item("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf
            drI.Item("PezziCartone") = _ArticoloFornitore.PezziCartone
            drI.Item("AliquotaIVA") = PercIVA
            drI.Item("FLOrdinabile") = True
            drI.Item("CodTipoListino") = Enumerati.DocAcqRiga_TipoPrezzo.ProveniendoDaDocAcqFornitore.ToString("D")
            ' The file price fills both net and gross cost. Line discounts and surcharges are
            ' zero, and ScontoPerc is an empty string.
            drI.Item("CostoNettoSconti") = PrezzoUnit
            drI.Item("CostoAggVal") = 0D
            drI.Item("CostoAggPerc") = 0D
            drI.Item("ScontoVal") = 0D
            drI.Item("ScontoPerc") = String.Empty
            drI.Item("Costo") = PrezzoUnit
            ' Unit code at offset 121, 2 chars, looked up by its short code.
            UM.ID = objUnitaMisura.GetItemIDBySigla(sLine.Substring(121, 2).Trim())
            ' For an unknown unit code, a fixed unit ID is chosen by the article's sale type, with
            ' 1 for any type not listed. The full unit record is then loaded in both branches.
            If UM.ID = -1 Then
              Select Case _Articolo.CodTipoVendArt
                Case Enumerati.Articolo_TipoVend.APeso
                  UM.ID = 4
                Case Enumerati.Articolo_TipoVend.ALitro
                  UM.ID = 5
                Case Enumerati.Articolo_TipoVend.ALungMetro
                  UM.ID = 7
                Case Else
                  UM.ID = 1
              End Select
              UM = objUnitaMisura.GetItem(UM.ID)
            Else
              UM = objUnitaMisura.GetItem(UM.ID)
            End If
            drI.Item("IDUnitaMisuraAcq") = UM.ID
            ' Quantity is at offset 130 (9 chars) with two implied decimals: "000001250" gives
            ' 12.5. It is not truncated here. Per-piece articles put it in Quantita. Other sale
            ' types keep Quantita at 1 and put the amount in QtaMisura.
            If _Articolo.CodTipoVendArt = Enumerati.Articolo_TipoVend.ACollo Then
              drI.Item("Quantita") = Decimal.Divide(Decimal.Parse(sLine.Substring(130, 9).Trim), 100)
              drI.Item("QtaMisura") = 0D
            Else
              drI.Item("Quantita") = 1
              drI.Item("QtaMisura") = Decimal.Divide(Decimal.Parse(sLine.Substring(130, 9).Trim), 100)
            End If
            drI.Item("FLEsportato") = False
            drI.Item("Nota") = String.Empty
            drI.Item("InfoExport") = String.Empty
            drI.Item("TimeStampCol") = Nothing

            ' The row is added only after every field is set, so a parse error earlier in the line
            ' leaves no partial row.
            _dsDocAcq.Tables("DocAcqRighe").Rows.Add(drI)
          End If
        End If
      Loop
    End Using
  End Sub

#End Region

#Region " Maiorana Affiliati "

  ''' <summary>
  ''' Reads a shorter layout whose lines are at least 90 characters. Headers are grouped by number
  ''' and date as in the reader above.
  ''' </summary>
  Private Sub ReadDocMaioranaAffiliati(ByVal FullFileName As String)
    'tracciato record fatture FORNITORE" Caricamento dal Fornitore dipende da cliente

    'Leggi file
    'Crea testata
    'Crea righe

    Dim drT As DataRow = Nothing
    Dim drI As DataRow

    ' The transcoding table comes from FILEEAN.TXT next to the input file. It is reloaded on every
    ' call and held in a local, so it does not touch _dtCodiciCassa.
    Dim ObjFlussiCeDi As New ImportFlussiCeDi(_DBParams)
    Dim dtCodiciCassa = ObjFlussiCeDi.Renvivo_GetDataTableCodiciCassa(Path.Combine(Path.GetDirectoryName(FullFileName), "FILEEAN.TXT"))

    ' No initial values are needed: both are assigned from each accepted line before they are
    ' used.
    Dim NumDocAcq As String
    Dim TmpDataDocAcq As DateTime
    Using objAliquoteIVA As New AliquoteIVA(_DBParams), objUnitaMisura As New UnitaMisura(_DBParams), SR As StreamReader = New StreamReader(FullFileName)

      Dim sLine As String
      Dim CodiceArticoloFornitore As String
      Dim Descrizione As String
      Dim PercIVA As Decimal
      Dim PrezzoUnit As Decimal

      ' Loops to end of stream. Blank lines and lines under 90 characters are skipped.
      Do
        sLine = SR.ReadLine()
        If sLine Is Nothing Then Exit Do

        If Not String.IsNullOrEmpty(sLine) Then
          ' The last field read (IVA at offset 87, 3 chars) ends at character 90, which this check
          ' covers.
          If sLine.Length >= 90 Then
            '" Testata Doc. Acq. nella tabella di appoggio (DocAcqTestata).
            NumDocAcq = sLine.Substring(5, 7).TrimStart("0"c)
            ' Number at offset 5 (7 chars, leading zeros stripped); date at offset 17 as yyyyMMdd.
            TmpDataDocAcq = DateTime.ParseExact(sLine.Substring(17, 8), "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)

            ' Same grouping rule as the first reader: only a change from the last header's number
            ' or date opens a new one.
            If drT Is Nothing OrElse Not drT.Item("Numero").ToString = NumDocAcq OrElse CType(drT.Item("Data"), DateTime) <> TmpDataDocAcq Then
              drT = _dsDocAcq.Tables("DocAcqTestata").NewRow
              drT.Item("IDDocAcqTestata") = GetTemporaryID()
              drT.Item("IDPV") = _IDPV
              drT.Item("IDFornitore") = _IDFornitore
              drT.Item("CodIDMercato") = String.Empty
              drT.Item("CodStato") = Enumerati.DocAcqTestata_Stato.Acquisito.ToString("D")
              drT.Item("CodTipo") = Enumerati.DocAcqTestata_Tipo.Fattura
              drT.Item("Numero") = NumDocAcq
              drT.Item("Data") = TmpDataDocAcq
              drT.Item("DataMov") = TmpDataDocAcq
              drT.Item("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc
              drT.Item("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal
              drT.Item("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc
              drT.Item("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal
              drT.Item("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc
              drT.Item("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal
              drT.Item("SpeseTrasportoIVA") = 0D
              drT.Item("FLMultiForn") = False
              drT.Item("DataTrasmissione") = New DateTime(1900, 1, 1)
              drT.Item("Nota") = String.Empty
              drT.Item("TimeStampCol") = Nothing

              _dsDocAcq.Tables("DocAcqTestata").Rows.Add(drT)
            End If


            '" Righe Doc. Acq. nella tabella di appoggio (DocAcqRighe).
            'lettura prodotto nell'indice di transcodifica dei codici interni
            CodiceArticoloFornitore = sLine.Substring(25, 9).Trim

            Dim listCodiciGenerici() As String = New String() {}
            ' Every matching transcoding row adds its CodiceCassa to the list passed to
            ' InitAnagArt and, if needed, to CreaArticoloNonCensito.
            For Each ElemCodice As DataRow In dtCodiciCassa.Select("CodArtForn = " & CodiceArticoloFornitore)
              ReDim Preserve listCodiciGenerici(listCodiciGenerici.GetUpperBound(0) + 1)
              listCodiciGenerici(listCodiciGenerici.GetUpperBound(0)) = ElemCodice("CodiceCassa").ToString
            Next
            'Terminato rewind 
            CodiceArticoloFornitore = CodiceArticoloFornitore.TrimStart("0"c)
            'AGGIUNGI NUOVO Articolo 
            InitAnagArt(CodiceArticoloFornitore, listCodiciGenerici, 1)


            ' Description at offset 34, 35 chars, untrimmed.
            Descrizione = sLine.Substring(34, 35)
            ' Offset 87, three digits with one implied decimal ("100" gives 10.0). Unknown rates
            ' fall back to _decAliquotaDefault.
            PercIVA = Decimal.Divide(Decimal.Parse(sLine.Substring(87, 3)), 10)
            If objAliquoteIVA.GetItemID(PercIVA, Nothing, False) = -1 Then
              PercIVA = _decAliquotaDefault
            End If
            ' Nine digits with two implied decimals: "000012345" gives 123.45. The field is
            ' narrower than in the first reader.
            PrezzoUnit = Decimal.Divide(Decimal.Parse(sLine.Substring(78, 9)), 100)
            ' Missing articles are created as sold per piece, as in the first reader.
            If _Articolo.ID = -1 Then
              CreaArticoloNonCensito(CodiceArticoloFornitore, listCodiciGenerici, Descrizione, PercIVA, PrezzoUnit, 1, -1, 0D, Enumerati.Articolo_TipoVend.ACollo, -1)
            End If

            'Qtà conf già inclusa in PrezzoUnit
            drI = _dsDocAcq.Tables("DocAcqRighe").NewRow
            ' Links the row to the header chosen above for this line.
            drI.Item("IDDocAcqTestata") = drT.Item("IDDocAcqTestata")
            drI.Item("NumRiga") = GetNumRiga()
            drI.Item("CodTipo") = Enumerati.DocAcqRiga_Tipo.ArticoloARigoConLotti.ToString("D")
            drI.Item("IDArt") = _Articolo.ID
            drI.Item("IDFornitore") = _IDFornitore
            drI.Item("IDDeposito") = -1
            drI.Item("CodOmaggio") = 0S
            drI.Item("CodArtForn") = CodiceArticoloFornitore
            drI.Item("CodVendita") = String.Empty
            drI.Item("CodLetturaTerm") = String.Empty
            ' Pack and carton data again come from the loaded article record.
            drI.Item("QtaConf") = _Articolo.QtaConf
            drI.Item("Descrizione") = Descrizione
            drI.Item("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf
            drI.Item("PezziCartone") = _ArticoloFornitore.PezziCartone
            drI.Item("AliquotaIVA") = PercIVA
            drI.Item("FLOrdinabile") = True
            drI.Item("CodTipoListino") = Enumerati.DocAcqRiga_TipoPrezzo.ProveniendoDaDocAcqFornitore.ToString("D")
            ' Net and gross cost both take the file price, with no line discounts.
            drI.Item("CostoNettoSconti") = PrezzoUnit
            drI.Item("CostoAggVal") = 0D
            drI.Item("CostoAggPerc") = 0D
            drI.Item("ScontoVal") = 0D
            drI.Item("ScontoPerc") = String.Empty
            drI.Item("Costo") = PrezzoUnit

            'ID unità di misura
            drI.Item("IDUnitaMisuraAcq") = objUnitaMisura.GetItemIDBySigla(sLine.Substring(69, 2).Trim)

            ' The unit ID above is stored as GetItemIDBySigla returns it for the code at offset
            ' 69, without the sale-type fallback of the first reader. Quantity is at offset 71 (7
            ' chars, two decimals): "0001250" gives 12.5.
            If _Articolo.CodTipoVendArt = Enumerati.Articolo_TipoVend.ACollo Then
              drI.Item("Quantita") = Decimal.Divide(Decimal.Parse(sLine.Substring(71, 7).Trim), 100)
              drI.Item("QtaMisura") = 0D
            Else
              drI.Item("Quantita") = 1D
              drI.Item("QtaMisura") = Decimal.Divide(Decimal.Parse(sLine.Substring(71, 7).Trim), 100)
            End If

            drI.Item("FLEsportato") = False

            drI.Item("Nota") = String.Empty
            drI.Item("InfoExport") = String.Empty
            drI.Item("TimeStampCol") = Nothing

            ' One detail row per accepted line.
            _dsDocAcq.Tables("DocAcqRighe").Rows.Add(drI)
          End If
        End If
      Loop
    End Using
  End Sub

#End Region

#Region " Gambardella incrociato "

  ''' <summary>
  ''' Makes exactly one header per file. Its number comes from the file name and its date from the
  ''' first non-empty line, and every line becomes a row of that header.
  ''' </summary>
  Private Sub ReadDocGambardella(ByVal FullFileName As String)

    ' La regola è : faccio un solo documento per ciascun file con tutte le fatture purché siano relative ad 1 solo fornitore
    ' Complicato perché i prezzi possono essere differenti per ciascun articolo a seconda del pdv/fornitore
    'Provvisoriamente lo schema è il seguente:
    'FullFilename = C:\crdccdinterc\dtmov44v.dat   Magazzini  di destinazione
    'Apre    C:\crdccd\dtacq44v.dat    Magazzini  fatture di acquisto
    'Apre    C:\crdccd\ddmov44v.dat                      codici marchio
    'apre    C:\crdccde\anart44v.dat    Centrale             articoli navigazione
    'e Apre   C:\crdccde\anazz44v.dat   Centrale       Anagrafe x magazzini
    Dim drT As DataRow
    Dim drI As DataRow

    ' The name must be at least 11 characters long: the first 7 and the next 4 are joined with a
    ' slash, so "ABCDEFGHIJK" becomes "ABCDEFG/HIJK". A shorter name makes Substring throw before
    ' anything is added.
    Dim NumDocAcq As String = System.IO.Path.GetFileNameWithoutExtension(FullFileName)
    NumDocAcq = NumDocAcq.Substring(0, 7) & "/" & NumDocAcq.Substring(7, 4)
    ' 1900-01-01 marks "date not read yet". The check at the first non-empty line relies on it.
    Dim DataDocAcq As DateTime = New DateTime(1900, 1, 1)

    '" Testata Doc. Acq. nella tabella di appoggio (DocAcqTestata).
    drT = _dsDocAcq.Tables("DocAcqTestata").NewRow
    drT.Item("IDDocAcqTestata") = GetTemporaryID()
    drT.Item("IDPV") = _IDPV
    drT.Item("IDFornitore") = _IDFornitore
    drT.Item("CodIDMercato") = String.Empty
    drT.Item("CodStato") = Enumerati.DocAcqTestata_Stato.Acquisito.ToString("D")
    drT.Item("CodTipo") = Enumerati.DocAcqTestata_Tipo.Fattura
    drT.Item("Numero") = NumDocAcq
    ' Placeholder dates, replaced when the first non-empty line is read.
    drT.Item("Data") = New DateTime(1900, 1, 1)
    drT.Item("DataMov") = New DateTime(1900, 1, 1)
    drT.Item("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc
    drT.Item("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal
    drT.Item("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc
    drT.Item("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal
    drT.Item("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc
    drT.Item("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal
    drT.Item("SpeseTrasportoIVA") = 0D
    drT.Item("FLMultiForn") = False
    drT.Item("DataTrasmissione") = New DateTime(1900, 1, 1)
    drT.Item("Nota") = String.Empty
    drT.Item("TimeStampCol") = Nothing

    ' The header is added before reading, so an empty file still leaves a header with no rows and
    ' the placeholder date.
    _dsDocAcq.Tables("DocAcqTestata").Rows.Add(drT)

    Dim sLine As String
    Dim CodiceArticoloFornitore As String
    Dim CodiceEan As String
    Dim PercIVA As Decimal

    '" Lettura file "tracciato record fatture FORNITORE"
    Using objUnitaMisura As New UnitaMisura(_DBParams), SR As StreamReader = New StreamReader(FullFileName)
      Dim UM As UnitaMisura.UnitaMisura
      Do
        sLine = SR.ReadLine()
        If sLine Is Nothing Then Exit Do
        If Not String.IsNullOrEmpty(sLine) Then
          ' Only the first non-empty line supplies the date, from offset 1 as ddMMyyyy. Later
          ' lines' dates are ignored.
          If DataDocAcq = New DateTime(1900, 1, 1) Then
            DataDocAcq = DateTime.ParseExact(sLine.Substring(1, 8), "ddMMyyyy", System.Globalization.CultureInfo.InvariantCulture)
            drT.Item("Data") = DataDocAcq
            drT.Item("DataMov") = DataDocAcq
          End If
          ' EAN at offset 9, 13 chars. If eBarCode.IsUpcEanOK rejects it, an empty code is used
          ' instead.
          CodiceEan = sLine.Substring(9, 13).Trim
          If Not eBarCode.IsUpcEanOK(CodiceEan) Then CodiceEan = String.Empty
          ' The supplier code at offset 74 is read only when the line reaches 83 characters;
          ' otherwise it is empty. The other fields have no such guard, and the IVA field alone
          ' needs at least 73 characters.
          If sLine.Length >= 83 Then
            CodiceArticoloFornitore = sLine.Substring(74, 9).Trim
          Else
            CodiceArticoloFornitore = String.Empty
          End If


          'Terminato rewind 
          InitAnagArt(CodiceArticoloFornitore, New String() {CodiceEan}, 1)

          ' Eleven digits with four implied decimals, rounded to three: "00001234567" gives
          ' 123.4567, then 123.457.
          Dim PrezzoUnitSconto As Decimal = Math.Round(Decimal.Divide(Decimal.Parse(sLine.Substring(57, 11)), 10000), 3)
          ' Four digits with two implied decimals: "2200" gives 22.00. This rate is not checked
          ' against the IVA table.
          PercIVA = Decimal.Divide(Decimal.Parse(sLine.Substring(69, 4)), 100)
          ' A missing article is created with the EAN as its only extra code, and the untrimmed
          ' 25-character description from offset 22.
          If _Articolo.ID = -1 Then
            'PLU : Cassa
            CreaArticoloNonCensito(CodiceArticoloFornitore, New String() {CodiceEan}, sLine.Substring(22, 25), PercIVA, PrezzoUnitSconto, 1, -1, 0D, Enumerati.Articolo_TipoVend.ACollo, -1)
          End If
          '" Righe Doc. Acq. nella tabella di appoggio (DocAcqRighe).
          drI = _dsDocAcq.Tables("DocAcqRighe").NewRow
          drI.Item("IDDocAcqTestata") = drT.Item("IDDocAcqTestata")
          drI.Item("NumRiga") = GetNumRiga()
          drI.Item("CodTipo") = Enumerati.DocAcqRiga_Tipo.ArticoloARigoConLotti.ToString("D")
          drI.Item("IDArt") = _Articolo.ID
          drI.Item("IDFornitore") = _IDFornitore
          drI.Item("IDDeposito") = -1
          drI.Item("CodArtForn") = CodiceArticoloFornitore
          ' Only this reader stores the validated EAN in CodVendita. It may be empty.
          drI.Item("CodVendita") = CodiceEan
          drI.Item("CodLetturaTerm") = String.Empty
          drI.Item("QtaConf") = _Articolo.QtaConf
          drI.Item("Descrizione") = sLine.Substring(22, 25)
          drI.Item("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf
          drI.Item("PezziCartone") = _ArticoloFornitore.PezziCartone
          drI.Item("AliquotaIVA") = PercIVA
          drI.Item("FLOrdinabile") = True
          drI.Item("CodTipoListino") = Enumerati.DocAcqRiga_TipoPrezzo.ProveniendoDaDocAcqFornitore.ToString("D")
          drI.Item("CostoNettoSconti") = PrezzoUnitSconto
          drI.Item("CostoAggVal") = 0D
          drI.Item("CostoAggPerc") = 0D
          drI.Item("ScontoVal") = 0D
          drI.Item("ScontoPerc") = String.Empty
          drI.Item("Costo") = PrezzoUnitSconto
          ' The purchase unit comes from the article's own setting, or ID 1 when it has none. No
          ' unit code is read from the file here.
          If _Articolo.IDUnitaMisuraAcq = -1 Then
            UM = objUnitaMisura.GetItem(1)
          Else
            UM = objUnitaMisura.GetItem(_Articolo.IDUnitaMisuraAcq)
          End If
          drI.Item("IDUnitaMisuraAcq") = UM.ID

          If _Articolo.CodTipoVendArt = Enumerati.Articolo_TipoVend.ACollo Then
            ' Per-piece quantities are truncated to whole units: "000001250" gives 12.5, which
            ' becomes 12. Other sale types keep the full amount in QtaMisura.
            drI.Item("Quantita") = Math.Truncate(Decimal.Divide(Decimal.Parse(sLine.Substring(47, 9)), 100))
            drI.Item("QtaMisura") = 0D
          Else
            drI.Item("Quantita") = 1D
            drI.Item("QtaMisura") = Decimal.Divide(Decimal.Parse(sLine.Substring(47, 9)), 100)
          End If
          drI.Item("FLEsportato") = False

          drI.Item("Nota") = String.Empty
          drI.Item("InfoExport") = String.Empty
          drI.Item("TimeStampCol") = Nothing

          ' Every non-empty line adds a row; there is no minimum-length filter as in the other
          ' readers.
          _dsDocAcq.Tables("DocAcqRighe").Rows.Add(drI)
        End If
      Loop
    End Using
  End Sub

#End Region

#Region " CRAI "

  ''' <summary>
  ''' Only lines starting with "C" are used, and headers are grouped by number and date as in the
  ''' first two readers. Headers here are typed as goods-received notes, not invoices.
  ''' </summary>
  Private Sub ReadDocCrai(ByVal FullFileName As String)
    Dim drT As DataRow = Nothing
    Dim drI As DataRow
    '
    Dim NumDocAcq As String
    Dim TmpDataDocAcq As DateTime
    '
    Using objUnitaMisura As New UnitaMisura(_DBParams), objAliquoteIVA As New AliquoteIVA(_DBParams), SR As New StreamReader(FullFileName)
      Dim sLine As String
      Dim CodiceArticoloFornitore As String
      Dim Descrizione As String
      Dim PercIVA As Decimal
      Dim CodTipoVend As Enumerati.Articolo_TipoVend
      Dim sAliquotaIVA As String
      Dim PrezzoUnit As Decimal
      Dim IDUnitaMisura As Integer

      Do
        sLine = SR.ReadLine
        If sLine Is Nothing Then Exit Do
        If Not String.IsNullOrEmpty(sLine) Then
          ' Lines with any other first character are ignored.
          If sLine.StartsWith("C") Then

            '  Testata Doc. Acq. nella tabella di appoggio (DocAcqTestata).
            NumDocAcq = sLine.Substring(14, 6)
            ' Date at offset 6 as yyyyMMdd. The number at offset 14 (6 chars) keeps its leading
            ' zeros, unlike the other readers.
            TmpDataDocAcq = DateTime.ParseExact(sLine.Substring(6, 8), "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)

            If drT Is Nothing OrElse Not drT.Item("Numero").ToString = NumDocAcq OrElse CType(drT.Item("Data"), DateTime) <> TmpDataDocAcq Then
              drT = _dsDocAcq.Tables("DocAcqTestata").NewRow
              drT.Item("IDDocAcqTestata") = GetTemporaryID()
              drT.Item("IDPV") = _IDPV
              drT.Item("IDFornitore") = _IDFornitore
              drT.Item("CodIDMercato") = String.Empty
              drT.Item("CodStato") = Enumerati.DocAcqTestata_Stato.Acquisito.ToString("D")
              ' BollaIngresso is the header type here, where the other readers use Fattura.
              drT.Item("CodTipo") = Enumerati.DocAcqTestata_Tipo.BollaIngresso
              drT.Item("Numero") = NumDocAcq
              drT.Item("Data") = TmpDataDocAcq
              drT.Item("DataMov") = TmpDataDocAcq
              drT.Item("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc
              drT.Item("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal
              drT.Item("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc
              drT.Item("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal
              drT.Item("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc
              drT.Item("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal
              drT.Item("SpeseTrasportoIVA") = 0D
              drT.Item("FLMultiForn") = False
              drT.Item("DataTrasmissione") = New DateTime(1900, 1, 1)
              drT.Item("Nota") = String.Empty
              drT.Item("TimeStampCol") = Nothing

              _dsDocAcq.Tables("DocAcqTestata").Rows.Add(drT)
            End If


            ' Supplier code at offset 24, 13 chars, trimmed. No transcoding table is used, so no
            ' extra codes are passed.
            CodiceArticoloFornitore = sLine.Substring(24, 13).Trim


            ' The empty array means the article is looked up by the supplier code alone.
            InitAnagArt(CodiceArticoloFornitore, New String() {}, 1)


            ' Two-character rate at offset 69. "W" gives 0; anything else is parsed as a number
            ' ("22" gives 22), and non-numeric text throws.
            sAliquotaIVA = sLine.Substring(69, 2).ToUpper.Trim
            If sAliquotaIVA = "W" Then
              PercIVA = 0D
            Else
              PercIVA = Decimal.Parse(sLine.Substring(69, 2).Trim, System.Globalization.CultureInfo.InvariantCulture)
            End If
            ' Description at offset 37, 30 chars, trimmed, unlike the other readers.
            Descrizione = sLine.Substring(37, 30).Trim

            'Qtà conf già inclusa in PrezzoUnit

            Dim PrezzoUnitSconto As Decimal = Decimal.Divide(Decimal.Parse(sLine.Substring(71, 12).Trim, System.Globalization.CultureInfo.InvariantCulture), 100)
            ' Fourteen digits with six implied decimals: "00000012345000" gives 12.345. The value
            ' called PrezzoUnitSconto, from offset 71 over 12 chars divided by 100, is written to
            ' the quantity fields below, not to a cost.
            PrezzoUnit = Decimal.Divide(Decimal.Parse(sLine.Substring(83, 14).Trim, System.Globalization.CultureInfo.InvariantCulture), 1000000)
            ' The unit code at offset 67 becomes a unit ID. Unknown codes fall back to
            ' _intIDUnitaMisuraDefault.
            IDUnitaMisura = objUnitaMisura.GetItemIDBySigla(sLine.Substring(67, 2).ToUpper.Trim)
            If IDUnitaMisura = -1 Then IDUnitaMisura = _intIDUnitaMisuraDefault

            ' For a missing article, the file's unit code sets the sale type: KG, MT and LT map to
            ' weight, length and volume, and anything else means per piece. The resolved unit ID
            ' is passed as well.
            If _Articolo.ID = -1 Then
              'PLU INESISTANTE: 
              Select Case sLine.Substring(67, 2).ToUpper.Trim
                Case "KG"
                  CodTipoVend = Enumerati.Articolo_TipoVend.APeso
                Case "MT"
                  CodTipoVend = Enumerati.Articolo_TipoVend.ALungMetro
                Case "LT"
                  CodTipoVend = Enumerati.Articolo_TipoVend.ALitro
                Case Else
                  CodTipoVend = Enumerati.Articolo_TipoVend.ACollo
              End Select
              CreaArticoloNonCensito(CodiceArticoloFornitore, New String() {}, Descrizione, PercIVA, PrezzoUnit, 1, IDUnitaMisura, 0D, CodTipoVend, -1)
            End If

            '  Righe Doc. Acq. nella tabella di appoggio (DocAcqRighe).
            drI = _dsDocAcq.Tables("DocAcqRighe").NewRow
            ' Links the row to the header selected for this line.
            drI.Item("IDDocAcqTestata") = drT.Item("IDDocAcqTestata")
            drI.Item("NumRiga") = GetNumRiga()
            drI.Item("CodTipo") = Enumerati.DocAcqRiga_Tipo.ArticoloARigoConLotti.ToString("D")
            drI.Item("IDArt") = _Articolo.ID
            drI.Item("IDFornitore") = _IDFornitore
            drI.Item("IDDeposito") = -1
            drI.Item("CodArtForn") = CodiceArticoloFornitore
            drI.Item("CodLetturaTerm") = String.Empty
            drI.Item("QtaConf") = _Articolo.QtaConf
            drI.Item("Descrizione") = Descrizione
            drI.Item("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf
            drI.Item("PezziCartone") = _ArticoloFornitore.PezziCartone
            drI.Item("AliquotaIVA") = PercIVA
            drI.Item("FLOrdinabile") = True
            drI.Item("CodTipoListino") = Enumerati.DocAcqRiga_TipoPrezzo.ProveniendoDaDocAcqFornitore.ToString("D")
            ' Net and gross cost both take PrezzoUnit, with no line discounts.
            drI.Item("CostoNettoSconti") = PrezzoUnit
            drI.Item("CostoAggVal") = 0D
            drI.Item("CostoAggPerc") = 0D
            drI.Item("ScontoVal") = 0D
            drI.Item("ScontoPerc") = String.Empty
            drI.Item("Costo") = PrezzoUnit
            ' The file-derived unit, or its default, is used as the purchase unit.
            drI.Item("IDUnitaMisuraAcq") = IDUnitaMisura

            ' The quantity split is decided by the file's unit code, not by the article's sale
            ' type as in the other readers. With "PZ", "000000001250" gives Quantita 12.5. Any
            ' other code gives Quantita 1 and QtaMisura 12.5.
            If sLine.Substring(67, 2).ToUpper.Trim.Equals("PZ") Then
              drI.Item("Quantita") = PrezzoUnitSconto
              drI.Item("QtaMisura") = 0D
            Else
              drI.Item("Quantita") = 1
              drI.Item("QtaMisura") = PrezzoUnitSconto
            End If

            drI.Item("FLEsportato") = False
            drI.Item("Nota") = String.Empty
            drI.Item("InfoExport") = String.Empty
            drI.Item("TimeStampCol") = Nothing

            ' One detail row per "C" line, added after all fields are set.
            _dsDocAcq.Tables("DocAcqRighe").Rows.Add(drI)
          End If
        End If
      Loop
    End Using
  End Sub

#End Region

#End Region  'Read...

#End Region  'Private Methods

End Class
