/*
 * Maps an authorized POST /receipt/{codPV}. It reads DBParams from configuration on each request,
 * resolves the store code and passes the body's raw JSON text to ImportDatacollect for that store.
 */
using System.Text.Json;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.Configuration;
using Sydadex.Anag;
using Sydadex.DataExchange;
using Sydadex.Settings;
using static Sydadex.DB.SqlServer.MSSqlServer;

namespace NorbeRel.Handlers
{
    /// <summary>Receipt route: one receipt (JSON) for the store with that code, handed to ImportDatacollect with the DBParams from configuration.</summary>
    public class ReceiptHandler
    {
        public void MapEndpoints(WebApplication app)
        {
            app.MapAuthorizedGroup("/receipt").MapPost("/{codPV}", (string codPV, JsonElement receipt, IConfiguration configuration) =>
            {
                var dbParams = configuration.GetSection("DBParams").Get<DBParams>();
                using var stores = new PuntiVendita(dbParams);
                var id = stores.GetItemID(codPV);
                // A negative ID means no store has that code, so the request gets 404 before any
                // import or settings access.
                if (id < 0) return Results.NotFound($"No store with code {codPV}");
                using var config = new Configurazioni(dbParams);
                new ImportDatacollect(dbParams) { Config = config }.Execute(stores.GetItem(id), receipt.GetRawText());
                return Results.Ok();
            });
        }
    }
}
