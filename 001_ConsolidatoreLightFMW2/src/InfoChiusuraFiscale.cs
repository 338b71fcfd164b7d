/*
 * Extends CHIUSURA_SCT with a ProgressivoNelloScontrino position. The second constructor copies an
 * existing CHIUSURA_SCT field by field and stamps it with the caller's Posizione, so the totals
 * and counters travel together with that position. The default constructor leaves the position 0
 * and the inherited fields as the base constructor sets them.
 */
using System;
using LibUtilitySct;

namespace ConsolidatoreLightFMW2
{
    public class InfoChiusuraFiscale : CHIUSURA_SCT
    {
        public Int32 ProgressivoNelloScontrino;

        public InfoChiusuraFiscale()
            : base ()
        {
            this.ProgressivoNelloScontrino = 0;
        }
        /// <summary>
        /// No base call is written, but C# still runs the base parameterless constructor first, and
        /// the assignments below then overwrite its values. A field added to CHIUSURA_SCT but not
        /// listed here keeps its base default in the copy.
        /// </summary>
        public InfoChiusuraFiscale(CHIUSURA_SCT vChiusura, int Posizione)
        {
            this.ProgressivoNelloScontrino = Posizione;
            this.vcL1 = vChiusura.vcL1;
            this.vcRectag = vChiusura.vcRectag;
            this.fcValid = vChiusura.fcValid;
            this.vcProvenienza = vChiusura.vcProvenienza;
            this.acWarehouseNum = vChiusura.acWarehouseNum;
            this.vdCorrispettivo = vChiusura.vdCorrispettivo;
            this.vdProgressivo = vChiusura.vdProgressivo;
            this.vdLordoVendite = vChiusura.vdLordoVendite;
            this.vdAnnullamenti = vChiusura.vdAnnullamenti;
            this.vdResi = vChiusura.vdResi;
            this.vdSconti = vChiusura.vdSconti;
            this.vdPagamRiscossi = vChiusura.vdPagamRiscossi;
            this.vdPagamNonRiscossi = vChiusura.vdPagamNonRiscossi;
            this.vdNumTransazAbort = vChiusura.vdNumTransazAbort;
            this.vdImpTransazAbort = vChiusura.vdImpTransazAbort;
            this.vdNumeroAzzeramento = vChiusura.vdNumeroAzzeramento;
            this.vdNumeroScontrFisc = vChiusura.vdNumeroScontrFisc;
            this.vdNumeroRipristini = vChiusura.vdNumeroRipristini;
            this.vdMatricolaFiscale = vChiusura.vdMatricolaFiscale;
            this.vdLineeResidueGe = vChiusura.vdLineeResidueGe;
            this.vcFiller = vChiusura.vcFiller;
            this.vcL2 = vChiusura.vcL2;
        }

    }
}
