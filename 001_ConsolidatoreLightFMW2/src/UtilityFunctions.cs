using System.IO;
using System.Runtime.Serialization.Formatters.Binary;
namespace ConsolidatoreLightFMW2
{
    internal static class UtilityFunctions
    {
        #region Fuzioni di estensione
        public static class CloneExtension
        {
            private static MemoryStream m_MemoryStream = new MemoryStream(c_MemoryStreamInitialCapability);
            /// <summary>
            /// 51200*4 = 204800 bytes, the 200Kb initial capacity; being const, it is set before
            /// the static stream above is created.
            /// </summary>
            private const int c_MemoryStreamInitialCapability = 51200*4; //200Kb

            /// <summary>
            /// Copies every field of the VAT rate into a new object, so changing the copy leaves the
            /// source as it was.
            /// </summary>
            static public InfoAliquoIva MakeClone(InfoAliquoIva data)
            {
                var vcRet = new InfoAliquoIva()
                {
                    fcValid = data.fcValid,
                    ProgressivoNelloScontrino = data.ProgressivoNelloScontrino,
                    vcFiller1 = data.vcFiller1,
                    vcFiller2 = data.vcFiller2,
                    vcL1 = data.vcL1,
                    vcL2 = data.vcL2,
                    vcRectag = data.vcRectag,
                    vdAliquota = data.vdAliquota,
                    vdImponibile = data.vdImponibile,

                };
                return vcRet;
            }
        }
        #endregion
    }
}
