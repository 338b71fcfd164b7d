Imports Sydadex.DB.SqlServer

Namespace Anag

    ''' <summary>Profili di importazione da Excel (tabella ImpExcelTestata: file, foglio, righe e valori predefiniti; AliquotaIVA -1 = nessuna).</summary>
    Public Class ImpExcelTestate
        Inherits AnagTabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            ' Table ImpExcelTestata with key IDImpExcelTestata. This class only reads profiles.
            MyBase.New(DBParams, "ImpExcelTestata", "IDImpExcelTestata")
        End Sub

        Public Structure ImpExcelTestata
            ''' <summary>
            ''' OffSetRighe starts at 0, and AliquotaIVA is a Decimal whose default is -1. CodTipo
            ''' uses TipoAnag, whose first member is 1, so a structure not passed through SetDefault
            ''' holds CodTipo 0, which matches no member.
            ''' </summary>
            Dim ID, IDClusterPrezzi, OffSetRighe As Integer, CodTipo As ImpExcelAnagInfo.TipoAnag, AliquotaIVA As Decimal
            ''' <summary>
            ''' Supplier, cash department, category, class and purchase unit are held as codes, not
            ''' IDs. FullFileName and NomeFoglio identify the file and sheet to read.
            ''' </summary>
            Dim FullFileName, NomeFoglio, CodForn, CodRepCassa, CodCategoria, CodClasse, SiglaUMAcq As String
            ''' <summary>
            ''' All the import options are Booleans that SetDefault turns off.
            ''' </summary>
            Dim UsaPrimoFoglio, RigaTestata, SelFile, ChiediDateValidita, AzzeraOrdinabilita, UsaDescrArtForn, UsaUnitaMisuraConf, UsaUnitaMisuraAcq, UsaAlberoMerceologico, SpostaCodiciCassa, SpostaCodiciArtForn, ImportaDescArtForn, UsaPrezzoVendConsigliato As Boolean

            Public Sub SetDefault()
                ' CodTipo is set explicitly to Articolo (1) because the zeroed value 0 is not a
                ' TipoAnag member.
                ID = -1 : IDClusterPrezzi = -1 : OffSetRighe = 0 : CodTipo = ImpExcelAnagInfo.TipoAnag.Articolo : AliquotaIVA = -1
                FullFileName = "" : NomeFoglio = "" : CodForn = "" : CodRepCassa = "" : CodCategoria = "" : CodClasse = "" : SiglaUMAcq = ""
                UsaPrimoFoglio = False : RigaTestata = False : SelFile = False : ChiediDateValidita = False : AzzeraOrdinabilita = False : UsaDescrArtForn = False : UsaUnitaMisuraConf = False : UsaUnitaMisuraAcq = False : UsaAlberoMerceologico = False : SpostaCodiciCassa = False : SpostaCodiciArtForn = False : ImportaDescArtForn = False : UsaPrezzoVendConsigliato = False
            End Sub
        End Structure

        Public Function GetItem(ID As Integer) As ImpExcelTestata
            GetItem.SetDefault()
            ' SetDefault first, so a profile that Read leaves partly filled keeps these defaults.
            Return Read(GetItem, ID)
        End Function

    End Class

End Namespace
