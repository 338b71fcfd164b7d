// Stands in for FatturaElettronica.Ordinaria.FatturaOrdinaria of the FatturaElettronica library:
// one FatturaPA 1.2 file (a header and one or more bodies), created for a profile and filled from XML.
using System.Collections.Generic;
using System.IO;
using System.Xml.Linq;
using FatturaElettronica.Defaults;
using Header = FatturaElettronica.Ordinaria.FatturaElettronicaHeader.FatturaElettronicaHeader;
using Body = FatturaElettronica.Ordinaria.FatturaElettronicaBody.FatturaElettronicaBody;

namespace FatturaElettronica.Ordinaria
{
    public class FatturaOrdinaria
    {
        private readonly Instance _instance;

        public Header FatturaElettronicaHeader { get; private set; }
        public List<Body> FatturaElettronicaBody { get; private set; }

        private FatturaOrdinaria(Instance instance) { _instance = instance; Reset(); }

        public static FatturaOrdinaria CreateInstance(Instance instance) => new FatturaOrdinaria(instance);

        // Back to the profile's empty invoice: FormatoTrasmissione FPA12 or FPR12.
        private void Reset()
        {
            FatturaElettronicaHeader = new Header();
            FatturaElettronicaHeader.DatiTrasmissione.FormatoTrasmissione = _instance == Instance.PubblicaAmministrazione ? "FPA12" : "FPR12";
            FatturaElettronicaBody = new List<Body>();
        }

        // Each read starts from the empty invoice, so nothing of a previously read file remains.
        internal void Read(XDocument doc)
        {
            var root = doc.Root;
            if (root == null || root.Name.LocalName != "FatturaElettronica")
                throw new InvalidDataException($"Not a FatturaPA document: root <{root?.Name.LocalName}>");
            Reset();
            root.O("FatturaElettronicaHeader", FatturaElettronicaHeader);
            FatturaElettronicaBody = root.L<Body>("FatturaElettronicaBody");
        }
    }
}
