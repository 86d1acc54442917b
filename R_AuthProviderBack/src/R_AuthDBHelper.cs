/*
 * Looks up single rows from four configuration tables and returns them as DTOs. Each getter builds
 * a parameterized SELECT and runs it through SqlExecQuery, which opens the connection if needed,
 * buffers the rows and then closes and disposes that connection. R_ConvertTo then maps columns to
 * properties by name. Only the first row is kept, and when none matches, a new default DTO is
 * returned instead of null.
 */
namespace R_AuthProviderBack
{
    using R_AuthProviderBack.DTOs;
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Data.Common;
    using System.Linq;

    public class R_AuthDBHelper
    {
        /// <summary>
        /// Returns the first credentials row for the client ID, or a new DTO with empty CCLIENT_ID
        /// when no row matches, so callers never get null.
        /// </summary>
        public static R_APIClientCredentialsDTO R_GetAPIClientCredentials(DbConnection poDbConnection, string pcClientId)
        {
            R_APIClientCredentialsDTO loResult;
            try
            {
                using (var loCmd = poDbConnection.CreateCommand())
                {
                    loCmd.CommandText = $@"SELECT * FROM SAB_API_CLIENT_CREDENTIALS WHERE CCLIENT_ID = @CCLIENT_ID";
                    loCmd.CommandType = CommandType.Text;

                    //Add Parameter
                    var loParameterClientId = loCmd.CreateParameter();
                    loParameterClientId.ParameterName = $"@CCLIENT_ID";
                    loParameterClientId.Value = pcClientId;
                    // Every parameter in these getters is a bound string with Size -1, so the ID
                    // never becomes part of the SQL text.
                    loParameterClientId.Size = -1;
                    loParameterClientId.DbType = DbType.String;
                    loCmd.Parameters.Add(loParameterClientId);

                    // Passing true makes SqlExecQuery close and dispose poDbConnection, so the
                    // caller hands that connection over with this call.
                    loResult = R_ConvertTo<R_APIClientCredentialsDTO>(SqlExecQuery(poDbConnection, loCmd, true)).FirstOrDefault();
                }
            }
            catch (Exception ex)
            {
                // Query errors arrive already wrapped as "Unhandled Exception", so the original
                // error is the inner exception of the inner exception.
                throw new Exception($"Failed to Retrieve Client Credentials", ex);
            }

            return loResult ?? new R_APIClientCredentialsDTO();
        }

        /// <summary>
        /// Matches on both company ID and platform type; if several rows match, the first row the
        /// database returns is used.
        /// </summary>
        public static R_CompanyPlatformDTO R_GetCompanyPlatform(DbConnection poDbConnection, string pcCompanyId, string pcPlatformType)
        {
            R_CompanyPlatformDTO loResult;
            try
            {
                using (var loCmd = poDbConnection.CreateCommand())
                {
                    loCmd.CommandText = $@"SELECT * FROM SAX_COMPANY_PLATFORM WHERE CCOMPANY_ID = @CCOMPANY_ID AND CPLATFORM_TYPE = @CPLATFORM_TYPE";
                    loCmd.CommandType = CommandType.Text;

                    //Add Parameter
                    var loParameterCompanyId = loCmd.CreateParameter();
                    loParameterCompanyId.ParameterName = $"@CCOMPANY_ID";
                    loParameterCompanyId.Value = pcCompanyId;
                    loParameterCompanyId.Size = -1;
                    loParameterCompanyId.DbType = DbType.String;
                    loCmd.Parameters.Add(loParameterCompanyId);

                    //Add Parameter
                    var loParameterPlatformType = loCmd.CreateParameter();
                    loParameterPlatformType.ParameterName = $"@CPLATFORM_TYPE";
                    loParameterPlatformType.Value = pcPlatformType;
                    loParameterPlatformType.Size = -1;
                    loParameterPlatformType.DbType = DbType.String;
                    loCmd.Parameters.Add(loParameterPlatformType);

                    loResult = R_ConvertTo<R_CompanyPlatformDTO>(SqlExecQuery(poDbConnection, loCmd, true)).FirstOrDefault();
                }
            }
            catch (Exception ex)
            {
                throw new Exception($"Failed to Retrieve Company Platform Info", ex);
            }

            return loResult ?? new R_CompanyPlatformDTO();
        }

        public static R_PlatformDTO R_GetPlatform(DbConnection poDbConnection, string pcPlatformId)
        {
            R_PlatformDTO loResult;
            try
            {
                using (var loCmd = poDbConnection.CreateCommand())
                {
                    loCmd.CommandText = $@"SELECT * FROM SAB_PLATFORM WHERE CPLATFORM_ID = @CPLATFORM_ID";
                    loCmd.CommandType = CommandType.Text;

                    //Add Parameter
                    var loParameterPlatformId = loCmd.CreateParameter();
                    loParameterPlatformId.ParameterName = $"@CPLATFORM_ID";
                    loParameterPlatformId.Value = pcPlatformId;
                    loParameterPlatformId.Size = -1;
                    loParameterPlatformId.DbType = DbType.String;
                    loCmd.Parameters.Add(loParameterPlatformId);

                    loResult = R_ConvertTo<R_PlatformDTO>(SqlExecQuery(poDbConnection, loCmd, true)).FirstOrDefault();
                }
            }
            catch (Exception ex)
            {
                throw new Exception($"Failed to Retrieve Platform Info", ex);
            }

            return loResult ?? new R_PlatformDTO();
        }

        public static R_PlatformTypeDTO R_GetPlatformType(DbConnection poDbConnection, string pcPlatformType)
        {
            R_PlatformTypeDTO loResult;
            try
            {
                using (var loCmd = poDbConnection.CreateCommand())
                {
                    loCmd.CommandText = $@"SELECT * FROM SAB_PLATFORM_TYPE WHERE CPLATFORM_TYPE = @CPLATFORM_TYPE";
                    loCmd.CommandType = CommandType.Text;

                    //Add Parameter
                    var loParameterPlatformType = loCmd.CreateParameter();
                    loParameterPlatformType.ParameterName = $"@CPLATFORM_TYPE";
                    loParameterPlatformType.Value = pcPlatformType;
                    loParameterPlatformType.Size = -1;
                    loParameterPlatformType.DbType = DbType.String;
                    loCmd.Parameters.Add(loParameterPlatformType);

                    loResult = R_ConvertTo<R_PlatformTypeDTO>(SqlExecQuery(poDbConnection, loCmd, true)).FirstOrDefault();
                }
            }
            catch (Exception ex)
            {
                throw new Exception($"Failed to Retrieve Platform Type Info", ex);
            }

            return loResult ?? new R_PlatformTypeDTO();
        }

        #region Private

        /// <summary>
        /// Runs the command on the given connection and loads every row into a DataTable, so the
        /// reader is disposed before the connection is closed.
        /// </summary>
        private static DataTable SqlExecQuery(DbConnection poDbConnection, DbCommand poDbCommand, bool plAutoCloseConnection = false)
        {
            var loDataTable = new DataTable();
            try
            {
                poDbCommand.Connection = poDbConnection;
                // Opens only when not already Open, so a connection the caller opened is reused.
                if (poDbConnection.State != ConnectionState.Open)
                {
                    poDbConnection.Open();
                }
                using (DbDataReader dr = poDbCommand.ExecuteReader())
                {
                    loDataTable.Load(dr, LoadOption.OverwriteChanges);
                }
            }
            catch (Exception ex)
            {
                throw new Exception($"Unhandled Exception", ex);
            }
            finally
            {
                // Runs even after a failure, but closes and disposes only when the connection is
                // not already Closed; with the default false it stays open.
                if (plAutoCloseConnection == true)
                {
                    if (poDbConnection != null)
                    {
                        if (poDbConnection.State != ConnectionState.Closed)
                        {
                            poDbConnection.Close();
                            poDbConnection.Dispose();
                        }
                    }
                }
            }

            return loDataTable;
        }

        /// <summary>
        /// Builds one T per row, copying each cell into the public property whose name equals the
        /// column name exactly; properties with no such column or a DBNull cell keep their initial
        /// values. For example, a row with CCLIENT_ID "abc" and LACTIVE NULL gives CCLIENT_ID "abc"
        /// and LACTIVE true.
        /// </summary>
        private static IList<T> R_ConvertTo<T>(DataTable poTable) where T : new()
        {
            if (poTable == null)
            {
                // A null table yields an empty list, which the getters turn into a new default
                // DTO.
                return new List<T>();
            }

            List<string> loColumnNames = poTable.Columns.Cast<DataColumn>()
                .Select(c => c.ColumnName)
                .ToList();

            var loProperties = typeof(T).GetProperties();

            // AsOrdered keeps the results in row order despite the parallel mapping, so
            // FirstOrDefault still picks the first row read; exceptions inside the mapping surface
            // wrapped in an AggregateException.
            return poTable.AsEnumerable().AsParallel().AsOrdered().Select(dataRow =>
            {
                var loReturnValue = Activator.CreateInstance<T>();

                // Contains is checked first, so dataRow is indexed only by names that exist as
                // columns.
                foreach (var item in loProperties.Where(x => loColumnNames.Contains(x.Name) && dataRow[x.Name] != DBNull.Value))
                {
                    // SetValue receives the raw cell object, so its .NET type must fit the
                    // property, such as a Boolean cell into bool or a DateTime cell into
                    // DateTime?; a mismatch throws.
                    item.SetValue(loReturnValue, dataRow[item.Name]);
                }
                return loReturnValue;
            }).ToList();
        }

        #endregion
    }
}
