/*
 * Extends CODE_SCT with a position and two computed strings, CodiceOperatore and
 * DescrizioneOperatore, that decode acCode and acDesc up to the first NUL. The copy constructor
 * takes the listed fields from the source and sets the position from Posizione. The default
 * constructor sets only the position.
 */
using System;
using LibUtilitySct;

namespace ConsolidatoreLightFMW2
{
    public class InfoRiriroDiritti : CODE_SCT
    {
        public Int32 ProgressivoNelloScontrino;

        public String stringaDati;

        public InfoRiriroDiritti()
            : base()
        {
            this.ProgressivoNelloScontrino = 0;
        }
        public InfoRiriroDiritti(CODE_SCT vRitiroDiritti, int Posizione)
        {
            this.ProgressivoNelloScontrino = Posizione;
            this.vcL1 = vRitiroDiritti.vcL1;
            this.vcRectag = vRitiroDiritti.vcRectag;
            this.fcValid = vRitiroDiritti.fcValid;
            this.acCode = vRitiroDiritti.acCode;
            this.acDesc = vRitiroDiritti.acDesc;
            this.fcTipoAttivaz = vRitiroDiritti.fcTipoAttivaz;
            this.vdTotOffCommesso = vRitiroDiritti.vdTotOffCommesso;
            this.vcFiller = vRitiroDiritti.vcFiller;
            this.vcL2 = vRitiroDiritti.vcL2;
        }

        /// <summary>
        /// The value is rebuilt from acCode on each access. The text stops at the first NUL, and a
        /// null or failing array read gives an empty string.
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
                // The loop ends at the first NUL, so {'X','Y','\0','Z'} gives "XY". With no NUL,
                // the whole array is appended, trailing spaces included.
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
