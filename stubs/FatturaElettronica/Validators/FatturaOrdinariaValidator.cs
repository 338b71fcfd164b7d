// Stands in for FatturaElettronica.Validators.FatturaOrdinariaValidator of the FatturaElettronica library:
// the FatturaPA 1.2 schema's mandatory elements, lengths and patterns (and the SdI checks on
// CodiceDestinatario, the customer's identity, Numero and Natura) for the blocks 002 writes and reads.
using FluentValidation;
using FatturaElettronica.Common;
using FatturaElettronica.Ordinaria;
using FatturaElettronica.Ordinaria.FatturaElettronicaHeader;
using FatturaElettronica.Ordinaria.FatturaElettronicaBody;
using Header = FatturaElettronica.Ordinaria.FatturaElettronicaHeader.FatturaElettronicaHeader;
using Body = FatturaElettronica.Ordinaria.FatturaElettronicaBody.FatturaElettronicaBody;

namespace FatturaElettronica.Validators
{
    /// <summary>
    /// Checks only the blocks 002 writes and reads. Code fields such as TipoDocumento,
    /// RegimeFiscale, CondizioniPagamento and ModalitaPagamento are checked here by pattern, while
    /// the library checks them against its code tables. Natura is tested only for presence against
    /// AliquotaIVA, not for a valid code, and the library's other schema and SdI checks are not
    /// made.
    /// </summary>
    public class FatturaOrdinariaValidator : AbstractValidator<FatturaOrdinaria>
    {
        const string Paese = "^[A-Z]{2}$";

        public FatturaOrdinariaValidator()
        {
            RuleFor(f => f.FatturaElettronicaHeader).SetValidator(new HeaderValidator());
            RuleFor(f => f.FatturaElettronicaBody).NotEmpty();
            RuleForEach(f => f.FatturaElettronicaBody).SetValidator(new BodyValidator());
        }

        class IdFiscaleValidator : AbstractValidator<IdFiscaleIVA>
        {
            public IdFiscaleValidator()
            {
                RuleFor(i => i.IdPaese).NotEmpty().Matches(Paese);
                RuleFor(i => i.IdCodice).NotEmpty().Length(1, 28);
            }
        }

        class AnagraficiValidator : AbstractValidator<DatiAnagrafici>
        {
            public AnagraficiValidator(bool idFiscaleIVA)
            {
                if (idFiscaleIVA) RuleFor(d => d.IdFiscaleIVA).SetValidator(new IdFiscaleValidator());
                else RuleFor(d => d.IdFiscaleIVA).SetValidator(new IdFiscaleValidator()).When(d => d.IdFiscaleIVA.IdCodice != null || d.IdFiscaleIVA.IdPaese != null);
                RuleFor(d => d.CodiceFiscale).Matches("^[A-Z0-9]{11,16}$").When(d => d.CodiceFiscale != null);
                RuleFor(d => d.Anagrafica.Denominazione).Length(1, 80).When(d => d.Anagrafica.Denominazione != null);
                RuleFor(d => d.Anagrafica.Nome).NotEmpty().WithMessage("Anagrafica: Denominazione, or Nome and Cognome, required")
                    .Length(1, 60).When(d => d.Anagrafica.Denominazione == null);
                RuleFor(d => d.Anagrafica.Cognome).NotEmpty().Length(1, 60).When(d => d.Anagrafica.Denominazione == null);
                RuleFor(d => d.Anagrafica.Nome).Null().WithMessage("Anagrafica: Denominazione excludes Nome and Cognome")
                    .When(d => d.Anagrafica.Denominazione != null);
            }
        }

        class SedeValidator : AbstractValidator<Località>
        {
            public SedeValidator()
            {
                RuleFor(s => s.Indirizzo).NotEmpty().Length(1, 60);
                RuleFor(s => s.CAP).NotEmpty().Matches("^[0-9]{5}$");
                RuleFor(s => s.Comune).NotEmpty().Length(1, 60);
                RuleFor(s => s.Provincia).Matches(Paese).When(s => s.Provincia != null);
                RuleFor(s => s.Nazione).NotEmpty().Matches(Paese);
            }
        }

        class HeaderValidator : AbstractValidator<Header>
        {
            public HeaderValidator()
            {
                RuleFor(h => h.DatiTrasmissione.IdTrasmittente).SetValidator(new IdFiscaleValidator());
                RuleFor(h => h.DatiTrasmissione.ProgressivoInvio).NotEmpty().Length(1, 10);
                RuleFor(h => h.DatiTrasmissione.FormatoTrasmissione).NotEmpty().Matches("^FP[AR]12$");
                RuleFor(h => h.DatiTrasmissione.CodiceDestinatario).NotEmpty().Length(6).WithErrorCode("00427")
                    .When(h => h.DatiTrasmissione.FormatoTrasmissione == "FPA12");
                RuleFor(h => h.DatiTrasmissione.CodiceDestinatario).NotEmpty().Length(7).WithErrorCode("00427")
                    .When(h => h.DatiTrasmissione.FormatoTrasmissione == "FPR12");
                RuleFor(h => h.DatiTrasmissione.CodiceDestinatario).Matches("^[A-Z0-9]{6,7}$");
                RuleFor(h => h.DatiTrasmissione.PECDestinatario).Length(7, 256);
                RuleFor(h => h.CedentePrestatore.DatiAnagrafici).SetValidator(new AnagraficiValidator(true));
                RuleFor(h => h.CedentePrestatore.DatiAnagrafici.RegimeFiscale).NotEmpty().Matches("^RF(0[1-9]|1[0-9])$");
                RuleFor(h => h.CedentePrestatore.Sede).SetValidator(new SedeValidator());
                RuleFor(h => h.CessionarioCommittente.DatiAnagrafici).SetValidator(new AnagraficiValidator(false));
                RuleFor(h => h.CessionarioCommittente.DatiAnagrafici.CodiceFiscale).NotEmpty().WithErrorCode("00417")
                    .When(h => h.CessionarioCommittente.DatiAnagrafici.IdFiscaleIVA.IdCodice == null)
                    .WithMessage("CessionarioCommittente: IdFiscaleIVA or CodiceFiscale required");
                RuleFor(h => h.CessionarioCommittente.Sede).SetValidator(new SedeValidator());
                RuleFor(h => h.TerzoIntermediarioOSoggettoEmittente.DatiAnagrafici).SetValidator(new AnagraficiValidator(false))
                    .When(h => h.TerzoIntermediarioOSoggettoEmittente != null);
            }
        }

        class ScontoValidator : AbstractValidator<ScontoMaggiorazione>
        {
            public ScontoValidator()
            {
                RuleFor(s => s.Tipo).NotEmpty().Matches("^(SC|MG)$");
                RuleFor(s => s.Importo).NotNull().When(s => s.Percentuale == null).WithMessage("ScontoMaggiorazione: Percentuale or Importo required");
            }
        }

        class BodyValidator : AbstractValidator<Body>
        {
            public BodyValidator()
            {
                RuleFor(b => b.DatiGenerali.DatiGeneraliDocumento.TipoDocumento).NotEmpty().Matches("^TD(0[1-6]|1[6-9]|2[0-8])$");
                RuleFor(b => b.DatiGenerali.DatiGeneraliDocumento.Divisa).NotEmpty().Matches("^[A-Z]{3}$");
                RuleFor(b => b.DatiGenerali.DatiGeneraliDocumento.Data).NotEmpty();
                RuleFor(b => b.DatiGenerali.DatiGeneraliDocumento.Numero).NotEmpty().Length(1, 20)
                    .Matches("[0-9]").WithErrorCode("00425");
                RuleForEach(b => b.DatiGenerali.DatiGeneraliDocumento.ScontoMaggiorazione).SetValidator(new ScontoValidator());
                RuleForEach(b => b.DatiGenerali.DatiGeneraliDocumento.Causale).Length(1, 200);
                RuleForEach(b => b.DatiGenerali.DatiDDT).ChildRules(d =>
                {
                    d.RuleFor(x => x.NumeroDDT).NotEmpty().Length(1, 20);
                    d.RuleFor(x => x.DataDDT).NotEmpty();
                });
                RuleFor(b => b.DatiBeniServizi.DettaglioLinee).NotEmpty();
                RuleForEach(b => b.DatiBeniServizi.DettaglioLinee).ChildRules(l =>
                {
                    l.RuleFor(x => x.NumeroLinea).InclusiveBetween(1, 9999);
                    l.RuleFor(x => x.TipoCessionePrestazione).Matches("^(SC|PR|AB|AC)$");
                    l.RuleFor(x => x.Descrizione).NotEmpty().Length(1, 1000);
                    l.RuleFor(x => x.UnitaMisura).Length(1, 10);
                    l.RuleForEach(x => x.ScontoMaggiorazione).SetValidator(new ScontoValidator());
                    l.RuleFor(x => x.Natura).NotEmpty().When(x => x.AliquotaIVA == 0).WithErrorCode("00400");
                    l.RuleFor(x => x.Natura).Null().When(x => x.AliquotaIVA != 0).WithErrorCode("00401");
                    l.RuleForEach(x => x.AltriDatiGestionali).ChildRules(a => a.RuleFor(x => x.TipoDato).NotEmpty().Length(1, 10));
                });
                RuleFor(b => b.DatiBeniServizi.DatiRiepilogo).NotEmpty();
                RuleForEach(b => b.DatiBeniServizi.DatiRiepilogo).ChildRules(r =>
                {
                    r.RuleFor(x => x.Natura).NotEmpty().When(x => x.AliquotaIVA == 0).WithErrorCode("00429");
                    r.RuleFor(x => x.Natura).Null().When(x => x.AliquotaIVA != 0).WithErrorCode("00430");
                    r.RuleFor(x => x.EsigibilitaIVA).Matches("^[IDS]$");
                    r.RuleFor(x => x.RiferimentoNormativo).Length(1, 100);
                });
                RuleForEach(b => b.DatiPagamento).ChildRules(p =>
                {
                    p.RuleFor(x => x.CondizioniPagamento).NotEmpty().Matches("^TP0[1-3]$");
                    p.RuleFor(x => x.DettaglioPagamento).NotEmpty();
                    p.RuleForEach(x => x.DettaglioPagamento).ChildRules(d =>
                    {
                        d.RuleFor(x => x.ModalitaPagamento).NotEmpty().Matches("^MP(0[1-9]|1[0-9]|2[0-3])$");
                        d.RuleFor(x => x.IBAN).Matches("^[A-Z]{2}[0-9]{2}[A-Z0-9]{11,30}$");
                        d.RuleFor(x => x.ABI).Matches("^[0-9]{5}$");
                        d.RuleFor(x => x.CAB).Matches("^[0-9]{5}$");
                    });
                });
            }
        }
    }
}
