Imports Sydadex.DB.SqlServer

Namespace Anag.Articoli

    ''' <summary>
    ''' Dati HoReCa degli articoli per punto vendita: tabella Articolo_PuntoVendita_HoReCa, chiave
    ''' IDArtPVHoReCa, una riga per coppia (IDPV, IDArt). I campi Attivo, Preferiti... sono le colonne FL + nome.
    ''' </summary>
    Public Class ArtPVHoReCa
        Inherits ArtBase(Of ArtHoReCa, Long)

        ''' <summary>
        ''' Declared As Short, so DBValue sends it to SQL as a Short.
        ''' </summary>
        Public Enum TipoCalcoloPrzArtCombinazione As Short
            Standard = 0
        End Enum

        Public Structure ArtHoReCa
            Dim ID As Long
            Dim IDPV As Integer
            Dim IDArt As Integer
            Dim Attivo As Boolean
            Dim AbilitaGestGiacenze As Boolean
            Dim TastoColoriPersonalizzati As Boolean
            Dim TastoColoreSfondo As Integer
            Dim TastoColoreCarattere As Integer
            Dim PreferitiBAR As Boolean
            Dim PreferitiTavoli As Boolean
            Dim PreferitiPalmari As Boolean
            Dim IDHoReCaCentroPrep As Integer
            Dim IDHoReCaCentroPrep2 As Integer
            Dim IDHoReCaReparto As Integer
            Dim CodTipoCalcoloPrezzoArtCombinazione As TipoCalcoloPrzArtCombinazione
            Dim MaxGustiArtCombinazione As Byte

            Public Sub SetDefault()
                ' Attivo starts True, so a NULL FLAttivo read from the view leaves it True. The -1
                ' IDs likewise stay when their columns are NULL.
                ID = -1 : IDPV = -1 : IDArt = -1 : Attivo = True : AbilitaGestGiacenze = False
                TastoColoriPersonalizzati = False : TastoColoreSfondo = 0 : TastoColoreCarattere = 0
                PreferitiBAR = False : PreferitiTavoli = False : PreferitiPalmari = False
                IDHoReCaCentroPrep = -1 : IDHoReCaCentroPrep2 = -1 : IDHoReCaReparto = -1
                CodTipoCalcoloPrezzoArtCombinazione = TipoCalcoloPrzArtCombinazione.Standard : MaxGustiArtCombinazione = 0
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "Articolo_PuntoVendita_HoReCa", "IDArtPVHoReCa")
            ' Each of these six fields is read and written through its FL column, e.g.
            ' PreferitiBAR through FLPreferitiBAR. TastoColoreSfondo and the other fields keep
            ' their own names, ID aside.
            For Each F In {"Attivo", "AbilitaGestGiacenze", "TastoColoriPersonalizzati", "PreferitiBAR", "PreferitiTavoli", "PreferitiPalmari"}
                _FieldCols(F) = "FL" & F
            Next
        End Sub

        Protected Overrides Function NewItem() As ArtHoReCa
            NewItem.SetDefault()
        End Function

        Public Function GetItemID(IDPV As Integer, IDArt As Integer) As Long
            ' The pair identifies one row, so FindID returns that row's ID, or -1 when the pair
            ' has none.
            Return FindID("IDPV = @P0 AND IDArt = @P1", IDPV, IDArt)
        End Function

    End Class

End Namespace
