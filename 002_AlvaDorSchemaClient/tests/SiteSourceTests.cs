/*
 * Tests Site against the sites that the schema server at Sites.Server serves, which the server
 * picks by the last segment of each URL. Sites.Url gives a new URL on every call, so no test reads
 * classes that another test left cached. The tests cover how Site finds the kind of a source and
 * whether it is available, and how it reads document classes from each kind. They also cover
 * lookups by library, content type, site and name, uncached reads, the fallback to a site's own
 * classes, update checks, default class IDs and the rules that hide columns.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading;
using Xunit;
using static AlvaDor.Schema.Client.Tests.Sites;

namespace AlvaDor.Schema.Client.Tests
{
    public class SiteSourceTests
    {
        [Fact]
        public void FindsTheSourceKindInOrder()
        {
            // The global site also answers the 2007 Lists service; the index service wins.
            Assert.Equal(SiteType.AlvaDorGlobal, new Site(Url("global")).GetRemoteSiteType());
            Assert.Equal(SiteType.SharePoint2007, new Site(Url("sp2007")).GetRemoteSiteType());
            Assert.Equal(SiteType.SharePoint2003, new Site(Url("sp2003")).GetRemoteSiteType());
            // Assert.Throws passes only when the thrown type is exactly System.Exception, not a
            // subclass of it.
            Assert.Throws<Exception>(() => new Site(Url("nosuch")).GetRemoteSiteType());
        }

        [Fact]
        public void SourceAvailabilityAndCredentials()
        {
            Site site = new Site(Url("sp2003"));
            // After this check succeeds, SiteSchemaType holds the kind that was found, so the next
            // line depends on this call being made first.
            Assert.True(site.IsSourceAvailable(5000));
            Assert.Equal(SiteType.SharePoint2003, site.SiteSchemaType);
            Assert.True(site.IsValidCredentials());
            Site none = new Site(Url("nosuch"));
            Assert.False(none.IsSourceAvailable(5000));
            Assert.False(none.IsValidCredentials());
            // On failure, ErrorMessage keeps the reason, and the calls return false instead of
            // throwing.
            Assert.Contains("no site available", none.ErrorMessage);
        }

        [Fact]
        public void SiteThatAnswersNothingGivesNull()
        {
            // With the kind given, the site is not probed for its kind, yet an unanswered read
            // still gives null and an error message, not an exception.
            Site typed = new Site(Url("nosuch"), SiteType.SharePoint2007);
            Assert.Null(typed.GetDocumentClassesWithoutCaching("Documents"));
            Assert.NotEqual(string.Empty, typed.ErrorMessage);
        }

        [Fact]
        public void ReadsEveryKindOfSource()
        {
            // Names keeps the order of the list, so Assert.Equal checks the order of the classes
            // as well as their names.
            Assert.Equal(new[] { "Invoices", "Letters", "Contracts" }, Names(new Site(Url("global")).GetDocumentClasses()));
            List<DocumentClassBase> sp2007 = new Site(Url("sp2007")).GetDocumentClasses();
            // A SharePoint 2007 class is named by its library and content type joined by "_|_".
            Assert.Equal(new[] { "Documents_|_Document", "Documents_|_Invoice" }, Names(sp2007));
            // Each class has columns of its own, though the library's content types share fields.
            Assert.Equal("Documents_|_Document", sp2007[0].Columns[0].DocumentClassName);
            List<DocumentClassBase> old = new Site(Url("sp2003")).GetDocumentClasses();
            Assert.Equal(new[] { "Shared Documents" }, Names(old));
            // A SharePoint 2003 class is named by its library alone, and its columns keep the
            // order in which the source lists them.
            Assert.Equal(new[] { "Title", "Pages", "Signed", "Weight" }, old[0].Columns.Select(c => c.Name).ToArray());
            // DefaultValue is kept as text, here "0".
            Assert.Equal("0", old[0].Columns[2].DefaultValue);
        }

        [Fact]
        public void NumberBoundsReadTheSameUnderACommaCulture()
        {
            // CurrentCulture belongs to the thread, so it is saved here and restored in finally,
            // or later tests on the thread would run under de-DE.
            CultureInfo before = Thread.CurrentThread.CurrentCulture;
            // Under de-DE the decimal separator is a comma, so the values asserted below show that
            // bounds are read the same whatever the thread culture is.
            Thread.CurrentThread.CurrentCulture = new CultureInfo("de-DE");
            try
            {
                Assert.Equal(99.99, new Site(Url("sp2007")).GetDocumentClasses()[1].Columns.First(c => c.Name == "Amount").MaximumValue);
                Assert.Equal(0.5, new Site(Url("sp2003")).GetDocumentClasses()[0].Columns.First(c => c.Name == "Weight").MinimumValue);
            }
            finally
            {
                Thread.CurrentThread.CurrentCulture = before;
            }
        }

        [Fact]
        public void ObjectModelSourceReadsTheSameSite()
        {
            // The object-model kind reads the same sp2007 site, and the names it gives match those
            // from the web-service read.
            Site site = new Site(Url("sp2007"), SiteType.SharePoint2007ObjectModel);
            List<DocumentClassBase> classes = site.GetDocumentClasses(false);
            Assert.Equal(new[] { "Documents_|_Document", "Documents_|_Invoice" }, Names(classes));
            DocumentClassBase invoice = classes[1];
            // The library ID is compared in its braced form, exactly as given.
            Assert.Equal("{d0000000-0000-0000-0000-000000000007}", invoice.LibraryId);
            Assert.Equal("4", invoice.RepositorySchemaVersion);
            ColumnBase amount = invoice.Columns.First(c => c.Name == "Amount");
            Assert.Equal(2, amount.DecimalPlaces);
            Assert.Equal(99.99, amount.MaximumValue);
            Assert.Equal("RadioButtons", invoice.Columns.First(c => c.Name == "Status").DisplayFormat);
            Assert.Equal(new[] { "Urgent", "Paper" }, invoice.Columns.First(c => c.Name == "Tags").Choices);
            Assert.Equal("Due Date", invoice.Columns.First(c => c.Name == "Due Date").DisplayName);
            Assert.Equal("Documents_|_Invoice", site.GetDocumentClassByName("Documents_|_Invoice").DocumentClassName);
            // A new Site is used, so the null comes from an unknown name and not from a cached
            // list.
            Assert.Null(new Site(Url("sp2007"), SiteType.SharePoint2007ObjectModel).GetDocumentClassByName("Documents_|_Memo"));
        }

        [Fact]
        public void FallsBackToTheSitesOwnClasses()
        {
            string url = Url("fallback");
            Site site = new Site(url);
            Assert.Equal(new[] { "Documents_|_Document", "Documents_|_Invoice" }, Names(site.GetDocumentClasses()));
            // IsFallBack reports that the classes came from the site itself and not from the index
            // service.
            Assert.True(site.IsFallBack);
            // A second call to Url gives a different URL, so this site starts with nothing cached.
            string other = Url("fallback");
            Site bySite = new Site(other);
            Assert.Equal(new[] { "Documents_|_Invoice" }, Names(bySite.GetDocumentClassesBySiteLibAndContentType(other, "Documents", "Invoice")));
            Assert.True(bySite.IsFallBack);
        }

        [Fact]
        public void ClassesByLibraryContentTypeSiteAndName()
        {
            string url = Url("global");
            Site site = new Site(url);
            // The library name matches without regard to case, and the content type narrows the
            // result to one class.
            Assert.Equal(new[] { "Letters" }, Names(site.GetDocumentClassesByLibraryAndContentType("shared documents", "Letter")));
            // An empty content type gives every class of the library, here two of the three, since
            // Contracts sits in another library.
            Assert.Equal(new[] { "Invoices", "Letters" }, Names(site.GetDocumentClassesByLibraryAndContentType("Shared Documents", "")));
            // The site URL matches here even without its trailing slash.
            Assert.Equal(new[] { "Contracts" }, Names(site.GetDocumentClassesBySiteLibAndContentType(url.TrimEnd('/'), "Contracts", "Contract")));
            Assert.Equal(13, site.GetDocumentClassByName("Contracts").DocumentClassId);
            Assert.Null(site.GetDocumentClassByName("Memos"));
            // Classes read from the global index service leave IsFallBack false.
            Assert.False(site.IsFallBack);
        }

        [Fact]
        public void ClassesWithoutCaching()
        {
            string url = Url("sp2007");
            Site site = new Site(url, SiteType.SharePoint2007);
            Assert.Equal(2, site.GetDocumentClassesWithoutCaching("Documents").Count);
            Assert.Equal(new[] { "Documents_|_Invoice" }, Names(site.GetDocumentClassesWithoutCaching("Documents", "Invoice")));
            // A new Site on the same URL finds no cached classes, so the uncached reads above
            // stored nothing.
            Assert.Null(new Site(url).GetCachedDocumentClasses());
            Site unknown = new Site(Url("sp2007"));
            Assert.Null(unknown.GetDocumentClassesWithoutCaching("Documents"));
            // Without a kind, the uncached read returns null and gives this exact message.
            Assert.Equal("SiteType must be specified", unknown.ErrorMessage);
            // The overload that takes a site URL throws for a SharePoint 2007 site but answers for
            // a global site, as the last lines show.
            Assert.Throws<InvalidOperationException>(() => site.GetDocumentClassesWithoutCaching("Documents", "Invoice", url));
            string global = Url("global");
            Site kl = new Site(global, SiteType.AlvaDorGlobal);
            Assert.Equal(new[] { "Letters" }, Names(kl.GetDocumentClassesWithoutCaching("Shared Documents", "Letter", global)));
        }

        [Fact]
        public void UpdateCheckOfEachKindOfSource()
        {
            // Each kind is tried in turn, with the object-model kind reading the sp2007 site.
            foreach (var source in new[] { Tuple.Create("global", SiteType.AlvaDorGlobal), Tuple.Create("sp2007", SiteType.SharePoint2007),
                Tuple.Create("sp2003", SiteType.SharePoint2003), Tuple.Create("sp2007", SiteType.SharePoint2007ObjectModel) })
            {
                Site site = new Site(Url(source.Item1), source.Item2);
                List<DocumentClassBase> classes = site.GetDocumentClasses(false);
                // Classes just read count as current, so no update is reported.
                Assert.False(site.CheckForUpdates(classes), source.Item2.ToString());
                // Setting the version of the last class to "0" makes it differ from the source, so
                // an update is reported.
                classes[classes.Count - 1].RepositorySchemaVersion = "0";
                Assert.True(site.CheckForUpdates(classes), source.Item2.ToString());
                // An empty list is always reported as needing an update.
                Assert.True(site.CheckForUpdates(new List<DocumentClassBase>()));
            }
        }

        [Fact]
        public void DefaultDocumentClassIdFromTheGlobalIndex()
        {
            string url = Url("global");
            Site site = new Site(url);
            // The global index gives ID 11 for this library and content type, and -1 for a content
            // type it does not know.
            Assert.Equal(11, site.GetDefaultDocumentClassId(url, "Shared Documents", "Invoice"));
            Assert.Equal(-1, site.GetDefaultDocumentClassId(url, "Shared Documents", "Memo"));
            // A site that is not the global index gives -1 for a pair that the global site knows.
            Assert.Equal(-1, new Site(Url("sp2007")).GetDefaultDocumentClassId(url, "Shared Documents", "Invoice"));
        }

        [Fact]
        public void ColumnRulesHideBaseTypeContentTypeAndSpecialColumns()
        {
            DocumentClassBase invoices = new Site(Url("global")).GetDocumentClasses()[0];
            // A column counts as hidden here only when all four of its flags are set.
            string[] hidden = invoices.Columns.Where(c => c.IsIndexHidden && c.IsIndexDisabled && c.IsModifyHidden && c.IsModifyDisabled).Select(c => c.Name).ToArray();
            // Title, ContentType and Summary are hidden, while a plain data column such as Amount
            // stays open for indexing.
            Assert.Equal(new[] { "Title", "ContentType", "Summary" }, hidden);
            Assert.False(invoices.Columns.First(c => c.Name == "Amount").IsIndexDisabled);
        }
    }
}
