/*
 * Tracks, for one EAN, a needed and a processed quantity and value, and computes what remains of
 * each on every read. Equals and GetHashCode use only EAN, so a set or dictionary treats two
 * entries with the same EAN as one, whatever their amounts.
 */
using System;

namespace ConsolidatoreLightFMW2
{
    public class ArticoloInPaniere
    {
        public string EAN { get; set; }
        public double QtaNecessaria { get; set; }
        public double QtaProcessata { get; set; }
        public Decimal ValoreNecessario { get; set; }
        public Decimal ValoreProcessato { get; set; }
        public int QtaResidua
        {
            // Each double is cut toward zero before the subtraction. For example, 5.9 needed and
            // 2.7 processed give 5 - 2 = 3, not 3.2.
            get { return (int)QtaNecessaria - (int)QtaProcessata; }
        }
        public decimal ValoreResiduo
        {
            get { return (decimal)this.ValoreNecessario - (decimal)this.ValoreProcessato; }
        }

        public ArticoloInPaniere()
        {
            this.EAN = string.Empty;
            this.QtaNecessaria = 0;
            this.QtaProcessata = 0;
            this.ValoreNecessario = 0;
            this.ValoreProcessato = 0;
        }

        /// <summary>
        /// The exact type check makes a derived-class instance never equal to a base instance. Two
        /// null EANs compare equal.
        /// </summary>
        public override bool Equals(object obj)
        {
            bool ret = false;

            if (obj == null || this.GetType() != obj.GetType())
                return ret;

            ArticoloInPaniere tmp = (ArticoloInPaniere)obj;

            if(this.EAN == tmp.EAN)
                ret = true;

            return ret;
        }
        public override int GetHashCode()
        {
            return this.EAN.GetHashCode();
        }
    }
}
