/*
 * Extends BAP_DATA1_SCT with the caller's Posizione and a trimmed string form of acDato. Default
 * construction gives position 0 and an empty string.
 */
using System;
using LibUtilitySct;

namespace ConsolidatoreLightFMW2
{
    public class InfoBAPDATA1 : BAP_DATA1_SCT
    {
        public Int32 ProgressivoNelloScontrino;
        
        public String stringaDati;

        public InfoBAPDATA1()
            : base ()
        {
            this.ProgressivoNelloScontrino = 0;
            this.stringaDati = string.Empty;
        }
        public InfoBAPDATA1(BAP_DATA1_SCT vData1, int Posizione) 
        {
            this.ProgressivoNelloScontrino = Posizione;
            // NULs anywhere become spaces before trimming, so an embedded NUL survives as a space,
            // as in "12 34".
            this.stringaDati = new String(vData1.acDato).Replace('\0', ' ').Trim();
            this.vcL1 = vData1.vcL1;
            this.vcRectag = vData1.vcRectag;
            this.fcValid = vData1.fcValid;
            this.vcFiller = vData1.vcFiller;
            this.acDato = vData1.acDato;
            this.vcL2 = vData1.vcL2;
        }
    }
}
