/*
 * Carries one platform type row; R_AuthDBHelper copies same-named non-NULL columns into these
 * properties and otherwise leaves the defaults shown.
 */
namespace R_AuthProviderBack.DTOs
{
    using System;

    public class R_PlatformTypeDTO
    {
        public string CPLATFORM_TYPE { get; set; } = string.Empty;
        public string CPLATFORM_TYPE_NAME { get; set; } = string.Empty;
        public DateTime? DUPDATE_DATE { get; set; }
        public DateTime? DCREATE_DATE { get; set; }
        public string CUPDATE_BY { get; set; } = string.Empty;
        public string CCREATE_BY { get; set; } = string.Empty;
    }
}
