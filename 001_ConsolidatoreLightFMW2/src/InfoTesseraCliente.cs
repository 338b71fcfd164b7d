/*
 * Builds a CUSTOMER_SCT copy that keeps code, type, store and filler fields, plus the receipt
 * position passed by the caller.
 */
using LibUtilitySct;

namespace ConsolidatoreLightFMW2
{
    public class InfoTesseraCliente : CUSTOMER_SCT
    {
        public int ProgressivoNelloScontrino;

		public InfoTesseraCliente()
		{
			ProgressivoNelloScontrino = 0;
		}

		/// <summary>
		/// The default constructor sets only the position, to 0; this one stores Posizione
		/// unchecked.
		/// </summary>
		public InfoTesseraCliente(CUSTOMER_SCT vCustomer, int Posizione)
		{
            ProgressivoNelloScontrino = Posizione;

            vcL1 = vCustomer.vcL1;
            vcRectag = vCustomer.vcRectag;
            fcValid = vCustomer.fcValid;
            acCode = vCustomer.acCode;
            vdIva = vCustomer.vdIva;
            vcFiller1 = vCustomer.vcFiller1;
            vcFiller2 = vCustomer.vcFiller2;
            vsType = vCustomer.vsType;
            acNegozioPerRitiro = vCustomer.acNegozioPerRitiro;
            vcFiller4 = vCustomer.vcFiller4;
            asTipoCliente = vCustomer.asTipoCliente;
            vcFiller3 = vCustomer.vcFiller3;
            vcL2 = vCustomer.vcL2;
        }
    }
}
