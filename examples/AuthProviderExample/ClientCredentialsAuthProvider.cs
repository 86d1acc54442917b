/*
 * Fetches an OAuth 2 token for the loaded plug-in. RequestTokenAsync builds a form from the
 * refresh flag and the configured client id and secret, posts it to the token URL through the
 * shared HttpClient and turns the JSON reply into the token DTO. The loader tests load this class
 * by assembly name and compare the encoded form text exactly.
 */
using Newtonsoft.Json;
using R_AuthProviderCommon.Base;
using R_AuthProviderCommon.DTOs;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading.Tasks;

namespace AuthProviderExample
{
    /// <summary>
    /// The caller's auth-provider plug-in: an OAuth 2 client-credentials (or refresh-token) request,
    /// POSTed form-encoded to the configured token URL; the JSON answer is the token.
    /// </summary>
    public class ClientCredentialsAuthProvider : R_AuthProviderBase
    {
        public ClientCredentialsAuthProvider(R_AuthProviderConfig poProvider, HttpClient poHttpClient)
            : base(poProvider, poHttpClient) { }

        protected override async Task<R_AuthTokenDTO> RequestTokenAsync(R_RequestTokenParameterDTO poParameter)
        {
            var loForm = new Dictionary<string, string>();
            if (poParameter.WithRefreshToken)
            {
                loForm["grant_type"] = "refresh_token";
                loForm["refresh_token"] = poParameter.RefreshToken;
            }
            else
            {
                loForm["grant_type"] = "client_credentials";
            }
            // An empty or null id or secret is left out of the form, so a refresh with neither
            // sends only grant_type and refresh_token, as the loader test's second request shows.
            if (!string.IsNullOrEmpty(_provider.ClientId)) loForm["client_id"] = _provider.ClientId;
            if (!string.IsNullOrEmpty(_provider.ClientSecret)) loForm["client_secret"] = _provider.ClientSecret;

            using (var loResponse = await _httpClient.PostAsync(_provider.TokenUrl, new FormUrlEncodedContent(loForm)))
            {
                // The body is read before the status check so that the failure message can carry
                // the server's own error text after the numeric status.
                var lcBody = await loResponse.Content.ReadAsStringAsync();
                if (!loResponse.IsSuccessStatusCode)
                {
                    throw new HttpRequestException($"Token request failed: {(int)loResponse.StatusCode} {lcBody}");
                }
                return JsonConvert.DeserializeObject<R_AuthTokenDTO>(lcBody);
            }
        }
    }
}
