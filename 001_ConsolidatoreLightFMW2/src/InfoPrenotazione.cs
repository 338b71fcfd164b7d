/*
 * Builds a PRENO_SCT copy that also records its receipt position. The default constructor sets
 * only the position, to 0.
 */
using LibUtilitySct;

namespace ConsolidatoreLightFMW2
{
    public class InfoPrenotazione : PRENO_SCT
    {
        public int ProgressivoNelloScontrino;

        public InfoPrenotazione()
        {
            ProgressivoNelloScontrino = 0;
        }

        /// <summary>
        /// Cost, quantity and promotion code are copied unchanged, with no conversion; a field
        /// missing from this list keeps its default.
        /// </summary>
        public InfoPrenotazione(PRENO_SCT vPrenotazione, int Posizione)
        {
            ProgressivoNelloScontrino = Posizione;
            vcL1 = vPrenotazione.vcL1;
            vcRectag = vPrenotazione.vcRectag;
            fcValid = vPrenotazione.fcValid;
            acCode = vPrenotazione.acCode;
            vlCosto = vPrenotazione.vlCosto;
            acDesc = vPrenotazione.acDesc;
            vcFiller1 = vPrenotazione.vcFiller1;
            vlQty = vPrenotazione.vlQty;
            vusCodicePromo = vPrenotazione.vusCodicePromo;
            vcFiller2 = vPrenotazione.vcFiller2;
            vcL2 = vPrenotazione.vcL2;
        }
    }
}
