/*
 * Carries one platform row looked up by platform ID, including its API URL and client credentials;
 * each property is copied by reflection from the same-named column, and a NULL column leaves the
 * empty-string default.
 */
namespace R_AuthProviderBack.DTOs
{
    using System;

    public class R_PlatformDTO
    {
        public string CPLATFORM_ID { get; set; } = string.Empty;
        public string CPLATFORM_NAME { get; set; } = string.Empty;
        public string CPLATFORM_CUSTOMER_ID { get; set; } = string.Empty;
        public string CPLATFORM_APPLICATION_ID { get; set; } = string.Empty;
        public string CAPI_URL { get; set; } = string.Empty;
        public string CAPI_CLIENT_ID { get; set; } = string.Empty;
        public string CAPI_CLIENT_SECRET { get; set; } = string.Empty;

        public DateTime? DUPDATE_DATE { get; set; }
        public DateTime? DCREATE_DATE { get; set; }
        public string CUPDATE_BY { get; set; } = string.Empty;
        public string CCREATE_BY { get; set; } = string.Empty;
    }
}
