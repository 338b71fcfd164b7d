// Stands in for FatturaElettronica.Common of the FatturaElettronica library: the identity, name,
// address and document-reference blocks shared by the FatturaPA 1.2 header and body.
using System;
using System.Xml.Linq;

namespace FatturaElettronica.Common
{
    public class IdFiscaleIVA : IXmlRead
    {
        public string IdPaese { get; set; }
        public string IdCodice { get; set; }

        void IXmlRead.Read(XElement e) { IdPaese = e.S("IdPaese"); IdCodice = e.S("IdCodice"); }
    }

    /// <summary>
    /// Reads no CodEORI, which the FatturaPA schema's Anagrafica block and the library's class also
    /// carry.
    /// </summary>
    public class DenominazioneNomeCognome : IXmlRead
    {
        public string Denominazione { get; set; }
        public string Nome { get; set; }
        public string Cognome { get; set; }
        public string Titolo { get; set; }
        public string CognomeNome => $"{Cognome} {Nome}".Trim();

        void IXmlRead.Read(XElement e)
        {
            Denominazione = e.S("Denominazione"); Nome = e.S("Nome"); Cognome = e.S("Cognome");
            Titolo = e.S("Titolo");
        }
    }

    public class DatiAnagrafici : IXmlRead
    {
        public IdFiscaleIVA IdFiscaleIVA { get; set; } = new IdFiscaleIVA();
        public string CodiceFiscale { get; set; }
        public DenominazioneNomeCognome Anagrafica { get; set; } = new DenominazioneNomeCognome();

        void IXmlRead.Read(XElement e) => Read(e);
        internal virtual void Read(XElement e)
        {
            e.O("IdFiscaleIVA", IdFiscaleIVA);
            CodiceFiscale = e.S("CodiceFiscale");
            e.O("Anagrafica", Anagrafica);
        }
    }

    /// <summary>
    /// Reads no NumeroCivico, which the schema's address block has between Indirizzo and CAP, as
    /// the library's class does.
    /// </summary>
    public class Località : IXmlRead
    {
        public string Indirizzo { get; set; }
        public string CAP { get; set; }
        public string Comune { get; set; }
        public string Provincia { get; set; }
        public string Nazione { get; set; }

        void IXmlRead.Read(XElement e)
        {
            Indirizzo = e.S("Indirizzo"); CAP = e.S("CAP");
            Comune = e.S("Comune"); Provincia = e.S("Provincia"); Nazione = e.S("Nazione");
        }
    }

    // DatiOrdineAcquisto (the schema's DatiDocumentiCorrelatiType).
    public class DatiDocumento : IXmlRead
    {
        public string IdDocumento { get; set; }
        public DateTime? Data { get; set; }

        void IXmlRead.Read(XElement e) { IdDocumento = e.S("IdDocumento"); Data = e.T("Data"); }
    }
}
