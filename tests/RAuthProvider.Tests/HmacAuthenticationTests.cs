/*
 * Sends one POST per case to the in-memory probe's HMAC-guarded route and checks status and reason
 * phrase. Each case signs the same body with R_AuthHelper.R_GetHeaderSignature and then breaks one
 * piece: the headers, the secret, the client, the timestamp or the body actually sent.
 */
using R_AuthProviderCommon.Attributes;
using R_AuthProviderCommon.DTOs;
using R_AuthProviderCommon.Helpers;
using R_AuthProviderCommon.Interfaces;
using System;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using Xunit;

namespace RAuthProvider.Tests
{
    public class HmacAuthenticationTests
    {
        /// <summary>
        /// Only client-1 has a secret; any other id gets null, and the test expects the filter to
        /// answer that with "Authentication failed".
        /// </summary>
        private class OneClient : R_IAuthService
        {
            public string GetClientSecret(string pcClientId) => pcClientId == "client-1" ? "secret-1" : null;
        }

        private const string Body = "{\"grant_type\":\"client_credentials\"}";

        [Theory]
        [InlineData("signed", HttpStatusCode.OK, "OK")]
        [InlineData("no headers", HttpStatusCode.Unauthorized, "Missing authentication headers")]
        [InlineData("wrong secret", HttpStatusCode.Unauthorized, "Invalid signature")]
        [InlineData("unknown client", HttpStatusCode.Unauthorized, "Authentication failed")]
        [InlineData("timestamp 400 s old", HttpStatusCode.Unauthorized, "Request timestamp expired")]
        [InlineData("signed body, other body sent", HttpStatusCode.Unauthorized, "Invalid signature")]
        public async Task Hmac_filter_passes_a_signed_request_and_refuses_the_rest(string pcCase, HttpStatusCode peExpected, string pcReason)
        {
            // The secret provider is set through a static method, so it is shared state; each case
            // sets it again before sending.
            HMACAuthenticationAttribute.SetClientSecretProvider(new OneClient());
            string lcClient = pcCase == "unknown client" ? "client-2" : "client-1";
            long liNow = DateTimeOffset.UtcNow.ToUnixTimeSeconds();
            // A timestamp 400 seconds old is expected to be refused, so the allowed age is below
            // that.
            string lcTimestamp = (pcCase == "timestamp 400 s old" ? liNow - 400 : liNow).ToString();
            string lcSignature = R_AuthHelper.R_GetHeaderSignature(new R_SignatureParameterDTO
            {
                ClientId = lcClient,
                ClientSecret = pcCase == "wrong secret" ? "secret-x" : "secret-1",
                Timestamp = lcTimestamp,
                Body = Body
            });

            // The signature covers the original body, so sending different text under it is
            // expected to fail the signature check.
            string lcSent = pcCase == "signed body, other body sent" ? "{\"grant_type\":\"refresh_token\"}" : Body;
            var loRequest = new HttpRequestMessage(HttpMethod.Post, "probe/hmac") { Content = new StringContent(lcSent, Encoding.UTF8, "application/json") };
            if (pcCase != "no headers")
            {
                loRequest.Headers.Add("X-CLIENT-ID", lcClient);
                loRequest.Headers.Add("X-TIMESTAMP", lcTimestamp);
                loRequest.Headers.Add("X-SIGNATURE", lcSignature);
            }

            using (var loClient = ProbeServer.NewClient())
            {
                var loResponse = await loClient.SendAsync(loRequest);
                Assert.Equal(peExpected, loResponse.StatusCode);
                Assert.Equal(pcReason, loResponse.ReasonPhrase);
                if (peExpected == HttpStatusCode.OK) Assert.Contains("hmac ok", await loResponse.Content.ReadAsStringAsync());
            }
        }
    }
}
