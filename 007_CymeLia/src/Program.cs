/*
 * Builds and runs the web host. It registers Swagger, validators found in this assembly, a scoped
 * user repository and a basic-authentication scheme. The receipt and drawer endpoints are mapped
 * only when database settings are present.
 */
using static Sydadex.DB.SqlServer.MSSqlServer;
using NorbeRel;
using NorbeRel.Authentication;
using NorbeRel.Handlers;
using FluentValidation;
using Microsoft.AspNetCore.Authentication;
using Microsoft.AspNetCore.Builder;
using NorbeRel.EDrawer;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;

class Program
{
    static void Main(string[] args)
    {
        var builder = WebApplication.CreateBuilder(args);

        builder.Services.AddEndpointsApiExplorer();
        builder.Services.AddSwaggerGen();
        builder.Services.AddValidatorsFromAssemblyContaining<Program>();

        builder.Services.AddScoped<IUserRepository, UserRepositoryDummy>();

        // The name given to AddAuthentication becomes the default scheme, so it has to match the
        // name passed to AddScheme.
        builder.Services.AddAuthentication("BasicAuthentication")
                .AddScheme<AuthenticationSchemeOptions, BasicAuthenticationHandler>("BasicAuthentication", null);


        builder.Services.AddAuthorization();

        var app = builder.Build();

        // Configure the HTTP request pipeline.
        if (app.Environment.IsDevelopment())
        {
            app.UseSwagger();
            app.UseSwaggerUI();
        }

        app.UseHttpsRedirection();


        DBParams baseData = null;
        var baseSection = builder.Configuration.GetSection("DBParams");
        if (baseSection is object)
        {
            // Get<DBParams>() yields null when the section holds no values. No handlers are mapped
            // then, and the app starts without receipt or drawer routes.
            baseData = baseSection.Get<DBParams>();
        }

        if ( baseData is not null ) {
            ReceiptHandler rh = new();
            rh.MapEndpoints( app );

            EDrawerHandler eh = new( baseData );
            eh.MapEndpoints( app );
        }

        app.Run();

    }
}
