/*
 * Extends FIDELITY_SCT with a ProgressivoNelloScontrino position. The copy constructor reproduces
 * the source's listed fields one by one and records the caller's Posizione. The default
 * constructor leaves the position 0 and the base fields as the base constructor sets them.
 */
using System;
using LibUtilitySct;

namespace ConsolidatoreLightFMW2
{
    public class InfoFidelity : FIDELITY_SCT
    {
        public Int32 ProgressivoNelloScontrino;

        public InfoFidelity()
            : base ()
        {
            this.ProgressivoNelloScontrino = 0;
        }
        public InfoFidelity(FIDELITY_SCT vFidelity, int Posizione)
        {
            // The implicit base constructor runs first, and each inherited field below then
            // overwrites its default from vFidelity. Reference-typed fields are shared with the
            // source, not duplicated.
            this.ProgressivoNelloScontrino = Posizione;
            this.vcL1 = vFidelity.vcL1;
            this.vcRectag = vFidelity.vcRectag;
            this.fcValid = vFidelity.fcValid;
            this.vcFileRemoto = vFidelity.vcFileRemoto;
            this.vsNumeroSct = vFidelity.vsNumeroSct;
            this.vdMontantePerc = vFidelity.vdMontantePerc;
            this.vdMontanteAmt = vFidelity.vdMontanteAmt;
            this.vdVendite = vFidelity.vdVendite;
            this.vdVenditePromo = vFidelity.vdVenditePromo;
            this.alBolliniSpesi = vFidelity.alBolliniSpesi;
            this.alPuntiArticolo = vFidelity.alPuntiArticolo;
            this.alPuntiSet = vFidelity.alPuntiSet;
            this.alPuntiSpesa = vFidelity.alPuntiSpesa;
            this.ausPromozione = vFidelity.ausPromozione;
            this.aulAccumuloBollini = vFidelity.aulAccumuloBollini;
            this.vcFiller = vFidelity.vcFiller;
            this.vcL2 = vFidelity.vcL2;
        }
    }
}
