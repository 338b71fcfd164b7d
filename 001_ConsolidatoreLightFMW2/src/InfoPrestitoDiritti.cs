/*
 * Extends CODE_SCT with a position and two read-only string views, CodiceOperatore and
 * DescrizioneOperatore. On each read they decode acCode and acDesc through a private
 * NUL-terminated conversion. The copy constructor transfers the listed CODE_SCT fields and records
 * Posizione. The default constructor sets only the position.
 */
using System;
using LibUtilitySct;

namespace ConsolidatoreLightFMW2
{
    public class InfoPrestitoDiritti : CODE_SCT
    {
        public Int32 ProgressivoNelloScontrino;

        public String stringaDati;

        public InfoPrestitoDiritti()
            : base()
        {
            this.ProgressivoNelloScontrino = 0;
        }
        public InfoPrestitoDiritti(CODE_SCT vPrestitoDiritti, int Posizione)
        {
            this.ProgressivoNelloScontrino = Posizione;
            this.vcL1 = vPrestitoDiritti.vcL1;
            this.vcRectag = vPrestitoDiritti.vcRectag;
            this.fcValid = vPrestitoDiritti.fcValid;
            this.acCode = vPrestitoDiritti.acCode;
            this.acDesc = vPrestitoDiritti.acDesc;
            this.fcTipoAttivaz = vPrestitoDiritti.fcTipoAttivaz;
            this.vdTotOffCommesso = vPrestitoDiritti.vdTotOffCommesso;
            this.vcFiller = vPrestitoDiritti.vcFiller;
            this.vcL2 = vPrestitoDiritti.vcL2;
        }

        /// <summary>
        /// The string is recomputed on every get from the current acCode and is not cached, so
        /// changes to that array show at once. The text ends at the first NUL, and a null array
        /// gives an empty string.
        /// </summary>
        public string CodiceOperatore
        {
            get { return this.ConvertiCharArrayToString(this.acCode); }
        }
        public string DescrizioneOperatore
        {
            get { return this.ConvertiCharArrayToString(this.acDesc); }
        }

        /// <summary>
        /// Converte un array di char in una stringa
        /// </summary>
        private String ConvertiCharArrayToString(char[] vCharArray)
        {
            String lRetValue = String.Empty;

            try
            {
                // Reading stops at the first NUL, so {'1','2','\0','9'} gives "12". Any exception,
                // including a null array, is caught below and turns into an empty string.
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
