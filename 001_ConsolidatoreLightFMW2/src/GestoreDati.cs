/*
 * Defines two comment kinds valued one and two, so zero matches neither member.
 */
using ConsolidatoreLightFMW2;
using LibUtilityMSG;

namespace ConsolidatoreLightFMW2
{
    public enum Tipi_CommentiBap2
    {
        Distinta_Prelievo = 1,
        Abort_transazione = 2
    }

}
