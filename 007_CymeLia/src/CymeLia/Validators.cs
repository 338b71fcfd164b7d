/*
 * FluentValidation rules for the two cash-drawer request bodies: a transaction needs codpv, inizio
 * and fine set, and a clear request needs codPV and data; no other field is checked.
 */
using FluentValidation;

namespace CymeLia
{
    public class EDrawerTransValidator : AbstractValidator<EDrawerTrans>
    {
        public EDrawerTransValidator()
        {
            RuleFor(t => t.codpv).NotEmpty();
            RuleFor(t => t.inizio).NotEmpty();
            RuleFor(t => t.fine).NotEmpty();
        }
    }

    public class ClearEDrawerTransParamsValidator : AbstractValidator<ClearEDrawerTransParams>
    {
        public ClearEDrawerTransParamsValidator()
        {
            RuleFor(p => p.codPV).NotEmpty();
            RuleFor(p => p.data).NotEmpty();
        }
    }
}
