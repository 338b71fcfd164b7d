/*
 * Holds two doubles, Aliquota and Lordo, which the constructor sets to zero.
 */
namespace ConsolidatoreLightFMW2
{
    public class AliquoteMovimentate
    {
        public double Aliquota;
        public double Lordo;

        public AliquoteMovimentate()
        {
            this.Aliquota = 0;
            this.Lordo = 0;
        }
    }
}
