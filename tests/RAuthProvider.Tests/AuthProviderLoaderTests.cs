/*
 * Loads the example's plug-in by assembly name through the loader and drives it against an
 * in-memory handler, so no network is used. The handler records each request as method, URI and
 * body and answers one fixed token, letting the tests check both the returned DTO and the exact
 * form sent, or that nothing was sent at all.
 */
using R_AuthProviderCommon.DTOs;
using R_AuthProviderCommon.Helpers;
using R_AuthProviderCommon.Interfaces;
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using Xunit;

namespace RAuthProvider.Tests
{
    /// <summary>006's loader with the example's plug-in (assembly AuthProviderExample), loaded by name.</summary>
    public class AuthProviderLoaderTests
    {
        private class TokenServer : HttpMessageHandler
        {
            /// <summary>
            /// Shared by every provider built on the same handler, so the first test sees both of
            /// its requests, in order.
            /// </summary>
            public readonly List<string> Requests = new List<string>();

            protected override async Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
            {
                Requests.Add($"{request.Method} {request.RequestUri} {await request.Content.ReadAsStringAsync()}");
                return new HttpResponseMessage(HttpStatusCode.OK)
                {
                    Content = new StringContent("{\"access_token\":\"tok-1\",\"token_type\":\"Bearer\",\"expires_in\":900,\"refresh_token\":\"ref-1\"}")
                };
            }
        }

        private const string TokenUrl = "http://127.0.0.1:18080/oauth/token";

        /// <summary>
        /// Each call builds a fresh provider and a fresh HttpClient around the given handler.
        /// </summary>
        private static R_IAuthProvider Load(TokenServer poServer, string pcClientId, string pcSecret, string pcTokenUrl) =>
            R_AuthProviderLoader.LoadAndInstantiateAuthProvider("AuthProviderExample",
                new R_AuthProviderConfig(pcClientId, pcSecret, pcTokenUrl), new HttpClient(poServer));

        [Fact]
        public async Task Loaded_provider_asks_the_token_URL()
        {
            var loServer = new TokenServer();
            var loProvider = Load(loServer, "pf-client", "pf-secret", TokenUrl);
            Assert.Equal("AuthProviderExample.ClientCredentialsAuthProvider", loProvider.GetType().FullName);

            var loToken = await loProvider.R_GetTokenAsync(new R_RequestTokenParameterDTO());
            Assert.Equal("tok-1", loToken.access_token);
            Assert.Equal("ref-1", loToken.refresh_token);
            Assert.Equal(900, loToken.expires_in);

            // This second provider has an empty id and secret, so its refresh form carries only
            // grant_type and refresh_token.
            var loRefreshed = await Load(loServer, "", "", TokenUrl).R_GetTokenAsync(new R_RequestTokenParameterDTO("ref-1"));
            Assert.Equal("tok-1", loRefreshed.access_token);
            Assert.Equal(new[]
            {
                $"POST {TokenUrl} grant_type=client_credentials&client_id=pf-client&client_secret=pf-secret",
                $"POST {TokenUrl} grant_type=refresh_token&refresh_token=ref-1"
            }, loServer.Requests);
        }

        [Theory]
        [InlineData("", "pf-secret", TokenUrl, null)]
        [InlineData("pf-client", null, TokenUrl, null)]
        [InlineData("pf-client", "pf-secret", "", null)]
        [InlineData("pf-client", "pf-secret", TokenUrl, " ")]
        [InlineData("", "", "", "ref-1")]
        public async Task Provider_refuses_missing_credentials_token_URL_or_refresh_token(string pcClientId, string pcSecret, string pcTokenUrl, string pcRefreshToken)
        {
            var loServer = new TokenServer();
            var loParameter = pcRefreshToken == null ? new R_RequestTokenParameterDTO() : new R_RequestTokenParameterDTO(pcRefreshToken);
            // The refusal has to come before any POST, since the handler's list must stay empty.
            // The last row sends a refresh token like the passing refresh above, where an empty id
            // and secret were accepted, so its empty token URL is what differs.
            await Assert.ThrowsAsync<InvalidOperationException>(() => Load(loServer, pcClientId, pcSecret, pcTokenUrl).R_GetTokenAsync(loParameter));
            Assert.Empty(loServer.Requests);
        }
    }
}
