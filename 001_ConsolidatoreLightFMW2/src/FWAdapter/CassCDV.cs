namespace FWAdapter
{
    /// <summary>
    /// Drawer tags of the old SCT drawer commands that InfoCassettoTrailer emulates, as LibUtilitySct.Tag_Cassetto
    /// names them; TOTAL3 and SKIMM_CORR2 are the sub-codes written into CodiceTag.
    /// </summary>
    public static class CassCDV
    {
        public const char STORNO_COMPLETO = 'A', ITEM = 'K', TOTAL = 'T', TOTAL3 = '3', SKIMM_CORR = 'N', SKIMM_CORR2 = '2';
    }
}
