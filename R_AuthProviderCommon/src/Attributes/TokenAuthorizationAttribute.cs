using Microsoft.IdentityModel.Tokens;
using R_AuthProviderCommon.DTOs;
using R_AuthProviderCommon.Helpers;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http.Controllers;
using System.Web.Http.Filters;

namespace R_AuthProviderCommon.Attributes
{
    /// <summary>
    /// For backward compatibility this class will default to using JWT authorization to verify the token,
    /// to change the behavior set customSecretKey and/or tokenValidationParameters
    /// </summary>
    public class TokenAuthorizationAttribute : Attribute, IAuthorizationFilter
    {
        private TokenValidationParameters _tokenValidationParameters = null; // used to verify token using JWT
        private string _customSecretKey = null; // used to verify token using JWT
        private string[] _customClaims = null; // used to verify custom header claims

        public bool AllowMultiple => false;

        public TokenAuthorizationAttribute() {}

        public TokenAuthorizationAttribute(R_TokenAuthorizationParameterDTO CustomParameter)
        {
            _tokenValidationParameters = CustomParameter.tokenValidationParameters;
            _customClaims = CustomParameter.customClaims;
            _customSecretKey = CustomParameter.customSecretKey;
        }

        public async Task<HttpResponseMessage> ExecuteAuthorizationFilterAsync(
            HttpActionContext actionContext, CancellationToken cancellationToken,
            Func<Task<HttpResponseMessage>> continuation)
        {
            var request = actionContext.Request;
            try
            {
                // Check for Authorization header
                if (request.Headers.Authorization == null || !request.Headers.Authorization.Scheme.Equals("Bearer", StringComparison.OrdinalIgnoreCase))
                {
                    return new AuthorizationFailureResult("Missing Authorization header", request).ExecuteAsync(cancellationToken).Result;
                }

                // Check if custom claims are provided
                var customClaims = new Dictionary<string, string>();
                if (_customClaims != null && _customClaims.Length > 0)
                {
                    // Iterate through the custom claims and check if they are present in the headers
                    foreach (var claim in _customClaims)
                    {
                        if (request.Headers.TryGetValues(claim, out var values) && !string.IsNullOrEmpty(values.FirstOrDefault()))
                        {
                            customClaims.Add(claim, values.FirstOrDefault());
                        }
                    }

                    // check if claims count match
                    var missingClaims = _customClaims.Where(claim => !customClaims.ContainsKey(claim)).ToList();
                    if (missingClaims.Count > 0)
                    {
                        return new AuthorizationFailureResult($"Missing header: \"{string.Join(", ", missingClaims)}\"", request).ExecuteAsync(cancellationToken).Result;
                    }
                }

                var token = request.Headers.Authorization.Parameter;

                if (string.IsNullOrEmpty(token))
                {
                    return new AuthorizationFailureResult("Invalid token", request).ExecuteAsync(cancellationToken).Result;
                }

                bool verified = false;

                // Default implementation using JWT
                if (_customSecretKey == null)
                {
                    verified = await R_AuthHelper.R_VerifyJWT(token, _tokenValidationParameters);
                }
                else
                {
                    verified = await R_AuthHelper.R_VerifyJWT(token, _tokenValidationParameters, _customSecretKey);
                }

                if (!verified)
                {
                    return new AuthorizationFailureResult("Expired or invalid token", request).ExecuteAsync(cancellationToken).Result;
                }

                // Verify custom claims
                if (!R_AuthHelper.R_VerifyCustomClaims(token, customClaims))
                {
                    return new AuthorizationFailureResult("Invalid custom claims", request).ExecuteAsync(cancellationToken).Result;
                }
            }
            catch (Exception)
            {
                return new AuthenticationFailureResult("Authentication failed", request).ExecuteAsync(cancellationToken).Result;
            }

            // Call the continuation (next action in the pipeline)
            return await continuation();
        }
    }
}
