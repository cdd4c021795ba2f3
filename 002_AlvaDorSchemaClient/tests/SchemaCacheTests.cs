using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Web;
using Xunit;
using static AlvaDor.Schema.Client.Tests.Sites;

namespace AlvaDor.Schema.Client.Tests
{
    public class SchemaCacheTests
    {
        [Fact]
        public void SavedSchemaComesBackFromItsFile()
        {
            List<DocumentClassBase> classes = new Site(Url("global")).GetDocumentClasses();
            string file = Path.Combine(Path.GetTempPath(), System.Guid.NewGuid().ToString("N") + ".xml");
            Site other = new Site(Url("nosuch"));
            Assert.True(other.SaveSchema(classes, file));
            List<DocumentClassBase> back = other.GetCachedDocumentClasses(file);
            Assert.Equal(Names(classes), Names(back));
            Assert.Equal(classes[0].Columns.Select(c => c.Name), back[0].Columns.Select(c => c.Name));
            Assert.Equal("Customers", back[0].AutoIndexItems[0].KeyColumn.DatabaseTableName);
            Assert.Null(other.GetCachedDocumentClasses(file + ".missing"));
        }

        [Fact]
        public void CacheKeptPerUrlRemembersItsSourceAndCanBeDeleted()
        {
            string url = Url("sp2007");
            Assert.Null(new Site(url).GetCachedDocumentClasses());
            new Site(url).GetDocumentClasses();
            Site again = new Site(url);
            Assert.Equal(2, again.GetCachedDocumentClasses().Count);
            Assert.True(again.IsValidCredentials());
            Assert.Equal(SiteType.SharePoint2007, again.SiteSchemaType);
            // A site type the caller chose stays, whatever kind of source the cache came from.
            Site typed = new Site(url, SiteType.SharePoint2007ObjectModel);
            typed.GetDocumentClasses(false);
            Assert.Equal(SiteType.SharePoint2007ObjectModel, typed.SiteSchemaType);
            Assert.True(again.DeleteCachedSchema());
            Assert.Null(new Site(url).GetCachedDocumentClasses());
        }

        [Fact]
        public void CachedClassesOfA2003LibraryAreTheSourcesAnswer()
        {
            // A 2003 source has one class a library and ignores the content type asked for.
            string url = Url("sp2003");
            Assert.Equal(new[] { "Shared Documents" }, Names(new Site(url).GetDocumentClassesByLibraryAndContentType("Shared Documents", "Memo")));
            Assert.NotNull(new Site(url).GetCachedDocumentClasses());
            Assert.Equal(new[] { "Shared Documents" }, Names(new Site(url).GetDocumentClassesByLibraryAndContentType("Shared Documents", "Memo", false)));
        }

        /// <summary>
        /// Runs a test as a web application would, with HttpContext.Current set. That also turns
        /// on ASP.NET's configuration for the whole application domain, so it runs in one of its
        /// own, where AppDomain data "url" holds a new URL of the site named.
        /// </summary>
        private static void InWebApplication(string site, CrossAppDomainDelegate test)
        {
            AppDomain domain = AppDomain.CreateDomain("web", null, AppDomain.CurrentDomain.SetupInformation);
            try
            {
                domain.SetData("url", Url(site));
                // What an ASP.NET host sets for its application: where it lies and its virtual path.
                domain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory);
                domain.SetData(".appVPath", "/");
                domain.SetData("test", test);
                domain.DoCallBack(RunTest);
            }
            finally
            {
                AppDomain.Unload(domain);
            }
        }

        /// <summary>Assertion failures cannot cross domains, so only their message comes back.</summary>
        private static void RunTest()
        {
            try
            {
                ((CrossAppDomainDelegate)AppDomain.CurrentDomain.GetData("test"))();
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
        }

        private static string WebUrl()
        {
            HttpContext.Current = new HttpContext(new HttpRequest("", "http://localhost/", ""), new HttpResponse(new StringWriter()));
            return (string)AppDomain.CurrentDomain.GetData("url");
        }

        [Fact]
        public void WebApplicationKeepsTheSchemaInTheAspNetCache()
        {
            InWebApplication("sp2003", () =>
            {
                string url = WebUrl();
                new Site(url).GetDocumentClasses();
                KeyValuePair<SiteType, DocumentClassBase[]> held = HttpContext.Current.Cache.Cast<System.Collections.DictionaryEntry>()
                    .Select(e => e.Value).OfType<KeyValuePair<SiteType, DocumentClassBase[]>>().Single();
                Assert.Equal(SiteType.SharePoint2003, held.Key);
                Assert.Equal(new[] { "Shared Documents" }, Names(held.Value));
                Site again = new Site(url);
                Assert.True(again.IsValidCredentials());
                Assert.Equal(SiteType.SharePoint2003, again.SiteSchemaType);
                Assert.Null(again.GetCachedDocumentClasses());
                Assert.True(again.DeleteCachedSchema());
            });
        }

        [Fact]
        public void CacheIsRefreshedWhenTheSourceReportsUpdates()
        {
            InWebApplication("sp2007", () =>
            {
                string url = WebUrl();
                // The ASP.NET cache holds the very objects handed out, so changing one changes
                // what is cached.
                new Site(url).GetDocumentClasses()[0].RepositorySchemaVersion = "1";
                Assert.Equal("1", new Site(url).GetDocumentClasses(false)[0].RepositorySchemaVersion);
                Assert.Equal("4", new Site(url).GetDocumentClasses()[0].RepositorySchemaVersion);
                // A lookup by library checks only the classes it found.
                new Site(url).GetDocumentClasses(false)[1].RepositorySchemaVersion = "1";
                Assert.Equal("4", new Site(url).GetDocumentClassesByLibraryAndContentType("Documents", "Invoice")[0].RepositorySchemaVersion);
                Assert.Equal("4", new Site(url).GetDocumentClasses(false)[1].RepositorySchemaVersion);
            });
        }
    }
}
