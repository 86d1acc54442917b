/*
 * Carries one row of the API client credentials table; R_AuthDBHelper fills each property from the
 * non-NULL column with exactly the same name.
 */
namespace R_AuthProviderBack.DTOs
{
    using System;

    public class R_APIClientCredentialsDTO
    {
        public string CCLIENT_ID { get; set; } = string.Empty;
        public string CCLIENT_SECRET { get; set; } = string.Empty;
        public string CCLIENT_NAME { get; set; } = string.Empty;
        /// <summary>
        /// Stays true when the column is NULL or absent.
        /// </summary>
        public bool LACTIVE { get; set; } = true;

        public DateTime? DINACTIVE_DATE { get; set; }
        public string CINACTIVE_BY { get; set; } = string.Empty;

        public DateTime? DUPDATE_DATE { get; set; }
        public DateTime? DCREATE_DATE { get; set; }
        public string CUPDATE_BY { get; set; } = string.Empty;
        public string CCREATE_BY { get; set; } = string.Empty;
    }
}
