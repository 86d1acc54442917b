/*
 * Options for TokenAuthorizationAttribute: validation parameters, an alternative secret key and
 * the required claim headers.
 */
using Microsoft.IdentityModel.Tokens;

namespace R_AuthProviderCommon.DTOs
{
    public class R_TokenAuthorizationParameterDTO
    {
        public TokenValidationParameters tokenValidationParameters;
        public string customSecretKey;
        public string[] customClaims;
    }
}
