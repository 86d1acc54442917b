/*
 * Hosts a small Web API in memory so tests can send requests through the HMAC and token filters
 * without a socket. Each route wears one filter attribute; two subclasses set the token filter up
 * with a required claim header or with their own key and validation settings. NewClient wires the
 * attribute routes into an HttpServer that a new HttpClient uses as its handler.
 */
using Microsoft.IdentityModel.Tokens;
using R_AuthProviderCommon.Attributes;
using R_AuthProviderCommon.DTOs;
using System;
using System.Net.Http;
using System.Web.Http;

namespace RAuthProvider.Tests
{
    /// <summary>A tiny API behind 006's filters, served in memory.</summary>
    public class ProbeController : ApiController
    {
        [HttpPost, Route("probe/hmac"), HMACAuthentication]
        public string Hmac() => "hmac ok";

        [HttpGet, Route("probe/jwt"), TokenAuthorization]
        public string Jwt() => "jwt ok";

        [HttpGet, Route("probe/jwt-company"), CompanyTokenAuthorization]
        public string JwtCompany() => "jwt company ok";

        [HttpGet, Route("probe/jwt-partner"), PartnerTokenAuthorization]
        public string JwtPartner() => "jwt partner ok";

        /// <summary>
        /// The action throws after the filter lets the request through, so a test can see how an
        /// action's failure reaches the caller; the token tests expect 500 with "Internal Server
        /// Error".
        /// </summary>
        [HttpGet, Route("probe/jwt-throws"), TokenAuthorization]
        public string JwtThrows() => throw new InvalidOperationException("the action failed");
    }

    /// <summary>A caller's TokenAuthorization that also wants the CCOMPANY_ID header to match the token's claim.</summary>
    public class CompanyTokenAuthorizationAttribute : TokenAuthorizationAttribute
    {
        public CompanyTokenAuthorizationAttribute()
            : base(new R_TokenAuthorizationParameterDTO { customClaims = new[] { "CCOMPANY_ID" } }) { }
    }

    /// <summary>A caller's TokenAuthorization with its own secret key and its own validation parameters.</summary>
    public class PartnerTokenAuthorizationAttribute : TokenAuthorizationAttribute
    {
        public const string PartnerKey = "partner-secret-key-of-32-bytes-or-more";

        public PartnerTokenAuthorizationAttribute()
            : base(new R_TokenAuthorizationParameterDTO
            {
                customSecretKey = PartnerKey,
                tokenValidationParameters = new TokenValidationParameters { ValidateAudience = false }
            }) { }
    }

    public static class ProbeServer
    {
        public static HttpClient NewClient()
        {
            var loConfig = new HttpConfiguration();
            loConfig.MapHttpAttributeRoutes();
            loConfig.IncludeErrorDetailPolicy = IncludeErrorDetailPolicy.Always;
            // Initialising the configuration builds the attribute routes mapped above; the base
            // address lets tests send relative paths such as "probe/hmac".
            loConfig.EnsureInitialized();
            return new HttpClient(new HttpServer(loConfig)) { BaseAddress = new Uri("http://localhost/") };
        }
    }
}
