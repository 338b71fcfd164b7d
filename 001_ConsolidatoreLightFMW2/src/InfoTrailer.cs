/*
 * Extends TRAILER_SCT with a ProgressivoNelloScontrino position. The copy constructor copies the
 * listed fields of an existing record and takes the position from Posizione. The default
 * constructor leaves the position 0.
 */
using System;
using LibUtilitySct;

namespace ConsolidatoreLightFMW2
{
    public class InfoTrailer : TRAILER_SCT
    {
        public Int32 ProgressivoNelloScontrino;

        public InfoTrailer()
            : base()
        {
            this.ProgressivoNelloScontrino = 0;
        }
        public InfoTrailer(TRAILER_SCT vTrailer, int Posizione)
        {
            this.ProgressivoNelloScontrino = Posizione;
            this.vcL1 = vTrailer.vcL1;
            this.vcRectag = vTrailer.vcRectag;
            this.fcValid = vTrailer.fcValid;
            // Date and time arrive as six separate fields and are copied that way. Nothing here
            // combines them into a date or checks their ranges.
            this.vcDay = vTrailer.vcDay;
            this.vcMonth = vTrailer.vcMonth;
            this.vcYear = vTrailer.vcYear;
            this.vcHour = vTrailer.vcHour;
            this.vcMinute = vTrailer.vcMinute;
            this.vcSecond = vTrailer.vcSecond;
            this.vcFiller = vTrailer.vcFiller;
            this.vdIva = vTrailer.vdIva;
            this.vdTotal = vTrailer.vdTotal;
            this.vdChange = vTrailer.vdChange;
            this.vulContPezzi = vTrailer.vulContPezzi;
            this.fcChangeKey = vTrailer.fcChangeKey;
            this.vcL2 = vTrailer.vcL2;
        }
    }
}
