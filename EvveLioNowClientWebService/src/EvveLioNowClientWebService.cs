/*
 * Serves a SOAP web service that takes a serialized request as bytes, opens the SQL Server
 * connection named by its DSN, and answers with a serialized QueryResults. ExecuteQuery runs one
 * parameterized statement and returns its rows as a DataTable. ExecuteNonQueries runs a list of
 * parameterized statements one after another on a single connection. Both methods turn any
 * exception, including a bad request or DSN, into results.Error instead of throwing, and they
 * close the connection in finally once it has been opened.
 */
namespace EvveLioNowClientWebService
{
    using global::EvveLioNowClientWebService.BusinessLayer;
    using global::EvveLioNowClientWebService.EntityLayer;
    using System;
    using System.ComponentModel;
    using System.Data;
    using System.Data.SqlClient;
    using System.Web.Services;


    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [ToolboxItem(false)]
    public class EvveLioNowClientWebService : WebService
    {
        [WebMethod]
        public byte[] ExecuteQuery(byte[] xmlQueryResults)
        {
            QueryResults results = new QueryResults();
            SqlConnection con = null;

            try
            {
                WebServiceQuery query = GenericSerializer.Deserialize<WebServiceQuery>(xmlQueryResults);

                con = DatabaseConnection.OpenDatabaseConnection(query.DsnName);

                // Create command

                var cmd = new SqlCommand(query.Sql.Sql, con);

                foreach (ParameterInformation parameter in query.Sql.Parameters)
                {
                    var sqlParameter = new SqlParameter();
                    sqlParameter.DbType = parameter.DBType;
                    sqlParameter.ParameterName = parameter.ParameterName;
                    // CheckForNull turns a null into DBNull.Value, because SqlClient does not send
                    // a parameter whose Value is null; the statement would then fail with a
                    // missing-parameter error instead of receiving SQL NULL.
                    sqlParameter.Value = CheckForNull(parameter.ParameterValue);
                    cmd.Parameters.Add(sqlParameter);
                }

                using (var reader = cmd.ExecuteReader())
                {
                    results.DataTable = new DataTable();
                    // DataTable XML serialization refuses a table that has no name, so one is set
                    // here.
                    results.DataTable.TableName = "Test";
                    results.DataTable.Load(reader);
                }

                foreach (DataColumn column in results.DataTable.Columns)
                {
                    if (column.DataType == typeof(DateTime))
                    {
                        // Load leaves DateTime columns in UnspecifiedLocal mode, which serializes
                        // values with the server's UTC offset, so a client in another zone would
                        // see them shifted. Changing the mode after rows exist is allowed only
                        // from UnspecifiedLocal to Unspecified, so this step can safely follow
                        // Load.
                        column.DateTimeMode = DataSetDateTime.Unspecified;
                    }
                }
            }
            catch (Exception e)
            {
                // Every failure ends up here, from deserializing the request to reading rows. The
                // caller still gets a serialized QueryResults, with Error set and DataTable either
                // null or partly filled.
                results.Error = new ExceptionModel(e);
            }
            finally
            {
                if (con != null)
                {
                    con.Close();
                }
            }

            return GenericSerializer.Serialize(results);
        }

        [WebMethod]
        public byte[] ExecuteNonQueries(byte[] xmlQueryResults)
        {
            QueryResults results = new QueryResults();
            SqlConnection con = null;

            try
            {
                WebServiceNonQuery nonQuery = GenericSerializer.Deserialize<WebServiceNonQuery>(xmlQueryResults);

                con = DatabaseConnection.OpenDatabaseConnection(nonQuery.DsnName);

                // Create command
                foreach (WebServiceParameterizedSql sql in nonQuery.Sqls)
                {
                    // No transaction is opened, so each statement commits on its own. If the third
                    // of three fails, the first two stay applied and the rest are skipped.
                    var cmd = new SqlCommand(sql.Sql, con);

                    foreach (ParameterInformation parameter in sql.Parameters)
                    {
                        var sqlParameter = new SqlParameter();
                        sqlParameter.DbType = parameter.DBType;
                        sqlParameter.ParameterName = parameter.ParameterName;
                        sqlParameter.Value = CheckForNull(parameter.ParameterValue);
                        cmd.Parameters.Add(sqlParameter);
                    }

                    
                    cmd.ExecuteNonQuery();
                }
            }
            catch (Exception e)
            {
                results.Error = new ExceptionModel(e);
            }
            finally
            {
                if (con != null)
                {
                    con.Close();
                }
            }

            return GenericSerializer.Serialize(results);
        }

        [WebMethod]
        public string WebServiceVersion()
        {
            return "2.3";
        }


        #region CheckForNull

        private object CheckForNull(object parameterValue)
        {
            return parameterValue ?? DBNull.Value;
        }
        #endregion

    }
}
