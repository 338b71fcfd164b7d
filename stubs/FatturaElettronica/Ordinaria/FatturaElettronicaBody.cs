// Stands in for FatturaElettronica.Ordinaria.FatturaElettronicaBody of the FatturaElettronica library:
// the FatturaPA 1.2 body blocks (general data, order and DDT references, lines, VAT summaries, payments) that 002 reads.
using System;
using System.Collections.Generic;
using System.Xml.Linq;
using FatturaElettronica.Common;

namespace FatturaElettronica.Ordinaria.FatturaElettronicaBody
{
    /// <summary>
    /// Holds only the body blocks 002 reads, each filled by its own Read from the child element of
    /// the same local name. The library's body also has DatiVeicoli and Allegati, its DatiGenerali
    /// has contract, convention, linked-invoice and transport blocks, and its DatiGeneraliDocumento
    /// has withholding, stamp duty and pension fund data, none of which this stub reads or keeps.
    /// </summary>
    public class FatturaElettronicaBody : IXmlRead
    {
        public DatiGenerali DatiGenerali { get; set; } = new DatiGenerali();
        public DatiBeniServizi DatiBeniServizi { get; set; } = new DatiBeniServizi();
        public List<DatiPagamento> DatiPagamento { get; set; } = new List<DatiPagamento>();

        void IXmlRead.Read(XElement e)
        {
            e.O("DatiGenerali", DatiGenerali);
            e.O("DatiBeniServizi", DatiBeniServizi);
            DatiPagamento = e.L<DatiPagamento>("DatiPagamento");
        }
    }

    public class DatiGenerali : IXmlRead
    {
        public DatiGeneraliDocumento DatiGeneraliDocumento { get; set; } = new DatiGeneraliDocumento();
        public List<DatiDocumento> DatiOrdineAcquisto { get; set; } = new List<DatiDocumento>();
        public List<DatiDDT> DatiDDT { get; set; } = new List<DatiDDT>();

        void IXmlRead.Read(XElement e)
        {
            e.O("DatiGeneraliDocumento", DatiGeneraliDocumento);
            DatiOrdineAcquisto = e.L<DatiDocumento>("DatiOrdineAcquisto");
            DatiDDT = e.L<DatiDDT>("DatiDDT");
        }
    }

    public class DatiGeneraliDocumento : IXmlRead
    {
        public string TipoDocumento { get; set; }
        public string Divisa { get; set; }
        public DateTime Data { get; set; }
        public string Numero { get; set; }
        public List<ScontoMaggiorazione> ScontoMaggiorazione { get; set; } = new List<ScontoMaggiorazione>();
        public decimal? ImportoTotaleDocumento { get; set; }
        public decimal? Arrotondamento { get; set; }
        public List<string> Causale { get; set; } = new List<string>();
        public string Art73 { get; set; }

        void IXmlRead.Read(XElement e)
        {
            TipoDocumento = e.S("TipoDocumento"); Divisa = e.S("Divisa"); Data = e.T("Data") ?? default(DateTime);
            Numero = e.S("Numero");
            ScontoMaggiorazione = e.L<ScontoMaggiorazione>("ScontoMaggiorazione");
            ImportoTotaleDocumento = e.D("ImportoTotaleDocumento"); Arrotondamento = e.D("Arrotondamento");
            foreach (var c in e.All("Causale")) Causale.Add(c.Value);
            Art73 = e.S("Art73");
        }
    }

    public class ScontoMaggiorazione : IXmlRead
    {
        public string Tipo { get; set; }
        public decimal? Percentuale { get; set; }
        public decimal? Importo { get; set; }

        void IXmlRead.Read(XElement e) { Tipo = e.S("Tipo"); Percentuale = e.D("Percentuale"); Importo = e.D("Importo"); }
    }

    public class DatiDDT : IXmlRead
    {
        public string NumeroDDT { get; set; }
        public DateTime DataDDT { get; set; }

        void IXmlRead.Read(XElement e) { NumeroDDT = e.S("NumeroDDT"); DataDDT = e.T("DataDDT") ?? default(DateTime); }
    }

    public class DatiBeniServizi : IXmlRead
    {
        public List<DettaglioLinee> DettaglioLinee { get; set; } = new List<DettaglioLinee>();
        public List<DatiRiepilogo> DatiRiepilogo { get; set; } = new List<DatiRiepilogo>();

        void IXmlRead.Read(XElement e)
        {
            DettaglioLinee = e.L<DettaglioLinee>("DettaglioLinee");
            DatiRiepilogo = e.L<DatiRiepilogo>("DatiRiepilogo");
        }
    }

    public class DettaglioLinee : IXmlRead
    {
        public int NumeroLinea { get; set; }
        public string TipoCessionePrestazione { get; set; }
        public List<CodiceArticolo> CodiceArticolo { get; set; } = new List<CodiceArticolo>();
        public string Descrizione { get; set; }
        public decimal? Quantita { get; set; }
        public string UnitaMisura { get; set; }
        public DateTime? DataInizioPeriodo { get; set; }
        public DateTime? DataFinePeriodo { get; set; }
        public decimal PrezzoUnitario { get; set; }
        public List<ScontoMaggiorazione> ScontoMaggiorazione { get; set; } = new List<ScontoMaggiorazione>();
        public decimal PrezzoTotale { get; set; }
        public decimal AliquotaIVA { get; set; }
        public string Natura { get; set; }
        public List<AltriDatiGestionali> AltriDatiGestionali { get; set; } = new List<AltriDatiGestionali>();

        void IXmlRead.Read(XElement e)
        {
            NumeroLinea = e.I("NumeroLinea") ?? 0; TipoCessionePrestazione = e.S("TipoCessionePrestazione");
            CodiceArticolo = e.L<CodiceArticolo>("CodiceArticolo");
            Descrizione = e.S("Descrizione"); Quantita = e.D("Quantita"); UnitaMisura = e.S("UnitaMisura");
            DataInizioPeriodo = e.T("DataInizioPeriodo"); DataFinePeriodo = e.T("DataFinePeriodo");
            PrezzoUnitario = e.D("PrezzoUnitario") ?? 0;
            ScontoMaggiorazione = e.L<ScontoMaggiorazione>("ScontoMaggiorazione");
            PrezzoTotale = e.D("PrezzoTotale") ?? 0; AliquotaIVA = e.D("AliquotaIVA") ?? 0;
            Natura = e.S("Natura");
            AltriDatiGestionali = e.L<AltriDatiGestionali>("AltriDatiGestionali");
        }
    }

    public class CodiceArticolo : IXmlRead
    {
        public string CodiceTipo { get; set; }
        public string CodiceValore { get; set; }

        void IXmlRead.Read(XElement e) { CodiceTipo = e.S("CodiceTipo"); CodiceValore = e.S("CodiceValore"); }
    }

    public class AltriDatiGestionali : IXmlRead
    {
        public string TipoDato { get; set; }
        public string RiferimentoTesto { get; set; }
        public decimal? RiferimentoNumero { get; set; }
        public DateTime? RiferimentoData { get; set; }

        void IXmlRead.Read(XElement e)
        {
            TipoDato = e.S("TipoDato"); RiferimentoTesto = e.S("RiferimentoTesto");
            RiferimentoNumero = e.D("RiferimentoNumero"); RiferimentoData = e.T("RiferimentoData");
        }
    }

    /// <summary>
    /// The library's summary also has SpeseAccessorie and Arrotondamento, which this stub neither
    /// reads nor keeps.
    /// </summary>
    public class DatiRiepilogo : IXmlRead
    {
        public decimal AliquotaIVA { get; set; }
        public string Natura { get; set; }
        public decimal ImponibileImporto { get; set; }
        public decimal Imposta { get; set; }
        public string EsigibilitaIVA { get; set; }
        public string RiferimentoNormativo { get; set; }

        void IXmlRead.Read(XElement e)
        {
            AliquotaIVA = e.D("AliquotaIVA") ?? 0; Natura = e.S("Natura");
            ImponibileImporto = e.D("ImponibileImporto") ?? 0; Imposta = e.D("Imposta") ?? 0;
            EsigibilitaIVA = e.S("EsigibilitaIVA"); RiferimentoNormativo = e.S("RiferimentoNormativo");
        }
    }

    public class DatiPagamento : IXmlRead
    {
        public string CondizioniPagamento { get; set; }
        public List<DettaglioPagamento> DettaglioPagamento { get; set; } = new List<DettaglioPagamento>();

        void IXmlRead.Read(XElement e)
        {
            CondizioniPagamento = e.S("CondizioniPagamento");
            DettaglioPagamento = e.L<DettaglioPagamento>("DettaglioPagamento");
        }
    }

    /// <summary>
    /// The library's payment detail also carries the bank name, the BIC and the payee's identity,
    /// which are missing here.
    /// </summary>
    public class DettaglioPagamento : IXmlRead
    {
        public string Beneficiario { get; set; }
        public string ModalitaPagamento { get; set; }
        public DateTime? DataRiferimentoTerminiPagamento { get; set; }
        public int? GiorniTerminiPagamento { get; set; }
        public DateTime? DataScadenzaPagamento { get; set; }
        public decimal ImportoPagamento { get; set; }
        public string IBAN { get; set; }
        public string ABI { get; set; }
        public string CAB { get; set; }
        public decimal? ScontoPagamentoAnticipato { get; set; }
        public DateTime? DataLimitePagamentoAnticipato { get; set; }
        public decimal? PenalitaPagamentiRitardati { get; set; }
        public DateTime? DataDecorrenzaPenale { get; set; }
        public string CodicePagamento { get; set; }

        void IXmlRead.Read(XElement e)
        {
            Beneficiario = e.S("Beneficiario"); ModalitaPagamento = e.S("ModalitaPagamento");
            DataRiferimentoTerminiPagamento = e.T("DataRiferimentoTerminiPagamento");
            GiorniTerminiPagamento = e.I("GiorniTerminiPagamento"); DataScadenzaPagamento = e.T("DataScadenzaPagamento");
            ImportoPagamento = e.D("ImportoPagamento") ?? 0;
            IBAN = e.S("IBAN"); ABI = e.S("ABI"); CAB = e.S("CAB");
            ScontoPagamentoAnticipato = e.D("ScontoPagamentoAnticipato"); DataLimitePagamentoAnticipato = e.T("DataLimitePagamentoAnticipato");
            PenalitaPagamentiRitardati = e.D("PenalitaPagamentiRitardati"); DataDecorrenzaPenale = e.T("DataDecorrenzaPenale");
            CodicePagamento = e.S("CodicePagamento");
        }
    }
}
