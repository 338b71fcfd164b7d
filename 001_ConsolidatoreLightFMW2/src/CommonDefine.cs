using System;
using System.Xml.Schema;


namespace ConsolidatoreLightFMW2
{
    /// <summary>
    /// Contiene  delle definizioni comuni al progetto XML
    /// </summary>
    public static class CommonDefine
    {
        /// <summary>
        /// Tolerances for comparing doubles: EPSILON is the smaller one and is used to decide
        /// whether a quantity has a fractional part.
        /// </summary>
        public const double EPSILON = 0.001;
        public const double EPSILONGRANDE = 0.009;
        

        /// <summary>
        /// Funzione di somma tra due double
        /// </summary>
        /// <param name="Val1"></param>
        /// <param name="Val2"></param>
        /// <returns></returns>
        public static double SommaDouble(double Val1, double Val2)
        {
            // Both operands are rounded to 9 decimals before adding, and the sum is rounded again.
            // For example, 0.1 + 0.2 gives 0.3 rather than 0.30000000000000004.
            return Math.Round(Math.Round(Val1, PRECISIONE_ARROTONDAMENTI) + Math.Round(Val2, PRECISIONE_ARROTONDAMENTI), PRECISIONE_ARROTONDAMENTI);
        }

        /// <summary>
        /// Funzione di sottrazione tra due double
        /// </summary>
        /// <param name="Val1"></param>
        /// <param name="Val2"></param>
        /// <returns></returns>
        public static double SottraiDouble(double Val1, double Val2)
        {
            // Same rounding rule as SommaDouble: the operands are rounded to 9 decimals, and so is
            // the difference.
            return Math.Round(Math.Round(Val1, PRECISIONE_ARROTONDAMENTI) - Math.Round(Val2, PRECISIONE_ARROTONDAMENTI), PRECISIONE_ARROTONDAMENTI);
        }

        /// <summary>
        /// Funzione di moltiplicazione tra due double
        /// </summary>
        /// <param name="Val1"></param>
        /// <param name="Val2"></param>
        /// <returns></returns>
        public static double MoltiplicaDouble(double Val1, double Val2)
        {
            // Same rounding rule: the operands are rounded to 9 decimals before multiplying, and
            // the product is rounded again.
            return Math.Round(Math.Round(Val1, PRECISIONE_ARROTONDAMENTI) * Math.Round(Val2, PRECISIONE_ARROTONDAMENTI), PRECISIONE_ARROTONDAMENTI);
        }

        /// <summary>
        /// Divisione tra due double
        /// </summary>
        /// <param name="Val1"></param>
        /// <param name="Val2"></param>
        /// <returns></returns>
        public static double DividiDouble(double Val1, double Val2)
        {
            // A divisor that rounds to zero raises no exception here. Double division gives
            // Infinity or NaN, and Math.Round passes those through unchanged.
            return Math.Round(Math.Round(Val1, PRECISIONE_ARROTONDAMENTI) / Math.Round(Val2, PRECISIONE_ARROTONDAMENTI), PRECISIONE_ARROTONDAMENTI);
        }
        /// <summary>
        /// Precisione usata negli arrotondamenti delle operazioni tra double
        /// </summary>
        public const int PRECISIONE_ARROTONDAMENTI = 9;

        /// <summary>
        /// Arrotonda un decimal alle cifre indicate: se la cifra di controllo e' al massimo 5 tronca, altrimenti arrotonda
        /// </summary>
        /// <param name="d"></param>
        /// <param name="digit"></param>
        /// <returns></returns>
        public static decimal MyRound(decimal d, int digit)
        {
            decimal Ris;
            Ris = 0;
            decimal pow = (decimal)Math.Pow(10, digit);
            if ((int)Math.Truncate(Math.Abs(d * pow - Math.Truncate(d * pow)) * 10) <= 5)
            {
              

                Ris=Math.Truncate(d * pow) / pow;
            }
            else
            {

                Ris = Math.Round(d, digit);
            }

            return Ris;
        }

        /// <summary>
        /// Metodo per sapere se una stringa e' convertibile in valore numerico
        /// </summary>
        /// <param name="s"></param>
        /// <returns></returns>
        public static bool IsNumeric( string  s)
        {
            float output;
            // float.TryParse uses the current culture, so whether "1,5" or "1.5" is accepted
            // depends on the machine settings. A null or empty string returns false.
            return float.TryParse(s, out output);
        }
    }
}
