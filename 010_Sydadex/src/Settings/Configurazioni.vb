Imports System.Globalization
Imports Sydadex.Anag
Imports Sydadex.DB.SqlServer

Namespace Settings

    ''' <summary>Chiavi della sezione TipoConf.DefaultValues.</summary>
    Public Enum DBC_DefaultValues
        DirContabile = 1
        ProgressivoInvioCorrispettivi = 2
    End Enum

    ' Keys of TipoConf.PathFatturaPA, the PathConf keys that FatturaPA_Import reads (59 and 61).
    Public Enum FatturaPAConfig
        Archivio = 59
    End Enum

    Public Enum PVConfig
        PathFatture = 61
    End Enum

    ''' <summary>
    ''' Valori di configurazione della tabella Configurazioni, uno per sezione (TipoConf) e chiave (Cod),
    ''' in testo (Valore) o binari (ValoreBin).
    ''' </summary>
    Public Class Configurazioni
        Inherits AnagBase

        ' Generale, gen_generali, Path and PathConf: one section (the general settings), all read for key 28,
        ' the TP exchange folder (Generale.GEN_TPV_Path); PathFatturaPA is PathConf's keys 59 and 61 (FatturaPAConfig, PVConfig).
        Public Enum TipoConf As Short
            Generale = 1
            gen_generali = 1
            Path = 1
            PathConf = 1
            PathFatturaPA = 1
            DefaultValues = 2
            FatturaElettronica = 3
            generale_apriVenditaSottoScontrino = 4
            ImportAnagTabacchi = 5
            ImportDatacollect = 6
            NumProgressivoPV = 7
        End Enum

        Public Enum Generale
            GEN_TPV_Path = 28
            GEN_cntbl_DocFinanziario_Gestione = 54
            GEN_PuntiVend_IDClienteFatt = 55
        End Enum

        Public Enum GeneraleAB
            apri_vend_sotto_scon_IVA_pers_elem = 1
        End Enum

        Public Enum TipoDato
            Fatt_PA_IdPaese = 1
            Fatt_PA_TS_IdCodice = 2
            Fatt_PA_TS_CodiceFiscale = 3
            Fatt_PA_TS_Denominazione = 4
            Fatt_PA_ValidazioneXMLSchema = 5
            Fatt_PA_ProgressivoInvio = 6
            Fatt_PA_PathTrasmissioni = 7
            Fatt_PA_PathBackupEsportaz = 8
            Esp_PathCommercialista = 9
        End Enum

        Public Enum Conf_ImportDatacollect
            PathFileBatEsportaDC = 1
            TimeOutSecondiComandoEstraiDC = 2
            DirectoryWorkComandoEstraiDC = 3
            DirectoryDatacollectRealTime = 4
            DirectoryWorkPath = 5
            IDNFArray = 6
            ImportaScontriniNF = 7
        End Enum

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "Configurazioni", "Configurazioni", {"TipoConf", "Cod"})
        End Sub

        Private Function GetVal(Tipo As TipoConf, Cod As Integer, Optional Field As String = "Valore") As Object
            Dim Value = _MSSqlServer.ExecuteScalar($"SELECT {Field} FROM Configurazioni WHERE TipoConf = @TipoConf AND Cod = @Cod", _DBConn, {"@TipoConf", "@Cod"}, {CShort(Tipo), Cod})
            Return If(IsDBNull(Value), Nothing, Value)
        End Function

        ''' <summary>Valore in testo; "" se manca.</summary>
        Public Function GetValString(Tipo As TipoConf, Cod As Integer) As String
            Return If(CStr(GetVal(Tipo, Cod)), "")
        End Function

        ''' <summary>Elementi del valore separati da "|".</summary>
        Public Function GetValArrayString(Tipo As TipoConf, Cod As Integer) As String()
            Return GetValString(Tipo, Cod).Split("|"c)
        End Function

        ''' <summary>"1" o "true" = True; Default se manca.</summary>
        Public Function GetValBoolean(Tipo As TipoConf, Cod As Integer, DefaultValue As Boolean) As Boolean
            Dim Value = GetValString(Tipo, Cod).Trim
            If Value = "" Then Return DefaultValue
            Return Value = "1" OrElse Value.Equals("true", StringComparison.OrdinalIgnoreCase)
        End Function

        Public Function GetValInt16(Tipo As TipoConf, Cod As Integer) As Short
            Return CShort(GetValInt64(Tipo, Cod))
        End Function

        Public Function GetValInt32(Tipo As TipoConf, Cod As Integer) As Integer
            Return CInt(GetValInt64(Tipo, Cod))
        End Function

        ''' <summary>Valore numerico; 0 se manca.</summary>
        Public Function GetValInt64(Tipo As TipoConf, Cod As Integer) As Long
            Dim Value = GetValString(Tipo, Cod).Trim
            Return If(Value = "", 0, Long.Parse(Value, CultureInfo.InvariantCulture))
        End Function

        ''' <summary>Valore decimale (separatore "."), arrotondato a Decimali cifre.</summary>
        Public Function GetValDecimal(Tipo As TipoConf, Cod As Integer, Decimali As Integer) As Decimal
            Dim Value = GetValString(Tipo, Cod).Trim
            Return If(Value = "", 0D, Math.Round(Decimal.Parse(Value, CultureInfo.InvariantCulture), Decimali))
        End Function

        ''' <summary>Data scritta come numero yyyyMMdd (UpdNum); 1/1/1900 se manca.</summary>
        Public Function GetValDate(Tipo As TipoConf, Cod As Integer) As Date
            Dim Value = GetValString(Tipo, Cod).Trim
            If Value = "" Then Return #1/1/1900#
            Return Date.ParseExact(Value, "yyyyMMdd", CultureInfo.InvariantCulture)
        End Function

        Public Function GetValBinary(Tipo As TipoConf, Cod As Integer) As Byte()
            Return CType(GetVal(Tipo, Cod, "ValoreBin"), Byte())
        End Function

        ''' <summary>Scrive un valore numerico (contatori, date yyyyMMdd), creando la chiave se manca.</summary>
        Public Sub UpdNum(Tipo As TipoConf, Cod As Integer, Value As Long)
            _MSSqlServer.ExecuteScalar("UPDATE Configurazioni SET Valore = @Valore WHERE TipoConf = @TipoConf AND Cod = @Cod; " &
                                       "IF @@ROWCOUNT = 0 INSERT INTO Configurazioni (TipoConf, Cod, Valore) VALUES (@TipoConf, @Cod, @Valore)",
                                       _DBConn, {"@TipoConf", "@Cod", "@Valore"}, {CShort(Tipo), Cod, Value.ToString(CultureInfo.InvariantCulture)})
        End Sub

    End Class

End Namespace
