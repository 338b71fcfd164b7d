/*
 * Holds one offer code together with the list of departments excluded for it.
 */
using System.Collections.Generic;
using LibUtilityMSG;


namespace ConsolidatoreLightFMW2
{

    public struct GestioneEsclusioniMiveZa
    {
        public int CodiceOffertaMiveZa;
        public List<string> ElencoRepartiEsclusi;
    }

}
