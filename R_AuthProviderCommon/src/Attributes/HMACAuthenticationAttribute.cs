/*
 * Authenticates Web API requests by checking an HMAC signature sent in headers. The client ID,
 * timestamp and signature headers must all be present and non-blank. The secret looked up for the
 * client then signs "clientId:timestamp:body" with HMAC-SHA512 through R_AuthHelper, and the
 * result must match the header. The timestamp must also lie within 300 seconds of the server
 * clock. Any failure sets ErrorResult so the request is answered with a 401.
 */
using R_AuthProviderCommon.DTOs;
using R_AuthProviderCommon.Helpers;
using R_AuthProviderCommon.Interfaces;
using System;
using System.Linq;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http.Controllers;
using System.Web.Http.Filters;

namespace R_AuthProviderCommon.Attributes
{
    // Proper way is to already have the authentication process done before here
    public class HMACAuthenticationAttribute : Attribute, IAuthenticationFilter
    {
        /// <summary>
        /// Static, so one secret provider is shared by every instance of the attribute; it must be
        /// set before the first request, or the lookup throws and the catch reports "Authentication
        /// failed".
        /// </summary>
        private static R_IAuthService _authService;

        public bool AllowMultiple => false;

        public static void SetClientSecretProvider(R_IAuthService authService)
        {
            _authService = authService;
        }

        public Task AuthenticateAsync(HttpAuthenticationContext context, CancellationToken cancellationToken)
        {
            var request = context.Request;
            try
            {
                // Extract and verify headers
                if (!request.Headers.Contains("X-CLIENT-ID") || !request.Headers.Contains("X-TIMESTAMP") || !request.Headers.Contains("X-SIGNATURE"))
                {
                    context.ErrorResult = new AuthenticationFailureResult("Missing authentication headers", request);
                    // Setting ErrorResult is what stops the request; the returned task only
                    // signals that the filter has finished.
                    return Task.FromResult(0);
                }

                // If a header repeats, only its first value is used.
                var clientId = request.Headers.GetValues("X-CLIENT-ID").FirstOrDefault();
                var timestamp = request.Headers.GetValues("X-TIMESTAMP").FirstOrDefault();
                var signature = request.Headers.GetValues("X-SIGNATURE").FirstOrDefault();

                // Ensure none of these are null or empty
                if (string.IsNullOrWhiteSpace(clientId) || string.IsNullOrWhiteSpace(timestamp) || string.IsNullOrWhiteSpace(signature))
                {
                    context.ErrorResult = new AuthenticationFailureResult("Missing authentication headers", request);
                    return Task.FromResult(0);
                }

                // Create the signature parameters
                var signatureParameter = new R_SignatureParameterDTO
                {
                    ClientId = clientId,
                    ClientSecret = _authService.GetClientSecret(clientId),
                    Timestamp = timestamp,
                    Body = request.Content.ReadAsStringAsync().Result // the posted body, e.g. {"grant_type":"client_credentials"}
                };

                // Verify the signature
                if (!R_AuthHelper.R_VerifySignature(signature, signatureParameter))
                {
                    context.ErrorResult = new AuthenticationFailureResult("Invalid signature", request);
                    return Task.FromResult(0);
                }

                // Time sync validation
                var epoch = DateTimeOffset.UtcNow.ToUnixTimeSeconds();
                // The timestamp is parsed only after the signature matches, so a correctly signed
                // but non-numeric timestamp is rejected here.
                if (!long.TryParse(timestamp, out long requestTimestamp))
                {
                    context.ErrorResult = new AuthenticationFailureResult("Invalid timestamp format", request);
                    return Task.FromResult(0);
                }
                // The window is symmetric: a timestamp exactly 300 seconds ahead of or behind the
                // server passes, and one 301 seconds off is rejected.
                if (Math.Abs(epoch - requestTimestamp) > 300)
                {
                    context.ErrorResult = new AuthenticationFailureResult("Request timestamp expired", request);
                    return Task.FromResult(0);
                }

                // In HMAC we usually dont return any information about the authenticated user other than the fact that it is authenticated
            }
            catch (Exception)
            {
                context.ErrorResult = new AuthenticationFailureResult("Authentication failed", request);
            }

            // On success neither ErrorResult nor Principal is set, so Web API continues the
            // request with whatever principal it already had.
            return Task.FromResult(0);
        }

        public Task ChallengeAsync(HttpAuthenticationChallengeContext context, CancellationToken cancellationToken)
        {
            return Task.FromResult(0);
        }
    }
}
