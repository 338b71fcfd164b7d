/*
 * Groups a list of EANs under CodiceUnione, with a needed and a processed quantity. Equality and
 * hashing use only CodiceUnione, so ElencoEan and the quantities never affect lookups in sets or
 * dictionaries.
 */
using System;
using System.Collections.Generic;

namespace ConsolidatoreLightFMW2
{
    public class UnionePaniere
    {
        public string CodiceUnione { get; set; }
        public List<string> ElencoEan { get; set; }
        public double QtaNecessaria { get; set; }
        public double QtaProcessata { get; set; }
        public int QtaResidua
        {
            // Each double is cut toward zero first. For example, 3.0 needed and 1.5 processed give
            // 3 - 1 = 2.
            get { return (int)QtaNecessaria - (int)QtaProcessata; }
        }

        public UnionePaniere()
        {
            this.CodiceUnione = String.Empty;
            this.ElencoEan = new List<string>();
            this.QtaNecessaria = 0;
            this.QtaProcessata = 0;
        }

        public override bool Equals(object obj)
        {
            bool ret = false;

            if (obj == null || this.GetType() != obj.GetType())
                return ret;
            
            UnionePaniere tmp = (UnionePaniere)obj;

            if(this.CodiceUnione == tmp.CodiceUnione)
                ret = true;

            return ret;
        }
        public override int GetHashCode()
        {
            return this.CodiceUnione.GetHashCode();
        }
    }
}
