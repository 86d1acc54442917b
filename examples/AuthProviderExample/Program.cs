/*
 * Reads a company's platform setup from a SQLite file and asks that platform's provider plug-in
 * for a token. Main takes the file path and an optional company and platform type, builds the file
 * from schema.sql with demo rows when it does not exist, then reads the company-platform row, its
 * type row and its platform row. The platform row feeds the provider config, the company-platform
 * row names the assembly to load, and the token the plug-in returns is printed as JSON.
 */
using Mono.Data.Sqlite;
using Newtonsoft.Json;
using R_AuthProviderBack;
using R_AuthProviderCommon.DTOs;
using R_AuthProviderCommon.Helpers;
using System;
using System.IO;
using System.Net.Http;

namespace AuthProviderExample
{
    /// <summary>
    /// Usage: AuthProviderExample.exe DBFILE [COMPANY_ID [PLATFORM_TYPE]]
    /// A missing DBFILE is made from 005's schema.sql with one demo company (RCD, platform type OAUTH)
    /// whose platform points at the external-services stand-in on 127.0.0.1:18080.
    /// </summary>
    public static class Program
    {
        public static int Main(string[] args)
        {
            if (args.Length < 1)
            {
                Console.Error.WriteLine("usage: AuthProviderExample.exe DBFILE [COMPANY_ID [PLATFORM_TYPE]]");
                // Exit codes: 2 for a usage error, 1 when no platform row matches, 0 after a token
                // is printed; a failed token request comes out as an exception, not a code.
                return 2;
            }
            string lcConnStr = $"Data Source={args[0]};Version=3";
            string lcCompany = args.Length > 1 ? args[1] : "RCD";
            string lcType = args.Length > 2 ? args[2] : "OAUTH";
            if (!File.Exists(args[0])) CreateDemoDatabase(lcConnStr);

            // 005: each call closes the connection it is given, so each gets its own.
            var loCompanyPlatform = R_AuthDBHelper.R_GetCompanyPlatform(new SqliteConnection(lcConnStr), lcCompany, lcType);
            // The helpers answer an empty DTO rather than null when no row matches, so an empty
            // platform id is the not-found test.
            if (loCompanyPlatform.CPLATFORM_ID == "")
            {
                Console.Error.WriteLine($"No platform of type {lcType} for company {lcCompany}.");
                return 1;
            }
            var loType = R_AuthDBHelper.R_GetPlatformType(new SqliteConnection(lcConnStr), loCompanyPlatform.CPLATFORM_TYPE);
            var loPlatform = R_AuthDBHelper.R_GetPlatform(new SqliteConnection(lcConnStr), loCompanyPlatform.CPLATFORM_ID);
            Console.WriteLine($"Company {lcCompany}: platform {loPlatform.CPLATFORM_ID} ({loPlatform.CPLATFORM_NAME}), " +
                $"type {loType.CPLATFORM_TYPE} ({loType.CPLATFORM_TYPE_NAME}), provider assembly {loCompanyPlatform.CASSEMBLY_NAME}");

            // 006: the platform's provider plug-in, loaded by assembly name, asks for a token.
            var loConfig = new R_AuthProviderConfig(loPlatform.CAPI_CLIENT_ID, loPlatform.CAPI_CLIENT_SECRET,
                loPlatform.CAPI_URL.TrimEnd('/') + "/oauth/token", loPlatform.CPLATFORM_CUSTOMER_ID, loPlatform.CPLATFORM_APPLICATION_ID);
            // The token URL built above drops every trailing slash from the API URL before adding
            // "/oauth/token", so a URL stored with or without a final "/" gives the same address.
            // The client is disposed only after the token request has finished.
            using (var loHttp = new HttpClient())
            {
                var loProvider = R_AuthProviderLoader.LoadAndInstantiateAuthProvider(loCompanyPlatform.CASSEMBLY_NAME, loConfig, loHttp);
                Console.WriteLine($"Provider {loProvider.GetType().FullName} asks {loConfig.TokenUrl}");
                // Main is synchronous, so the task is waited on here; the parameterless DTO asks
                // for a client-credentials token, not a refresh.
                var loToken = loProvider.R_GetTokenAsync(new R_RequestTokenParameterDTO()).GetAwaiter().GetResult();
                Console.WriteLine("Token: " + JsonConvert.SerializeObject(loToken));
            }
            return 0;
        }

        /// <summary>
        /// Runs the whole schema script, then adds one platform type, one platform with demo
        /// credentials, and one company row tying company RCD and type OAUTH to that platform and
        /// to the assembly holding ClientCredentialsAuthProvider.
        /// </summary>
        private static void CreateDemoDatabase(string pcConnStr)
        {
            string lcSchema = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql"));
            using (var loConn = new SqliteConnection(pcConnStr))
            {
                loConn.Open();
                Execute(loConn, lcSchema);
                Execute(loConn, "INSERT INTO SAB_PLATFORM_TYPE (CPLATFORM_TYPE, CPLATFORM_TYPE_NAME) VALUES (@p0, @p1)", "OAUTH", "OAuth 2 client credentials");
                Execute(loConn, "INSERT INTO SAB_PLATFORM (CPLATFORM_ID, CPLATFORM_NAME, CAPI_URL, CAPI_CLIENT_ID, CAPI_CLIENT_SECRET) VALUES (@p0, @p1, @p2, @p3, @p4)",
                    "STANDIN", "External-services stand-in", "http://127.0.0.1:18080", "demo-client", "demo-secret");
                Execute(loConn, "INSERT INTO SAX_COMPANY_PLATFORM (CCOMPANY_ID, CPLATFORM_TYPE, CPLATFORM_ID, CASSEMBLY_NAME, LVERIFICATION_SERVICE) VALUES (@p0, @p1, @p2, @p3, @p4)",
                    "RCD", "OAUTH", "STANDIN", "AuthProviderExample", true);
            }
        }

        private static void Execute(SqliteConnection poConn, string pcSql, params object[] paValues)
        {
            using (var loCmd = new SqliteCommand(pcSql, poConn))
            {
                for (int i = 0; i < paValues.Length; i++) loCmd.Parameters.AddWithValue("@p" + i, paValues[i]);
                loCmd.ExecuteNonQuery();
            }
        }
    }
}
