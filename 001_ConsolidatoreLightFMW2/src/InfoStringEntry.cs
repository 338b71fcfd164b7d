/*
 * Extends STRING_SCT with a ProgressivoNelloScontrino position. The copy constructor copies the
 * listed fields and takes the position from Posizione. The default constructor leaves the position
 * 0.
 */
using System;
using LibUtilitySct;

namespace ConsolidatoreLightFMW2
{
    public class InfoStringEntry : STRING_SCT
    {
        public Int32 ProgressivoNelloScontrino;

        public InfoStringEntry()
            : base()
        {
            this.ProgressivoNelloScontrino = 0;
        }
        public InfoStringEntry(STRING_SCT vStringSct, int Posizione)
        {
            // Both item pointers are copied unchanged. Reference-typed members such as acString
            // are shared with vStringSct, not duplicated.
            this.ProgressivoNelloScontrino = Posizione;
            this.vcL1 = vStringSct.vcL1;
            this.vcRectag = vStringSct.vcRectag;
            this.fcValid = vStringSct.fcValid;
            this.vcFiller1 = vStringSct.vcFiller1;
            this.acString = vStringSct.acString;
            this.vulItemPointer = vStringSct.vulItemPointer;
            this.vulPrevItemPointer = vStringSct.vulPrevItemPointer;
            this.vcFiller2 = vStringSct.vcFiller2;
            this.vcL2 = vStringSct.vcL2;
        }

       
    }
}
