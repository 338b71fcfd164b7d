// Stands in for FatturaElettronica.Ordinaria.FatturaElettronicaHeader of the FatturaElettronica library:
// the FatturaPA 1.2 header blocks (transmission, supplier, customer, third party) that 002 reads.
using System.Xml.Linq;
using FatturaElettronica.Common;

namespace FatturaElettronica.Ordinaria.FatturaElettronicaHeader
{
    /// <summary>
    /// Holds only the header blocks 002 reads. The library's header also has RappresentanteFiscale
    /// and SoggettoEmittente, and its supplier has IscrizioneREA, Contatti and
    /// StabileOrganizzazione, none of which this stub keeps.
    /// </summary>
    public class FatturaElettronicaHeader : IXmlRead
    {
        public DatiTrasmissione DatiTrasmissione { get; set; } = new DatiTrasmissione();
        public CedentePrestatore CedentePrestatore { get; set; } = new CedentePrestatore();
        public CessionarioCommittente CessionarioCommittente { get; set; } = new CessionarioCommittente();
        /// <summary>
        /// The library creates this block up front, so it is never null there.
        /// </summary>
        public TerzoIntermediarioOSoggettoEmittente TerzoIntermediarioOSoggettoEmittente { get; set; } // null when absent

        void IXmlRead.Read(XElement e)
        {
            e.O("DatiTrasmissione", DatiTrasmissione);
            e.O("CedentePrestatore", CedentePrestatore);
            e.O("CessionarioCommittente", CessionarioCommittente);
            if (e.C("TerzoIntermediarioOSoggettoEmittente") != null)
                TerzoIntermediarioOSoggettoEmittente = e.O("TerzoIntermediarioOSoggettoEmittente", new TerzoIntermediarioOSoggettoEmittente());
        }
    }

    public class DatiTrasmissione : IXmlRead
    {
        public IdFiscaleIVA IdTrasmittente { get; set; } = new IdFiscaleIVA();
        public string ProgressivoInvio { get; set; }
        public string FormatoTrasmissione { get; set; }
        public string CodiceDestinatario { get; set; }
        public ContattiTrasmittente ContattiTrasmittente { get; set; } = new ContattiTrasmittente();
        public string PECDestinatario { get; set; }

        void IXmlRead.Read(XElement e)
        {
            e.O("IdTrasmittente", IdTrasmittente);
            ProgressivoInvio = e.S("ProgressivoInvio");
            FormatoTrasmissione = e.S("FormatoTrasmissione") ?? FormatoTrasmissione;
            CodiceDestinatario = e.S("CodiceDestinatario");
            e.O("ContattiTrasmittente", ContattiTrasmittente);
            PECDestinatario = e.S("PECDestinatario");
        }
    }

    public class ContattiTrasmittente : IXmlRead
    {
        public string Telefono { get; set; }
        public string Email { get; set; }

        void IXmlRead.Read(XElement e) { Telefono = e.S("Telefono"); Email = e.S("Email"); }
    }

    public class DatiAnagraficiCedentePrestatore : DatiAnagrafici
    {
        public string RegimeFiscale { get; set; }

        internal override void Read(XElement e) { base.Read(e); RegimeFiscale = e.S("RegimeFiscale"); }
    }

    public class CedentePrestatore : IXmlRead
    {
        public DatiAnagraficiCedentePrestatore DatiAnagrafici { get; set; } = new DatiAnagraficiCedentePrestatore();
        public Località Sede { get; set; } = new Località();

        void IXmlRead.Read(XElement e) { e.O("DatiAnagrafici", DatiAnagrafici); e.O("Sede", Sede); }
    }

    public class CessionarioCommittente : IXmlRead
    {
        public DatiAnagrafici DatiAnagrafici { get; set; } = new DatiAnagrafici();
        public Località Sede { get; set; } = new Località();

        void IXmlRead.Read(XElement e) { e.O("DatiAnagrafici", DatiAnagrafici); e.O("Sede", Sede); }
    }

    public class TerzoIntermediarioOSoggettoEmittente : IXmlRead
    {
        public DatiAnagrafici DatiAnagrafici { get; set; } = new DatiAnagrafici();

        void IXmlRead.Read(XElement e) => e.O("DatiAnagrafici", DatiAnagrafici);
    }
}
