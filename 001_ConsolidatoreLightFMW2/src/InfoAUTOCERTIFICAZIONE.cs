/*
 * Extends AUTOCERTIFICAZIONE_SCT with the caller's Posizione and a readable string built from
 * acDatiAutoCertificazione. The default constructor leaves the position 0 and the string empty.
 */
using System;
using LibUtilitySct;

namespace ConsolidatoreLightFMW2
{
    public class InfoAUTOCERTIFICAZIONE : AUTOCERTIFICAZIONE_SCT
    {
        public Int32 ProgressivoNelloScontrino;

        public String stringaDatiAutocertificazione;

        public InfoAUTOCERTIFICAZIONE()
            : base()
        {
            this.ProgressivoNelloScontrino = 0;
            this.stringaDatiAutocertificazione = string.Empty;
        }
        public InfoAUTOCERTIFICAZIONE(AUTOCERTIFICAZIONE_SCT vAutocertificazione, int Posizione)
        {
            this.ProgressivoNelloScontrino = Posizione;
            // Every NUL becomes a space and only the ends are trimmed. So {'A','\0','B'} gives "A
            // B", and an all-NUL array gives an empty string.
            this.stringaDatiAutocertificazione = new String(vAutocertificazione.acDatiAutoCertificazione).Replace('\0', ' ').Trim();
            this.vcL1 = vAutocertificazione.vcL1;
            this.vcRectag = vAutocertificazione.vcRectag;
            this.fcValid = vAutocertificazione.fcValid;
            this.vcFiller = vAutocertificazione.vcFiller;
            // Only the array reference is assigned, so later writes to the source array show
            // through here. The string above keeps the snapshot taken at construction.
            this.acDatiAutoCertificazione = vAutocertificazione.acDatiAutoCertificazione;
            this.vcL2 = vAutocertificazione.vcL2;
        }
    }
}
