namespace LibUtilitySct.Costanti
{
    /// <summary>
    /// Offer effect codes (OFFERTA_SCT.vsCodiceEffetto), valued as Tipi_Offerta: the three spread over a PLU group
    /// by percentage are 10, 12 and 20; the amount-by-threshold and by-quantity effects are 21 and MxN (5).
    /// </summary>
    public enum TipoOfferta : short
    {
        SC_PERC_SUL_COMBO = 10, MEG_COMBO = 12, IN_SCONTR = 20, VAL_X_IMP = 21, VAL_X_QTA = 5
    }
}
