Imports Sydadex.DB.SqlServer

Namespace Anag.Articoli

    ''' <summary>
    ''' Prezzi di vendita degli articoli per cluster prezzi, uno per coppia (IDArt, IDClusterPrezzi):
    ''' tabella Articolo_PrezzoVendCluster, chiave IDArtPrezzoVendCluster. AliquotaIVA è quella
    ''' dell'articolo (dalla vista); il campo StatoAssortimento è la colonna CodStatoAssortimento.
    ''' </summary>
    Public Class ArtPrezziVendCluster
        Inherits ArtBase(Of ArtPrezzoVendCluster, Long)

        ''' <summary>Esito del prezzo consigliato; ogni flusso usa i suoi nomi.</summary>
        Public Enum PrezzoVendConsigliatoCodApplicazione As Short
            Nessuna = 0
            ' Prezzo consigliato applicato al prezzo di vendita (ImportFlussiCeDi.GALROTEC/.OBLEREXCentroSudNew/.Renvivo/.DradeNor/.EvbeRexArticoli/.EvbeRexTPListini/.Pelravio)
            Applicato = 1
            Ceduta = 1
            ApplicatoAutomaticamenteAiPV = 1
            ImportaFlussi = 1
            DefinizioneArticolo = 1
            Forzato = 1
            CaricoDocumento = 1
            ' Prezzo consigliato solo registrato, prezzo di vendita invariato (stessi file, ramo Else)
            NonApplicato = 2
            DaApplicare = 2
            AggiornamentoConsigliatoAutomatico = 2
            PrezzoVend = 2
            Standard = 2
            AutoImportCevi = 2
            Ricezione = 2
        End Enum

        Public Structure ArtPrezzoVendCluster
            Dim ID As Long
            Dim IDArt As Integer
            Dim IDClusterPrezzi As Integer
            Dim PrezzoAcq As Decimal
            Dim PrezzoVend As Decimal
            Dim PrezzoVendIvato As Decimal
            Dim PrezzoVend2 As Decimal
            Dim PrezzoVendIvato2 As Decimal
            Dim PrezzoVend3 As Decimal
            Dim PrezzoVendIvato3 As Decimal
            Dim PrezzoVend4 As Decimal
            Dim PrezzoVendIvato4 As Decimal
            Dim PrezzoVend5 As Decimal
            Dim PrezzoVendIvato5 As Decimal
            Dim PrezzoVendConsigliato As Decimal
            Dim PrezzoVendConsigliatoData As Date
            Dim PrezzoVendConsigliatoCodApplicazione As PrezzoVendConsigliatoCodApplicazione
            Dim StatoAssortimento As Short
            ' Dalla vista
            Dim AliquotaIVA As Decimal

            Public Sub SetDefault()
                ID = -1 : IDArt = -1 : IDClusterPrezzi = -1 : PrezzoAcq = 0
                PrezzoVend = 0 : PrezzoVendIvato = 0 : PrezzoVend2 = 0 : PrezzoVendIvato2 = 0 : PrezzoVend3 = 0 : PrezzoVendIvato3 = 0
                PrezzoVend4 = 0 : PrezzoVendIvato4 = 0 : PrezzoVend5 = 0 : PrezzoVendIvato5 = 0
                PrezzoVendConsigliato = 0 : PrezzoVendConsigliatoData = #1/1/1900#
                PrezzoVendConsigliatoCodApplicazione = PrezzoVendConsigliatoCodApplicazione.Nessuna
                StatoAssortimento = 0 : AliquotaIVA = 0
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "Articolo_PrezzoVendCluster", "IDArtPrezzoVendCluster")
            _FieldCols("StatoAssortimento") = "CodStatoAssortimento"
        End Sub

        Protected Overrides Function NewItem() As ArtPrezzoVendCluster
            NewItem.SetDefault()
        End Function

        Public Function GetItemID(IDArt As Integer, IDClusterPrezzi As Integer) As Long
            Return FindID("IDArt = @P0 AND IDClusterPrezzi = @P1", IDArt, IDClusterPrezzi)
        End Function

        ''' <summary>
        ''' Prezzo dell'articolo nel cluster. Se non c'è: valori di default per quell'articolo e quel
        ''' cluster, con l'aliquota IVA dell'articolo, pronti per AddItem.
        ''' </summary>
        Public Overloads Function GetItem(IDArt As Integer, IDClusterPrezzi As Integer) As ArtPrezzoVendCluster
            GetItem = ReadItem("IDArt = @P0 AND IDClusterPrezzi = @P1", IDArt, IDClusterPrezzi)
            If GetItem.ID = -1 Then
                GetItem.IDArt = IDArt
                GetItem.IDClusterPrezzi = IDClusterPrezzi
                GetItem.AliquotaIVA = CDec(If(Scalar("SELECT AliquotaIVA FROM viewArticolo WHERE IDArt = @P0", IDArt), 0))
            End If
        End Function

        ''' <summary>Inserisce il prezzo, o aggiorna quello che l'articolo ha già nel cluster.</summary>
        Public Overrides Sub AddItem(ByRef Item As ArtPrezzoVendCluster)
            Dim ID = GetItemID(Item.IDArt, Item.IDClusterPrezzi)
            If ID = -1 Then
                MyBase.AddItem(Item)
            Else
                Item.ID = ID
                UpdItem(Item)
            End If
        End Sub

        ''' <summary>
        ''' Costo netto unitario (CostoNettoSconti) dell'ultima riga di documento di acquisto del punto
        ''' vendita per l'articolo, con documento datato fino al giorno Data compreso; 0 se non c'è.
        ''' </summary>
        Public Function GetUltimoPrezzoAcq(IDPV As Integer, IDArt As Integer, Data As Date) As Decimal
            Return CDec(If(Scalar("SELECT TOP 1 r.CostoNettoSconti FROM DocAcqRiga r JOIN DocAcqTestata t ON t.IDDocAcqTestata = r.IDDocAcqTestata " &
                                  "WHERE t.IDPV = @P0 AND r.IDArt = @P1 AND CAST(t.Data AS date) <= @P2 " &
                                  "ORDER BY t.Data DESC, t.IDDocAcqTestata DESC, r.NumRiga DESC", IDPV, IDArt, Data.Date), 0))
        End Function

        Public Function ItemListVarOfferte() As DataTable
            Return ListVarOfferte()
        End Function

    End Class

End Namespace
