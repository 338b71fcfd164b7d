namespace ConsolidatoreLightFMW2
{
    /// <summary>The three offer effects spread over a PLU group by amount (Tipi_Offerta 11, 21, 31).</summary>
    public enum EFFETTO_OFFERTA : short
    {
        SCONTO_SU_SUBTOTALE_ABSOLUTE = 11, SCONTO_SU_SUBTOTALE_PERCENT = 21, SCONTO_SU_SUBTOTALE_TYPE_TRANSITO_MERCE = 31
    }

    /// <summary>Effects whose leftover cents stay out of the fidelity totals: the price cut (31) and the PLU amount discount (2).</summary>
    public enum Tipo_Promo : short
    {
        SCONTO_PLU = 2, RIDUZIONE_PREZZO = 31
    }

    /// <summary>How an offer's lines are grouped (OFFERTA_SCT.fcCumulo), as the parallel '1'..'4' switches read it.</summary>
    public enum TipoGruppoUniforme
    {
        SINGOLO = '1', COUPONBOLLINO = '2', GRUPPOCHIAVE = '3', ELENCOPLU = '4', BUFFET = '5'
    }

    /// <summary>Flat and percentage discounts on the subtotal (Tipi_Offerta 1, 3).</summary>
    public enum TipoOffertaTradizionaleEffetto : short
    {
        SCONTOFORFAIT = 1, SCONTOPERCENTUALE = 3
    }

    /// <summary>BAP_DATA2 type of a basket's VAT shares; other BAP2 types seen are 300 and 32000.</summary>
    public enum TipoEffettoSoggettoPrevioMultiplo : ushort
    {
        ARTICOLO_CESTO = 301
    }
}
