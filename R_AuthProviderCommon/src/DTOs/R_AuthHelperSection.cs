/*
 * Maps the auth helper's web.config section. R_AuthHelper reads the JWT secret key, issuer and
 * audience from it, and each of these is required when the section exists. The token type defaults
 * to "Bearer" and the token lifetime defaults to 15 minutes.
 */
using System.Configuration;

namespace R_AuthProviderCommon.DTOs
{
    public class R_AuthHelperSection : ConfigurationSection
    {
        [ConfigurationProperty("JwtSecretKey", IsRequired = true)]
        public string JwtSecretKey
        {
            get { return (string)base["JwtSecretKey"]; }
        }

        [ConfigurationProperty("Issuer", IsRequired = true)]
        public string Issuer
        {
            get { return (string)base["Issuer"]; }
        }

        [ConfigurationProperty("Audience", IsRequired = true)]
        public string Audience
        {
            get { return (string)base["Audience"]; }
        }

        [ConfigurationProperty("TokenType", IsRequired = false, DefaultValue = "Bearer")]
        public string TokenType
        {
            get { return (string)base["TokenType"]; }
        }

        /// <summary>
        /// R_AuthHelper multiplies this by 60 for expires_in, so the default 15 gives 900 seconds.
        /// </summary>
        [ConfigurationProperty("ExpiryTimesInMinutes", IsRequired = false, DefaultValue = 15)]
        public int ExpiryTimesInMinutes
        {
            get { return (int)base["ExpiryTimesInMinutes"]; }
        }
    }
}
