/*
 * Builds a VUOTI_SCT copy with a receipt position. Unlike the other wrappers, it changes vdPreset
 * from the source value into preset times quantity, and copies the rate and exemption fields only
 * when the source is the B length.
 */
using System;
using LibUtilitySct;

namespace ConsolidatoreLightFMW2
{
    /// <summary>
    /// classe di supporto per conservare l'ordine dei tastini nello scontrino
    /// </summary>
    public class InfoVuoti : VUOTI_SCT
    {
        public int ProgressivoNelloScontrino;

        public InfoVuoti()
        {
            ProgressivoNelloScontrino = 0;
        }

        public InfoVuoti(VUOTI_SCT vVuoto, int Posizione)
        {
			ProgressivoNelloScontrino = Posizione;

            vcL1 = vVuoto.vcL1;
            vcRectag = vVuoto.vcRectag;
            fcValid = vVuoto.fcValid;
            acCode = vVuoto.acCode;
            vulItemPointer = vVuoto.vulItemPointer;
            vulPrevItemPointer = vVuoto.vulPrevItemPointer;

            // Preset and quantity are each rounded to 9 decimals, and so is their product, using
            // Math.Round's default to-even midpoint rule: preset 0.25 with qty 4 gives 1.0. vdQty
            // is still copied below, so vdPreset here is already a line total.
            vdPreset = Math.Round(Math.Round(vVuoto.vdPreset, 9) * Math.Round(vVuoto.vdQty, 9), 9);

            // When IsLen_B is false, these four fields stay as the base constructor left them.
            if (vVuoto.IsLen_B)
            {
                vcFiller1 = vVuoto.vcFiller1;
                vdAliquotaIva = vVuoto.vdAliquotaIva;
                acAlphaNaturaEsenzione = vVuoto.acAlphaNaturaEsenzione;
                vcFiller2 = vVuoto.vcFiller2;
            }

			vdQty = vVuoto.vdQty;

			acDesc = vVuoto.acDesc;
			vcL2 = vVuoto.vcL2;
        }
    }
}
