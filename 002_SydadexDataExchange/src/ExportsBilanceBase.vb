''' <summary>
''' Base for exporters that receive the article-variation and offer DataSets and a price-cluster id
''' at construction. It provides helpers that choose a short description and a selling price.
''' Subclasses implement ApplicaVarArticolo. The export folder defaults to "Agg" under the
''' application base directory and is changed through SetPathExport.
''' </summary>
Public MustInherit Class ExportsBilanceBase

    Protected _dsOfferte As DataSet
    Protected _dsVariazioniArt As DataSet
    Protected _intIDClusterPrezzi As Integer

    Protected _PathExport As String = IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "Agg")

    Public Sub SetPathExport(ByVal Path As String)
        _PathExport = Path
        ' The folder is created here, so later writes into it do not fail on a missing directory.
        If Not IO.Directory.Exists(_PathExport) Then IO.Directory.CreateDirectory(_PathExport)
    End Sub

    Protected Function GetDescrArtBreve(ByVal DescrPLUBilancia As String, _
            ByVal DescrArt As String, ByVal DescrBreveArt As String, ByVal MaxLenght As Integer, ByVal TaglioPrezzo As Boolean) As String
        Dim _DescrBreve As String = DescrPLUBilancia
        If String.IsNullOrEmpty(_DescrBreve) Then _DescrBreve = DescrBreveArt
        If String.IsNullOrEmpty(_DescrBreve) Then _DescrBreve = DescrArt
        If TaglioPrezzo Then _DescrBreve = "*" & _DescrBreve
        ' The cut comes after the "*" prefix, so the marker counts toward MaxLenght: "Mele" with
        ' TaglioPrezzo and max 4 gives "*Mel".
        If _DescrBreve.Length > MaxLenght Then _DescrBreve = _DescrBreve.Substring(0, MaxLenght)
        Return _DescrBreve
    End Function

    Protected Function GetPrezzoVendita(ByVal PrezziVenditaCluster() As DataRow, _
                        ByVal PrezzoVendPLUBilancia As Decimal, ByVal ScontoValPLUBilancia As Decimal, _
                        ByVal PrezzoVendOff As Decimal) As Decimal

        ' Stays 0 when there is no offer price, no scale price and no matching cluster row.
        GetPrezzoVendita = 0
        If PrezzoVendOff > 0 Then
            GetPrezzoVendita = PrezzoVendOff
        ElseIf PrezzoVendPLUBilancia > 0 Then
            ' The discount applies only to the scale price, not to the offer price: 5.00 minus
            ' 0.50 gives 4.50.
            PrezzoVendPLUBilancia -= ScontoValPLUBilancia
            GetPrezzoVendita = PrezzoVendPLUBilancia
        Else
            For Each DRowPrezzi As DataRow In PrezziVenditaCluster
                ' The first row for the constructor's cluster id wins.
                If CInt(DRowPrezzi("IDClusterPrezzi")) = _intIDClusterPrezzi Then
                    GetPrezzoVendita = CType(DRowPrezzi("PrezzoVendIvato"), Decimal) - ScontoValPLUBilancia
                    Exit For
                End If
            Next
        End If
    End Function

    Public MustOverride Sub ApplicaVarArticolo()

    Public Sub New(VariazioniArt As DataSet, Offerte As DataSet, IDClusterPrezzi As Integer)
        _dsVariazioniArt = VariazioniArt
        _dsOfferte = Offerte
        _intIDClusterPrezzi = IDClusterPrezzi
    End Sub
End Class
