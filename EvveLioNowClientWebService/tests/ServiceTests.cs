/*
 * Integration tests run the web service class in-process against a SQL Server reached over TCP on
 * 127.0.0.1. NewLedger builds a uniquely named database and a DSN file for it. Sql, NonQueries and
 * Query wrap each request the way a remote client would: they serialize it, call the web method
 * and deserialize the reply. Every test that touches data makes its own database, so no rows are
 * shared between tests.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using global::EvveLioNowClientWebService.EntityLayer;
using Xunit;

namespace EvveLioNowClientWebService.Tests
{
    public class ServiceTests
    {
        /// <summary>
        /// "host,port" is SqlClient's syntax for a TCP port; the port falls back to 14330 when
        /// SQLSTUB_PORT is unset.
        /// </summary>
        static readonly string Server = "127.0.0.1," + (Environment.GetEnvironmentVariable("SQLSTUB_PORT") ?? "14330");

        /// <summary>A fresh ledger from the shipped schema, and Data\NAME.dsn pointing at it.</summary>
        static string NewLedger()
        {
            // The "N" format gives 32 hex digits with no hyphens. The leading letter keeps the
            // name a valid unquoted identifier for CREATE DATABASE.
            string name = "N" + Guid.NewGuid().ToString("N");
            string folder = AppDomain.CurrentDomain.BaseDirectory;
            while (!File.Exists(Path.Combine(folder, "EvveLioWebService", "sql", "Ledger.sql"))) folder = Path.GetDirectoryName(folder.TrimEnd('/'));
            // The database is first created from master and only then has the schema run inside
            // it; the second step needs the first.
            foreach (var (database, sql) in new[] { ("master", "CREATE DATABASE " + name), (name, File.ReadAllText(Path.Combine(folder, "EvveLioWebService", "sql", "Ledger.sql"))) })
            {
                using (var connection = new SqlConnection($"Address={Server};Database={database};User ID=test;Password=test"))
                {
                    connection.Open();
                    new SqlCommand(sql, connection).ExecuteNonQuery();
                }
            }
            string data = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data");
            Directory.CreateDirectory(data);
            File.WriteAllText(Path.Combine(data, name + ".dsn"), $"[ODBC]\r\nDRIVER=SQL Server\r\nSERVER={Server}\r\nDatabase={name}\r\nUID=test\r\nPWD=test\r\n");
            return name;
        }

        static WebServiceParameterizedSql Sql(string sql, params (string name, DbType type, object value)[] parameters)
        {
            var result = new WebServiceParameterizedSql { Sql = sql, Parameters = new List<ParameterInformation>() };
            foreach (var p in parameters) result.Parameters.Add(new ParameterInformation { ParameterName = p.name, DBType = p.type, ParameterValue = p.value });
            return result;
        }

        /// <summary>
        /// The request is serialized and the reply deserialized, so both directions of
        /// GenericSerializer are exercised, not just the web method.
        /// </summary>
        static QueryResults NonQueries(string dsn, params WebServiceParameterizedSql[] sqls) =>
            GenericSerializer.Deserialize<QueryResults>(new EvveLioNowClientWebService().ExecuteNonQueries(
                GenericSerializer.Serialize(new WebServiceNonQuery { DsnName = dsn, Sqls = new List<WebServiceParameterizedSql>(sqls) })));

        static QueryResults Query(string dsn, WebServiceParameterizedSql sql) =>
            GenericSerializer.Deserialize<QueryResults>(new EvveLioNowClientWebService().ExecuteQuery(
                GenericSerializer.Serialize(new WebServiceQuery { DsnName = dsn, Sql = sql })));

        [Fact]
        public void WebServiceVersionIs23()
        {
            Assert.Equal("2.3", new EvveLioNowClientWebService().WebServiceVersion());
        }

        [Fact]
        public void NonQueriesInsertRowsThatQueryReadsBackWithTheirTypes()
        {
            string dsn = NewLedger();
            const string insert = "INSERT INTO Client (ClientID, Code, Name, UnallocatedCash, Archivable, LastModified) VALUES (@id, @code, @name, @cash, @archivable, @modified)";
            // The second row passes null for Name and LastModified, so the null-to-DBNull path is
            // used and the values are read back as DBNull.Value.
            QueryResults written = NonQueries(dsn,
                Sql(insert, ("@id", DbType.Int32, 1), ("@code", DbType.String, "ACME"), ("@name", DbType.String, "Acme"), ("@cash", DbType.Currency, 12.5m), ("@archivable", DbType.Boolean, true), ("@modified", DbType.DateTime, new DateTime(2026, 1, 2))),
                Sql(insert, ("@id", DbType.Int32, 2), ("@code", DbType.String, "BETA"), ("@name", DbType.String, null), ("@cash", DbType.Currency, 0m), ("@archivable", DbType.Boolean, false), ("@modified", DbType.DateTime, null)));
            Assert.Null(written.Error);

            QueryResults read = Query(dsn, Sql("SELECT ClientID, Code, Name, UnallocatedCash, Archivable, LastModified FROM Client WHERE Code <> @code ORDER BY ClientID", ("@code", DbType.String, "none")));
            Assert.Null(read.Error);
            DataTable table = read.DataTable;
            Assert.Equal(2, table.Rows.Count);
            // Comparing ItemArray checks CLR types as well as values: 12.5m must come back as
            // decimal and 1 as int.
            Assert.Equal(new object[] { 1, "ACME", "Acme", 12.5m, true, new DateTime(2026, 1, 2) }, table.Rows[0].ItemArray);
            Assert.Equal(new object[] { 2, "BETA", DBNull.Value, 0m, false, DBNull.Value }, table.Rows[1].ItemArray);
        }

        [Fact]
        public void FailuresComeBackAsErrors()
        {
            string dsn = NewLedger();
            // A missing or empty DSN fails before any statement runs, and its message still comes
            // back in Error.
            Assert.StartsWith("DSN doesn't exit", Query("NoSuchLedger", Sql("SELECT 1")).Error.Message);
            Assert.Equal("DSN name is empty", NonQueries("", Sql("DELETE FROM Client")).Error.Message);
            // The first DELETE succeeds and the second fails; Error reports the failing
            // statement's table.
            Assert.Contains("NoSuchTable", NonQueries(dsn, Sql("DELETE FROM Client"), Sql("DELETE FROM NoSuchTable")).Error.Message);
            Assert.NotNull(Query(dsn, Sql("SELECT FROM WHERE")).Error);
        }
    }
}
