/*
 * Carries one company-platform row looked up by company and platform type; R_AuthDBHelper sets
 * each property from the non-NULL column with the same name.
 */
namespace R_AuthProviderBack.DTOs
{
    using System;

    public class R_CompanyPlatformDTO
    {
        public string CCOMPANY_ID { get; set; } = string.Empty;
        public string CPLATFORM_TYPE { get; set; } = string.Empty;
        public string CPLATFORM_ID { get; set; } = string.Empty;
        public string CASSEMBLY_NAME { get; set; } = string.Empty;
        /// <summary>
        /// Nullable, so a NULL column leaves this null.
        /// </summary>
        public bool? LVERIFICATION_SERVICE { get; set; }

        public DateTime? DUPDATE_DATE { get; set; }
        public DateTime? DCREATE_DATE { get; set; }
        public string CUPDATE_BY { get; set; } = string.Empty;
        public string CCREATE_BY { get; set; } = string.Empty;
    }
}
