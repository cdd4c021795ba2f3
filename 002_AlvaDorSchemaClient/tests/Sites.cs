using System;
using System.Collections.Generic;
using System.Data.Odbc;
using System.IO;
using System.Linq;

namespace AlvaDor.Schema.Client.Tests
{
    internal static class Sites
    {
        /// <summary>The stand-in server of stubs/SchemaServer, which test.sh starts.</summary>
        internal static readonly string Server = Environment.GetEnvironmentVariable("SCHEMA_SERVER_URL") ?? "http://127.0.0.1:8731";

        /// <summary>
        /// A new URL for the named site on each call, so that every test has a schema cache of
        /// its own: the server finds a site by the last segment of the URL.
        /// </summary>
        internal static string Url(string site)
        {
            return Server + "/sites/" + Guid.NewGuid().ToString("N") + "/" + site + "/";
        }

        internal static string[] Names(IEnumerable<DocumentClassBase> classes)
        {
            return classes.Select(c => c.DocumentClassName).ToArray();
        }

        /// <summary>A new SQLite database, through ODBC, holding the statements given.</summary>
        internal static string Database(params string[] statements)
        {
            string connection = "Driver=SQLite3;Database=" + Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".db");
            using (OdbcConnection conn = new OdbcConnection(connection))
            {
                conn.Open();
                foreach (string sql in statements)
                    new OdbcCommand(sql, conn).ExecuteNonQuery();
            }
            return connection;
        }
    }
}
