Imports Sydadex.Base
Imports Sydadex.DB.SqlServer

Namespace Anag.Articoli

    ''' <summary>Anagrafica articoli: tabella Articolo, vista viewArticolo, chiave IDArt.</summary>
    Public Class Articoli
        Inherits ArtBase(Of Articolo, Integer)

        ''' <summary>
        ''' Codes stored as a Short in CodPosizionamento. SetDefault picks Nessuno.
        ''' </summary>
        Public Enum Posizionamento As Short
            ' Nessuno e NESSUNO (ImportDocAcqForn, ImportArtForn) sono lo stesso nome per VB
            Nessuno = 0
            Congelato = 1
            Deperibile = 2
        End Enum

        ' Nessuna (ImportDocAcqForn) e NESSUNO (ImportArtForn): articolo senza stagionalità
        Public Enum Stagionalita As Short
            Nessuna = 0
            ''' <summary>
            ''' Has the same value 0 as Nessuna, so either name reads and writes the same code.
            ''' </summary>
            NESSUNO = 0
        End Enum

        Public Enum HoReCaTipoVar As Short
            Nessuna = 0
        End Enum

        ''' <summary>
        ''' Item2DataRow copies every public field of this structure by reflection. A field added
        ''' here therefore reaches any DataRow that has a column with the same name.
        ''' </summary>
        Public Structure Articolo
            Dim ID As Integer
            Dim Codice As String
            Dim Descrizione As String
            Dim DescrBreve As String
            Dim CodStato As Enumerati.Articolo_CodStato
            Dim CodTipoVendArt As Enumerati.Articolo_TipoVend
            Dim IDUnitaMisuraConf As Integer
            Dim QtaConf As Decimal
            Dim IDUnitaMisuraAcq As Integer
            Dim PezziImballo As Integer
            Dim IDAliquotaIVA As Integer
            Dim IDRepartoCassa As Integer
            Dim IDCategoria As Integer
            Dim IDClasse As Integer
            Dim IDSottoClasse As Integer
            Dim IDGruppoArt As Integer
            Dim IDProduttore As Integer
            Dim IDProvenienza As Integer
            Dim IDComposizione As Integer
            Dim IDLayoutEtichettaStandard As Integer
            Dim IDLayoutEtichettaOfferta As Integer
            Dim IDLayoutEtichettaProdotto As Integer
            Dim NumEtichetteStandard As Integer
            Dim NumEtichetteOfferta As Integer
            Dim DescrEtichettaRiga1 As String
            Dim DescrEtichettaRiga2 As String
            Dim CodPosizionamento As Posizionamento
            Dim CodStagionalita As Stagionalita
            Dim PathImmagine As String
            Dim Nota As String
            Dim FLTabacchi As Boolean
            Dim TabacchiCodArt As String
            Dim TabacchiCodArtForn As String
            Dim TabacchiRadiato As Boolean
            Dim TabacchiInfoConf As String
            Dim TabacchiPezziUnita As Decimal
            Dim TabacchiPesoUnita As Decimal
            Dim TabacchiPrezzoKG As Decimal
            Dim TabacchiRiordino As Decimal
            Dim HoReCaCodTipoArt As Enumerati.Articolo_HoReCaTipoArt
            Dim HoReCaCodiceVariante As Short
            Dim HoReCaCodTipoVariante As HoReCaTipoVar
            Dim HoReCaVarianteIncremento As Decimal
            Dim HoReCaVarianteDecremento As Decimal
            Dim HoReCaHoReCaPreferiti As Boolean
            ' Dalla vista
            Dim AliquotaIVA As Decimal
            Dim CodRepartoCassa As String
            Dim SiglaUnitaMisura As String
            Dim UltimoCodiceCassa As String
            Dim DataUltimaVenditaCasse As Date

            Public Sub SetDefault()
                ID = -1
                Codice = String.Empty : Descrizione = String.Empty : DescrBreve = String.Empty
                ' New articles start as Nuovo. SetArtStatus with NonSeNuovo relies on this to
                ' leave them in that state.
                CodStato = Enumerati.Articolo_CodStato.Nuovo
                CodTipoVendArt = Enumerati.Articolo_TipoVend.QuantitaFissa
                ' Quantities and pack counts default to 1, not 0, so per-piece values derived from
                ' them stay defined. Link IDs use -1 for "none".
                IDUnitaMisuraConf = -1 : QtaConf = 1 : IDUnitaMisuraAcq = -1 : PezziImballo = 1
                IDAliquotaIVA = -1 : IDRepartoCassa = -1 : IDCategoria = -1 : IDClasse = -1 : IDSottoClasse = -1
                IDGruppoArt = -1 : IDProduttore = -1 : IDProvenienza = -1 : IDComposizione = -1
                IDLayoutEtichettaStandard = -1 : IDLayoutEtichettaOfferta = -1 : IDLayoutEtichettaProdotto = -1
                NumEtichetteStandard = 1 : NumEtichetteOfferta = 1
                DescrEtichettaRiga1 = String.Empty : DescrEtichettaRiga2 = String.Empty
                CodPosizionamento = Posizionamento.Nessuno : CodStagionalita = Stagionalita.Nessuna
                PathImmagine = String.Empty : Nota = String.Empty
                FLTabacchi = False : TabacchiCodArt = String.Empty : TabacchiCodArtForn = String.Empty : TabacchiRadiato = False
                TabacchiInfoConf = String.Empty : TabacchiPezziUnita = 0 : TabacchiPesoUnita = 0 : TabacchiPrezzoKG = 0 : TabacchiRiordino = 0
                HoReCaCodTipoArt = 0 : HoReCaCodiceVariante = 0 : HoReCaCodTipoVariante = HoReCaTipoVar.Nessuna
                HoReCaVarianteIncremento = 0 : HoReCaVarianteDecremento = 0 : HoReCaHoReCaPreferiti = False
                AliquotaIVA = 0 : CodRepartoCassa = String.Empty : SiglaUnitaMisura = String.Empty : UltimoCodiceCassa = String.Empty
                ' 1/1/1900 is the empty date. It is at or after 1753, so Item2DataRow writes it as
                ' a real date.
                DataUltimaVenditaCasse = #1/1/1900#
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "Articolo", "IDArt")
        End Sub

        Protected Overrides Function NewItem() As Articolo
            NewItem.SetDefault()
        End Function

        ''' <summary>ID dell'articolo con questo codice; -1 se non c'è.</summary>
        Public Function GetItemID(Codice As String) As Integer
            ' The code is trimmed before the search, so " A1 " finds "A1". A Nothing code throws
            ' on Trim.
            Return FindID("Codice = @P0", Codice.Trim)
        End Function

        Public Function GetItemCode(IDArt As Integer) As String
            ' A missing article gives Nothing, which becomes String.Empty. A DBNull value also
            ' turns into an empty string through ToString.
            Return If(Scalar("SELECT Codice FROM Articolo WHERE IDArt = @P0", IDArt), String.Empty).ToString()
        End Function

        Public Function ItemExist(IDArt As Integer) As Boolean
            Return FindID("IDArt = @P0", IDArt) <> -1
        End Function

        Public Function GetItemIDRepartoCassa(IDArt As Integer) As Integer
            ' A missing article gives -1, the same value used for "no reparto" in SetDefault.
            Return CInt(If(Scalar("SELECT IDRepartoCassa FROM Articolo WHERE IDArt = @P0", IDArt), -1))
        End Function

        ''' <summary>Articolo tabacchi per codice (e, se dato, codice fornitore); -1 se non c'è.</summary>
        Public Function Tabacchi_GetItemID(TabacchiCodArt As String, Optional TabacchiCodArtForn As String = Nothing) As Integer
            ' Only Nothing skips the supplier code. An empty string still filters on supplier code
            ' = ''.
            If TabacchiCodArtForn Is Nothing Then Return FindID("TabacchiCodArt = @P0", TabacchiCodArt)
            Return FindID("TabacchiCodArt = @P0 AND TabacchiCodArtForn = @P1", TabacchiCodArt, TabacchiCodArtForn)
        End Function

        ''' <summary>Ultima vendita in cassa fra i codici cassa dell'articolo; 1/1/1900 se nessuna.</summary>
        Public Function GetDataUltimaVenditaCasse(IDArt As Integer) As Date
            ' MAX always returns one row, which is NULL when the article has no cash-register
            ' codes.
            Dim Value = Scalar("SELECT MAX(DataUltimaVendita) FROM Articolo_CodiciCassa WHERE IDArt = @P0", IDArt)
            ' The 1/1/1900 fallback applies when Scalar hands back Nothing.
            Return If(Value Is Nothing, #1/1/1900#, CDate(Value))
        End Function

        ''' <summary>
        ''' Imposta lo stato dell'articolo. Con NonSeNuovo un articolo ancora Nuovo (mai inviato) resta
        ''' tale: le variazioni di codici e prezzi partono con l'articolo intero.
        ''' </summary>
        Public Sub SetArtStatus(IDArt As Integer, CodStato As Enumerati.Articolo_CodStato, Optional NonSeNuovo As Boolean = False)
            ' @P2 is NonSeNuovo. When it is False, the test @P2 = 0 is true and the state is
            ' always written. When it is True, only an article whose CodStato is not Nuovo (@P3)
            ' changes. Example: a Nuovo article with CodStato Modificato and NonSeNuovo True stays
            ' Nuovo.
            Scalar("UPDATE Articolo SET CodStato = @P1 WHERE IDArt = @P0 AND (@P2 = 0 OR CodStato <> @P3)", IDArt, CodStato, NonSeNuovo, Enumerati.Articolo_CodStato.Nuovo)
        End Sub

        ''' <summary>Dopo l'invio alle casse l'articolo torna Attivo.</summary>
        Public Sub ResetCodStato(IDArt As Integer)
            ' NonSeNuovo is left False, so even a Nuovo article becomes Attivo.
            SetArtStatus(IDArt, Enumerati.Articolo_CodStato.Attivo)
        End Sub

        ''' <summary>
        ''' Unisce l'articolo sorgente nel destinatario: codici cassa e bilancia (e, se chiesto, legami
        ''' fornitore e prezzi di vendita) passano al destinatario, che diventa Modificato; il sorgente
        ''' diventa Sostituito.
        ''' </summary>
        Public Sub UnisciArticolo(IDArtSorgente As Integer, IDArtDestinazione As Integer, SpostaArticoliForn As Boolean, SpostaPrezziVend As Boolean)
            ' The key is the table to move. The value is extra text added to the WHERE clause; it
            ' is empty for tables moved whole.
            Dim Tabelle As New Dictionary(Of String, String) From {{"Articolo_CodiciCassa", ""}, {"Articolo_CodiciBilancia", ""}}
            If SpostaArticoliForn Then Tabelle.Add("Fornitore_Articoli", "")
            ' Dei prezzi passano solo quelli dei cluster in cui il destinatario non ne ha
            If SpostaPrezziVend Then Tabelle.Add("Articolo_PrezzoVendCluster", " AND IDClusterPrezzi NOT IN (SELECT IDClusterPrezzi FROM Articolo_PrezzoVendCluster WHERE IDArt = @P1)")
            For Each Tabella In Tabelle
                ' Table names and filters come only from the fixed dictionary above. The two IDs
                ' go as parameters, @P0 the source and @P1 the destination.
                Scalar($"UPDATE {Tabella.Key} SET IDArt = @P1 WHERE IDArt = @P0{Tabella.Value}", IDArtSorgente, IDArtDestinazione)
            Next
            ' States change only after the rows have moved, and without NonSeNuovo. A destination
            ' still Nuovo therefore also becomes Modificato.
            SetArtStatus(IDArtSorgente, Enumerati.Articolo_CodStato.Sostituito)
            SetArtStatus(IDArtDestinazione, Enumerati.Articolo_CodStato.Modificato)
        End Sub

        Public Function ItemListVarOfferte() As DataTable
            ' Returns the base class list unchanged.
            Return ListVarOfferte()
        End Function

        ''' <summary>
        ''' Scrive l'articolo nella riga (colonne con il nome dei campi; ID in IDArt) e vi aggiunge codice
        ''' e sigla delle unità di misura di confezione e di acquisto (colonne CodUnitaMisuraConf,
        ''' SiglaUnitaMisuraConf...) dalla tabella UnitaMisura (IDUnitaMisura, Codice, Sigla).
        ''' </summary>
        Public Shared Sub Item2DataRow(Item As Articolo, Row As DataRow, UnitaMisura As DataTable)
            Dim Cols = Row.Table.Columns
            For Each F In GetType(Articolo).GetFields()
                ' The ID field is written to the IDArt column. Every other field is written to the
                ' column with its own name. Fields without a matching column are skipped on the
                ' next line.
                Dim Col = If(F.Name = "ID", "IDArt", F.Name), Value = F.GetValue(Item)
                If Not Cols.Contains(Col) Then Continue For
                ' Dates before 1753, below SQL Server's datetime range, become DBNull. Example: a
                ' Date left at its zero value (year 1) is written as null, while 1/1/1900 is kept.
                If TypeOf Value Is Date AndAlso CDate(Value).Year < 1753 Then Value = DBNull.Value
                ' Convert.ChangeType brings each value to the column's type, for example an enum
                ' code to a numeric column.
                Row(Col) = If(IsDBNull(Value), Value, Convert.ChangeType(Value, Cols(Col).DataType))
            Next
            ' The same steps fill the Conf columns from IDUnitaMisuraConf and the Acq columns from
            ' IDUnitaMisuraAcq.
            For Each UM In {"Conf", "Acq"}
                ' The numeric ID is placed in the filter text. With -1, nothing is normally found
                ' and the columns are left as they are.
                Dim Found = UnitaMisura.Select($"IDUnitaMisura = {If(UM = "Conf", Item.IDUnitaMisuraConf, Item.IDUnitaMisuraAcq)}")
                If Found.Length = 0 Then Continue For
                ' Only the first match is used, and each target column is written only if the
                ' row's table has it.
                If Cols.Contains("CodUnitaMisura" & UM) Then Row("CodUnitaMisura" & UM) = Found(0)("Codice")
                If Cols.Contains("SiglaUnitaMisura" & UM) Then Row("SiglaUnitaMisura" & UM) = Found(0)("Sigla")
            Next
        End Sub

    End Class

End Namespace
