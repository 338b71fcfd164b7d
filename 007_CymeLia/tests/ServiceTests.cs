/*
 * Integration tests that start the real Program in memory through WebApplicationFactory and post
 * JSON with Basic credentials. They cover the refusals first: a missing, wrong or undecodable
 * credential gets 401, and a body that fails validation gets 400 naming the field. The remaining
 * tests show that authenticated requests get as far as the database layer, that no routes are
 * mapped without DBParams, and how a denomination list folds into one detail record.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading.Tasks;
using CymeLia;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Mvc.Testing;
using Microsoft.Extensions.Configuration;
using Xunit;
using Tipo = Sydadex.Base.Enumerati.EDrawerTransactionDetails_Tipo;

public class ServiceTests
{
    // The real Program with its appsettings (Development: user demo/demo, DBParams on 127.0.0.1).
    static readonly WebApplicationFactory<Program> Service = new();
    const string Trans = """{"tipo":1,"codpv":"001","codcassetto":1,"codice":7,"inizio":"2026-12-15T08:00:00","fine":"2026-12-15T08:00:05","inseriti":[{"valore":500,"quantita":1,"routing":1}]}""";

    static Task<HttpResponseMessage> Post(HttpClient client, string route, string json, string credentials = "demo:demo")
    {
        var request = new HttpRequestMessage(HttpMethod.Post, route) { Content = new StringContent(json, Encoding.UTF8, "application/json") };
        // A null credential sends no header. A value with a colon is base64-encoded as
        // user:password, and any other value is sent as is, which lets a test send a malformed
        // token.
        if (credentials != null)
            request.Headers.Authorization = new AuthenticationHeaderValue("Basic", credentials.Contains(':') ? Convert.ToBase64String(Encoding.UTF8.GetBytes(credentials)) : credentials);
        return client.SendAsync(request);
    }

    /// <summary>
    /// null yields NoResult, demo:wrong fails the repository check and not-base64! fails base64
    /// decoding; all three end in the 401 challenge.
    /// </summary>
    [Theory]
    [InlineData(null)]
    [InlineData("demo:wrong")]
    [InlineData("not-base64!")]
    public async Task WithoutValidCredentialsIsRefused(string credentials) =>
        Assert.Equal(HttpStatusCode.Unauthorized, (await Post(Service.CreateClient(), "/edrawer/transaction", Trans, credentials)).StatusCode);

    [Theory]
    [InlineData("/edrawer/transaction", """{"tipo":1,"codcassetto":1}""", "codpv")]
    [InlineData("/edrawer/clear", """{"codPV":"001","codEDrawer":1}""", "data")]
    public async Task BodyRefusedByValidatorIs400(string route, string json, string field)
    {
        var response = await Post(Service.CreateClient(), route, json);
        Assert.Equal(HttpStatusCode.BadRequest, response.StatusCode);
        // The validation problem body keys its errors by property name, so the missing field shows
        // up as a quoted JSON key.
        Assert.Contains($"\"{field}\"", await response.Content.ReadAsStringAsync());
    }

    [Theory]
    [InlineData("/edrawer/transaction", Trans)]
    [InlineData("/edrawer/clear", """{"codPV":"001","codEDrawer":1,"data":"2026-12-15"}""")]
    [InlineData("/receipt/001", """{"Testata":{}}""")]
    public async Task AuthenticatedRouteReachesTheConfiguredSqlServer(string route, string json)
    {
        var response = await Post(Service.CreateClient(), route, json);
        // A 500 whose body mentions SQL Server comes from the DbException filter on the route
        // group, which shows that the request passed authentication and reached the database call.
        Assert.Equal(HttpStatusCode.InternalServerError, response.StatusCode);
        Assert.Contains("SQL Server", await response.Content.ReadAsStringAsync());
    }

    [Fact]
    public async Task WithoutDBParamsNoRouteIsMapped()
    {
        using var bare = Service.WithWebHostBuilder(b => b.ConfigureAppConfiguration((_, c) =>
        {
            // Clearing every source drops DBParams but keeps the demo user, so a 404 comes from
            // the routes being absent and not from authentication.
            c.Sources.Clear();
            c.AddInMemoryCollection(new Dictionary<string, string> { ["Users:demo"] = "demo" });
        }));
        Assert.Equal(HttpStatusCode.NotFound, (await Post(bare.CreateClient(), "/edrawer/transaction", Trans)).StatusCode);
        Assert.Equal(HttpStatusCode.NotFound, (await Post(bare.CreateClient(), "/receipt/001", "{}")).StatusCode);
    }

    [Fact]
    public void DenominationListBecomesDetailPerRoutingOrAll()
    {
        var items = new List<InfoTaglio>
        {
            new() { valore = 500, quantita = 3, routing = EDrawerTrans.RoutingType.recycle },
            new() { valore = 500, quantita = 2, routing = EDrawerTrans.RoutingType.cashbox },
            new() { valore = 5, quantita = 1, routing = EDrawerTrans.RoutingType.recycle },
            new() { valore = 7, quantita = 1, routing = EDrawerTrans.RoutingType.cashbox },
        };
        // With the recycle filter, the two 500 entries give 3 and the 5 entry gives 1, for 1505
        // cents = 15.05; the cashbox entries are left out.
        var recycle = items.ToEDrawerTransDet(9, Tipo.Inseriti, EDrawerTrans.RoutingType.recycle);
        Assert.Equal((9L, Tipo.Inseriti, 3, 1, 15.05m), (recycle.IDEDrawerTrans, recycle.Tipo, recycle.Qta00500, recycle.Qta00005, recycle.ValTotale));
        // With no filter, 3 + 2 = 5 pieces of 500 give 2500, plus 5 and 7, totalling 2512 = 25.12.
        // The 7 entry has no denomination column but still counts in ValTotale.
        var all = items.ToEDrawerTransDet(9, Tipo.Inseriti, null);
        Assert.Equal((5, 1, 25.12m), (all.Qta00500, all.Qta00005, all.ValTotale));
        // An empty list yields null, which is how Store skips absent lists.
        Assert.Null(new List<InfoTaglio>().ToEDrawerTransDet(9, Tipo.Erogati, null));
    }
}
