using System.Data.Common;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Routing;

namespace NorbeRel
{
    internal static class RouteGroups
    {
        /// <summary>Routes under prefix for signed-in users only; a database error becomes a 500 problem response with its message.</summary>
        internal static RouteGroupBuilder MapAuthorizedGroup(this WebApplication app, string prefix)
        {
            var group = app.MapGroup(prefix);
            group.RequireAuthorization().AddEndpointFilter(async (context, next) =>
            {
                try { return await next(context); }
                catch (DbException ex) { return Results.Problem(ex.Message, title: "SQL Server error"); }
            });
            return group;
        }
    }
}
