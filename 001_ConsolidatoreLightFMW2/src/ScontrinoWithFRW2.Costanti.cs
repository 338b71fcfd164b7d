namespace ConsolidatoreLightFMW2
{
    public partial class ScontrinoWithFRW2
    {
        /// <summary>Header vcTranstag: ordinary sale, receipt without goods (tag 10), receipt return (7).</summary>
        private const byte SCT_ORDINARIO = 1, SCT_NO_MERCE = 10, SCT_RECEIPT_RETURN = 7;
        /// <summary>Header fcValid of a cancelled receipt (VAL_TAG.ABORT_SCT).</summary>
        private const byte STATO_ANNULLATO = (byte)'A';
    }
}
