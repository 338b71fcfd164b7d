using ConsolidatoreLightFMW2;
using LibUtilityMSG;

namespace ConsolidatoreLightFMW2
{
    // ReSharper disable MemberCanBePrivate.Global
    // ReSharper disable UnassignedField.Global
    // ReSharper disable FieldCanBeMadeReadOnly.Global
    // ReSharper disable UnusedAutoPropertyAccessor.Global
    // ReSharper disable EmptyConstructor
    public struct InfoAliquoIva
    // ReSharper restore EmptyConstructor
    // ReSharper restore UnusedAutoPropertyAccessor.Global
    // ReSharper restore FieldCanBeMadeReadOnly.Global
    // ReSharper restore UnassignedField.Global
    // ReSharper restore MemberCanBePrivate.Global
    {
        /// <summary>
        /// A struct, so assigning it copies all nine properties; a default instance has zero
        /// decimals and null strings.
        /// </summary>
        public decimal vdAliquota { get; set; }
        public decimal vdImponibile { get; set; }
        public string vcRectag { get; set; }
        public string vcL1 { get; set; }
        public string vcL2 { get; set; }
        public int fcValid { get; set; }
        public int ProgressivoNelloScontrino { get; set; }
        public string vcFiller1 { get; set; }
        public string vcFiller2 { get; set; }
    }



    /// <summary>
    /// Values start at 1, so default(Tipi_CommentiBap2), which is 0, matches neither member.
    /// </summary>
    public enum Tipi_CommentiBap2
    {
        Distinta_Prelievo = 1,
        Abort_transazione = 2
    }

}
