' Writes master data from in-memory DataSets into a point-of-sale SQLite database file:
' departments, articles with their cash codes and price rows, legacy offers and their article
' links, and fidelity categories, collections, customers, cards and point balances. Each public
' Applica* method opens the shared connection _SqlLiteDBConn, wraps its writes in SQLite begin/end
' statements and closes the connection again; the private helpers assume that connection is
' already open. Most saves run a COUNT(*) query on a key column and then choose UPDATE or INSERT,
' with SQL text built by String.Format and single quotes doubled. ApplicaVarArt writes offers
' before plain article changes, so articles already written with an offer price are not
' overwritten by the plain pass that follows.
Imports Sydadex
Imports Sydadex.Shared
Imports Sydadex.Anag
Imports Sydadex.Base
Imports Sydadex.Base.Enumerati
Imports Sydadex.DB
Imports Sydadex.DB.SQLite
Imports System.Globalization
Imports Microsoft.Data.Sqlite
Imports MiveZaDB.API

''' <summary>
''' Export target for the SQLite point-of-sale database. It reads the offer and article DataSets
''' _dsOfferte and _dsVarArt, the PuntoVendita settings and _EnableAlternativePrices, and these must
''' be populated before ApplicaVarArt runs. All work goes through the single connection field, so an
''' instance should not run two Applica* methods at the same time.
''' </summary>
Public Class SysEVOSQLite
       Inherits DataExchange.ExportsMFBase

#Region " Membri "
       ''' <summary>
       ''' One row of the Reparti table. ApplicaRepartiCassa pads Codice to four characters with
       ''' leading zeros, and ScriviArticolo pads article department codes the same way, so that the
       ''' two stay consistent (for example "12" becomes "0012" in both places).
       ''' </summary>
       Private Structure RepartoEVO
           Public Codice As String
           Public Descrizione As String
       End Structure

       ''' <summary>
       ''' One row of the Articoli table as ScriviArticolo builds it. Most Int16 flags use 1 for yes
       ''' and 2 for no. FlagEan2, NumeroDecimali and NumeroMoltiplicazioni depend on the cash-code
       ''' type and the sale type. Fields that ScriviArticolo never assigns keep the structure
       ''' default of zero or Nothing.
       ''' </summary>
       Private Structure ArtEvo
           Public Codice As String
           Public Descrizione As String
           Public CodiceReparto As String
           Public Tipo As String
           Public Stato As Int16
           Public FlagPrezzoObbl As Int16
           Public FlagValiditaObbl As Int16
           Public FlagQuantObbl As Int16
           Public FlagStringaObbl As Int16
           Public FlagReso As Int16
           Public FlagScontabSubtot As Int16
           Public FlagScontabile As Int16
           Public FlagEan2 As Int16
           Public FlagPrezzoMod As Int16
           Public FlagSingleItem As Int16
           Public FlagItemizer2 As Int16
           Public FlagBapPostPlu As Int16
           ''' <summary>
           ''' Single value that SaveArtEVO formats with the invariant culture, so 4.5 is written as
           ''' 4.5 and not as 4,5.
           ''' </summary>
           Public AliquotaIva As Single
           Public ValoreMinimo As Single
           Public ValoreMassimo As Single
           Public NumeroDecimali As Integer
           Public NumeroMoltiplicazioni As Integer
           Public ArticoloPremio As Boolean
           Public MaxMoltiplicazioni As Integer
           Public PezziPaniere1 As Single
           Public PezziPaniere2 As Single
           Public PezziPaniere3 As Single
           Public PezziPaniere4 As Single
           Public PezziPaniere5 As Single
           Public PezziPaniere6 As Single
           Public PezziPaniere7 As Single
           Public PezziPaniere8 As Single
           Public PezziPaniere9 As Single
           Public PezziPaniere10 As Single
           Public CodiceVuoto As String
           Public CodiceArticoloSecondario As String
           Public FlagMultiPack As Int16
           Public FlagMinAmtSet As Int16
           Public FlagMaxAmtSet As Int16
       End Structure

       ''' <summary>
       ''' One PrezziDiVendita row, keyed by CodiceArticolo together with NumeroPrezzo.
       ''' ScriviArticolo always writes price numbers 1 through 6 for each article code, and only
       ''' price 1 is marked as the default.
       ''' </summary>
       Private Structure PrzArtEvo
           Public CodiceArticolo As String
           Public NumeroPrezzo As Integer
           Public Valore As Decimal
           Public Note As String
           Public PrezzoDiDefault As Boolean
       End Structure

       ''' <summary>
       ''' One CodiceEAN row. Its key is EAN alone, so saving a code that another article already
       ''' holds moves that code to the new CodiceArticolo instead of adding a second row.
       ''' </summary>
       Private Structure CodCassaArtEvo
           Public CodiceArticolo As String
           Public EAN As String
           Public Descrizione As String
           Public FlagEan2 As Int16
           Public NumeroMoltiplicazioni As Integer
           Public MaxMoltiplicazioni As Integer
           Public FlagPrezzoObbl As Int16
           Public FlagMultiPack As Int16
       End Structure

       ''' <summary>
       ''' One LegacyPromo row as ScriviOfferta builds it. Money and threshold values are written
       ''' with the format ##0.00, the dates are written as text, and GiorniAllaSettimana is an
       ''' eight-character string of 0 and 1.
       ''' </summary>
       Private Structure OffertaEvo
           Public CodiceOfferta As String
           Public Descrizione As String
           Public ValoreMinimo As Decimal
           Public ValoreMassimo As Decimal
           Public SogliaSubTrans As Decimal
           Public SogliaAttivazione As Decimal
           Public DataInizio As Date
           Public DataFine As Date
           Public GiorniAllaSettimana As String
           Public Attivo As Boolean
           Public Casualita As Integer
           Public CodiceEffetto As Integer
           Public NumeroVolte As Integer
           Public LivelloOfferta As Integer
           Public ScattoRitardato As Integer
           Public Cumulo As Integer
           Public SogliaPluAmt1 As Double
           Public SogliaPluAmt2 As Double
           Public SogliaPluAmt3 As Double
           Public SogliaPluAmt4 As Double
           Public SogliaPluNum1 As Double
           Public SogliaPluNum2 As Double
           Public SogliaPluNum3 As Double
           Public SogliaPluNum4 As Double
           Public PluBollCoup As String
           Public ValoreEffetto1 As Double
           Public ValoreEffetto2 As Double
           Public ValoreEffetto3 As Double
           Public ValoreEffetto4 As Double
           Public LivelloPriorita As Integer
       End Structure

       ''' <summary>
       ''' One CollectionFidelity row, keyed by CodicePromo. SaveLinkArtPromoEVO links an article to
       ''' a collection only when a row for that collection already exists.
       ''' </summary>
       Private Structure PromoEVO
           Public CodicePromo As String
           Public Descrizione As String
           Public DataInizio As Date
           Public DataFine As Date
           Public DataFineRitiro As Date
       End Structure

       ''' <summary>
       ''' One Clienti row. SaveClienteEVO calls Replace on every string field, so none of them may
       ''' be Nothing. For this reason ApplicaInfoFidelity sets every field it does not fill to
       ''' String.Empty.
       ''' </summary>
       Private Structure ClienteEVO
           Public Codice As String
           Public CognomeRagSoc As String
           Public Nome As String
           Public Indirizzo As String
           Public NumeroCivico As String
           Public CAP As String
           Public Localita As String
           Public Provincia As String
           Public PartitaIVA As String
           Public CodiceFiscale As String
           Public Attivo As Boolean
           Public NumContoCorrente As String
           Public NegozioPerRitiro As String
           Public [Alias] As String
       End Structure

       ''' <summary>
       ''' One ClusterFidelity row, keyed by the integer ClusterFidelity code.
       ''' </summary>
       Private Structure ClusterFidelityEVO
           Public ClusterFidelity As Integer
           Public Descrizione As String
       End Structure

       ''' <summary>
       ''' One TessereFidelity row. ApplicaInfoFidelity sets CodiceTessera and CodiceCliente to the
       ''' same value.
       ''' </summary>
       Private Structure TesseraFidelityEVO
           Public CodiceTessera As String
           Public CodiceCliente As String
           Public DataScadenza As Date
           Public CognomeRagSoc As String
           Public Nome As String
           Public Attivo As Boolean
       End Structure

       ''' <summary>
       ''' Helper that opens connections and runs statements. It is created once in the constructor
       ''' and reused by every method.
       ''' </summary>
       Private _SQLiteDB As SQLite.SQLiteDB
       ''' <summary>
       ''' Connection shared by all private helpers. It is Nothing between calls: each public
       ''' Applica* method opens it at the start and closes it, disposes it and clears it at the
       ''' end.
       ''' </summary>
       Private _SqlLiteDBConn As SqliteConnection

       ''' <summary>
       ''' Full path of the SQLite file. It is assigned only in the constructor and passed to
       ''' OpenDBConn on each public call.
       ''' </summary>
       Private ReadOnly _strSqlLiteDBFullFileName As String = Nothing
#End Region

#Region " Metodi Private "
       ''' <summary>
       ''' Makes a value safe to put between single quotes in SQL by doubling each quote, so L'ACQUA
       ''' becomes L''ACQUA. Nothing becomes an empty string, so a missing value is written as ''
       ''' and does not throw. Some other call sites use Replace directly and do throw on Nothing.
       ''' </summary>
       Private Shared Function SqlStr(ByVal Value As String) As String
           If Value Is Nothing Then Return String.Empty
           Return Value.Replace("'", "''")
       End Function

       ''' <summary>
       ''' Returns whether a department with this code exists. SQLite returns COUNT(*) as a 64-bit
       ''' integer, and CType narrows it to Integer before the comparison with zero. The other
       ''' *Presente functions below work the same way on their own tables and key columns.
       ''' </summary>
       Private Function RepartoEVOPresente(ByVal Codice As String) As Boolean
           Dim ret As Boolean = False
           Dim Sql As String

           Sql = String.Format("SELECT COUNT(*) FROM Reparti WHERE Codice = '{0}';", SqlStr(Codice))
           ret = CType(_SQLiteDB.ExecuteScalar(Sql, _SqlLiteDBConn), Integer) > 0

           Return ret
       End Function

       ''' <summary>
       ''' Upserts one department. CodiceGruppo is set to "0000" only on insert, and an update
       ''' changes only Descrizione. Any failure, including a Nothing Descrizione, is caught and
       ''' logged here, so the loop in ApplicaRepartiCassa goes on with the next row.
       ''' </summary>
       Private Sub SaveRepartoEVO(ByVal RepartoEVO As RepartoEVO)
           Try
               Dim Sql As String = Nothing

               If RepartoEVOPresente(RepartoEVO.Codice) = True Then
                   Sql = "UPDATE Reparti SET Descrizione = '{1}' WHERE Codice = '{0}'"
                   Sql = String.Format(Sql, SqlStr(RepartoEVO.Codice), RepartoEVO.Descrizione.Replace("'", "''"))
               Else
                   Sql = "INSERT INTO Reparti (Codice, Descrizione, CodiceGruppo) VALUES ('{0}','{1}','{2}')"
                   Sql = String.Format(Sql, SqlStr(RepartoEVO.Codice), RepartoEVO.Descrizione.Replace("'", "''"), "0000")
               End If

               _SQLiteDB.ExecuteNonQuery(Sql, _SqlLiteDBConn)

               Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File, String.Format("Scrittura reparto '{0} - {1}' avvenuta senza errori.", RepartoEVO.Codice, RepartoEVO.Descrizione))
           Catch ex As Exception
               Log.WriteLog(Log.LevelType.Error, Log.LoggerType.File, String.Format("Errore scrittura reparto '{0}' errore: '{1}'", RepartoEVO.Codice, ex.Message))
               Log.WriteLog(Log.LevelType.Error, Log.LoggerType.Event, , ex)
           End Try
       End Sub

       ''' <summary>
       ''' Returns whether an Articoli row exists for this code. ScriviArticolo may pass either a
       ''' plain article code or an article code with a cash-code suffix.
       ''' </summary>
       Private Function ArtEVOPresente(ByVal Codice As String) As Boolean
           Dim ret As Boolean = False
           Dim Sql As String

           Sql = String.Format("SELECT COUNT(*) FROM Articoli WHERE Codice = '{0}';", SqlStr(Codice))
           ret = CType(_SQLiteDB.ExecuteScalar(Sql, _SqlLiteDBConn), Integer) > 0

           Return ret
       End Function

       ''' <summary>
       ''' Upserts one article with 37 columns. The two branches share the argument list, so
       ''' placeholder {0} is the key and {1} to {36} follow the column order. IIf turns
       ''' ArticoloPremio into 1 or 0. Nothing is caught here, and an error goes to the Try block in
       ''' ScriviArticolo.
       ''' </summary>
       Private Sub SaveArtEVO(ByVal ArtEvo As ArtEvo)
           Dim Sql As String

           If ArtEVOPresente(ArtEvo.Codice) = True Then
               Sql = "UPDATE Articoli SET Descrizione = '{1}', CodiceReparto = '{2}', Tipo = '{3}', Stato = {4}, FlagPrezzoObbl = {5}, FlagValiditaObbl = {6}, FlagQuantObbl = {7}, FlagStringaObbl = {8}, FlagReso = {9}, FlagScontabSubtot = {10}, FlagScontabile = {11}, FlagEan2 = {12}, FlagPrezzoMod = {13}, FlagSingleItem = {14}, FlagItemizer2 = {15}, FlagBapPostPlu = {16}, AliquotaIva = {17}, ValoreMinimo = {18}, ValoreMassimo = {19}, NumeroDecimali = {20}, NumeroMoltiplicazioni = {21}, ArticoloPremio = {22}, MaxMoltiplicazioni = {23}, PezziPaniere1 = {24}, PezziPaniere2 = {25}, PezziPaniere3 = {26}, PezziPaniere4 = {27}, PezziPaniere5 = {28}, PezziPaniere6 = {29}, PezziPaniere7 = {30}, PezziPaniere8 = {31}, PezziPaniere9 = {32}, PezziPaniere10 = {33}, FlagMultipack = {34}, FlagMinAmtSet = {35}, FlagMaxAmtSet = {36} WHERE Codice = '{0}'"
               ' InvariantCulture makes the Single values AliquotaIva, ValoreMinimo, ValoreMassimo
               ' and the PezziPaniere fields use a dot as the decimal separator. Under a culture
               ' that uses a comma, a value such as 4,5 would split into two SQL values and the
               ' statement would fail.
               Sql = String.Format(CultureInfo.InvariantCulture, Sql, SqlStr(ArtEvo.Codice), ArtEvo.Descrizione.Replace("'", "''"), SqlStr(ArtEvo.CodiceReparto), SqlStr(ArtEvo.Tipo), ArtEvo.Stato, ArtEvo.FlagPrezzoObbl, ArtEvo.FlagValiditaObbl, ArtEvo.FlagQuantObbl, ArtEvo.FlagStringaObbl, ArtEvo.FlagReso, ArtEvo.FlagScontabSubtot, ArtEvo.FlagScontabile, ArtEvo.FlagEan2, ArtEvo.FlagPrezzoMod, ArtEvo.FlagSingleItem, ArtEvo.FlagItemizer2, ArtEvo.FlagBapPostPlu, ArtEvo.AliquotaIva, ArtEvo.ValoreMinimo, ArtEvo.ValoreMassimo, ArtEvo.NumeroDecimali, ArtEvo.NumeroMoltiplicazioni, IIf(ArtEvo.ArticoloPremio, 1, 0), ArtEvo.MaxMoltiplicazioni, ArtEvo.PezziPaniere1, ArtEvo.PezziPaniere2, ArtEvo.PezziPaniere3, ArtEvo.PezziPaniere4, ArtEvo.PezziPaniere5, ArtEvo.PezziPaniere6, ArtEvo.PezziPaniere7, ArtEvo.PezziPaniere8, ArtEvo.PezziPaniere9, ArtEvo.PezziPaniere10, ArtEvo.FlagMultiPack, ArtEvo.FlagMinAmtSet, ArtEvo.FlagMaxAmtSet)

           Else
               Sql = "INSERT INTO Articoli (Codice, Descrizione, CodiceReparto, Tipo, Stato, FlagPrezzoObbl, FlagValiditaObbl, FlagQuantObbl, FlagStringaObbl, FlagReso, FlagScontabSubtot, FlagScontabile, FlagEan2, FlagPrezzoMod, FlagSingleItem, FlagItemizer2, FlagBapPostPlu, AliquotaIva, ValoreMinimo, ValoreMassimo, NumeroDecimali, NumeroMoltiplicazioni, ArticoloPremio, MaxMoltiplicazioni, PezziPaniere1, PezziPaniere2, PezziPaniere3, PezziPaniere4, PezziPaniere5, PezziPaniere6, PezziPaniere7, PezziPaniere8, PezziPaniere9, PezziPaniere10, FlagMultipack, FlagMinAmtSet, FlagMaxAmtSet) VALUES ('{0}','{1}','{2}','{3}',{4},{5},{6},{7},{8},{9},{10},{11},{12},{13},{14},{15},{16},{17},{18},{19},{20},{21},{22},{23},{24},{25},{26},{27},{28},{29},{30},{31},{32},{33},{34},{35},{36})"
               Sql = String.Format(CultureInfo.InvariantCulture, Sql, SqlStr(ArtEvo.Codice), ArtEvo.Descrizione.Replace("'", "''"), SqlStr(ArtEvo.CodiceReparto), SqlStr(ArtEvo.Tipo), ArtEvo.Stato, ArtEvo.FlagPrezzoObbl, ArtEvo.FlagValiditaObbl, ArtEvo.FlagQuantObbl, ArtEvo.FlagStringaObbl, ArtEvo.FlagReso, ArtEvo.FlagScontabSubtot, ArtEvo.FlagScontabile, ArtEvo.FlagEan2, ArtEvo.FlagPrezzoMod, ArtEvo.FlagSingleItem, ArtEvo.FlagItemizer2, ArtEvo.FlagBapPostPlu, ArtEvo.AliquotaIva, ArtEvo.ValoreMinimo, ArtEvo.ValoreMassimo, ArtEvo.NumeroDecimali, ArtEvo.NumeroMoltiplicazioni, IIf(ArtEvo.ArticoloPremio, 1, 0), ArtEvo.MaxMoltiplicazioni, ArtEvo.PezziPaniere1, ArtEvo.PezziPaniere2, ArtEvo.PezziPaniere3, ArtEvo.PezziPaniere4, ArtEvo.PezziPaniere5, ArtEvo.PezziPaniere6, ArtEvo.PezziPaniere7, ArtEvo.PezziPaniere8, ArtEvo.PezziPaniere9, ArtEvo.PezziPaniere10, ArtEvo.FlagMultiPack, ArtEvo.FlagMinAmtSet, ArtEvo.FlagMaxAmtSet)
           End If

           _SQLiteDB.ExecuteNonQuery(Sql, _SqlLiteDBConn)
       End Sub

       ''' <summary>
       ''' Deletes every article that no longer has a row in CodiceEan. This catches articles whose
       ''' last cash code was removed by DelCodCassaArtEVO. ApplicaVarArt calls it after committing
       ''' its second transaction.
       ''' </summary>
       Private Sub EliminaArtEVOSenzaCodiciCassa()
           Dim Sql As String

           Sql = "DELETE FROM Articoli WHERE (SELECT COUNT(*) FROM CodiceEan WHERE CodiceEan.CodiceArticolo = articoli.codice) = 0;"
           _SQLiteDB.ExecuteNonQuery(Sql, _SqlLiteDBConn)
       End Sub

       ''' <summary>
       ''' Checks for a price row by article code and price number together, because one article has
       ''' up to six price rows.
       ''' </summary>
       Private Function PrzArtEVOPresente(ByVal CodiceArticolo As String, ByVal NumeroPrezzo As Integer) As Boolean
           Dim ret As Boolean = False
           Dim Sql As String

           Sql = String.Format("SELECT COUNT(*) FROM PrezziDiVendita WHERE CodiceArticolo = '{0}' And NumeroPrezzo = {1};", SqlStr(CodiceArticolo), NumeroPrezzo)
           ret = CType(_SQLiteDB.ExecuteScalar(Sql, _SqlLiteDBConn), Integer) > 0

           Return ret
       End Function

       ''' <summary>
       ''' Upserts one price row. Valore is formatted as ##0.00 with the invariant culture, so
       ''' 1234.5 becomes 1234.50 and 0.5 becomes 0.50, always with two decimals and a dot.
       ''' PrezzoDiDefault is written as 1 or 0.
       ''' </summary>
       Private Sub SavePrzArtEVO(ByVal PrzArtEvo As PrzArtEvo)
           Dim Sql As String

           If PrzArtEVOPresente(PrzArtEvo.CodiceArticolo, PrzArtEvo.NumeroPrezzo) = True Then
               Sql = "UPDATE PrezziDiVendita SET Valore = {2}, Note = '{3}', PrezzoDiDefault = {4} WHERE CodiceArticolo = '{0}' AND NumeroPrezzo = {1}"
               Sql = String.Format(Sql, SqlStr(PrzArtEvo.CodiceArticolo), PrzArtEvo.NumeroPrezzo, PrzArtEvo.Valore.ToString("##0.00", CultureInfo.InvariantCulture), SqlStr(PrzArtEvo.Note), IIf(PrzArtEvo.PrezzoDiDefault, 1, 0))
           Else
               Sql = "INSERT INTO PrezziDiVendita (CodiceArticolo, NumeroPrezzo, Valore, Note, PrezzoDiDefault) VALUES ('{0}',{1},{2},'{3}',{4})"
               Sql = String.Format(Sql, SqlStr(PrzArtEvo.CodiceArticolo), PrzArtEvo.NumeroPrezzo, PrzArtEvo.Valore.ToString("##0.00", CultureInfo.InvariantCulture), SqlStr(PrzArtEvo.Note), IIf(PrzArtEvo.PrezzoDiDefault, 1, 0))
           End If

           _SQLiteDB.ExecuteNonQuery(Sql, _SqlLiteDBConn)
       End Sub

       ''' <summary>
       ''' Looks up a cash code by EAN only. Which article the code belongs to does not affect the
       ''' result.
       ''' </summary>
       Private Function CodCassaArtEVOPresente(ByVal EAN As String) As Boolean
           Dim ret As Boolean = False
           Dim Sql As String

           Sql = String.Format("SELECT COUNT(*) FROM CodiceEAN WHERE EAN = '{0}';", SqlStr(EAN))
           ret = CType(_SQLiteDB.ExecuteScalar(Sql, _SqlLiteDBConn), Integer) > 0

           Return ret
       End Function

       ''' <summary>
       ''' Upserts a cash code keyed on EAN. An existing EAN is given the new CodiceArticolo and
       ''' flags, which is how a cash code moves between an article's plain code and its suffixed
       ''' code.
       ''' </summary>
       Private Sub SaveCodCassaArtEVO(ByVal CodCassaArtEvo As CodCassaArtEvo)
           Dim Sql As String

           If CodCassaArtEVOPresente(CodCassaArtEvo.EAN) = True Then
               Sql = "UPDATE CodiceEAN SET CodiceArticolo = '{1}', Descrizione = '{2}', FlagEAN2 = {3}, NumeroMoltiplicazioni = {4}, MaxMoltiplicazioni = {5}, FlagPrezzoObbl = {6}, FlagMultipack = {7} WHERE EAN = '{0}'"
               Sql = String.Format(Sql, SqlStr(CodCassaArtEvo.EAN), SqlStr(CodCassaArtEvo.CodiceArticolo), CodCassaArtEvo.Descrizione.Replace("'", "''"), CodCassaArtEvo.FlagEan2, CodCassaArtEvo.NumeroMoltiplicazioni, CodCassaArtEvo.MaxMoltiplicazioni, CodCassaArtEvo.FlagPrezzoObbl, CodCassaArtEvo.FlagMultiPack)
           Else
               Sql = "INSERT INTO CodiceEAN (CodiceArticolo, EAN, Descrizione, FlagEAN2, NumeroMoltiplicazioni, MaxMoltiplicazioni, FlagPrezzoObbl, FlagMultiPack) VALUES ('{0}','{1}','{2}',{3},{4},{5},{6},{7})"
               Sql = String.Format(Sql, SqlStr(CodCassaArtEvo.CodiceArticolo), SqlStr(CodCassaArtEvo.EAN), CodCassaArtEvo.Descrizione.Replace("'", "''"), CodCassaArtEvo.FlagEan2, CodCassaArtEvo.NumeroMoltiplicazioni, CodCassaArtEvo.MaxMoltiplicazioni, CodCassaArtEvo.FlagPrezzoObbl, CodCassaArtEvo.FlagMultiPack)
           End If

           _SQLiteDB.ExecuteNonQuery(Sql, _SqlLiteDBConn)
       End Sub

       ''' <summary>
       ''' Deletes one cash code and returns False only if the statement throws; deleting an EAN
       ''' that is not present still returns True. The Articoli row is left in place, and
       ''' EliminaArtEVOSenzaCodiciCassa removes it later if this was its last code.
       ''' </summary>
       Private Function DelCodCassaArtEVO(ByVal EAN As String) As Boolean
           Dim ret As Boolean = True
           Dim Sql As String

           Try
               Sql = String.Format("DELETE FROM CodiceEAN WHERE EAN = '{0}'", SqlStr(EAN))
               _SQLiteDB.ExecuteNonQuery(Sql, _SqlLiteDBConn)

               Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File, String.Format("Cancellazione codice cassa '{0}' avvenuta senza errori.", EAN))
           Catch ex As Exception
               Log.WriteLog(Log.LevelType.Error, Log.LoggerType.File, String.Format("Errore cancellazione codice cassa '{0}' errore: '{1}'", EAN, ex.Message))
               Log.WriteLog(Log.LevelType.Error, Log.LoggerType.Event, , ex)
               ret = False
           End Try

           Return ret
       End Function

       ''' <summary>
       ''' Looks up an offer in LegacyPromo by its cash offer code, which ScriviOfferta builds from
       ''' an Int16 code converted to text.
       ''' </summary>
       Private Function OffertaEVOPresente(ByVal Codice As String) As Boolean
           Dim ret As Boolean = False
           Dim Sql As String

           Sql = String.Format("SELECT COUNT(*) FROM LegacyPromo WHERE CodiceOfferta = '{0}';", SqlStr(Codice))
           ret = CType(_SQLiteDB.ExecuteScalar(Sql, _SqlLiteDBConn), Integer) > 0

           Return ret
       End Function

       ''' <summary>
       ''' Upserts one offer with 30 columns. The ten PLU thresholds and the four effect values are
       ''' Double, formatted as ##0.00 with the invariant culture. Descrizione and PluBollCoup go
       ''' through SqlStr, so a Nothing Descrizione from an unmapped offer type is written as ''.
       ''' </summary>
       Private Sub SaveOffertaEVO(ByVal OffertaEvo As OffertaEvo)
           Dim Sql As String

           If OffertaEVOPresente(OffertaEvo.CodiceOfferta) = True Then
               Sql = "UPDATE LegacyPromo SET Descrizione = '{1}', ValoreMinimo = {2}, ValoreMassimo = {3}, SogliaSubTrans = {4}, SogliaAttivazione = {5}, DataInizio = '{6:yyyy-MM-dd HH:mm:ss}', DataFine = '{7:yyyy-MM-dd HH:mm:ss}', GiorniAllaSettimana = '{8}', Attivo = {9}, Casualita = {10}, CodiceEffetto = {11}, NumeroVolte = {12}, LivelloOfferta = {13}, ScattoRitardato = {14}, Cumulo = {15}, SogliaPluAmt1 = {16}, SogliaPluAmt2 = {17}, SogliaPluAmt3 = {18}, SogliaPluAmt4 = {19}, SogliaPluNum1 = {20}, SogliaPluNum2 = {21}, SogliaPluNum3 = {22}, SogliaPluNum4 = {23}, PluBollCoup = '{24}', ValoreEffetto1 = {25}, ValoreEffetto2 = {26}, ValoreEffetto3 = {27}, ValoreEffetto4 = {28}, LivelloPriorita = {29} WHERE CodiceOfferta = '{0}'"
               Sql = String.Format(Sql, SqlStr(OffertaEvo.CodiceOfferta), SqlStr(OffertaEvo.Descrizione), OffertaEvo.ValoreMinimo.ToString("##0.00", CultureInfo.InvariantCulture), OffertaEvo.ValoreMassimo.ToString("##0.00", CultureInfo.InvariantCulture), OffertaEvo.SogliaSubTrans.ToString("##0.00", CultureInfo.InvariantCulture), OffertaEvo.SogliaAttivazione.ToString("##0.00", CultureInfo.InvariantCulture), OffertaEvo.DataInizio, OffertaEvo.DataFine, OffertaEvo.GiorniAllaSettimana, IIf(OffertaEvo.Attivo, 1, 0), OffertaEvo.Casualita, OffertaEvo.CodiceEffetto, OffertaEvo.NumeroVolte, OffertaEvo.LivelloOfferta, OffertaEvo.ScattoRitardato, OffertaEvo.Cumulo, OffertaEvo.SogliaPluAmt1.ToString("##0.00", CultureInfo.InvariantCulture), OffertaEvo.SogliaPluAmt2.ToString("##0.00", CultureInfo.InvariantCulture), OffertaEvo.SogliaPluAmt3.ToString("##0.00", CultureInfo.InvariantCulture), OffertaEvo.SogliaPluAmt4.ToString("##0.00", CultureInfo.InvariantCulture), OffertaEvo.SogliaPluNum1.ToString("##0.00", CultureInfo.InvariantCulture), OffertaEvo.SogliaPluNum2.ToString("##0.00", CultureInfo.InvariantCulture), OffertaEvo.SogliaPluNum3.ToString("##0.00", CultureInfo.InvariantCulture), OffertaEvo.SogliaPluNum4.ToString("##0.00", CultureInfo.InvariantCulture), SqlStr(OffertaEvo.PluBollCoup), OffertaEvo.ValoreEffetto1.ToString("##0.00", CultureInfo.InvariantCulture), OffertaEvo.ValoreEffetto2.ToString("##0.00", CultureInfo.InvariantCulture), OffertaEvo.ValoreEffetto3.ToString("##0.00", CultureInfo.InvariantCulture), OffertaEvo.ValoreEffetto4.ToString("##0.00", CultureInfo.InvariantCulture), OffertaEvo.LivelloPriorita)
           Else
               Sql = "INSERT INTO LegacyPromo (CodiceOfferta, Descrizione, ValoreMinimo, ValoreMassimo, SogliaSubTrans, SogliaAttivazione, DataInizio, DataFine, GiorniAllaSettimana, Attivo, Casualita, CodiceEffetto, NumeroVolte, LivelloOfferta, ScattoRitardato, Cumulo, SogliaPluAmt1, SogliaPluAmt2, SogliaPluAmt3, SogliaPluAmt4, SogliaPluNum1, SogliaPluNum2, SogliaPluNum3, SogliaPluNum4, PluBollCoup, ValoreEffetto1, ValoreEffetto2, ValoreEffetto3, ValoreEffetto4, LivelloPriorita) VALUES ('{0}','{1}',{2},{3},{4},{5},'{6:yyyy-MM-dd HH:mm:ss}','{7:yyyy-MM-dd HH:mm:ss}','{8}',{9},{10},{11},{12},{13},{14},{15},{16},{17},{18},{19},{20},{21},{22},{23},'{24}',{25},{26},{27},{28},{29})"
               Sql = String.Format(Sql, SqlStr(OffertaEvo.CodiceOfferta), SqlStr(OffertaEvo.Descrizione), OffertaEvo.ValoreMinimo.ToString("##0.00", CultureInfo.InvariantCulture), OffertaEvo.ValoreMassimo.ToString("##0.00", CultureInfo.InvariantCulture), OffertaEvo.SogliaSubTrans.ToString("##0.00", CultureInfo.InvariantCulture), OffertaEvo.SogliaAttivazione.ToString("##0.00", CultureInfo.InvariantCulture), OffertaEvo.DataInizio, OffertaEvo.DataFine, OffertaEvo.GiorniAllaSettimana, IIf(OffertaEvo.Attivo, 1, 0), OffertaEvo.Casualita, OffertaEvo.CodiceEffetto, OffertaEvo.NumeroVolte, OffertaEvo.LivelloOfferta, OffertaEvo.ScattoRitardato, OffertaEvo.Cumulo, OffertaEvo.SogliaPluAmt1.ToString("##0.00", CultureInfo.InvariantCulture), OffertaEvo.SogliaPluAmt2.ToString("##0.00", CultureInfo.InvariantCulture), OffertaEvo.SogliaPluAmt3.ToString("##0.00", CultureInfo.InvariantCulture), OffertaEvo.SogliaPluAmt4.ToString("##0.00", CultureInfo.InvariantCulture), OffertaEvo.SogliaPluNum1.ToString("##0.00", CultureInfo.InvariantCulture), OffertaEvo.SogliaPluNum2.ToString("##0.00", CultureInfo.InvariantCulture), OffertaEvo.SogliaPluNum3.ToString("##0.00", CultureInfo.InvariantCulture), OffertaEvo.SogliaPluNum4.ToString("##0.00", CultureInfo.InvariantCulture), SqlStr(OffertaEvo.PluBollCoup), OffertaEvo.ValoreEffetto1.ToString("##0.00", CultureInfo.InvariantCulture), OffertaEvo.ValoreEffetto2.ToString("##0.00", CultureInfo.InvariantCulture), OffertaEvo.ValoreEffetto3.ToString("##0.00", CultureInfo.InvariantCulture), OffertaEvo.ValoreEffetto4.ToString("##0.00", CultureInfo.InvariantCulture), OffertaEvo.LivelloPriorita)
           End If

           _SQLiteDB.ExecuteNonQuery(Sql, _SqlLiteDBConn)
       End Sub

       ''' <summary>
       ''' Deletes an offer by code and logs the result. It returns False only when the statement
       ''' throws. Links to the offer in LinkArticoliLegacyPromo are not touched here.
       ''' </summary>
       Private Function DelOffertaEVO(ByVal Codice As String) As Boolean
           Dim ret As Boolean = True
           Dim Sql As String

           Try
               Sql = String.Format("DELETE FROM LegacyPromo WHERE CodiceOfferta = '{0}'", SqlStr(Codice))
               _SQLiteDB.ExecuteNonQuery(Sql, _SqlLiteDBConn)

               Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File, String.Format("Cancellazione offerta '{0}' avvenuta senza errori.", Codice))
           Catch ex As Exception
               Log.WriteLog(Log.LevelType.Error, Log.LoggerType.File, String.Format("Errore cancellazione offerta '{0}' errore: '{1}'", Codice, ex.Message))
               Log.WriteLog(Log.LevelType.Error, Log.LoggerType.Event, , ex)
               ret = False
           End Try

           Return ret
       End Function

       ''' <summary>
       ''' Inserts an offer link using the smallest free ID above the lowest existing ID. The IDs
       ''' are read in ascending order and the first gap is taken. With IDs 1,2,3,5 the new ID is 4;
       ''' with 1,2,3 it is 4; with an empty table it is 1. IDs below the lowest existing one are
       ''' not reused, so with IDs 3,4 the result is 5.
       ''' </summary>
       Private Sub SaveLinkArtOffertaEVO(ByVal CodiceArticolo As String, ByVal CodiceOfferta As String)
           Dim Sql As String

           Dim BaseID As Integer = -1
           Dim TempID As Integer

           Dim MinID As Integer = -1
           Dim MaxID As Integer = -1


           Sql = "SELECT idLinkArticoliLegacyPromo FROM LinkArticoliLegacyPromo ORDER BY idLinkArticoliLegacyPromo"

           ' The reader is closed before the INSERT runs on the same connection. The timeout of
           ' 360 and single-result behaviour are passed to the helper.
           Dim Rd As SqliteDataReader = _SQLiteDB.ExecuteReader(Sql, _SqlLiteDBConn, CommandBehavior.SingleResult, 360)

           ' Trace for IDs 1,2,3,5. Reading 1 sets MinID=1 and BaseID=2. Reading 2 sets MaxID=2;
           ' the gap is 1, so BaseID becomes 3 and MinID moves to 2. Reading 3 gives BaseID=4 and
           ' MinID=3. Reading 5 sets MaxID=5; the gap is 2, so BaseID=MinID+1=4 and the loop
           ' exits.
           Do While Rd.Read() = True
               TempID = CType(Rd("IDLinkArticoliLegacyPromo"), Integer)
               If MinID = -1 Then
                   MinID = TempID
               End If

               If MinID <> TempID AndAlso MaxID = -1 Then
                   MaxID = TempID
               End If

               If MinID <> -1 AndAlso MaxID <> -1 Then
                   If MaxID - MinID > 1 Then
                       BaseID = MinID + 1
                       Exit Do
                   Else
                       BaseID = MaxID + 1
                       MinID = MaxID
                       MaxID = -1
                   End If
               ElseIf MinID <> -1 AndAlso MaxID = -1 Then
                   BaseID = MinID + 1
               End If
           Loop
           Rd.Close()

           ' No rows were read, so the table is empty and numbering starts at 1.
           If BaseID = -1 Then
               BaseID = 1
           End If

           Sql = String.Format("INSERT INTO LinkArticoliLegacyPromo (IDLinkArticoliLegacyPromo, CodiceArticolo, CodiceOfferta) VALUES ({0},'{1}','{2}')", BaseID, SqlStr(CodiceArticolo), SqlStr(CodiceOfferta))
           _SQLiteDB.ExecuteNonQuery(Sql, _SqlLiteDBConn)
       End Sub

       ''' <summary>
       ''' The cluster key is an integer, so it is written into the SQL without quotes.
       ''' </summary>
       Private Function ClusterFidelityEVOPresente(ByVal ClusterFidelity As Integer) As Boolean
           Dim ret As Boolean = False
           Dim Sql As String

           Sql = String.Format("SELECT COUNT(*) FROM ClusterFidelity WHERE ClusterFidelity = {0};", ClusterFidelity)
           ret = CType(_SQLiteDB.ExecuteScalar(Sql, _SqlLiteDBConn), Integer) > 0

           Return ret
       End Function

       ''' <summary>
       ''' Upserts one fidelity category. Errors, including a Nothing Descrizione, are logged and
       ''' not rethrown, so one bad category does not stop the others.
       ''' </summary>
       Private Sub SaveClusterFidelityEVO(ByVal ClusterFidelityEVO As ClusterFidelityEVO)
           Try
               Dim Sql As String = Nothing

               If ClusterFidelityEVOPresente(ClusterFidelityEVO.ClusterFidelity) = True Then
                   Sql = "UPDATE ClusterFidelity SET Descrizione = '{1}' WHERE ClusterFidelity = {0}"
                   Sql = String.Format(Sql, ClusterFidelityEVO.ClusterFidelity, ClusterFidelityEVO.Descrizione.Replace("'", "''"))
               Else
                   Sql = "INSERT INTO ClusterFidelity (ClusterFidelity, Descrizione) VALUES ({0},'{1}')"
                   Sql = String.Format(Sql, ClusterFidelityEVO.ClusterFidelity, ClusterFidelityEVO.Descrizione.Replace("'", "''"))
               End If

               _SQLiteDB.ExecuteNonQuery(Sql, _SqlLiteDBConn)

               Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File, String.Format("Scrittura cluster fidelity '{0} - {1}' avvenuta senza errori.", ClusterFidelityEVO.ClusterFidelity, ClusterFidelityEVO.Descrizione))
           Catch ex As Exception
               Log.WriteLog(Log.LevelType.Error, Log.LoggerType.File, String.Format("Errore scrittura cluster fidelity '{0}' errore: '{1}'", ClusterFidelityEVO.ClusterFidelity, ex.Message))
               Log.WriteLog(Log.LevelType.Error, Log.LoggerType.Event, , ex)
           End Try
       End Sub

       ''' <summary>
       ''' Looks up a fidelity collection by code. SaveLinkArtPromoEVO uses it as a guard before it
       ''' links an article.
       ''' </summary>
       Private Function PromoEVOPresente(ByVal CodicePromo As String) As Boolean
           Dim ret As Boolean = False
           Dim Sql As String

           Sql = String.Format("SELECT COUNT(*) FROM CollectionFidelity WHERE CodicePromo = '{0}';", SqlStr(CodicePromo))
           ret = CType(_SQLiteDB.ExecuteScalar(Sql, _SqlLiteDBConn), Integer) > 0

           Return ret
       End Function

       ''' <summary>
       ''' Upserts one fidelity collection. The start, end and prize-collection end dates are
       ''' written as yyyy-MM-dd HH:mm:ss text, and errors are logged and not rethrown.
       ''' </summary>
       Private Sub SavePromoEVO(ByVal PromoEVO As PromoEVO)
           Try
               Dim Sql As String = Nothing

               If PromoEVOPresente(PromoEVO.CodicePromo) = True Then
                   Sql = "UPDATE CollectionFidelity SET Descrizione = '{1}', DataInizio = '{2:yyyy-MM-dd HH:mm:ss}', DataFine = '{3:yyyy-MM-dd HH:mm:ss}', DataFineRitiro = '{4:yyyy-MM-dd HH:mm:ss}' WHERE CodicePromo = '{0}'"
                   Sql = String.Format(Sql, SqlStr(PromoEVO.CodicePromo), PromoEVO.Descrizione.Replace("'", "''"), PromoEVO.DataInizio, PromoEVO.DataFine, PromoEVO.DataFineRitiro)
               Else
                   Sql = "INSERT INTO CollectionFidelity (CodicePromo, Descrizione, DataInizio, DataFine, DataFineRitiro) VALUES ('{0}','{1}','{2:yyyy-MM-dd HH:mm:ss}','{3:yyyy-MM-dd HH:mm:ss}','{4:yyyy-MM-dd HH:mm:ss}')"
                   Sql = String.Format(Sql, SqlStr(PromoEVO.CodicePromo), PromoEVO.Descrizione.Replace("'", "''"), PromoEVO.DataInizio, PromoEVO.DataFine, PromoEVO.DataFineRitiro)
               End If

               _SQLiteDB.ExecuteNonQuery(Sql, _SqlLiteDBConn)

               Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File, String.Format("Scrittura raccolta fidelity '{0} - {1}' avvenuta senza errori.", PromoEVO.CodicePromo, PromoEVO.Descrizione))
           Catch ex As Exception
               Log.WriteLog(Log.LevelType.Error, Log.LoggerType.File, String.Format("Errore scrittura raccolta fidelity '{0}' errore: '{1}'", PromoEVO.CodicePromo, ex.Message))
               Log.WriteLog(Log.LevelType.Error, Log.LoggerType.Event, , ex)
           End Try
       End Sub

       ''' <summary>
       ''' Links an article code to a fidelity collection with a number of points. It uses the same
       ''' smallest-gap ID search as SaveLinkArtOffertaEVO, this time over idLegame. When the
       ''' collection does not exist, it logs an error and writes nothing.
       ''' </summary>
       Private Sub SaveLinkArtPromoEVO(ByVal CodicePromo As String, ByVal CodiceArticolo As String, ByVal Punti As Integer)
           Dim Sql As String

           If PromoEVOPresente(CodicePromo) = True Then
               Dim BaseID As Integer = -1
               Dim TempID As Integer

               Dim MinID As Integer = -1
               Dim MaxID As Integer = -1


               Sql = "SELECT idLegame FROM LinkCollection_Articoli ORDER BY idLegame"

               Dim Rd As SqliteDataReader = _SQLiteDB.ExecuteReader(Sql, _SqlLiteDBConn, CommandBehavior.SingleResult, 360)

               Do While Rd.Read() = True
                   TempID = CType(Rd("idLegame"), Integer)
                   If MinID = -1 Then
                       MinID = TempID
                   End If

                   If MinID <> TempID AndAlso MaxID = -1 Then
                       MaxID = TempID
                   End If

                   If MinID <> -1 AndAlso MaxID <> -1 Then
                       If MaxID - MinID > 1 Then
                           BaseID = MinID + 1
                           Exit Do
                       Else
                           BaseID = MaxID + 1
                           MinID = MaxID
                           MaxID = -1
                       End If
                   ElseIf MinID <> -1 AndAlso MaxID = -1 Then
                       BaseID = MinID + 1
                   End If
               Loop
               Rd.Close()

               If BaseID = -1 Then
                   BaseID = 1
               End If

               ' Punti is formatted as ##0 with the invariant culture, so 15 is written as 15 and
               ' 0 as 0, with no decimals or group separators.
               Sql = String.Format("INSERT INTO LinkCollection_Articoli (idLegame, CodiceCollection, CodiceArticolo, Bollini) VALUES ({0},'{1}','{2}', {3})", BaseID, SqlStr(CodicePromo), SqlStr(CodiceArticolo), Punti.ToString("##0", CultureInfo.InvariantCulture))
               _SQLiteDB.ExecuteNonQuery(Sql, _SqlLiteDBConn)
           Else
               Log.WriteLog(Log.LevelType.Error, Log.LoggerType.File, String.Format("Errore scrittura articolo '{0}'. Raccolta Fidelity '{1}' NON presente in archivio.", CodiceArticolo, CodicePromo))
           End If
       End Sub

       ''' <summary>
       ''' Looks up a customer by code. ApplicaInfoFidelity uses the card code as the customer code.
       ''' </summary>
       Private Function ClienteEVOPresente(ByVal Codice As String) As Boolean
           Dim ret As Boolean = False
           Dim Sql As String

           Sql = String.Format("SELECT COUNT(*) FROM Clienti WHERE Codice = '{0}';", SqlStr(Codice))
           ret = CType(_SQLiteDB.ExecuteScalar(Sql, _SqlLiteDBConn), Integer) > 0

           Return ret
       End Function

       ''' <summary>
       ''' Upserts a customer. Every string field goes through Replace, so each must be non-Nothing;
       ''' a Nothing field would throw, and the exception is caught and logged here. Attivo is
       ''' written as 1 or 0.
       ''' </summary>
       Private Sub SaveClienteEVO(ByVal ClienteEVO As ClienteEVO)
           Try
               Dim Sql As String = Nothing

               If ClienteEVOPresente(ClienteEVO.Codice) = True Then
                   Sql = "UPDATE Clienti SET CognomeRagSoc = '{1}', Nome = '{2}', Indirizzo = '{3}', NumeroCivico = '{4}', CAP = '{5}', Localita = '{6}', Provincia = '{7}', PartitaIVA = '{8}', CodiceFiscale = '{9}', Attivo = {10}, NumContoCorrente = '{11}', NegozioPerRitiro = '{12}', Alias = '{13}' WHERE Codice = '{0}'"
                   Sql = String.Format(Sql, ClienteEVO.Codice.Replace("'", "''"), ClienteEVO.CognomeRagSoc.Replace("'", "''"), ClienteEVO.Nome.Replace("'", "''"), ClienteEVO.Indirizzo.Replace("'", "''"), ClienteEVO.NumeroCivico.Replace("'", "''"), ClienteEVO.CAP.Replace("'", "''"), ClienteEVO.Localita.Replace("'", "''"), ClienteEVO.Provincia.Replace("'", "''"), ClienteEVO.PartitaIVA.Replace("'", "''"), ClienteEVO.CodiceFiscale.Replace("'", "''"), IIf(ClienteEVO.Attivo, 1, 0), ClienteEVO.NumContoCorrente.Replace("'", "''"), ClienteEVO.NegozioPerRitiro.Replace("'", "''"), ClienteEVO.Alias.Replace("'", "''"))
               Else
                   Sql = "INSERT INTO Clienti (Codice, CognomeRagSoc, Nome, Indirizzo, NumeroCivico, CAP, Localita, Provincia, PartitaIVA, CodiceFiscale, Attivo, NumContoCorrente, NegozioPerRitiro, Alias) VALUES ('{0}','{1}','{2}','{3}','{4}','{5}','{6}','{7}','{8}','{9}',{10},'{11}','{12}','{13}')"
                   Sql = String.Format(Sql, ClienteEVO.Codice.Replace("'", "''"), ClienteEVO.CognomeRagSoc.Replace("'", "''"), ClienteEVO.Nome.Replace("'", "''"), ClienteEVO.Indirizzo.Replace("'", "''"), ClienteEVO.NumeroCivico.Replace("'", "''"), ClienteEVO.CAP.Replace("'", "''"), ClienteEVO.Localita.Replace("'", "''"), ClienteEVO.Provincia.Replace("'", "''"), ClienteEVO.PartitaIVA.Replace("'", "''"), ClienteEVO.CodiceFiscale.Replace("'", "''"), IIf(ClienteEVO.Attivo, 1, 0), ClienteEVO.NumContoCorrente.Replace("'", "''"), ClienteEVO.NegozioPerRitiro.Replace("'", "''"), ClienteEVO.Alias.Replace("'", "''"))
               End If

               _SQLiteDB.ExecuteNonQuery(Sql, _SqlLiteDBConn)

               Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File, String.Format("Scrittura cliente fidelity '{0} - {1}' avvenuta senza errori.", ClienteEVO.Codice, ClienteEVO.CognomeRagSoc))
           Catch ex As Exception
               Log.WriteLog(Log.LevelType.Error, Log.LoggerType.File, String.Format("Errore scrittura cliente fidelity '{0}' errore: '{1}'", ClienteEVO.Codice, ex.Message))
               Log.WriteLog(Log.LevelType.Error, Log.LoggerType.Event, , ex)
           End Try
       End Sub

       ''' <summary>
       ''' Looks up a card by code in the CodiiceTessera column, the same column name that
       ''' SaveTesseraFidelityEVO writes.
       ''' </summary>
       Private Function TesseraFidelityEVOPresente(ByVal CodiceTessera As String) As Boolean
           Dim ret As Boolean = False
           Dim Sql As String

           Sql = String.Format("SELECT COUNT(*) FROM TessereFidelity WHERE CodiiceTessera = '{0}';", SqlStr(CodiceTessera))
           ret = CType(_SQLiteDB.ExecuteScalar(Sql, _SqlLiteDBConn), Integer) > 0

           Return ret
       End Function

       ''' <summary>
       ''' Upserts a card. DataScadenza is written as yyyy-MM-dd HH:mm:ss text and Attivo as 1 or 0.
       ''' Errors are logged and not rethrown, so the caller goes on to the cluster link and
       ''' balances for the same card.
       ''' </summary>
       Private Sub SaveTesseraFidelityEVO(ByVal TesseraFidelityEVO As TesseraFidelityEVO)
           Try
               Dim Sql As String = Nothing

               If TesseraFidelityEVOPresente(TesseraFidelityEVO.CodiceTessera) = True Then
                   Sql = "UPDATE TessereFidelity SET CodiceCliente = '{1}', DataScadenza = '{2:yyyy-MM-dd HH:mm:ss}', CognomeRagSoc = '{3}', Nome = '{4}', Attivo = {5} WHERE CodiiceTessera = '{0}'"
                   Sql = String.Format(Sql, SqlStr(TesseraFidelityEVO.CodiceTessera), SqlStr(TesseraFidelityEVO.CodiceCliente), TesseraFidelityEVO.DataScadenza, TesseraFidelityEVO.CognomeRagSoc.Replace("'", "''"), TesseraFidelityEVO.Nome.Replace("'", "''"), IIf(TesseraFidelityEVO.Attivo, 1, 0))
               Else
                   Sql = "INSERT INTO TessereFidelity (CodiiceTessera, CodiceCliente, DataScadenza, CognomeRagSoc, Nome, Attivo) VALUES ('{0}','{1}','{2:yyyy-MM-dd HH:mm:ss}','{3}','{4}',{5})"
                   Sql = String.Format(Sql, SqlStr(TesseraFidelityEVO.CodiceTessera), SqlStr(TesseraFidelityEVO.CodiceCliente), TesseraFidelityEVO.DataScadenza, TesseraFidelityEVO.CognomeRagSoc.Replace("'", "''"), TesseraFidelityEVO.Nome.Replace("'", "''"), IIf(TesseraFidelityEVO.Attivo, 1, 0))
               End If

               _SQLiteDB.ExecuteNonQuery(Sql, _SqlLiteDBConn)

               Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File, String.Format("Scrittura cluster fidelity '{0} - {1}' avvenuta senza errori.", TesseraFidelityEVO.CodiceTessera, TesseraFidelityEVO.CodiceCliente))
           Catch ex As Exception
               Log.WriteLog(Log.LevelType.Error, Log.LoggerType.File, String.Format("Errore scrittura cluster fidelity '{0}' errore: '{1}'", TesseraFidelityEVO.CodiceTessera, ex.Message))
               Log.WriteLog(Log.LevelType.Error, Log.LoggerType.Event, , ex)
           End Try
       End Sub

       ''' <summary>
       ''' Inserts the link between a customer and a category, using the smallest-gap ID search over
       ''' IDLinkClientiCluster. ApplicaInfoFidelity first deletes the customer's existing links, so
       ''' each run leaves one link per customer. This method has no Try, so errors go to the
       ''' caller.
       ''' </summary>
       Private Sub SaveLinkClienteClusterEVO(ByVal CodiceCliente As String, ByVal ClusterFidelity As Integer)
           Dim Sql As String

           Dim BaseID As Integer = -1
           Dim TempID As Integer

           Dim MinID As Integer = -1
           Dim MaxID As Integer = -1


           Sql = "SELECT IDLinkClientiCluster FROM LinkClientiCluster ORDER BY IDLinkClientiCluster"

           Dim Rd As SqliteDataReader = _SQLiteDB.ExecuteReader(Sql, _SqlLiteDBConn, CommandBehavior.SingleResult, 360)

           Do While Rd.Read() = True
               TempID = CType(Rd("IDLinkClientiCluster"), Integer)
               If MinID = -1 Then
                   MinID = TempID
               End If

               If MinID <> TempID AndAlso MaxID = -1 Then
                   MaxID = TempID
               End If

               If MinID <> -1 AndAlso MaxID <> -1 Then
                   If MaxID - MinID > 1 Then
                       BaseID = MinID + 1
                       Exit Do
                   Else
                       BaseID = MaxID + 1
                       MinID = MaxID
                       MaxID = -1
                   End If
               ElseIf MinID <> -1 AndAlso MaxID = -1 Then
                   BaseID = MinID + 1
               End If
           Loop
           Rd.Close()

           If BaseID = -1 Then
               BaseID = 1
           End If

           ' ClusterFidelity is an integer and is written without quotes. The customer code goes
           ' through SqlStr.
           Sql = String.Format("INSERT INTO LinkClientiCluster (IDLinkClientiCluster, CodiceCliente, ClusterFidelity) VALUES ({0},'{1}',{2})", BaseID, SqlStr(CodiceCliente), ClusterFidelity)
           _SQLiteDB.ExecuteNonQuery(Sql, _SqlLiteDBConn)
       End Sub

       ''' <summary>
       ''' Sends a card's point balances to DllInsertPunti. At most three collections are passed. A
       ''' null or empty balance array returns True without calling DllInsertPunti.
       ''' </summary>
       Private Function ScriviSaldiTesseraFidelity(ByVal CodiceTessera As String, ByVal arrSaldiTessera As DataRow()) As Boolean
           Dim ret As Boolean = True

           If arrSaldiTessera Is Nothing OrElse arrSaldiTessera.Length = 0 Then Return True

           Dim SaldoTotale As Integer

           'Inizializzo i dati
           Dim drvUltraSaldoTessere As New punti_dll()
           drvUltraSaldoTessere.Codice = CodiceTessera
           ' The arrays are declared with upper bounds: three promotion codes and three point
           ' totals (0 to 2), an empty CampiSuppl, 30 Off_Conting entries and three Prenotazione
           ' entries.
           drvUltraSaldoTessere.CodicePromozione = New Int16(2) {}
           drvUltraSaldoTessere.PuntiAccumulati = New UInt32(2) {}
           drvUltraSaldoTessere.CampiSuppl = New Double(-1) {}
           drvUltraSaldoTessere.Off_Conting = New Off_cont(29) {}
           drvUltraSaldoTessere.Preno = New Prenotazione(2) {}

           ' Only the first three balance rows are used, and any further rows are ignored. With
           ' two rows, slot 2 keeps its default of zero.
           For i As Int16 = 0 To 2
               If arrSaldiTessera.GetUpperBound(0) >= i Then
                   drvUltraSaldoTessere.CodicePromozione(i) = CType(arrSaldiTessera(i)("CodRaccoltaFid"), Int16)
                   SaldoTotale = CType(arrSaldiTessera(i)("SaldoTotale"), Integer)
                   ' Zero or negative balances are stored as 0. Only positive values are converted
                   ' to UInt32, so a negative number is never converted to an unsigned type.
                   If SaldoTotale > 0 Then
                       drvUltraSaldoTessere.PuntiAccumulati(i) = CType(SaldoTotale, UInt32)
                   Else
                       drvUltraSaldoTessere.PuntiAccumulati(i) = 0
                   End If
               End If
           Next

           ' A return of 0 is logged as success. Any other value is logged with the code and the
           ' method returns False.
           Dim intRet As Integer = DllInsertPunti(drvUltraSaldoTessere)
           If intRet = 0 Then
               Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File, String.Format("Scrittura saldi fidelity '{0}' avvenuta senza errori.", CodiceTessera))
           Else
               Log.WriteLog(Log.LevelType.Error, Log.LoggerType.File, String.Format("Errore scrittura saldi fidelity '{0}' errore: '{1}'", CodiceTessera, intRet))
               ret = False
           End If

           Return ret
       End Function

       ''' <summary>
       ''' Writes one article and cash-code pair: the Articoli row, six price rows, the CodiceEAN
       ''' row, the offer links and the fidelity collection link. A cash code in the Cancellato
       ''' state is deleted instead. The optional offer price and the cash offer code come from
       ''' ApplicaOffertaDettaglio; a value of -1 means there is no price-cut offer. Errors are
       ''' logged and the method returns False.
       ''' </summary>
       Private Function ScriviArticolo(ByRef drArt As DataRow, ByRef drArtCodCassa As DataRow, Optional ByVal PrezzoVendOff As Decimal = Decimal.Zero,
                                       Optional CodOffertaCasseTaglioPrezzo As Int16 = -1, Optional PrezzoVendOff2 As Decimal = Decimal.Zero, Optional PrezzoVendOff3 As Decimal = Decimal.Zero,
                                       Optional PrezzoVendOff4 As Decimal = Decimal.Zero) As Boolean
           Dim ret As Boolean = True
           Dim PrezzoVend As Decimal
           Dim PrezzoVendOrg As Decimal

           ' A deleted cash code only removes its CodiceEAN row. The article row is cleaned up
           ' later by EliminaArtEVOSenzaCodiciCassa if it has no codes left.
           If CType(drArtCodCassa.Item("CodStato"), Int16) = ArtCodiceCassa_Stato.Cancellato Then
               ret = DelCodCassaArtEVO(drArtCodCassa.Item("Codice").ToString)
           Else
               Try
                   Dim TipoVendArt As Articolo_TipoVend = CType(drArt.Item("CodTipoVendArt"), Int16)
                   Dim CodArtCodCassa As String = drArtCodCassa.Item("Codice").ToString.Trim
                   Dim CodTipoArtCodCassa As ArtCodiceCassa_Tipo = drArtCodCassa.Item("CodTipo")
                   Dim CodOffertaCassa As Int16 = drArtCodCassa.Item("CodOffertaCassa")

                   Dim NumPezzi As Integer = drArtCodCassa.Item("NumPezzi")
                   Dim Prezzo As Decimal = drArtCodCassa.Item("Prezzo")
                   Dim ScontoVal As Decimal = drArtCodCassa.Item("ScontoVal")
                   Dim ScontoPerc As Decimal = drArtCodCassa.Item("ScontoPerc")
                   ' Tare codes take their price straight from the cash-code row and skip
                   ' GetPrzVend. PrezzoVendOrg stays zero, so the code always gets a suffixed
                   ' article code below.
                   If CodTipoArtCodCassa = ArtCodiceCassa_Tipo.CodiceTareDiPeso Then
                       PrezzoVend = CType(drArtCodCassa.Item("Prezzo"), Decimal)
                       ' A negative tare price becomes an offer of type SconValN_SubTot with a
                       ' quantity threshold of 1. The offer code is the code's own CodOffertaCassa
                       ' and the reward is the absolute price. For example, a price of -0.15 gives
                       ' ValoreEffetto1 = 0.15 and CodiceEffetto 11. The price is then set to
                       ' zero, which makes Stato 2.
                       If PrezzoVend < Decimal.Zero Then
                           ' ''Creo la Raccolta Fidelity ed un'offerta collegata per lo storno
                           ' ''Creo l'offerta in parallelo in questo form per lo storno
                           ScriviOfferta(CodOffertaCassa, drArtCodCassa("CodRaccoltaFid").ToString.Trim,
                                         drArtCodCassa("CodCategoriaTessFid").ToString, OffertaDettaglio_Tipo.SconValN_SubTot, GiorniSettimana.AllWeek, OffertaDettaglio_CodTipoValoreAttivazione.QtaTot,
                                         String.Empty, CType(drArtCodCassa("RaccoltaFidelity_DataInizio"), Date), CType(drArtCodCassa("RaccoltaFidelity_DataFine"), Date),
                                         1, 1, CType(Math.Abs(PrezzoVend), Double), 0, 0, 0, 0, 0, 0, 0, 0)
                           PrezzoVend = 0
                       End If
                   Else
                       ' For a single-piece price-cut offer, both prices are computed without the
                       ' offer price. The cut is applied through the LegacyPromo effect value
                       ' further down. In every other case the offer price is passed to
                       ' GetPrzVend.
                       If PrezzoVendOff > 0 AndAlso CodOffertaCasseTaglioPrezzo <> -1 AndAlso TipoVendArt = Articolo_TipoVend.TipoPezzo AndAlso NumPezzi = 1 Then
                           PrezzoVendOrg = GetPrzVend(drArt.GetChildRows("Articoli_PrezziVendita"), 0, 0, 0, 1, 0, 1)
                           PrezzoVend = GetPrzVend(drArt.GetChildRows("Articoli_PrezziVendita"), Prezzo, ScontoVal, ScontoPerc, NumPezzi, 0, 1)
                       Else
                           PrezzoVendOrg = GetPrzVend(drArt.GetChildRows("Articoli_PrezziVendita"), 0, 0, 0, 1, PrezzoVendOff, 1)
                           PrezzoVend = GetPrzVend(drArt.GetChildRows("Articoli_PrezziVendita"), Prezzo, ScontoVal, ScontoPerc, NumPezzi, PrezzoVendOff, 1)
                       End If

                   End If

                   Dim artEvo As New ArtEvo
                   ' An article code is used as is only when the cash code does not change the
                   ' base price. Any code that prices differently gets its own Articoli row named
                   ' article-code, hyphen, cash-code, for example 1234-8001234567890, so that it
                   ' can carry its own price rows.
                   If CodTipoArtCodCassa <> ArtCodiceCassa_Tipo.CodiceTareDiPeso AndAlso PrezzoVendOrg = PrezzoVend Then
                       artEvo.Codice = drArt.Item("Codice").ToString
                   Else
                       artEvo.Codice = drArt.Item("Codice").ToString & "-" & drArtCodCassa.Item("Codice").ToString
                   End If

                   artEvo.Descrizione = drArt.Item("Descrizione").ToString.Trim
                   ' Tare codes and zero-priced codes get Stato 2; every other code gets 1.
                   If CodTipoArtCodCassa = ArtCodiceCassa_Tipo.CodiceTareDiPeso OrElse Convert.ToSingle(PrezzoVend) = 0 Then
                       artEvo.Stato = 2
                   Else
                       artEvo.Stato = 1
                   End If
                   artEvo.AliquotaIva = drArt.Item("AliquotaIVA")
                   artEvo.ValoreMassimo = 1000000
                   artEvo.ValoreMinimo = 0
                   artEvo.FlagPrezzoObbl = drArt.Item("OpzioniVendita_CodImpostaPrezzo")
                   ' These flags are fixed at 2 for every article. The four options below map a
                   ' True option to 1 and False to 2.
                   artEvo.FlagValiditaObbl = 2
                   artEvo.FlagQuantObbl = drArt.Item("OpzioniVendita_CodImpostaQuantita")
                   artEvo.FlagItemizer2 = 2
                   artEvo.FlagBapPostPlu = 2
                   If CType(drArt("OpzioniVendita_ObbligoCodiceAccessorio"), Boolean) Then
                       artEvo.FlagStringaObbl = 1
                   Else
                       artEvo.FlagStringaObbl = 2
                   End If
                   If CType(drArt("OpzioniVendita_ResoConsentito"), Boolean) Then
                       artEvo.FlagReso = 1
                   Else
                       artEvo.FlagReso = 2
                   End If
                   If CType(drArt("OpzioniVendita_ScontiSubtotale"), Boolean) Then
                       artEvo.FlagScontabSubtot = 1
                   Else
                       artEvo.FlagScontabSubtot = 2
                   End If
                   If CType(drArt("OpzioniVendita_Scontabile"), Boolean) Then
                       artEvo.FlagScontabile = 1
                   Else
                       artEvo.FlagScontabile = 2
                   End If

                   ' For EAN-13 and reduced EAN-13 codes, FlagEan2 depends on the code length: 6
                   ' gives 1 or 2, and 7 gives 6 or 7. Any other length leaves it at 0. These
                   ' codes are sold with no decimals and a multiplication count of 1.
                   Select Case CodTipoArtCodCassa
                       Case ArtCodiceCassa_Tipo.CodiceEAN13
                           Select Case CodArtCodCassa.Length
                               Case 6
                                   artEvo.FlagEan2 = 1
                               Case 7
                                   artEvo.FlagEan2 = 6
                           End Select
                           artEvo.NumeroDecimali = 0
                           artEvo.NumeroMoltiplicazioni = 1
                       Case ArtCodiceCassa_Tipo.CodiceRidottoEAN13
                           Select Case CodArtCodCassa.Length
                               Case 6
                                   artEvo.FlagEan2 = 2
                               Case 7
                                   artEvo.FlagEan2 = 7
                           End Select
                           artEvo.NumeroDecimali = 0
                           artEvo.NumeroMoltiplicazioni = 1
                       ' Other code types always get FlagEan2 3. Register-weighed goods use 2
                       ' decimals, fixed-weight and liquid goods use 3, and anything else uses 0
                       ' decimals with a multiplication count of 3.
                       Case Else
                           Select Case TipoVendArt
                               Case Articolo_TipoVend.TipoPesoCassa
                                   artEvo.FlagEan2 = 3
                                   artEvo.NumeroDecimali = 2
                                   artEvo.NumeroMoltiplicazioni = 1
                               Case Articolo_TipoVend.TipoPesoFisso, Articolo_TipoVend.TipoLiquido
                                   artEvo.FlagEan2 = 3
                                   artEvo.NumeroDecimali = 3
                                   artEvo.NumeroMoltiplicazioni = 1
                               Case Else
                                   artEvo.FlagEan2 = 3
                                   artEvo.NumeroDecimali = 0
                                   artEvo.NumeroMoltiplicazioni = 3
                           End Select
                   End Select

                   If CType(drArt("OpzioniVendita_FinalizzaScontrino"), Boolean) Then
                       artEvo.FlagSingleItem = 1
                   Else
                       artEvo.FlagSingleItem = 2
                   End If
                   artEvo.ArticoloPremio = False
                   artEvo.CodiceVuoto = String.Empty

                   ' The unit of measure follows the sale type: LT for liquid, KG for both weight
                   ' types, and PZ otherwise.
                   Select Case TipoVendArt
                       Case Articolo_TipoVend.TipoLiquido
                           artEvo.Tipo = "LT"
                       Case Articolo_TipoVend.TipoPesoCassa
                           artEvo.Tipo = "KG"
                       Case Articolo_TipoVend.TipoPesoFisso
                           artEvo.Tipo = "KG"
                       Case Else
                           artEvo.Tipo = "PZ"
                   End Select
                   ' The department code is left-padded to four characters with zeros, the same
                   ' way ApplicaRepartiCassa stores department codes.
                   artEvo.CodiceReparto = drArt.Item("CodRepartoCassa").ToString.PadLeft(4, "0"c)

                   artEvo.FlagMultiPack = 2
                   artEvo.FlagMinAmtSet = 2
                   artEvo.FlagMaxAmtSet = 2
                   ' The article row is saved before its price and EAN rows, so those rows
                   ' reference an article code that already exists.
                   SaveArtEVO(artEvo)

                   ' With alternative prices enabled, price 1 and price 6 carry the computed
                   ' selling price, and prices 2 to 5 come from GetPrzVend with price index 2 to 5
                   ' for the code's piece count.
                   If _EnableAlternativePrices Then
                       artEvo.FlagPrezzoMod = 1
                       Dim przArtEvo As PrzArtEvo
                       przArtEvo.CodiceArticolo = artEvo.Codice
                       przArtEvo.NumeroPrezzo = 1
                       przArtEvo.Valore = PrezzoVend
                       przArtEvo.Note = "Prezzo primario di vendita"
                       przArtEvo.PrezzoDiDefault = True
                       SavePrzArtEVO(przArtEvo)
                       przArtEvo.NumeroPrezzo = 2
                       przArtEvo.Note = String.Empty
                       przArtEvo.PrezzoDiDefault = False
                       ' Price index 2 is read with no cash-code price or discount, for the piece
                       ' count of this cash code.
                       przArtEvo.Valore = GetPrzVend(drArt.GetChildRows("Articoli_PrezziVendita"), 0, 0, 0, CType(drArtCodCassa("NumPezzi"), Integer), 0, 2)
                       SavePrzArtEVO(przArtEvo)
                       przArtEvo.NumeroPrezzo = 3
                       przArtEvo.Note = String.Empty
                       przArtEvo.PrezzoDiDefault = False
                       przArtEvo.Valore = GetPrzVend(drArt.GetChildRows("Articoli_PrezziVendita"), 0, 0, 0, CType(drArtCodCassa("NumPezzi"), Integer), 0, 3)
                       SavePrzArtEVO(przArtEvo)
                       przArtEvo.NumeroPrezzo = 4
                       przArtEvo.Note = String.Empty
                       przArtEvo.PrezzoDiDefault = False
                       przArtEvo.Valore = GetPrzVend(drArt.GetChildRows("Articoli_PrezziVendita"), 0, 0, 0, CType(drArtCodCassa("NumPezzi"), Integer), 0, 4)
                       SavePrzArtEVO(przArtEvo)
                       przArtEvo.NumeroPrezzo = 5
                       przArtEvo.Note = String.Empty
                       przArtEvo.PrezzoDiDefault = False
                       przArtEvo.Valore = GetPrzVend(drArt.GetChildRows("Articoli_PrezziVendita"), 0, 0, 0, CType(drArtCodCassa("NumPezzi"), Integer), 0, 5)
                       SavePrzArtEVO(przArtEvo)
                       przArtEvo.NumeroPrezzo = 6
                       przArtEvo.Note = String.Empty
                       przArtEvo.PrezzoDiDefault = False
                       przArtEvo.Valore = PrezzoVend
                       SavePrzArtEVO(przArtEvo)
                   Else
                       artEvo.FlagPrezzoMod = 2
                       ' Without alternative prices, Valore is set once and never reassigned, so
                       ' all six rows carry the same selling price. For example, 2.49 is written
                       ' for prices 1 to 6.
                       Dim przArtEvo As PrzArtEvo
                       przArtEvo.CodiceArticolo = artEvo.Codice
                       przArtEvo.NumeroPrezzo = 1
                       przArtEvo.Valore = PrezzoVend
                       przArtEvo.Note = "Prezzo primario di vendita"
                       przArtEvo.PrezzoDiDefault = True
                       SavePrzArtEVO(przArtEvo)
                       przArtEvo.NumeroPrezzo = 2
                       przArtEvo.Note = String.Empty
                       przArtEvo.PrezzoDiDefault = False
                       SavePrzArtEVO(przArtEvo)
                       przArtEvo.NumeroPrezzo = 3
                       przArtEvo.Note = String.Empty
                       przArtEvo.PrezzoDiDefault = False
                       SavePrzArtEVO(przArtEvo)
                       przArtEvo.NumeroPrezzo = 4
                       przArtEvo.Note = String.Empty
                       przArtEvo.PrezzoDiDefault = False
                       SavePrzArtEVO(przArtEvo)
                       przArtEvo.NumeroPrezzo = 5
                       przArtEvo.Note = String.Empty
                       przArtEvo.PrezzoDiDefault = False
                       SavePrzArtEVO(przArtEvo)
                       przArtEvo.NumeroPrezzo = 6
                       przArtEvo.Note = String.Empty
                       przArtEvo.PrezzoDiDefault = False
                       SavePrzArtEVO(przArtEvo)
                   End If

                   ' The EAN row points to artEvo.Codice, so a code that prices differently is
                   ' attached to its suffixed article row.
                   Dim codCassaArtEvo As CodCassaArtEvo
                   codCassaArtEvo.CodiceArticolo = artEvo.Codice
                   codCassaArtEvo.EAN = CodArtCodCassa
                   ' Short description limited to 25 characters. The last argument tells
                   ' GetDescrArtBreve whether a price-cut offer applies to this code.
                   codCassaArtEvo.Descrizione = GetDescrArtBreve(drArtCodCassa("Descrizione").ToString.Trim, drArt("Descrizione").ToString.Trim, drArt("DescrBreve").ToString.Trim, 25, CodOffertaCasseTaglioPrezzo <> -1)
                   codCassaArtEvo.FlagEan2 = artEvo.FlagEan2
                   codCassaArtEvo.NumeroMoltiplicazioni = artEvo.NumeroDecimali
                   codCassaArtEvo.MaxMoltiplicazioni = artEvo.NumeroMoltiplicazioni
                   codCassaArtEvo.FlagPrezzoObbl = artEvo.FlagPrezzoObbl
                   codCassaArtEvo.FlagMultiPack = artEvo.FlagMultiPack

                   SaveCodCassaArtEVO(codCassaArtEvo)

                   ' Price-cut case: the cut is stored as the offer's first effect value, rounded
                   ' to cents away from zero. For example, 2.49 - 1.99 gives 0.50. The condition
                   ' ValoreEffetto1 <> value skips offers that already hold that amount.
                   If PrezzoVendOff > 0 AndAlso CodOffertaCasseTaglioPrezzo <> -1 AndAlso TipoVendArt = Articolo_TipoVend.TipoPezzo AndAlso NumPezzi = 1 Then
                       Dim ValoreEffetto As Double = Convert.ToDouble(Math.Round(PrezzoVend - PrezzoVendOff, 2, MidpointRounding.AwayFromZero))
                       Dim Sql As String = String.Format("UPDATE LegacyPromo SET ValoreEffetto1 = {1} WHERE CodiceOfferta = '{0}' AND ValoreEffetto1 <> {1}", CodOffertaCasseTaglioPrezzo, ValoreEffetto.ToString("##0.00", CultureInfo.InvariantCulture))
                       _SQLiteDB.ExecuteNonQuery(Sql, _SqlLiteDBConn)
                   End If

                   ' ''Imposto offerta di taglio prezzo se necessario per l'articolo
                   Dim Sql2 As String = String.Format("DELETE FROM LinkArticoliLegacyPromo WHERE CodiceArticolo = '{0}'", SqlStr(artEvo.Codice))
                   ' The offer links for this article code are deleted and rebuilt, so links to
                   ' offers that no longer apply disappear on every write.
                   _SQLiteDB.ExecuteNonQuery(Sql2, _SqlLiteDBConn)

                   ' A tare code is linked only to its own cash offer, which the negative-price
                   ' branch above may have just created. Other codes are linked to every code
                   ' returned by GetCodiciOfferteQta for the article.
                   If CodTipoArtCodCassa = ArtCodiceCassa_Tipo.CodiceTareDiPeso Then
                       SaveLinkArtOffertaEVO(artEvo.Codice, CodOffertaCassa.ToString)
                   Else
                       Dim arrOff As String() = GetCodiciOfferteQta(CType(drArt("IDArt"), Integer))
                       Dim i As Integer
                       For i = 0 To arrOff.GetUpperBound(0) Step 1
                           SaveLinkArtOffertaEVO(artEvo.Codice, arrOff(i))
                       Next
                   End If

                   ' Collection links for the article code are also reset, so the code ends up
                   ' with at most the one link written below.
                   Dim Sql4 As String = String.Format("DELETE FROM LinkCollection_Articoli WHERE CodiceArticolo = '{0}'", SqlStr(artEvo.Codice))
                   _SQLiteDB.ExecuteNonQuery(Sql4, _SqlLiteDBConn)

                   ' A code with no fidelity collection gets no link. When a collection is set,
                   ' CostoPunti is stored as the points for the link.
                   Dim CodRaccoltaFid As String = drArtCodCassa("CodRaccoltaFid").ToString.Trim
                   If Not String.IsNullOrEmpty(CodRaccoltaFid) Then
                       SaveLinkArtPromoEVO(CodRaccoltaFid, artEvo.Codice, CType(drArtCodCassa.Item("CostoPunti"), Integer))
                   End If

                   Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File, String.Format("Scrittura variazione articolo '{0}' codice cassa '{1}' prezzo '{2}' avvenuta senza errori.", artEvo.Codice, drArtCodCassa("Codice"), PrezzoVend))
               Catch ex As Exception
                   ' Any failure in the steps above is logged against the cash code and gives a
                   ' False result. Rows already saved for this code before the failure stay in
                   ' place.
                   Log.WriteLog(Log.LevelType.Error, Log.LoggerType.File, String.Format("Errore scrittura variazione codice cassa '{0}' errore: '{1}'", drArtCodCassa("Codice"), ex.Message))
                   Log.WriteLog(Log.LevelType.Error, Log.LoggerType.Event, , ex)
                   ret = False
               End Try

           End If

           Return ret
       End Function

       ''' <summary>
       ''' Builds a LegacyPromo row from the offer values and saves it. It has no Try, so a parse
       ''' failure in LivelloOfferta or ScattoRitardato propagates. From ScriviArticolo that lands
       ''' in its catch; from ApplicaOffertaDettaglio it reaches ApplicaVarArt, which rolls back and
       ''' rethrows. On success it always returns True.
       ''' </summary>
       Private Function ScriviOfferta(CodOffertaCassa As Int16, CodRaccoltaFid As String, CodCategoriaTessFid As String,
                                      CodTipoOfferta As OffertaDettaglio_Tipo, CodGGAttivazione As GiorniSettimana,
                                      CodTipoValAtt As OffertaDettaglio_CodTipoValoreAttivazione, Descrizione As String,
                                      DataInizio As Date, DataFine As Date, ValAttStep As Double, ValAtt As Double, ValRicompensa As Double,
                                      ValAtt2 As Double, ValRicompensa2 As Double, ValAtt3 As Double, ValRicompensa3 As Double, ValAtt4 As Double, ValRicompensa4 As Double,
                                      SogliaSubtotale As Decimal, SogliaAtt As Decimal) As Boolean
           Dim ret As Boolean = True

           Dim Offerta As New OffertaEvo()

           ' The Int16 cash offer code becomes the text key, for example 15 becomes "15".
           ' ScriviArticolo uses this same form when it updates ValoreEffetto1.
           Offerta.CodiceOfferta = CodOffertaCassa.ToString
           Offerta.Attivo = True
           Dim CodiceEffettoStr As String
           ' ''Codice Effetto EVO
           ' ''Descrizione
           ' ''CODICI EFFETTO
           ' ''- 1 = Unità scontata quantità - Sconto val. qta
           ' ''- 2 = Sconto val. scon. >qta+1
           ' ''- 3 = Taglio prezzo con scontrino su uscita
           ' ''- 4 = Taglio prezzo con scontrino su uscita da centrale
           ' ''- 5 = Offerta mix - match
           ' ''- 7 = Buono premio valore
           ' ''- 11 = Sconto val. SubTot.
           ' ''- 20 = Cumulo sconto
           ' ''- 21 = Sconto val. su prodotto
           ' ''- 22 = Sconto % scon. proporz.
           ' ''- 23 = Sconto % su secondo articolo
           ' ''- 30 = Taglio prezzo senza scontrino su uscita da centrale
           ' ''- 31 = Taglio prezzo senza scontrino su uscita
           ' ''- 90 = Sconto % su articolo qta
           ' ''- 91 = Prezzo promozionale su articolo qta
           Select Case CodTipoOfferta
               ' A price cut with a single level maps to effect 31. When a second threshold is
               ' present (ValAtt2 not zero), it maps to effect 21 instead.
               Case OffertaDettaglio_Tipo.Pluraliz_TaglioPrezzo
                   If ValAtt2 = 0 Then
                       Offerta.CodiceEffetto = 31
                       Offerta.Descrizione = "Taglio Prezzo"
                   Else
                       Offerta.CodiceEffetto = 21
                       Offerta.Descrizione = "Sconto Val. Art."
                   End If
               ' Value discounts use effect 11 with one level and 21 when a second threshold is
               ' set. Percentage discounts below use 10 and 20. Types not listed keep
               ' CodiceEffetto 0 and an empty description.
               Case OffertaDettaglio_Tipo.SconValN
                   If ValAtt2 = 0 Then
                       Offerta.CodiceEffetto = 11
                   Else
                       Offerta.CodiceEffetto = 21
                   End If
                   Offerta.Descrizione = "Sconto Val. Art."
               Case OffertaDettaglio_Tipo.SconPercN
                   If ValAtt2 = 0 Then
                       Offerta.CodiceEffetto = 10
                   Else
                       Offerta.CodiceEffetto = 20
                   End If
                   Offerta.Descrizione = "Sconto Perc. Art."
               ' Mix-match offers always use effect 5, whatever the thresholds are.
               Case OffertaDettaglio_Tipo.FascePluraliz
                   Offerta.CodiceEffetto = 5
                   Offerta.Descrizione = "Mix-Match"
               Case OffertaDettaglio_Tipo.SconValN_SubTot
                   Offerta.CodiceEffetto = 11
                   Offerta.Descrizione = "Sconto Val. SubTot"
               ' Only the voucher type takes its description from the caller. The other types use
               ' fixed descriptions.
               Case OffertaDettaglio_Tipo.BuonoPremio
                   Offerta.CodiceEffetto = 7
                   Offerta.Descrizione = Descrizione

           End Select

           ' The dates are stored as given. The 1900 placeholders have already been replaced with
           ' the header dates by the DataRow overload.
           Offerta.DataInizio = DataInizio
           Offerta.DataFine = DataFine
           Dim GiorniSett As GiorniSettimana = CodGGAttivazione
           ' Builds eight characters: one bit per weekday from Sunday to Saturday, then a final 1
           ' only for vouchers. For example, a non-voucher active only on Monday and Friday gives
           ' 01000100.
           Offerta.GiorniAllaSettimana = String.Empty
           If (GiorniSett And GiorniSettimana.Domenica) <> GiorniSettimana.nessuno Then
               Offerta.GiorniAllaSettimana &= "1"
           Else
               Offerta.GiorniAllaSettimana &= "0"
           End If
           If (GiorniSett And GiorniSettimana.Lunedi) <> GiorniSettimana.nessuno Then
               Offerta.GiorniAllaSettimana &= "1"
           Else
               Offerta.GiorniAllaSettimana &= "0"
           End If
           If (GiorniSett And GiorniSettimana.Martedi) <> 0 Then
               Offerta.GiorniAllaSettimana &= "1"
           Else
               Offerta.GiorniAllaSettimana &= "0"
           End If
           If (GiorniSett And GiorniSettimana.Mercoledi) <> GiorniSettimana.nessuno Then
               Offerta.GiorniAllaSettimana &= "1"
           Else
               Offerta.GiorniAllaSettimana &= "0"
           End If
           If (GiorniSett And GiorniSettimana.Giovedi) <> GiorniSettimana.nessuno Then
               Offerta.GiorniAllaSettimana &= "1"
           Else
               Offerta.GiorniAllaSettimana &= "0"
           End If
           If (GiorniSett And GiorniSettimana.Venerdi) <> GiorniSettimana.nessuno Then
               Offerta.GiorniAllaSettimana &= "1"
           Else
               Offerta.GiorniAllaSettimana &= "0"
           End If
           If (GiorniSett And GiorniSettimana.Sabato) <> GiorniSettimana.nessuno Then
               Offerta.GiorniAllaSettimana &= "1"
           Else
               Offerta.GiorniAllaSettimana &= "0"
           End If
           If CodTipoOfferta = OffertaDettaglio_Tipo.BuonoPremio Then
               Offerta.GiorniAllaSettimana &= "1"
           Else
               Offerta.GiorniAllaSettimana &= "0"
           End If

           ' ''Valore Massimo (in Euro) non va preso in carico dal DB per la corretta chiave univoca.
           ' ''Valore Massimo (in Euro) non ha effetto sull'algoritmo di scelta offerta. 
           Offerta.ValoreMassimo = 99999999
           ' ''Valore Minimo (in Euro) non va preso in carico dal DB per la corretta chiave univoca.
           ' ''Valore Minimo (in Euro) non ha effetto sull'algoritmo di scelta offerta. 
           Offerta.ValoreMinimo = 0

           ' ''Casualità non gestita in EVO - Resta a zero.
           Offerta.Casualita = 0

           ' ''CodTipoValAtt,  1 = Quantità/Pezzi o Figure, 2 = Valore
           Select Case CodTipoValAtt
               ' Quantity activation fills only the count thresholds, and amount activation fills
               ' only the amount thresholds. With any other activation type both sets stay zero.
               Case OffertaDettaglio_CodTipoValoreAttivazione.QtaTot
                   Offerta.SogliaPluAmt1 = 0
                   Offerta.SogliaPluAmt2 = 0
                   Offerta.SogliaPluAmt3 = 0
                   Offerta.SogliaPluAmt4 = 0
                   Offerta.SogliaPluNum1 = ValAtt
                   Offerta.SogliaPluNum2 = ValAtt2
                   Offerta.SogliaPluNum3 = ValAtt3
                   Offerta.SogliaPluNum4 = ValAtt4
               Case OffertaDettaglio_CodTipoValoreAttivazione.ImpCassa
                   Offerta.SogliaPluAmt1 = ValAtt
                   Offerta.SogliaPluAmt2 = ValAtt2
                   Offerta.SogliaPluAmt3 = ValAtt3
                   Offerta.SogliaPluAmt4 = ValAtt4
                   Offerta.SogliaPluNum1 = 0
                   Offerta.SogliaPluNum2 = 0
                   Offerta.SogliaPluNum3 = 0
                   Offerta.SogliaPluNum4 = 0
           End Select

           ' '' 'Soglia subtotale
           Offerta.SogliaSubTrans = SogliaSubtotale
           ' '' 'Soglia attivazione (in Euro)
           Offerta.SogliaAttivazione = SogliaAtt

           ' ''Valore dato
           ' ''ValoreEffetto1 = Valore Sconto 1
           ' ''ValoreEffetto2 = Valore Sconto 2
           ' ''ValoreEffetto3 = Valore Cumulo Sconto 2
           ' ''ValoreEffetto4 = Valore Cumulo Sconto 3
           If CodTipoOfferta = OffertaDettaglio_Tipo.FascePluraliz Then
               ' Mix-match offers store the activation value minus the reward as the single
               ' effect. For example, ValAtt 3 and ValRicompensa 2 give ValoreEffetto1 = 1.
               Offerta.ValoreEffetto1 = ValAtt - ValRicompensa
               Offerta.ValoreEffetto2 = 0
               Offerta.ValoreEffetto3 = 0
               Offerta.ValoreEffetto4 = 0
           ElseIf CodTipoOfferta = OffertaDettaglio_Tipo.Pluraliz_TaglioPrezzo Then
               ' Price cuts start with all effect values at zero. ScriviArticolo later sets
               ' ValoreEffetto1 from the article's actual price minus the offer price.
               Offerta.ValoreEffetto1 = 0
               Offerta.ValoreEffetto2 = 0
               Offerta.ValoreEffetto3 = 0
               Offerta.ValoreEffetto4 = 0
           Else
               ' Every other type passes its four rewards through unchanged.
               Offerta.ValoreEffetto1 = ValRicompensa
               Offerta.ValoreEffetto2 = ValRicompensa2
               Offerta.ValoreEffetto3 = ValRicompensa3
               Offerta.ValoreEffetto4 = ValRicompensa4
           End If

           ' Only vouchers store the collection code in PluBollCoup, use Cumulo 2 and read
           ' ScattoRitardato from the collection code. All other types use an empty PluBollCoup,
           ' Cumulo 1 and ScattoRitardato 0.
           If CodTipoOfferta = OffertaDettaglio_Tipo.BuonoPremio Then
               Offerta.PluBollCoup = CodRaccoltaFid
           Else
               Offerta.PluBollCoup = String.Empty
           End If

           If CodTipoOfferta = OffertaDettaglio_Tipo.BuonoPremio Then
               Offerta.Cumulo = 2
           Else
               Offerta.Cumulo = 1
           End If
           ' A voucher, or an offer with a non-zero step, can trigger more than once (NumeroVolte
           ' 2). A step of 0 limits it to once (NumeroVolte 1).
           If CodTipoOfferta = OffertaDettaglio_Tipo.BuonoPremio Then
               Offerta.NumeroVolte = 2
           ElseIf ValAttStep = 0 Then
               Offerta.NumeroVolte = 1
           Else
               Offerta.NumeroVolte = 2
           End If
           ' The card category code becomes the offer level. An empty code gives 0, and a
           ' non-numeric code makes Int16.Parse throw.
           CodiceEffettoStr = CodCategoriaTessFid
           If String.IsNullOrEmpty(CodiceEffettoStr) Then
               Offerta.LivelloOfferta = 0
           Else
               Offerta.LivelloOfferta = Int16.Parse(CodiceEffettoStr)
           End If
           If CodTipoOfferta = OffertaDettaglio_Tipo.BuonoPremio Then
               ' For vouchers the collection code must parse as Int16; an empty or non-numeric
               ' code throws here.
               Offerta.ScattoRitardato = Int16.Parse(CodRaccoltaFid)
           Else
               Offerta.ScattoRitardato = 0
           End If

           ' A save failure also propagates from this method, because SaveOffertaEVO does not
           ' catch.
           SaveOffertaEVO(Offerta)

           Return ret

       End Function

       ''' <summary>
       ''' Resolves an offer detail row against its header and writes it, or deletes it when the
       ''' detail is cancelled. Values that apply to the whole offer, such as the collection, the
       ''' card category and the active days, come from the header. Values for the single level come
       ''' from the detail.
       ''' </summary>
       Private Function ScriviOfferta(ByVal drTestataOfferta As DataRow, ByVal drDettaglioOfferta As DataRow) As Boolean
           Dim ret As Boolean

           Dim CodStato, CodTipoOfferta As Int16

           CodStato = CType(drDettaglioOfferta("CodStato"), Int16)
           CodTipoOfferta = CType(drDettaglioOfferta.Item("CodTipo"), Int16)

           ' A cancelled detail is deleted by its cash offer code, and the result of DelOffertaEVO
           ' is returned.
           If CodStato = OffertaDettaglio_CodStato.Cancellato Then
               ret = DelOffertaEVO(drDettaglioOfferta.Item("CodOffertaCassa").ToString())
           Else
               ' ''Ricavo i dati dal dettaglio
               Dim DataInizio As Date = CType(drDettaglioOfferta("DataInizio"), Date)
               ' 1 January 1900 marks a missing date in the detail, so the header date is used
               ' instead. The end date below works the same way.
               If DataInizio = #1/1/1900# Then
                   'Se l derivata in data inizio è nothing prendo quella dell'offerta
                   DataInizio = CType(drTestataOfferta("DataInizio"), Date)
               End If
               Dim DataFine As Date = CType(drDettaglioOfferta("DataFine"), Date)
               If DataFine = #1/1/1900# Then
                   'Se l derivata in data fine è nothing prendo quella dell'offerta
                   DataFine = CType(drTestataOfferta("DataFine"), Date)
               End If

               'Ricavo i dati dalla testata
               Return ScriviOfferta(CType(drDettaglioOfferta.Item("CodOffertaCassa"), Int16), drTestataOfferta("CodRaccoltaFid").ToString.Trim, drTestataOfferta("CodCategoriaTessFid").ToString.Trim,
                                    CType(drDettaglioOfferta.Item("CodTipo"), OffertaDettaglio_Tipo), CType(drTestataOfferta("CodGGAttivazione"), GiorniSettimana), CType(drDettaglioOfferta("CodTipoValAtt"), OffertaDettaglio_CodTipoValoreAttivazione), drDettaglioOfferta("Descrizione").ToString.Trim,
                                    DataInizio, DataFine, CType(drDettaglioOfferta("ValAttStep"), Double), CType(drDettaglioOfferta("ValAtt"), Double), CType(drDettaglioOfferta("ValRicompensa"), Double),
                                    CType(drDettaglioOfferta("ValAtt2"), Double), CType(drDettaglioOfferta("ValRicompensa2"), Double), CType(drDettaglioOfferta("ValAtt3"), Double), CType(drDettaglioOfferta("ValRicompensa3"), Double), CType(drDettaglioOfferta("ValAtt4"), Double), CType(drDettaglioOfferta("ValRicompensa4"), Double),
                                    CType(drDettaglioOfferta("SogliaSubtotale"), Decimal), CType(drDettaglioOfferta("SogliaAtt"), Decimal))
           End If

           ' Reached only from the delete branch, because the write branch returns directly.
           Return ret
       End Function

       ''' <summary>
       ''' Applies one offer detail to the database for this store and then marks the detail as
       ''' Variato, whether or not the store matched. Each article written with the offer's values
       ''' is added to IDArtVariazioni. The array is passed ByRef, so the enlarged array returned by
       ''' ReDim Preserve reaches the caller.
       ''' </summary>
       Private Sub ApplicaOffertaDettaglio(ByRef TestataOff As DataRow, ByRef DettaglioOfferta As DataRow, ByRef IDArtVariazioni As Integer())
           Dim CodStato As Int16
           Dim CodTipoOfferta As Int16
           Dim CodTipoEntitaAnag As Int16
           Dim CodStatoDettOff As Int16

           Dim IDClusterPrezzi As Integer = CInt(TestataOff("IDClusterPrezzi"))
           ' IDPVAttivazione is a pipe-separated list of store IDs. For example, "3|7|12" splits
           ' into "3", "7" and "12", and store 7 matches. The match is on exact text, so an entry
           ' with spaces around it does not match.
           Dim IDPV As String() = TestataOff("IDPVAttivazione").ToString.Split(New Char() {"|"c})

           ' The offer applies only when its price cluster matches this store's cluster and this
           ' store's ID appears in the activation list.
           If IDClusterPrezzi = Me.PuntoVendita.IDClusterPrezzi Then

               If Array.IndexOf(IDPV, Me.PuntoVendita.ID.ToString()) <> -1 Then

                   'Leggo lo stato dell'offerta
                   CodStato = CType(TestataOff("CodStato"), Int16)

                   'Applico l'offerta a tutti i PuntiVendita eccetto nel caso di eliminazione,
                   'nella quale facciamo il tentativo di eliminazione (tanto se non esiste nessun errore).
                   Select Case CodStato
                       ' New or forced offers are written. A cancelled header deletes the detail's
                       ' offer, and a delete of an offer that is not present causes no error.
                       Case OffertaTestata_Stato.DatiCaricati, OffertaTestata_Stato.AggForzata
                           ScriviOfferta(TestataOff, DettaglioOfferta)

                       Case OffertaTestata_Stato.Cancellata
                           DelOffertaEVO(DettaglioOfferta.Item("CodOffertaCassa").ToString)
                   End Select

                   'Leggo il tipo dell'offerta
                   CodTipoOfferta = CType(DettaglioOfferta("CodTipo"), Int16)
                   'Leggo il tipo di entità
                   CodTipoEntitaAnag = CType(DettaglioOfferta("CodTipoEntitaAnag"), Int16)
                   CodStatoDettOff = CType(DettaglioOfferta("CodStato"), Int16)

                   ' Only details aimed at articles, product lines or departments reach the
                   ' articles. For each of these, every related article is rewritten for each of
                   ' its cash codes.
                   Select Case CodTipoEntitaAnag
                       Case Enumerati.OffertaDettaglio_CodTipoEntitaAnag.Articoli, _
                            Enumerati.OffertaDettaglio_CodTipoEntitaAnag.LineeMerceologiche, _
                            Enumerati.OffertaDettaglio_CodTipoEntitaAnag.Reparti

                           Dim ChildRowsA As DataRow() = DettaglioOfferta.GetChildRows("TableRelName_DettaglioOff_Articoli")
                           For Each childRow As DataRow In ChildRowsA

                               Dim ChildRowsCC As DataRow() = childRow.GetChildRows("Articoli_CodiciCassa")
                               For Each ChildRowsC As DataRow In ChildRowsCC

                                   ' Tare codes are skipped here. Their offers come from the
                                   ' negative-price branch in ScriviArticolo.
                                   If CType(ChildRowsC("CodTipo"), Int16) <> ArtCodiceCassa_Tipo.CodiceTareDiPeso Then

                                       'Scrittura Articolo
                                       If CodStato = Enumerati.OffertaTestata_Stato.Cancellata OrElse CodStatoDettOff = Enumerati.OffertaDettaglio_CodStato.Cancellato Then
                                           ' When the offer or the detail is cancelled, the
                                           ' article is rewritten with no offer values, which puts
                                           ' back its normal price and links.
                                           Me.ScriviArticolo(childRow, ChildRowsC)
                                       Else
                                           Select Case CodTipoOfferta

                                               Case Enumerati.OffertaDettaglio_Tipo.Pluraliz_TaglioPrezzo
                                                   ' For price cuts, ValRicompensa is passed as the
                                                   ' offer price. ScriviArticolo turns it into the
                                                   ' LegacyPromo cut amount for single-piece items.
                                                   Me.ScriviArticolo(childRow, ChildRowsC, CDec(DettaglioOfferta("ValRicompensa")), CType(DettaglioOfferta("CodOffertaCassa"), Int16), CDec(DettaglioOfferta("ValRicompensa2")), CDec(DettaglioOfferta("ValRicompensa3")), CDec(DettaglioOfferta("ValRicompensa4")))

                                               Case Enumerati.OffertaDettaglio_Tipo.SconPercN, Enumerati.OffertaDettaglio_Tipo.FascePluraliz, Enumerati.OffertaDettaglio_Tipo.SconValN
                                                   ' Percentage, mix-match and value offers pass the
                                                   ' detail's PrezzoVend as the offer price, and
                                                   ' GetPrzVend takes it into account.
                                                   Me.ScriviArticolo(childRow, ChildRowsC, CDec(DettaglioOfferta("PrezzoVend")))

                                               Case Else
                                                   Me.ScriviArticolo(childRow, ChildRowsC)
                                           End Select
                                       End If

                                       ' Each article is recorded only once. ApplicaVarArt uses
                                       ' this list to skip articles that an offer has already
                                       ' rewritten.
                                       If Array.IndexOf(IDArtVariazioni, CInt(childRow("IDArt"))) = -1 Then
                                           ReDim Preserve IDArtVariazioni(IDArtVariazioni.GetUpperBound(0) + 1)
                                           IDArtVariazioni(IDArtVariazioni.GetUpperBound(0)) = CInt(childRow("IDArt"))
                                       End If

                                   End If

                               Next
                           Next

                   End Select
               End If
           End If

           'Setto lo stato delle derivate
           DettaglioOfferta("CodStato") = OffertaDettaglio_CodStato.Variato.ToString("D")

       End Sub

#End Region

#Region " Metodi Public "

       ''' <summary>
       ''' Applies pending offers and then pending article changes in two transactions on one
       ''' connection, and then deletes articles that have no cash codes. Any exception triggers a
       ''' rollback, whose own failure is ignored, and is then rethrown. The Finally block always
       ''' closes the connection.
       ''' </summary>
       Public Overrides Sub ApplicaVarArt()
           Dim CodStatoArt As Int16
           Dim ForceAggAssArt As Boolean
           Dim AllSelected As Boolean
           Dim AppliedSuccess As Boolean

           _SqlLiteDBConn = _SQLiteDB.OpenDBConn(_strSqlLiteDBFullFileName)
           Try

           ' The states are formatted with D, which gives their numbers, so the filter reads
           ' CodStato IN (n1, n2, n3) over the offer headers.
           Dim arrList As String() = {OffertaTestata_Stato.DatiCaricati.ToString("D"), OffertaTestata_Stato.AggForzata.ToString("D"), OffertaTestata_Stato.Cancellata.ToString("D")}
           Dim sort As String = "CodStato" & " IN (" & String.Join(", ", arrList) & ")"
           Dim IDArtVariazioni() As Integer = {}

           'Scrivo lo storico delle offerte
           Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File, "Inizio scrittura flusso offerte.")

           ' An explicit SQLite transaction makes all offer writes one commit. end is SQLite's
           ' synonym for COMMIT.
           _SQLiteDB.ExecuteNonQuery("begin", _SqlLiteDBConn)

           Dim drOffertaTestata As DataRow
           Dim drDettaglioOfferta As DataRow
           ' Select returns an array of rows, so setting CodStato inside the loop does not change
           ' which headers are visited.
           For Each drOffertaTestata In _dsOfferte.Tables("OffertaTestata").Select(sort)
               Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File, "Inizio scrittura Offerte ID " & drOffertaTestata("IDOffertaTestata").ToString)
               For Each drDettaglioOfferta In drOffertaTestata.GetChildRows("TestateOff_DettaglioOff")
                   Me.ApplicaOffertaDettaglio(drOffertaTestata, drDettaglioOfferta, IDArtVariazioni)
               Next

               'Aggiornamento stato
               CodStatoArt = CType(drOffertaTestata("CodStato"), Int16)
               ' Processed headers move from new or forced to Variato, and from Cancellata to
               ' Cancellato, so that the same header is not selected on a later run.
               Select Case CodStatoArt
                   Case OffertaTestata_Stato.DatiCaricati, OffertaTestata_Stato.AggForzata
                       drOffertaTestata("CodStato") = OffertaTestata_Stato.Variato.ToString("D")
                   Case OffertaTestata_Stato.Cancellata
                       drOffertaTestata("CodStato") = OffertaTestata_Stato.Cancellato.ToString("D")
                   Case Else
                       'Nessun altra operazione.
               End Select
               Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File, "Fine scrittura Offerte ID " & (drOffertaTestata("IDOffertaTestata").ToString))

           Next

           ' Commits the offers before the article pass starts, so a failure later in the article
           ' pass rolls back only article writes.
           _SQLiteDB.ExecuteNonQuery("end", _SqlLiteDBConn)

           Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File, "Fine scrittura flusso offerte.")

           _SQLiteDB.ExecuteNonQuery("begin", _SqlLiteDBConn)

           For Each drArticolo As DataRow In _dsVarArt.Tables("Articolo").Rows
               ' True when an offer pass has already rewritten this article. Its cash codes are
               ' then skipped, so its offer price is not replaced by the plain price.
               ForceAggAssArt = Array.IndexOf(IDArtVariazioni, CType(drArticolo("IDArt"), Integer)) <> -1
               AllSelected = CBool(drArticolo("Selection"))
               ' Articles not yet in the list are added to it. A second row with the same IDArt is
               ' then treated as already handled.
               If Not ForceAggAssArt Then
                   ReDim Preserve IDArtVariazioni(IDArtVariazioni.GetUpperBound(0) + 1)
                   IDArtVariazioni(IDArtVariazioni.GetUpperBound(0)) = CType(drArticolo("IDArt"), Integer)
               End If

               For Each ChildRowsC As DataRow In drArticolo.GetChildRows("Articoli_CodiciCassa")
                   ' Only selected articles are written. A cash code is marked Variato only when
                   ' its write succeeded, so a failed code stays pending for a later run.
                   If AllSelected AndAlso Not ForceAggAssArt Then
                       AppliedSuccess = Me.ScriviArticolo(drArticolo, ChildRowsC)
                       If AppliedSuccess Then
                           ChildRowsC("CodStato") = ArtCodiceCassa_Stato.Variato.ToString("D")
                       End If
                   End If
               Next

               ' The article is marked Variato when it is selected, even if one of its codes
               ' failed or was skipped because an offer had already written it.
               If AllSelected Then
                   drArticolo("CodStato") = Articolo_CodStato.Variato.ToString("D")
               End If
           Next

           ' Commits the article pass. The cleanup that follows runs outside any explicit
           ' transaction, after both commits.
           _SQLiteDB.ExecuteNonQuery("end", _SqlLiteDBConn)

           'Rimuovo articoli senza collegamento a codice cassa
           EliminaArtEVOSenzaCodiciCassa()

           Catch
               ' The rollback can itself fail, for example when no transaction is open after a
               ' commit, so its error is ignored and the original exception is rethrown.
               Try
                   _SQLiteDB.ExecuteNonQuery("rollback", _SqlLiteDBConn)
               Catch
               End Try
               Throw
           Finally
           ' Runs on success and on failure, so the shared field is always cleared before the next
           ' public call.
           _SqlLiteDBConn.Close()
           _SqlLiteDBConn.Dispose()
           _SqlLiteDBConn = Nothing
           End Try
       End Sub

       ''' <summary>
       ''' Upserts every department in one transaction. SaveRepartoEVO catches its own errors, so a
       ''' bad row is logged and does not stop the others. There is no outer Try, so an open or
       ''' begin failure leaves the connection field as it is.
       ''' </summary>
       Public Overrides Sub ApplicaRepartiCassa(ByVal RepartiCassa As DataTable)
           Log.WriteLog(Log.LevelType.Status, Log.LoggerType.File, "Inizio scrittura reparti cassa su DB System (SQLite).")

           _SqlLiteDBConn = _SQLiteDB.OpenDBConn(_strSqlLiteDBFullFileName)

           _SQLiteDB.ExecuteNonQuery("begin", _SqlLiteDBConn)

           For Each Reparto As DataRow In RepartiCassa.Rows
               Dim RepartoEVO As RepartoEVO

               ' Codes are trimmed and zero-padded to four characters, for example "7" becomes
               ' "0007", to match the department codes that ScriviArticolo writes on articles.
               RepartoEVO.Codice = Reparto("Codice").ToString.Trim.PadLeft(4, "0"c)
               RepartoEVO.Descrizione = Reparto("Descrizione").ToString

               SaveRepartoEVO(RepartoEVO)
           Next

           _SQLiteDB.ExecuteNonQuery("end", _SqlLiteDBConn)

           ' The connection is released so that the next public method can open its own.
           _SqlLiteDBConn.Close()
           _SqlLiteDBConn.Dispose()
           _SqlLiteDBConn = Nothing

           Log.WriteLog(Log.LevelType.Status, Log.LoggerType.File, "Fine scrittura reparti cassa su DB System (SQLite).")
       End Sub

       ''' <summary>
       ''' Writes fidelity categories, collections and cards in three transactions, each committed
       ''' separately. If a later phase fails, the earlier phases stay committed. The catch logs the
       ''' error, rolls back the open phase, closes the connection and does not rethrow, so the
       ''' final status line is written in both cases.
       ''' </summary>
       Public Overrides Sub ApplicaInfoFidelity(ByVal InfoFidelity As DataSet)
           Log.WriteLog(Log.LevelType.Status, Log.LoggerType.File, "Inizio scrittura informazioni Fidelity su DB System (SQLite).")

           Dim ClusterFidelity As ClusterFidelityEVO
           Dim PromoEVO As PromoEVO
           Dim ClienteEVO As ClienteEVO
           Dim TesseraFidelityEVO As TesseraFidelityEVO
           Try
               _SqlLiteDBConn = _SQLiteDB.OpenDBConn(_strSqlLiteDBFullFileName)
               'CLUSTER FIDELITY
               Log.WriteLog(Log.LevelType.Status, Log.LoggerType.File, "Categorie Fidelity.")

               ' Categories are saved first, so the cluster links written for cards later point to
               ' categories that are already present.
               _SQLiteDB.ExecuteNonQuery("begin", _SqlLiteDBConn)
               For Each rowClusterFidelity As DataRow In InfoFidelity.Tables("CategoriaTessereFidelity").Rows
                   ClusterFidelity.ClusterFidelity = CType(rowClusterFidelity("Codice"), Integer)
                   ClusterFidelity.Descrizione = rowClusterFidelity("Descrizione").ToString

                   SaveClusterFidelityEVO(ClusterFidelity)
               Next
               _SQLiteDB.ExecuteNonQuery("end", _SqlLiteDBConn)
               Log.WriteLog(Log.LevelType.Status, Log.LoggerType.File, "Raccolte Fidelity.")

               ' Collections are committed before the cards. Article links to collections, written
               ' by ScriviArticolo, are checked against this table.
               _SQLiteDB.ExecuteNonQuery("begin", _SqlLiteDBConn)
               For Each rowRaccoltaFidelity As DataRow In InfoFidelity.Tables("RaccoltaFidelity").Rows
                   PromoEVO.CodicePromo = rowRaccoltaFidelity("Codice").ToString
                   PromoEVO.Descrizione = rowRaccoltaFidelity("Descrizione").ToString
                   PromoEVO.DataInizio = CType(rowRaccoltaFidelity("DataInizio"), Date)
                   PromoEVO.DataFine = CType(rowRaccoltaFidelity("DataFine"), Date)
                   PromoEVO.DataFineRitiro = CType(rowRaccoltaFidelity("DataFineRitiroPremi"), Date)

                   SavePromoEVO(PromoEVO)
               Next
               _SQLiteDB.ExecuteNonQuery("end", _SqlLiteDBConn)


               'TESSERE FIDELITY
               Log.WriteLog(Log.LevelType.Status, Log.LoggerType.File, "Tessere e Saldi Fidelity.")
               ' One transaction covers every card with its customer, card row, cluster link and
               ' the balance call.
               _SQLiteDB.ExecuteNonQuery("begin", _SqlLiteDBConn)

               Dim Nome, Cognome As String
               For Each rowTessereFidelity As DataRow In InfoFidelity.Tables("TesseraFidelity").Rows
                   ClienteEVO.Codice = rowTessereFidelity("Codice").ToString
                   Nome = rowTessereFidelity("Nome").ToString
                   Cognome = rowTessereFidelity("Cognome").ToString

                   ' The placeholder name CLIENTE FIDELITY is kept when it is matched in any
                   ' letter case. An empty first or last name falls back to that placeholder, and
                   ' other names are shortened, so Nome ABC with Cognome XYZ becomes ABC X.
                   If Nome.ToUpper.Trim.Equals("CLIENTE") AndAlso Cognome.ToUpper.Trim.Equals("FIDELITY") Then
                       ClienteEVO.CognomeRagSoc = Nome & Space(1) & Cognome
                   Else
                       If String.IsNullOrEmpty(Nome) OrElse String.IsNullOrEmpty(Cognome) Then
                           ClienteEVO.CognomeRagSoc = "CLIENTE FIDELITY"
                       Else
                           ' Cognome is known to be non-empty here, so Substring(0, 1) cannot
                           ' fail.
                           ClienteEVO.CognomeRagSoc = Nome & Space(1) & Cognome.Substring(0, 1) & "."
                       End If
                   End If
                   ' Every unused text field is set to String.Empty, because SaveClienteEVO calls
                   ' Replace on each one and would fail on Nothing.
                   ClienteEVO.Attivo = True
                   ClienteEVO.Nome = String.Empty
                   ClienteEVO.Indirizzo = String.Empty
                   ClienteEVO.NumeroCivico = String.Empty
                   ClienteEVO.CAP = String.Empty
                   ClienteEVO.Localita = String.Empty
                   ClienteEVO.Provincia = String.Empty
                   ClienteEVO.PartitaIVA = String.Empty
                   ClienteEVO.CodiceFiscale = String.Empty
                   ClienteEVO.NumContoCorrente = String.Empty
                   ClienteEVO.NegozioPerRitiro = String.Empty
                   ClienteEVO.Alias = String.Empty

                   ' The customer is saved before the card, which reuses its code and shortened
                   ' name.
                   SaveClienteEVO(ClienteEVO)
                   TesseraFidelityEVO.CodiceTessera = ClienteEVO.Codice
                   TesseraFidelityEVO.CodiceCliente = ClienteEVO.Codice
                   TesseraFidelityEVO.DataScadenza = CType(rowTessereFidelity("DataScadenza"), Date)
                   TesseraFidelityEVO.CognomeRagSoc = ClienteEVO.CognomeRagSoc
                   TesseraFidelityEVO.Nome = ClienteEVO.Nome
                   ' Only state 1 marks a card as active; every other state saves it as inactive.
                   If CType(rowTessereFidelity("CodStato"), Int16) = 1 Then
                       TesseraFidelityEVO.Attivo = True
                   Else
                       TesseraFidelityEVO.Attivo = False
                   End If

                   SaveTesseraFidelityEVO(TesseraFidelityEVO)

                   ' Existing cluster links are deleted before one new link is inserted, so a
                   ' changed category replaces the old one instead of adding to it.
                   _SQLiteDB.ExecuteNonQuery(String.Format("DELETE FROM LinkClientiCluster WHERE CodiceCliente = '{0}'", SqlStr(ClienteEVO.Codice)), _SqlLiteDBConn)
                   SaveLinkClienteClusterEVO(ClienteEVO.Codice, CType(rowTessereFidelity("CodCatTessFid"), Integer))

                   'Salvo gli accumulatori
                   Dim arrSaldiTessera As DataRow() = rowTessereFidelity.GetChildRows("TessereFid_SaldoAccumulatoreFid")

                   ' Balances go through DllInsertPunti and not through the SQLite connection, so
                   ' a rollback of this transaction does not undo them.
                   ScriviSaldiTesseraFidelity(TesseraFidelityEVO.CodiceTessera, arrSaldiTessera)

               Next
               _SQLiteDB.ExecuteNonQuery("end", _SqlLiteDBConn)

               _SqlLiteDBConn.Close()
               _SqlLiteDBConn.Dispose()
               _SqlLiteDBConn = Nothing
           Catch ex As Exception
               ' The error is logged to the file and to the event log and is not rethrown, so the
               ' caller sees a normal return.
               Log.WriteLog(Log.LevelType.Error, Log.LoggerType.File, ex.Message)
               Log.WriteLog(Log.LevelType.Error, Log.LoggerType.Event, , ex)
               If _SqlLiteDBConn IsNot Nothing Then
                   Try
                       ' The rollback runs only when a connection was opened. Its own failure is
                       ' ignored, so the close and dispose below still run.
                       _SQLiteDB.ExecuteNonQuery("rollback", _SqlLiteDBConn)
                   Catch
                   End Try
                   _SqlLiteDBConn.Close()
                   _SqlLiteDBConn.Dispose()
                   _SqlLiteDBConn = Nothing
               End If
           End Try
           ' Written after both a normal end and a handled error.
           Log.WriteLog(Log.LevelType.Status, Log.LoggerType.File, "Fine scrittura informazioni Fidelity su DB System (SQLite).")
       End Sub

       ''' <summary>
       ''' These overrides have empty bodies, so VAT rates, invoice customers and HoReCa data sent
       ''' to this target are not written.
       ''' </summary>
       Public Overrides Sub ApplicaAliquoteIVA(AliquoteIVA As DataTable)
       End Sub

       Public Overrides Sub ApplicaClientiFatt(ClientiFatturazione As DataTable)
       End Sub

       Public Overrides Sub ApplicaHoReCaCentriPreparazione(HoReCaCentriPreparazione As DataTable)
       End Sub

       Public Overrides Sub ApplicaHoReCaReparti(HoReCaReparti As DataTable)
       End Sub
#End Region

#Region " Nuovo e Distruttore "
       ''' <summary>
       ''' Creates the database helper and fixes the database file path. No connection is opened
       ''' until a public Applica* method runs.
       ''' </summary>
       Public Sub New()
           MyBase.New()
           _SQLiteDB = New SQLite.SQLiteDB()

           ' The path is fixed here and the field is ReadOnly, so only this constructor can change
           ' it.
           _strSqlLiteDBFullFileName = "c:\SysPc\DbCasse\evoPosDb.db"
       End Sub
#End Region

   End Class
   
