/*
 * Extends LibUtilitySct.CASSRAPP_SCT with the record's position in the receipt and with trimmed
 * string copies of the operator, general and modifier codes and descriptions held as character
 * arrays in vCassetto. The record-based constructor first runs the parameterless one, which sets
 * every added string empty and the position to 0. It then copies the base fields from the given
 * record and builds the strings.
 */
using System;

namespace ConsolidatoreLightFMW2
{
    public class InfoRapportoCassiere : LibUtilitySct.CASSRAPP_SCT
    {
        // variabili di istanza
        public int ProgressivoNelloScontrino;
        public string CodiceOperatore;
        public string CodiceGeneral;
        public string DescrGeneral;
        public string CodiceModificatore;
        public string DescModificatore;

        /// <summary>
        /// Costruttore vuoto
        /// </summary>
        public InfoRapportoCassiere()
        {
            ProgressivoNelloScontrino = 0;
            CodiceOperatore = String.Empty;
            CodiceGeneral = String.Empty;
            DescrGeneral = String.Empty;
            CodiceModificatore = String.Empty;
            DescModificatore = String.Empty;
        }

        /// <summary>
        /// Costruttore a partire da struct
        /// </summary>
        /// <param name="dati"></param>
        /// <param name="Posizione"></param>
        public InfoRapportoCassiere(LibUtilitySct.CASSRAPP_SCT dati, int Posizione)
            : this()
        {
            this.ProgressivoNelloScontrino = Posizione;
            this.vcL1 = dati.vcL1;
            this.vcRectag = dati.vcRectag;
            this.fcValid = dati.fcValid;
            this.vcTag = dati.vcTag;
            this.vCassetto = dati.vCassetto;
            // NUL characters become spaces before trimming, so "OP1\0\0" gives "OP1". The strings
            // are built only here and do not follow later changes to vCassetto.
            this.CodiceOperatore = (new string(dati.vCassetto.acCodOp)).Replace('\0', ' ').Trim();
            this.CodiceGeneral = (new string(dati.vCassetto.acGeneralCode)).Replace('\0', ' ').Trim();
            this.DescrGeneral = (new string(dati.vCassetto.acGeneralDescr)).Replace('\0', ' ').Trim();
            this.CodiceModificatore = ((new string(dati.vCassetto.acCodModif)).Replace('\0', ' ')).Trim();
            this.DescModificatore = (new string(dati.vCassetto.acDescrModif)).Replace('\0', ' ').Trim();
            this.vcFiller = dati.vcFiller;
            this.vcL2 = dati.vcL2;
        }
    }
}
