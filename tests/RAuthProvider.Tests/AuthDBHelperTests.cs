/*
 * Checks the database helper against a throwaway SQLite file. xUnit makes a new instance for each
 * test, so the constructor builds a fresh file under a random name from schema.sql and seeds one
 * platform type, one platform and one company row, and Dispose deletes the file afterwards. The
 * first test reads each seeded row back; the second asks for keys that match nothing and expects
 * empty DTOs.
 */
using Mono.Data.Sqlite;
using R_AuthProviderBack;
using System;
using System.IO;
using Xunit;

namespace RAuthProvider.Tests
{
    /// <summary>005 against a fresh SQLite file made from 005's schema.sql.</summary>
    public class AuthDBHelperTests : IDisposable
    {
        /// <summary>
        /// The N format writes the GUID as 32 hex digits with no hyphens, giving each test instance
        /// its own file name.
        /// </summary>
        private readonly string _dbFile = Path.Combine(Path.GetTempPath(), $"rauth-{Guid.NewGuid():N}.db");
        private string ConnStr => $"Data Source={_dbFile};Version=3";

        public AuthDBHelperTests()
        {
            using (var loConn = new SqliteConnection(ConnStr))
            {
                loConn.Open();
                Execute(loConn, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")));
                // Only the type row gets a create date, so the tests can see a stored date read
                // back and a missing one read as null.
                Execute(loConn, "INSERT INTO SAB_PLATFORM_TYPE (CPLATFORM_TYPE, CPLATFORM_TYPE_NAME, DCREATE_DATE) VALUES (@p0, @p1, @p2)", "OAUTH", "OAuth 2", new DateTime(2024, 5, 1));
                Execute(loConn, "INSERT INTO SAB_PLATFORM (CPLATFORM_ID, CPLATFORM_NAME, CAPI_URL, CAPI_CLIENT_ID, CAPI_CLIENT_SECRET) VALUES (@p0, @p1, @p2, @p3, @p4)",
                    "PF01", "Partner", "http://127.0.0.1:18080", "pf-client", "pf-secret");
                Execute(loConn, "INSERT INTO SAX_COMPANY_PLATFORM (CCOMPANY_ID, CPLATFORM_TYPE, CPLATFORM_ID, CASSEMBLY_NAME, LVERIFICATION_SERVICE) VALUES (@p0, @p1, @p2, @p3, @p4)",
                    "RCD", "OAUTH", "PF01", "AuthProviderExample", true);
            }
        }

        /// <summary>
        /// File.Delete does not throw when the file is already gone.
        /// </summary>
        public void Dispose() => File.Delete(_dbFile);

        private static void Execute(SqliteConnection poConn, string pcSql, params object[] paValues)
        {
            using (var loCmd = new SqliteCommand(pcSql, poConn))
            {
                for (int i = 0; i < paValues.Length; i++) loCmd.Parameters.AddWithValue("@p" + i, paValues[i]);
                loCmd.ExecuteNonQuery();
            }
        }

        [Fact]
        public void Company_platform_platform_and_type_are_read_from_their_rows()
        {
            var loCompany = R_AuthDBHelper.R_GetCompanyPlatform(new SqliteConnection(ConnStr), "RCD", "OAUTH");
            Assert.Equal("PF01", loCompany.CPLATFORM_ID);
            Assert.Equal("AuthProviderExample", loCompany.CASSEMBLY_NAME);
            Assert.True(loCompany.LVERIFICATION_SERVICE);
            // Columns the inserts left out come back as null for this date and as an empty string
            // for the customer id checked below.
            Assert.Null(loCompany.DCREATE_DATE);

            var loPlatform = R_AuthDBHelper.R_GetPlatform(new SqliteConnection(ConnStr), "PF01");
            Assert.Equal("Partner", loPlatform.CPLATFORM_NAME);
            Assert.Equal("http://127.0.0.1:18080", loPlatform.CAPI_URL);
            Assert.Equal("pf-client", loPlatform.CAPI_CLIENT_ID);
            Assert.Equal("pf-secret", loPlatform.CAPI_CLIENT_SECRET);
            Assert.Equal("", loPlatform.CPLATFORM_CUSTOMER_ID);

            var loType = R_AuthDBHelper.R_GetPlatformType(new SqliteConnection(ConnStr), "OAUTH");
            Assert.Equal("OAuth 2", loType.CPLATFORM_TYPE_NAME);
            Assert.Equal(new DateTime(2024, 5, 1), loType.DCREATE_DATE);
        }

        [Fact]
        public void Not_found_answers_the_empty_DTO()
        {
            // A miss gives an empty DTO, not null: text fields are empty strings and the nullable
            // flag stays null. Each call misses on a different key: type SMS, company XYZ,
            // platform PF99, then type SMS in the type table.
            var loCompany = R_AuthDBHelper.R_GetCompanyPlatform(new SqliteConnection(ConnStr), "RCD", "SMS");
            Assert.Equal("", loCompany.CPLATFORM_ID);
            Assert.Null(loCompany.LVERIFICATION_SERVICE);
            Assert.Equal("", R_AuthDBHelper.R_GetCompanyPlatform(new SqliteConnection(ConnStr), "XYZ", "OAUTH").CPLATFORM_ID);
            Assert.Equal("", R_AuthDBHelper.R_GetPlatform(new SqliteConnection(ConnStr), "PF99").CPLATFORM_ID);
            Assert.Equal("", R_AuthDBHelper.R_GetPlatformType(new SqliteConnection(ConnStr), "SMS").CPLATFORM_TYPE);
        }
    }
}
