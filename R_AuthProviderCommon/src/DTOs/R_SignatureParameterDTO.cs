/*
 * Signing inputs for R_AuthHelper; Body defaults to empty so it can still be trimmed.
 */
namespace R_AuthProviderCommon.DTOs
{
    public class R_SignatureParameterDTO
    {
        public string ClientId { get; set; }
        public string ClientSecret { get; set; }
        public string Timestamp { get; set; }
        public string Body { get; set; } = string.Empty;
    }
}
