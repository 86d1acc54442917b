/*
 * Drives the token filter through the in-memory probe and checks the token helpers directly.
 * Tokens come from R_AuthHelper.R_GenerateJWT with the configured key or a given one, or from
 * ExpiredToken, which builds an already expired token by hand. Issuer, audience and key are read
 * from the app's configuration section. The theory maps each case to an expected reason phrase and
 * derives the expected status from that phrase.
 */
using Microsoft.IdentityModel.JsonWebTokens;
using Microsoft.IdentityModel.Tokens;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using R_AuthProviderCommon.DTOs;
using R_AuthProviderCommon.Helpers;
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading.Tasks;
using Xunit;

namespace RAuthProvider.Tests
{
    public class TokenAuthorizationTests
    {
        /// <summary>
        /// Supplies the issuer, audience and key that generated tokens carry, as the decode checks
        /// below confirm, so hand-built tokens can match them.
        /// </summary>
        private static readonly R_AuthHelperSection Section =
            (R_AuthHelperSection)ConfigurationManager.GetSection("SollaniaSectionGroup/R_AuthHelperSection");

        private static string CompanyToken(string pcCompany) =>
            R_AuthHelper.R_GenerateJWT(new Dictionary<string, string> { { "CCOMPANY_ID", pcCompany } }).access_token;

        /// <summary>A token signed with the configured key (or the one given) whose lifetime ended a minute ago.</summary>
        private static string ExpiredToken(string pcKey = null)
        {
            // Setting exp one minute back and iat 960 seconds back gives a 900-second lifetime,
            // the same as generated tokens, so only the expiry differs.
            long liNow = DateTimeOffset.UtcNow.ToUnixTimeSeconds();
            string lcPayload = JsonConvert.SerializeObject(new Dictionary<string, object>
            {
                { "iss", Section.Issuer }, { "aud", Section.Audience }, { "exp", liNow - 60 }, { "iat", liNow - 960 }, { "CCOMPANY_ID", "RCD" }
            });
            var loKey = new SymmetricSecurityKey(Encoding.UTF8.GetBytes(pcKey ?? Section.JwtSecretKey));
            return new JsonWebTokenHandler().CreateToken(lcPayload, new SigningCredentials(loKey, "HS256"));
        }

        /// <summary>
        /// A wrong key and an expired token are both expected to get this one reason phrase.
        /// </summary>
        private const string Invalid = "Expired or invalid token";

        [Theory]
        [InlineData("probe/jwt", "valid", null, "OK")]
        [InlineData("probe/jwt", null, null, "Missing Authorization header")]
        [InlineData("probe/jwt", "other key", null, Invalid)]
        [InlineData("probe/jwt", "expired", null, Invalid)]
        [InlineData("probe/jwt-company", "valid", "rcd", "OK")]
        [InlineData("probe/jwt-company", "valid", null, "Missing header: \"CCOMPANY_ID\"")]
        [InlineData("probe/jwt-company", "valid", "XYZ", "Invalid custom claims")]
        [InlineData("probe/jwt-partner", "partner", null, "OK")]
        [InlineData("probe/jwt-partner", "valid", null, Invalid)]
        [InlineData("probe/jwt-partner", "partner expired", null, Invalid)]
        [InlineData("probe/jwt-throws", "valid", null, "Internal Server Error")]
        public async Task Token_authorization_runs_a_valid_JWT_and_refuses_the_rest(string pcPath, string pcToken, string pcCompanyHeader, string pcReason)
        {
            var loRequest = new HttpRequestMessage(HttpMethod.Get, pcPath);
            // A null token matches no case, so no Authorization header is sent.
            switch (pcToken)
            {
                case "valid": loRequest.Headers.Authorization = new AuthenticationHeaderValue("Bearer", CompanyToken("RCD")); break;
                case "other key":
                    loRequest.Headers.Authorization = new AuthenticationHeaderValue("Bearer",
                        R_AuthHelper.R_GenerateJWT("another-secret-key-of-32-bytes-or-more", new Dictionary<string, string>()).access_token);
                    break;
                case "partner":
                    // The partner route is expected to accept this token signed with the partner
                    // key and no extra claims, and to refuse one signed with the configured key.
                    loRequest.Headers.Authorization = new AuthenticationHeaderValue("Bearer",
                        R_AuthHelper.R_GenerateJWT(PartnerTokenAuthorizationAttribute.PartnerKey, new Dictionary<string, string>()).access_token);
                    break;
                case "expired": loRequest.Headers.Authorization = new AuthenticationHeaderValue("Bearer", ExpiredToken()); break;
                case "partner expired": loRequest.Headers.Authorization = new AuthenticationHeaderValue("Bearer", ExpiredToken(PartnerTokenAuthorizationAttribute.PartnerKey)); break;
            }
            // The company route compares this header with the token's CCOMPANY_ID; "rcd" passing
            // against "RCD" shows the compare ignores case.
            if (pcCompanyHeader != null) loRequest.Headers.Add("CCOMPANY_ID", pcCompanyHeader);

            using (var loClient = ProbeServer.NewClient())
            {
                var loResponse = await loClient.SendAsync(loRequest);
                // The expected status follows from the reason: OK gives 200, Internal Server Error
                // gives 500 and every refusal gives 401.
                Assert.Equal(pcReason == "OK" ? HttpStatusCode.OK
                    : pcReason == "Internal Server Error" ? HttpStatusCode.InternalServerError : HttpStatusCode.Unauthorized, loResponse.StatusCode);
                Assert.Equal(pcReason, loResponse.ReasonPhrase);
                // Every probe action's text ends in " ok", so one check covers all routes.
                if (pcReason == "OK") Assert.Contains(" ok", await loResponse.Content.ReadAsStringAsync());
            }
        }

        [Fact]
        public async Task Token_helpers_answer_from_the_token()
        {
            var loToken = R_AuthHelper.R_GenerateJWT(new Dictionary<string, string> { { "CCOMPANY_ID", "RCD" } });
            Assert.Equal("Bearer", loToken.token_type);
            // Generated tokens last 15 minutes, 900 seconds.
            Assert.Equal(15 * 60, loToken.expires_in);
            Assert.True(await R_AuthHelper.R_VerifyJWT(loToken.access_token));

            Assert.False(R_AuthHelper.R_HasTokenExpired(loToken.access_token));
            // Up to 5 seconds below 900 is allowed, to cover the time spent since generation.
            Assert.InRange(R_AuthHelper.R_GetTokenRemainingTimeInSeconds(loToken.access_token), 15 * 60 - 5, 15 * 60);
            // Claim values match regardless of case, standard claims such as iss can be checked as
            // well, and a claim the token lacks, CUSER_ID, makes the check false.
            Assert.True(R_AuthHelper.R_VerifyCustomClaims(loToken.access_token, new Dictionary<string, string> { { "CCOMPANY_ID", "rcd" }, { "iss", Section.Issuer } }));
            Assert.False(R_AuthHelper.R_VerifyCustomClaims(loToken.access_token, new Dictionary<string, string> { { "CCOMPANY_ID", "XYZ" } }));
            Assert.False(R_AuthHelper.R_VerifyCustomClaims(loToken.access_token, new Dictionary<string, string> { { "CUSER_ID", "u1" } }));

            // The decoded header and payload are read as JObjects, so fields are reached by name.
            var loDecoded = R_AuthHelper.R_DecodeJWT(loToken.access_token);
            Assert.Equal("HS256", (string)((JObject)loDecoded.Header)["alg"]);
            var loPayload = (JObject)loDecoded.Payload;
            Assert.Equal(Section.Issuer, (string)loPayload["iss"]);
            Assert.Equal(Section.Audience, (string)loPayload["aud"]);
            Assert.Equal("RCD", (string)loPayload["CCOMPANY_ID"]);

            string lcExpired = ExpiredToken();
            Assert.True(R_AuthHelper.R_HasTokenExpired(lcExpired));
            // An expired token reports 0 remaining seconds rather than a negative count, and text
            // that does not parse as a JWT counts as expired.
            Assert.Equal(0, R_AuthHelper.R_GetTokenRemainingTimeInSeconds(lcExpired));
            Assert.True(R_AuthHelper.R_HasTokenExpired("not.a.jwt"));
        }
    }
}
