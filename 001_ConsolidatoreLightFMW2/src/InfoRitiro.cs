/*
 * Holds the same PRENO_SCT fields, copied exactly as in InfoPrenotazione, together with a receipt
 * position. Only the type differs, so callers can tell the two kinds of record apart.
 */
using LibUtilitySct;

namespace ConsolidatoreLightFMW2
{
    public class InfoRitiro : PRENO_SCT
    {
        public int ProgressivoNelloScontrino;

        public InfoRitiro()
        {
            ProgressivoNelloScontrino = 0;
        }

        /// <summary>
        /// The position is taken as given, and 0 is what the default constructor uses.
        /// </summary>
        public InfoRitiro(PRENO_SCT vPrenotazione, int Posizione)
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
