using Microsoft.IdentityModel.JsonWebTokens;
using Microsoft.IdentityModel.Tokens;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using R_AuthProviderCommon.DTOs;
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using System.Threading.Tasks;

namespace R_AuthProviderCommon.Helpers
{
    public static class R_AuthHelper
    {
        private static readonly string SECTION_NAME = "SollaniaSectionGroup/R_AuthHelperSection";

        private static readonly string DEFAULT_ISSUER = null;
        private static readonly string DEFAULT_AUDIENCE = null;
        private static readonly string DEFAULT_TOKEN_TYPE = null;
        private static readonly int? DEFAULT_EXPIRY_TIMES_IN_MINUTES = null;
        private static readonly JsonWebTokenHandler _tokenHandler = new JsonWebTokenHandler();

        private static readonly R_AuthHelperSection _configSection;

        static R_AuthHelper()
        {
            _configSection = GetConfigurationSection();
            DEFAULT_ISSUER = _configSection?.Issuer;
            DEFAULT_AUDIENCE = _configSection?.Audience;
            DEFAULT_TOKEN_TYPE = _configSection?.TokenType;
            DEFAULT_EXPIRY_TIMES_IN_MINUTES = _configSection?.ExpiryTimesInMinutes;
        }

        /// <summary>
        /// Get Header Signature
        /// </summary>
        /// <param name="poSignatureParameter"></param>
        /// <returns></returns>
        public static string R_GetHeaderSignature(R_SignatureParameterDTO poSignatureParameter)
        {
            var lcClientId = poSignatureParameter.ClientId.Trim();
            var lcTimestamp = poSignatureParameter.Timestamp.Trim();
            var lcBody = poSignatureParameter.Body.Trim();
            var lcClientSecret = poSignatureParameter.ClientSecret.Trim();

            var lcHashText = string.Join(":", lcClientId, lcTimestamp, lcBody);

            using (HMACSHA512 hmac = new HMACSHA512(Encoding.UTF8.GetBytes(lcClientSecret)))
            {
                return ConvertBytesToHexString(hmac.ComputeHash(Encoding.UTF8.GetBytes(lcHashText)));
            }
        }

        /// <summary>
        /// Verify Signature
        /// </summary>
        /// <param name="pcHeaderSignature"></param>
        /// <param name="poSignatureParameter"></param>
        /// <returns></returns>
        public static bool R_VerifySignature(string pcHeaderSignature, R_SignatureParameterDTO poSignatureParameter)
        {
            var lcGeneratedSignature = R_GetHeaderSignature(poSignatureParameter);

            try
            {
                return SecureCompare(ConvertHexStringToBytes(pcHeaderSignature), ConvertHexStringToBytes(lcGeneratedSignature));
            }
            catch (Exception)
            {
                // Missing, odd-length or non-hex header signature
                return false;
            }
        }

        /// <summary>
        /// Get Header Timestamp
        /// </summary>
        /// <returns></returns>
        public static string R_GetHeaderTimestamp()
        {
            return DateTimeOffset.UtcNow.ToUnixTimeSeconds().ToString();
        }

        /// <summary>
        /// Gets the default token validation parameters.
        /// </summary>
        /// <returns>Token Validation Parameters</returns>
        public static TokenValidationParameters R_GetDefaultTokenValidationParameters()
        {
            return new TokenValidationParameters
            {
                ValidateIssuerSigningKey = true,
                ValidateIssuer = true,
                ValidIssuer = DEFAULT_ISSUER,
                ValidateAudience = true,
                ValidAudience = DEFAULT_AUDIENCE,
                ValidateLifetime = true,
                RequireExpirationTime = true,
                ClockSkew = TimeSpan.Zero
            };
        }

        /// <summary>
        /// Generates JWT. No additional claims.
        /// </summary>
        /// <returns>Token</returns>
        /// <exception cref="InvalidOperationException">Thrown if default parameters are missing.</exception>
        public static R_AuthTokenDTO R_GenerateJWT()
        {
            return R_GenerateJWT(new Dictionary<string, string>());
        }

        /// <summary>
        /// Generates JWT with additional claims, use default secret key.
        /// </summary>
        /// <param name="poAdditionalClaims">Additional claims to include.</param>
        /// <returns>Token</returns>
        /// <exception cref="InvalidOperationException">Thrown if default parameters are missing.</exception>
        public static R_AuthTokenDTO R_GenerateJWT(Dictionary<string, string> poAdditionalClaims)
        {
            return R_GenerateJWT(GetJwtSecretKey(), poAdditionalClaims);
        }

        /// <summary>
        /// Generates JWT with additional claims.
        /// </summary>
        /// <param name="pcSecretKey">Secret key</param>
        /// <param name="poAdditionalClaims">Additional claims to include.</param>
        /// <returns>Token</returns>
        /// <exception cref="InvalidOperationException">Thrown if default parameters are missing.</exception>
        public static R_AuthTokenDTO R_GenerateJWT(string pcSecretKey, Dictionary<string, string> poAdditionalClaims)
        {
            if (DEFAULT_TOKEN_TYPE == null)
            {
                throw new InvalidOperationException("Token Type is not set.");
            }
            if (DEFAULT_EXPIRY_TIMES_IN_MINUTES == null)
            {
                throw new InvalidOperationException("Expiry Times is not set.");
            }
            if (DEFAULT_ISSUER == null)
            {
                throw new InvalidOperationException("Issuer is not set.");
            }
            if (DEFAULT_AUDIENCE == null)
            {
                throw new InvalidOperationException("Audience is not set.");
            }

            long liGenerateTime = new DateTimeOffset(DateTime.UtcNow).ToUniversalTime().ToUnixTimeSeconds();
            long liExpireTime = new DateTimeOffset(DateTime.UtcNow.AddMinutes(DEFAULT_EXPIRY_TIMES_IN_MINUTES.Value)).ToUniversalTime().ToUnixTimeSeconds();
            int liExpireTimeInSeconds = DEFAULT_EXPIRY_TIMES_IN_MINUTES.Value * 60;

            var loTokenDescriptor = new Dictionary<string, object>
            {
                { "iss", DEFAULT_ISSUER },
                { "aud", DEFAULT_AUDIENCE },
                { "exp", liExpireTime },
                { "iat", liGenerateTime }
            };

            if (poAdditionalClaims != null)
            {
                foreach (var claim in poAdditionalClaims)
                {
                    loTokenDescriptor.Add(claim.Key, claim.Value);
                }
            }
            var lcPayloadJson = JsonConvert.SerializeObject(loTokenDescriptor).Trim();
            var loSigningCredentials = new SigningCredentials(GetSymmetricSecurityKey(pcSecretKey), "HS256");

            return new R_AuthTokenDTO()
            {
                access_token = _tokenHandler.CreateToken(lcPayloadJson, loSigningCredentials),
                expires_in = liExpireTimeInSeconds,
                token_type = DEFAULT_TOKEN_TYPE
            };
        }

        /// <summary>
        /// Verifies the validity of a JWT using default token validation parameters.
        /// </summary>
        /// <param name="pcToken">The JWT to verify.</param>
        /// <returns>True if the token is valid according to the default parameters; otherwise, false.</returns>
        /// <exception cref="InvalidOperationException">Thrown if default parameters are missing.</exception>
        public static async Task<bool> R_VerifyJWT(string pcToken)
        {
            if (DEFAULT_ISSUER == null)
            {
                throw new InvalidOperationException("Issuer is not set.");
            }
            if (DEFAULT_AUDIENCE == null)
            {
                throw new InvalidOperationException("Audience is not set.");
            }

            string jwtSecretKey = GetJwtSecretKey();

            return await R_VerifyJWT(pcToken, null, jwtSecretKey);
        }

        /// <summary>
        /// Verifies the validity of a JWT using custom token validation parameters.
        /// </summary>
        /// <param name="pcToken">The JWT to verify.</param>
        /// <param name="poTokenValidationParameters">Custom parameters for token validation. Must not be null.</param>
        /// <returns>True if the token is valid according to the parameters; otherwise, false.</returns>
        /// <exception cref="InvalidOperationException">Thrown if default parameters are missing.</exception>
        public static async Task<bool> R_VerifyJWT(string pcToken, TokenValidationParameters poTokenValidationParameters)
        {
            string jwtSecretKey = GetJwtSecretKey();

            return await R_VerifyJWT(pcToken, poTokenValidationParameters, jwtSecretKey);
        }

        /// <summary>
        /// Verifies the validity of a JWT using custom token validation parameters.
        /// </summary>
        /// <param name="pcToken">The JWT to verify.</param>
        /// <param name="pcSecretKey">A custom secret key.</param>
        /// <returns>True if the token is valid according to the parameters; otherwise, false.</returns>
        /// <exception cref="InvalidOperationException">Thrown if default parameters are missing.</exception>
        public static async Task<bool> R_VerifyJWT(string pcToken, string pcSecretKey)
        {
            if (DEFAULT_ISSUER == null)
            {
                throw new InvalidOperationException("Issuer is not set.");
            }
            if (DEFAULT_AUDIENCE == null)
            {
                throw new InvalidOperationException("Audience is not set.");
            }

            return await R_VerifyJWT(pcToken, null, pcSecretKey);
        }

        /// <summary>
        /// Verifies the validity of a JWT using custom token validation parameters and a custom secret key.
        /// </summary>
        /// <param name="pcToken">The JWT to verify.</param>
        /// <param name="poTokenValidationParameters">Custom parameters for token validation, or null to use default parameters.</param>
        /// <param name="pcSecretKey">The custom secret key.</param>
        /// <returns>True if the token is valid according to the parameters; otherwise, false.</returns>
        public static async Task<bool> R_VerifyJWT(string pcToken, TokenValidationParameters poTokenValidationParameters, string pcSecretKey)
        {
            if (string.IsNullOrWhiteSpace(pcToken) || string.IsNullOrWhiteSpace(pcSecretKey))
            {
                return false;
            }

            var loFinalParameters = MergeTokenValidationParameters(R_GetDefaultTokenValidationParameters(), poTokenValidationParameters);

            var loSecurityKey = GetSymmetricSecurityKey(pcSecretKey);
            loFinalParameters.IssuerSigningKey = loSecurityKey;

            if (!_tokenHandler.CanReadToken(pcToken)) { return false; }

            var result = await _tokenHandler.ValidateTokenAsync(pcToken, loFinalParameters);

            return result.IsValid;
        }

        /// <summary>
        /// Method to decode the base64url encoded header and payload of a token.
        /// </summary>
        /// <param name="pcToken">Token</param>
        /// <returns>Decoded Token</returns>
        public static R_DecodedJWTDTO R_DecodeJWT(string pcToken)
        {
            var token = _tokenHandler.ReadJsonWebToken(pcToken);
            var tokenParts = pcToken.Split('.');

            var loHeader = JsonConvert.DeserializeObject<object>(Base64UrlDecode(tokenParts[0]));
            var loPayload = JsonConvert.DeserializeObject<object>(Base64UrlDecode(tokenParts[1]));

            return new R_DecodedJWTDTO(loHeader, loPayload);
        }

        /// <summary>
        /// Checks if the token has expired based on the "exp" claim.
        /// </summary>
        /// <param name="pcToken">The JWT token.</param>
        /// <returns>True if the token has expired; otherwise, false.</returns>
        public static bool R_HasTokenExpired(string pcToken)
        {
            try
            {
                // Decode the token and retrieve the payload
                var payload = R_DecodeJWT(pcToken).Payload as JObject;

                // Check for the "exp" claim in the payload
                if (payload != null && payload.ContainsKey("exp"))
                {
                    var expirationTime = DateTimeOffset.FromUnixTimeSeconds(Convert.ToInt64(payload["exp"]));

                    // Compare expiration time with current time
                    return DateTimeOffset.UtcNow > expirationTime;
                }

                // Token is considered expired if "exp" is missing
                return true;
            }
            catch (Exception)
            {
                // Invalid token format or decode error, treat as expired
                return true;
            }
        }

        /// <summary>
        /// Returns the remaining valid time of the token in seconds based on the "exp" claim.
        /// </summary>
        /// <param name="pcToken">The JWT token.</param>
        /// <returns>Remaining time in seconds if valid; otherwise, 0 if expired or invalid.</returns>
        public static int R_GetTokenRemainingTimeInSeconds(string pcToken)
        {
            try
            {
                // Decode the token and retrieve the payload
                var payload = R_DecodeJWT(pcToken).Payload as JObject;

                // Check for the "exp" claim in the payload
                if (payload != null && payload.ContainsKey("exp"))
                {
                    var expirationTime = DateTimeOffset.FromUnixTimeSeconds(Convert.ToInt64(payload["exp"]));

                    // Calculate remaining time in seconds
                    var remainingTime = expirationTime - DateTimeOffset.UtcNow;
                    return remainingTime.TotalSeconds > 0 ? (int)remainingTime.TotalSeconds : 0;
                }

                // Return 0 if "exp" is missing or token is expired
                return 0;
            }
            catch (Exception)
            {
                // Invalid token format or decode error, return 0 as fallback
                return 0;
            }
        }

        /// <summary>
        /// Verifies the custom claims of a JWT.
        /// </summary>
        /// <param name="pcToken">The JWT to verify.</param>
        /// <param name="poCustomClaims">The custom claims to verify, sometimes "aud" and "iat" claim can be verified here.</param>
        /// <returns>True if the custom claims are valid; otherwise, false.</returns>
        public static bool R_VerifyCustomClaims(string pcToken, Dictionary<string, string> poCustomClaims)
        {
            try
            {
                var payload = R_DecodeJWT(pcToken).Payload as JObject;

                if (payload != null)
                {
                    foreach (var claim in poCustomClaims)
                    {
                        if (payload.TryGetValue(claim.Key, out var actualClaimValue) &&
                            string.Equals(actualClaimValue.Value<string>(), claim.Value, StringComparison.InvariantCultureIgnoreCase))
                        {
                            // Claim matches
                            continue;
                        }
                        else
                        {
                            // Claim does not match or is missing
                            return false;
                        }
                    }

                    // All claims match
                    return true;
                }

                return false;
            }
            catch (Exception)
            {
                // Invalid token format or verification error
                return false;
            }
        }

        // methods to read web.config
        private static R_AuthHelperSection GetConfigurationSection()
        {
            var loConfigSection = ConfigurationManager.GetSection(SECTION_NAME) as R_AuthHelperSection;

            return loConfigSection ?? new R_AuthHelperSection();
        }

        // Method to retrieve JWT secret key
        private static string GetJwtSecretKey()
        {
            var lcSecretKey = _configSection?.JwtSecretKey;
            if (lcSecretKey == null)
            {
                throw new InvalidOperationException("JWT Secret Key is not set.");
            }
            return lcSecretKey;
        }

        // Method to create a symmetric security key from a secret key
        private static SymmetricSecurityKey GetSymmetricSecurityKey(string secret)
        {
            return new SymmetricSecurityKey(Encoding.UTF8.GetBytes(secret));
        }

        // Method to decode Base64Url string
        private static string Base64UrlDecode(string base64Url)
        {
            string base64 = base64Url.Replace('-', '+').Replace('_', '/');
            switch (base64.Length % 4)
            {
                case 2:
                    base64 += "==";
                    break;
                case 3:
                    base64 += "=";
                    break;
                default:
                    // No padding needed
                    break;
            }

            byte[] data = Convert.FromBase64String(base64);
            return Encoding.UTF8.GetString(data);
        }

        // Convert hex string to byte array
        private static byte[] ConvertHexStringToBytes(string hex)
        {
            if (hex.Length % 2 != 0)
            {
                throw new ArgumentException("Invalid hex string length");
            }
            var bytes = new byte[hex.Length / 2];
            for (int i = 0; i < bytes.Length; i++)
            {
                bytes[i] = Convert.ToByte(hex.Substring(i * 2, 2), 16);
            }
            return bytes;
        }

        // Helper methods to convert bytes to hex string
        private static string ConvertBytesToHexString(byte[] bytes)
        {
            return BitConverter.ToString(bytes).Replace("-", "").ToLower();
        }

        // Method to compare two byte arrays without leaking timing information
        private static bool SecureCompare(byte[] a, byte[] b)
        {
            if (a.Length != b.Length)
            {
                return false;
            }

            int result = 0;
            for (int i = 0; i < a.Length; i++)
            {
                result |= a[i] ^ b[i]; // XOR each byte
            }

            return result == 0; // Result is zero if all bytes are identical
        }

        // Helper method to merge provided parameters with default parameters.
        // Fallback to default parameters if a parameter is not provided (left as a new TokenValidationParameters holds it).
        private static TokenValidationParameters MergeTokenValidationParameters(TokenValidationParameters defaultParams, TokenValidationParameters overrideParams)
        {
            if (overrideParams == null)
            {
                return defaultParams;
            }

            var mergedParams = new TokenValidationParameters();
            var blankParams = new TokenValidationParameters();
            foreach (var prop in typeof(TokenValidationParameters).GetProperties())
            {
                if (prop.CanRead && prop.CanWrite)
                {
                    var overrideValue = prop.GetValue(overrideParams);
                    if (Equals(overrideValue, prop.GetValue(blankParams))) overrideValue = null;
                    var defaultValue = prop.GetValue(defaultParams);
                    if ((overrideValue ?? defaultValue) != null) prop.SetValue(mergedParams, overrideValue ?? defaultValue);
                }
            }
            return mergedParams;
        }
    }
}
