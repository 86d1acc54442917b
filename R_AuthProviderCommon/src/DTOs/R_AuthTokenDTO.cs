/*
 * Token response; the lower-case names match OAuth JSON fields, and expires_in holds
 * double.MinValue until assigned.
 */
using Newtonsoft.Json;

namespace R_AuthProviderCommon.DTOs
{
    public class R_AuthTokenDTO
    {
        public string refresh_token { get; set; }
        public string token_type { get; set; } = string.Empty;
        public string access_token { get; set; } = string.Empty;
        public double expires_in { get; set; } = double.MinValue;
        public string scope { get; set; } = string.Empty;
    }
}
