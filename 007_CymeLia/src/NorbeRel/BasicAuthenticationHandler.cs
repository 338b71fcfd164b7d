/*
 * Authenticates ASP.NET Core requests from an HTTP Basic Authorization header.
 * HandleAuthenticateAsync decodes the user:password pair and asks IUserRepository to accept it. On
 * success it issues a ticket for this scheme whose principal has one Name claim holding the user
 * name. HandleChallengeAsync adds the Basic realm header to the default 401.
 */
using System;
using System.Net.Http.Headers;
using System.Security.Claims;
using System.Text;
using System.Text.Encodings.Web;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Authentication;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Options;

namespace NorbeRel.Authentication
{
    /// <summary>Basic authentication: the "Authorization: Basic" header's user and password, checked by IUserRepository.</summary>
    public class BasicAuthenticationHandler(IOptionsMonitor<AuthenticationSchemeOptions> options, ILoggerFactory logger, UrlEncoder encoder, IUserRepository users)
        : AuthenticationHandler<AuthenticationSchemeOptions>(options, logger, encoder)
    {
        protected override Task<AuthenticateResult> HandleAuthenticateAsync()
        {
            // A missing header or a non-Basic scheme gives NoResult rather than Fail, so the
            // request stays anonymous and the authorization requirement triggers the challenge.
            if (!AuthenticationHeaderValue.TryParse(Request.Headers.Authorization, out var header) || !"Basic".Equals(header.Scheme, StringComparison.OrdinalIgnoreCase))
                return Task.FromResult(AuthenticateResult.NoResult());
            string[] credentials;
            // Splitting into at most two parts keeps any colons in the password, so "demo:a:b"
            // gives user demo and password a:b. A null parameter decodes to an empty string, which
            // splits into one part and fails the check below.
            try { credentials = Encoding.UTF8.GetString(Convert.FromBase64String(header.Parameter ?? "")).Split(':', 2); }
            catch (FormatException) { return Task.FromResult(AuthenticateResult.Fail("Invalid Basic credentials")); }
            if (credentials.Length != 2 || !users.Authenticate(credentials[0], credentials[1]))
                return Task.FromResult(AuthenticateResult.Fail("Invalid user name or password"));
            var principal = new ClaimsPrincipal(new ClaimsIdentity([new Claim(ClaimTypes.Name, credentials[0])], Scheme.Name));
            return Task.FromResult(AuthenticateResult.Success(new AuthenticationTicket(principal, Scheme.Name)));
        }

        protected override Task HandleChallengeAsync(AuthenticationProperties properties)
        {
            Response.Headers.WWWAuthenticate = "Basic realm=\"CymeLia\"";
            return base.HandleChallengeAsync(properties);
        }
    }
}
