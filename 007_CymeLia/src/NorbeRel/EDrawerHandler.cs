/*
 * Maps two authorized POST routes under /edrawer that write cash-drawer data through the DBParams
 * given to the constructor. Each body first goes through its FluentValidation validator. A
 * transaction becomes one header row plus detail rows keyed by the header's ID. A clear request
 * returns DelItems' result as deleted.
 */
using System;
using CymeLia;
using FluentValidation;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using Sydadex.Doc;
using Sydadex.Doc.EDrawerTransactionDetails;
using static Sydadex.DB.SqlServer.MSSqlServer;
using Tipo = Sydadex.Base.Enumerati.EDrawerTransactionDetails_Tipo;

namespace NorbeRel.EDrawer
{
    /// <summary>Cash-drawer routes: store a transaction (header and one detail per denomination list), clear a drawer's transactions of a day.</summary>
    public class EDrawerHandler(DBParams dbParams)
    {
        public void MapEndpoints(WebApplication app)
        {
            var group = app.MapAuthorizedGroup("/edrawer");
            group.MapPost("/transaction", (EDrawerTrans trans, IValidator<EDrawerTrans> validator) =>
                Validated(validator.Validate(trans), () => Results.Ok(new { id = Store(trans) })));
            group.MapPost("/clear", (ClearEDrawerTransParams clear, IValidator<ClearEDrawerTransParams> validator) =>
                Validated(validator.Validate(clear), () =>
                {
                    using var transactions = new EDrawerTransactions(dbParams);
                    return Results.Ok(new { deleted = transactions.DelItems(clear.codPV, clear.codEDrawer, clear.data) });
                }));
        }

        /// <summary>
        /// handle runs only for a valid result, so a rejected body never reaches the database; the
        /// 400 problem lists the errors under their property names.
        /// </summary>
        static IResult Validated(FluentValidation.Results.ValidationResult result, Func<IResult> handle) =>
            result.IsValid ? handle() : Results.ValidationProblem(result.ToDictionary());

        long Store(EDrawerTrans t)
        {
            var item = new EDrawerTransactions.EDrawerTransaction { CodTipo = (short)t.tipo, CodPV = t.codpv, CodCassetto = t.codcassetto, Codice = t.codice,
                Inizio = t.inizio, Fine = t.fine, ValRichiesti = t.valrichiesti, ValInseriti = t.valinseriti, ValErogati = t.valerogati, ValNonErogati = t.valnonerogati };
            // The header is added in its own using block before any detail, because every detail
            // row is keyed by item.ID.
            using (var header = new EDrawerTransactions(dbParams)) header.AddItem(item);
            using var details = new EDrawerTransactionDetails(dbParams);
            // Seven denomination lists, each paired with its detail type. A null routing filter
            // counts every entry, and a list that yields no detail, as an empty one does, adds no
            // row.
            foreach (var (list, tipo) in new[] { (t.inseriti, Tipo.Inseriti), (t.erogati, Tipo.Erogati), (t.trasferiti, Tipo.Trasferiti),
                (t.generico1, Tipo.Generico1), (t.generico2, Tipo.Generico2), (t.generico3, Tipo.Generico3), (t.generico4, Tipo.Generico4) })
                if (list.ToEDrawerTransDet(item.ID, tipo, null) is { } detail) details.AddItem(detail);
            return item.ID;
        }
    }
}
