/*
 * Extends EVOPROMO_SCT with a position and three lists: CodiciEanCollegati,
 * ClusterFidelityCollegati and TessereCollegate. Both constructors create the lists empty, and no
 * code in this class fills them. The copy constructor takes the listed fields from an existing
 * EVOPROMO_SCT and sets ProgressivoNelloScontrino from Posizione.
 */
using System;
using System.Collections.Generic;
using LibUtilitySct;

namespace ConsolidatoreLightFMW2
{
    public class InfoEvoPromo : EVOPROMO_SCT
    {
        public Int32 ProgressivoNelloScontrino;
        /// <summary>
        /// These lists are not null right after construction, so callers can add to them without
        /// their own null checks.
        /// </summary>
        public List<string> CodiciEanCollegati;
        public List<int> ClusterFidelityCollegati;
        public List<string> TessereCollegate;

        public InfoEvoPromo()
            : base ()
        {
            this.ProgressivoNelloScontrino = 0;
            this.CodiciEanCollegati = new List<string>();
            this.ClusterFidelityCollegati = new List<int>();
            this.TessereCollegate = new List<string>();
        }
        public InfoEvoPromo(EVOPROMO_SCT vEvoPromo, int Posizione)
        {
            this.ProgressivoNelloScontrino = Posizione;
            // The lists are never taken from vEvoPromo, because its declared type has none. Even
            // when the source is itself an InfoEvoPromo with filled lists, the copy starts with
            // empty ones.
            this.CodiciEanCollegati = new List<string>();
            this.ClusterFidelityCollegati = new List<int>();
            this.TessereCollegate = new List<string>();
            this.vcL1 = vEvoPromo.vcL1;
            this.vcRectag = vEvoPromo.vcRectag;
            this.fcValid = vEvoPromo.fcValid;
            // The packet index and the last-packet marker are copied unchanged, so a record keeps
            // its place in any multi-packet sequence of the source.
            this.indexPacchetto = vEvoPromo.indexPacchetto;
            this.UltimoPacchetto = vEvoPromo.UltimoPacchetto;
            this.acCodice = vEvoPromo.acCodice;
            this.Tipo = vEvoPromo.Tipo;
            this.Priorita = vEvoPromo.Priorita;
            this.Effetto = vEvoPromo.Effetto;
            this.Valore = vEvoPromo.Valore;
            this.ValoreNettoSpesa = vEvoPromo.ValoreNettoSpesa;
            this.BufferDati = vEvoPromo.BufferDati;
            this.vcL2 = vEvoPromo.vcL2;
        }

        /// <summary>
        /// Converte un array di char in una stringa
        /// </summary>
        private String ConvertiCharArrayToString(char[] vCharArray)
        {
            String lRetValue = String.Empty;

            try
            {
                for (short i = 0; i < vCharArray.Length; i++)
                {
                    if (vCharArray[i] == 0)
                        break;

                    lRetValue += vCharArray[i].ToString();
                }
            }
            catch
            {
                lRetValue = String.Empty;
            }

            return lRetValue;
        }

    }
}
