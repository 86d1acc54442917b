/*
 * Holds the settings for one OAuth provider. R_AuthProviderBase requires TokenUrl for every
 * request and ClientId and ClientSecret unless a refresh token is used; customer and application
 * IDs default to empty strings.
 */
namespace R_AuthProviderCommon.DTOs
{
    public class R_AuthProviderConfig
    {
        public string CustomerId { get; set; }
        public string ApplicationId { get; set; }
        public string ClientId { get; set; }
        public string ClientSecret { get; set; }
        public string TokenUrl { get; set; }

        public R_AuthProviderConfig(string clientId, string clientSecret, string tokenUrl, string customerId = "", string applicationId = "")
        {
            CustomerId = customerId;
            ApplicationId = applicationId;
            ClientId = clientId;
            ClientSecret = clientSecret;
            TokenUrl = tokenUrl;
        }
    }
}
