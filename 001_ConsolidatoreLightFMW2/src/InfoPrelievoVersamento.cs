/*
 * Extends TENDERPICKUPLOAN_SCT with a position field. The copy constructor copies the source's
 * fields one by one and sets ProgressivoNelloScontrino from Posizione. The default constructor
 * leaves the position 0.
 */
using System;
using LibUtilitySct;

namespace ConsolidatoreLightFMW2
{
    public class InfoPrelievoVersamento : TENDERPICKUPLOAN_SCT
    {
        public Int32 ProgressivoNelloScontrino;

        public InfoPrelievoVersamento()
            : base()
        {
            this.ProgressivoNelloScontrino = 0;
        }
        public InfoPrelievoVersamento(TENDERPICKUPLOAN_SCT vTenderPickup, int Posizione)
        {
            // Base fields get their values only from the assignments below, after the implicit
            // base call. The copy is shallow, so any reference-typed field, such as an array, is
            // shared with vTenderPickup.
            this.ProgressivoNelloScontrino = Posizione;
            this.vcL1 = vTenderPickup.vcL1;
            this.vcRectag = vTenderPickup.vcRectag;
            this.fcValid = vTenderPickup.fcValid;
            this.acCode = vTenderPickup.acCode;
            this.vdAmount = vTenderPickup.vdAmount;
            this.vdConv = vTenderPickup.vdConv;
            this.vulItemPointer = vTenderPickup.vulItemPointer;
            this.acFormato = vTenderPickup.acFormato;
            this.fcTipoTender = vTenderPickup.fcTipoTender;
            this.vcFiller = vTenderPickup.vcFiller;
            this.vdQty = vTenderPickup.vdQty;
            this.acDesc = vTenderPickup.acDesc;
            this.acCodeModif = vTenderPickup.acCodeModif;
            this.acDescModif = vTenderPickup.acDescModif;
            this.vcL2 = vTenderPickup.vcL2;
        }

       
    }
}
