/*
 * A result holder: the three error flags start false, the total starts at zero, and each instance
 * gets its own new EvoPromoAccorpate.
 */
namespace ConsolidatoreLightFMW2
{
    public class InfoScontoArrotondamento
    {
        public bool ErroreSpalmatura = false;
        public bool ErroreGeneraPrezzoNettoDiVenditaArticoloScontabileNegativo = false;
        public bool ErroreGenerico = false;
        public decimal TotaleScontiSpalmati = 0;
        public EvoPromoAccorpate EvoPromoArrotondamento = new EvoPromoAccorpate();
    }
}
