/*
 * Extends CODE_SCT with a position and two computed strings, CodiceOperatore and
 * DescrizioneOperatore, decoded from acCode and acDesc. The copy constructor reproduces the listed
 * fields of a CODE_SCT and records Posizione. The default constructor sets only the position.
 */
using System;
using LibUtilitySct;

namespace ConsolidatoreLightFMW2
{
    public class InfoSignON : CODE_SCT
    {
        public Int32 ProgressivoNelloScontrino;

        public String stringaDati;

        public InfoSignON()
            : base()
        {
            this.ProgressivoNelloScontrino = 0;
        }
        public InfoSignON(CODE_SCT vDatiOperatore, int Posizione)
        {
            this.ProgressivoNelloScontrino = Posizione;
            this.vcL1 = vDatiOperatore.vcL1;
            this.vcRectag = vDatiOperatore.vcRectag;
            this.fcValid = vDatiOperatore.fcValid;
            this.acCode = vDatiOperatore.acCode;
            this.acDesc = vDatiOperatore.acDesc;
            this.fcTipoAttivaz = vDatiOperatore.fcTipoAttivaz;
            this.vdTotOffCommesso = vDatiOperatore.vdTotOffCommesso;
            this.vcFiller = vDatiOperatore.vcFiller;
            this.vcL2 = vDatiOperatore.vcL2;
        }

        /// <summary>
        /// This value is not stored: each get converts the current acCode again, cutting at the
        /// first NUL. A null array makes the get return an empty string instead of throwing.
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
                // Characters are appended one at a time until a NUL appears, so {'7','\0','\0'}
                // gives "7". The catch below maps any exception to an empty string.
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
