/*
 * Exercises Site's query calls against test sites named through Sites.Url and databases built by
 * Sites.Database. It covers lookup choices, generic queries run directly or through the service,
 * validation and auto-index queries, and the key encoding. Results are compared through Column,
 * which reads one column of the first table as strings.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Net;
using AlvaDor.Schema.Client.Validation;
using Xunit;
using static AlvaDor.Schema.Client.Tests.Sites;

namespace AlvaDor.Schema.Client.Tests
{
    public class QueryTests
    {
        private static string[] Column(DataSet ds, int col = 0)
        {
            return ds.Tables[0].Rows.Cast<DataRow>().Select(r => r[col].ToString()).ToArray();
        }

        private static DocumentClassBase Invoices(Site site)
        {
            return site.GetDocumentClassByName("Invoices");
        }

        [Fact]
        public void LookupChoicesComeFromTheLookupList()
        {
            Site site = new Site(Url("global"));
            DocumentClassBase dc = Invoices(site);
            List<LookupItem> customers = site.GetLookupChoices(dc, dc.Columns.First(c => c.Name == "Customer"));
            Assert.Equal(new[] { "1:ACME", "2:Globex", "3:Initech" }, customers.Select(i => i.Id + ":" + i.Value).ToArray());
            Assert.Equal(new[] { "Ann Lee", "Bo Chan" }, site.GetLookupChoices(dc, dc.Columns.First(c => c.Name == "Approver")).Select(i => i.Value).ToArray());
            // A column whose lookup list does not exist makes GetLookupChoices return null and
            // leaves its message in the site's ErrorMessage.
            ColumnBase missing = new ColumnBase { LookupList = "Nothing", LookupColumn = "Title" };
            Assert.Null(site.GetLookupChoices(dc, missing));
            Assert.NotEqual(string.Empty, site.ErrorMessage);
        }

        [Fact]
        public void GenericQueryDirectAndThroughTheService()
        {
            string db = Database("CREATE TABLE T (N INTEGER)", "INSERT INTO T VALUES (7)");
            // With DirectDbQuery set the query runs against the local database, so the site URL
            // need not answer.
            Site direct = new Site(Url("nosuch")) { DirectDbQuery = true };
            Assert.Equal(new[] { "7" }, Column(direct.ExecuteGenericQuery(db, "SELECT N FROM T", DataAccessType.Odbc)));
            Site service = new Site(Url("global"));
            DataSet ds = service.ExecuteGenericQuery("Driver=SQLite3;Database=validation.db", "SELECT Name FROM Customers ORDER BY Name DESC", DataAccessType.Odbc);
            Assert.Equal(new[] { "Initech", "Globex", "ACME" }, Column(ds));
            // A failing SQL statement gives null, not an empty DataSet, and sets ErrorMessage.
            Assert.Null(direct.ExecuteGenericQuery(db, "SELECT Nope FROM T", DataAccessType.Odbc));
            Assert.NotEqual(string.Empty, direct.ErrorMessage);
        }

        [Fact]
        public void ValidationValuesAndOneValueChecked()
        {
            Site site = new Site(Url("global"));
            ValidationBase val = Invoices(site).Columns.First(c => c.Name == "Region").Validation;
            Assert.Equal(new[] { "East", "North", "South" }, Column(site.ExecuteValidationQuery(val)));
            // Given a value, only matching rows come back; a value not in the table gives an empty
            // table rather than null.
            Assert.Equal(new[] { "North" }, Column(site.ExecuteValidationQuery(val, "North")));
            Assert.Empty(Column(site.ExecuteValidationQuery(val, "West")));
        }

        [Fact]
        public void ValidationSqlWithAndWithoutBrackets()
        {
            string db = Database("CREATE TABLE \"Region List\" (Name TEXT, Code INTEGER)", "INSERT INTO \"Region List\" VALUES ('O''Hara', 5)");
            Site site = new Site(Url("nosuch")) { DirectDbQuery = true };
            ValidationBase val = new ValidationBase
            {
                Source = new DataSource { ConnectionString = Encryption.EncryptKey(db, EncryptionType.ASCII), SourceType = DataAccessType.Odbc, AppendSemicolon = true },
                TableName = "Region List", ColumnName = "Name", DataType = DBDataType.Unknown
            };
            // The match succeeds even though the table name has a space and the value an
            // apostrophe.
            Assert.Equal(new[] { "O'Hara" }, Column(site.ExecuteValidationQuery(val, "O'Hara")));
            // A schema-qualified name is also accepted while names are bracketed.
            val.TableName = "main.Region List";
            val.ColumnName = "Code";
            val.DataType = DBDataType.Numeric;
            Assert.Equal(new[] { "5" }, Column(site.ExecuteValidationQuery(val, "5")));
            // With a Numeric column the text after the number is not run as SQL, and the value
            // matches no row.
            Assert.Empty(Column(site.ExecuteValidationQuery(val, "5 OR 1=1")));
            // "||" at the end of the connection string asks for names without brackets.
            val.Source.ConnectionString = Encryption.EncryptKey(db + "||", EncryptionType.ASCII);
            // Without brackets the unquoted name with a space makes the query fail and gives null;
            // quoting the name in TableName itself makes it run again.
            Assert.Null(site.ExecuteValidationQuery(val));
            val.TableName = "\"Region List\"";
            // DataType and ColumnName are still Numeric and Code from above, and with no value
            // every code is returned.
            Assert.Equal(new[] { "5" }, Column(site.ExecuteValidationQuery(val)));
        }

        [Fact]
        public void AutoIndexColumnsForOneOrSeveralKeys()
        {
            Site site = new Site(Url("global"));
            AutoIndexSet ais = Invoices(site).AutoIndexItems[0];
            DataSet one = site.ExecuteAutoIndexQuery(ais, "2");
            Assert.Equal(new[] { "Name", "City" }, one.Tables[0].Columns.Cast<DataColumn>().Select(c => c.ColumnName).ToArray());
            Assert.Equal(new[] { "Globex" }, Column(one));
            Assert.Equal(new[] { "Cypress Creek" }, Column(one, 1));
            // Several keys are joined with ";#", and the rows of both keys come back.
            Assert.Equal(new[] { "ACME", "Initech" }, Column(site.ExecuteAutoIndexQuery(ais, "1;#3")));
            // In direct mode the query uses the key column's own connection string, so replacing
            // it reads the new database.
            site.DirectDbQuery = true;
            ais.KeyColumn.Source.ConnectionString = Encryption.EncryptKey(Database("CREATE TABLE Customers (CustomerNo INTEGER, Name TEXT, City TEXT)", "INSERT INTO Customers VALUES (4, 'Hooli', 'Palo Alto')"), EncryptionType.ASCII);
            Assert.Equal(new[] { "Hooli" }, Column(site.ExecuteAutoIndexQuery(ais, "4")));
        }

        [Fact]
        public void EncryptionRoundTripsAndTellsItsType()
        {
            EncryptionType type;
            string secret = Encryption.EncryptKey("Driver=SQLite3;Database=x.db||", EncryptionType.ASCII);
            Assert.DoesNotContain("SQLite3", secret);
            Assert.Equal("Driver=SQLite3;Database=x.db||", Encryption.DecryptKey(secret, out type));
            Assert.Equal(EncryptionType.ASCII, type);
            Assert.Equal("plain text", Encryption.DecryptKey("plain text", out type));
            Assert.Equal(EncryptionType.Unknown, type);
            // The prefix matches but the characters are not hex, so the input comes back unchanged
            // and the type is Unknown.
            Assert.Equal("ASCII:zz", Encryption.DecryptKey("ASCII:zz", out type));
            Assert.Equal(EncryptionType.Unknown, type);
            // Each part of the credential is encoded on its own and decodes back.
            NetworkCredential creds = Encryption.EncryptCredentials(new NetworkCredential("ann", "pw", "corp"));
            Assert.NotEqual("ann", creds.UserName);
            NetworkCredential back = Encryption.DecryptCredentials(creds);
            Assert.Equal(new[] { "ann", "pw", "corp" }, new[] { back.UserName, back.Password, back.Domain });
        }
    }
}
