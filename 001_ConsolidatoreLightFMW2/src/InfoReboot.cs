/*
 * Extends BOOT_SCT with a position and three strings decoded from its char arrays. The copy
 * constructor first copies the raw fields, then derives the strings, and puts NON PERVENUTO in
 * place of an empty model or firmware string. The default constructor leaves all three strings
 * empty, without the placeholder, and the position 0.
 */
using System;
using LibUtilitySct;

namespace ConsolidatoreLightFMW2
{
    public class InfoReboot:BOOT_SCT
    {
        public Int32 ProgressivoNelloScontrino;
        
        public string RevisioneApplicativo;
        public string ModelloAndProduttoreFPU;
        public string RevisioneFimwareFPU;

        public InfoReboot()
            : base()
        {
            this.ProgressivoNelloScontrino = 0;
            this.RevisioneApplicativo = String.Empty;
            this.ModelloAndProduttoreFPU = String.Empty;
            this.RevisioneFimwareFPU = String.Empty;
        }
        public InfoReboot(BOOT_SCT vReboot, int Posizione) 
        {
            this.ProgressivoNelloScontrino = Posizione;
            this.vcL1 = vReboot.vcL1;
            this.vcRectag = vReboot.vcRectag;
            this.fcValid = vReboot.fcValid;
            this.vcFiller = vReboot.vcFiller;
            this.acPposRev = vReboot.acPposRev;
            this.acTipo_Produttore_FPU = vReboot.acTipo_Produttore_FPU;
            this.acRevFirmware_FPU = vReboot.acRevFirmware_FPU;
            this.vcFlussoDati = vReboot.vcFlussoDati;
            this.vcFiller2 = vReboot.vcFiller2;
            this.vcL2 = vReboot.vcL2;

            // Each array becomes text with NULs turned into spaces and the ends trimmed, so an
            // all-NUL or all-space field gives an empty string.
            this.RevisioneApplicativo = new string(vReboot.acPposRev).Replace('\0', ' ').Trim();
            this.ModelloAndProduttoreFPU = new string(vReboot.acTipo_Produttore_FPU).Replace('\0', ' ').Trim();
            this.RevisioneFimwareFPU = new string(vReboot.acRevFirmware_FPU).Replace('\0', ' ').Trim();

            // Only these two strings get the NON PERVENUTO placeholder when empty.
            // RevisioneApplicativo may stay empty.
            if (this.ModelloAndProduttoreFPU.CompareTo(string.Empty) == 0)
                this.ModelloAndProduttoreFPU = "NON PERVENUTO";
            if (this.RevisioneFimwareFPU.CompareTo(string.Empty) == 0)
                this.RevisioneFimwareFPU = "NON PERVENUTO";
        }

    }
}
