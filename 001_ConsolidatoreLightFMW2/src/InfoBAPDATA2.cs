/*
 * Extends BAP_DATA2_SCT with the caller's Posizione and a string form of acDato. Unlike the
 * NUL-to-space conversion used elsewhere, a private helper cuts this text at the first NUL and
 * does not trim it.
 */
using System;
using LibUtilitySct;

namespace ConsolidatoreLightFMW2
{
    public class InfoBAPDATA2 : BAP_DATA2_SCT
    {
        public Int32 ProgressivoNelloScontrino;

        public String stringaDati;

        public InfoBAPDATA2()
            : base()
        {
            this.ProgressivoNelloScontrino = 0;
            this.stringaDati = string.Empty;
        }
        public InfoBAPDATA2(BAP_DATA2_SCT vData2, int Posizione)
        {
            this.ProgressivoNelloScontrino = Posizione;
            this.stringaDati = ConvertiCharArrayToString(vData2.acDato);
            this.vcL1 = vData2.vcL1;
            this.vcRectag = vData2.vcRectag;
            this.fcValid = vData2.fcValid;
            this.vcFiller = vData2.vcFiller;
            this.vusTipo = vData2.vusTipo;
            this.acDato = vData2.acDato;
            this.vcL2 = vData2.vcL2;
        }

        /// <summary>
        /// Converte un array di char in una stringa
        /// </summary>
        private String ConvertiCharArrayToString(char[] vCharArray)
        {
            String lRetValue = String.Empty;

            try
            {
                // Reading stops at the first NUL, so {'A','B','\0','C'} gives "AB". An array with
                // no NUL is copied whole, spaces included.
                for (short i = 0; i < vCharArray.Length; i++)
                {
                    if(vCharArray[i] == 0)
                        break;

                    lRetValue += vCharArray[i].ToString();
                }
            }
            catch
            {
                // A null array makes the loop throw. The exception lands here, so the result is an
                // empty string and no exception reaches the caller.
                lRetValue = String.Empty;
            }

            return lRetValue;
        }
    }
}
