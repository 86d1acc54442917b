using R_AuthProviderCommon.DTOs;
using R_AuthProviderCommon.Interfaces;
using System;
using System.Net.Http;
using System.Threading.Tasks;

namespace R_AuthProviderCommon.Base
{
    public abstract class R_AuthProviderBase : R_IAuthProvider
    {
        protected readonly HttpClient _httpClient;
        protected readonly R_AuthProviderConfig _provider;

        public R_AuthProviderBase(R_AuthProviderConfig poProvider, HttpClient poHttpClient)
        {
            _httpClient = poHttpClient;
            _provider = poProvider;
        }

        /// <summary>
        /// Retrieves an OAuth access token from the configured provider's token URL using the provided token parameters.
        /// </summary>
        /// <param name="poParameter">Parameter for token retrieval on OAuth.</param>
        /// <returns>R_AuthTokenDTO object</returns>
        /// <exception cref="InvalidOperationException">Thrown when the client credentials (client ID and client secret) are missing.
        /// Or when tokenUrl is missing</exception>
        public async Task<R_AuthTokenDTO> R_GetTokenAsync(R_RequestTokenParameterDTO poParameter)
        {
            if (poParameter.WithRefreshToken && string.IsNullOrWhiteSpace(poParameter.RefreshToken))
            {
                throw new InvalidOperationException("Refresh Token is missing.");
            }

            if (!poParameter.WithRefreshToken)
            {
                if (string.IsNullOrEmpty(_provider.ClientId) || string.IsNullOrEmpty(_provider.ClientSecret))
                {
                    throw new InvalidOperationException("OAuth provider credentials are missing.");
                }
            }
            if (string.IsNullOrEmpty(_provider.TokenUrl))
            {
                throw new InvalidOperationException("OAuth provider Token Request URL are missing.");
            }

            return await RequestTokenAsync(poParameter);
        }

        protected abstract Task<R_AuthTokenDTO> RequestTokenAsync(R_RequestTokenParameterDTO poParameter);
    }
}
