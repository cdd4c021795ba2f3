/*
 * Serves document-class schema from a local cache instead of a live site. Derived classes supply
 * GetDocumentClasses, CacheSchema and DeleteCachedSchema, and the lookups here filter that full
 * list in memory. SchemaSource records which kind of site the cached schema came from. It steers
 * both the content-type filter and the file extension chosen by GetSiteTypeExtension.
 * GetPathCompliantUrl turns a site URL into a string usable in a file name.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace AlvaDor.Schema.Client
{
    internal abstract class CacheCommunicatorBase : CommunicatorBase
    {
        private string _keyFile = string.Empty;
        private SiteType _schemaSource;

        internal CacheCommunicatorBase(string rootUrl, System.Net.ICredentials creds)
            : base(rootUrl, creds)
        {
        }
    
        internal string SchemaKeyFile 
        {
            get { return _keyFile; }
            set { _keyFile = value; }
        }

        /// <summary>
        /// Virtual so a derived cache can supply the source from its stored data; the content-type
        /// filter reads it for every class it checks.
        /// </summary>
        internal virtual SiteType SchemaSource
        {
            get { return _schemaSource; }
            set { _schemaSource = value; }
        }

        internal abstract bool CacheSchema(List<DocumentClassBase> docClasses, SiteType type);
        internal abstract void DeleteCachedSchema();

        /// <summary>
        /// No call is made here, so cached data is always reported as having valid credentials.
        /// </summary>
        internal override bool IsValidCredentials()
        {
            return true;
        }

        /// <summary>
        /// Always false, so callers never see pending changes through this type.
        /// </summary>
        internal override bool HasUpdates(List<DocumentClassBase> docClasses)
        {
            return false;
        }

        /// <summary>
        /// Library names match without case; an empty content type matches every class of the
        /// library, and so does any content type for a SharePoint 2003 schema, whose source
        /// ignores it. Null when nothing is cached.
        /// </summary>
        internal override List<DocumentClassBase> GetDocumentClassesByLibraryAndContentType(string libName, string contentType)
        {
            List<DocumentClassBase> all = GetDocumentClasses();
            if (all == null) return null;
            // contentType.Equals is reached only when contentType is non-empty and the source is
            // not SharePoint 2003, so a null contentType is never dereferenced.
            return all.FindAll(delegate(DocumentClassBase dc)
            {
                return dc.LibraryName.Equals(libName, StringComparison.CurrentCultureIgnoreCase)
                    && (string.IsNullOrEmpty(contentType) || SchemaSource == SiteType.SharePoint2003 || contentType.Equals(dc.ContentType, StringComparison.CurrentCultureIgnoreCase));
            });
        }

        internal override DocumentClassBase GetDocumentClassByName(string name)
        {
            List<DocumentClassBase> all = GetDocumentClasses();
            // Exact, case-sensitive match; when names are duplicated, the first class in the
            // cached list wins.
            return all == null ? null : all.Find(delegate(DocumentClassBase dc) { return dc.DocumentClassName == name; });
        }

        internal static string GetPathCompliantUrl(string url)
        {
            string path = url.ToLower();
            foreach (char c in Path.GetInvalidPathChars())
            {
                path = path.Replace(c.ToString(), string.Empty);
            }
            foreach (char c in Path.GetInvalidFileNameChars())
            {
                path = path.Replace(c.ToString(), string.Empty);
            }
            return path;
        }

        /// <summary>
        /// Site types not listed fall through to ".Other".
        /// </summary>
        internal static string GetSiteTypeExtension(SiteType type)
        {
            SiteType retType = type;
            switch (retType)
            {
                case SiteType.AlvaDorGlobal:
                    return ".KLS";
                
                case SiteType.SharePoint2003:
                    return ".SP2";
                
                case SiteType.SharePoint2007:
                    return ".SP3";

                case SiteType.SharePoint2007ObjectModel:
                    return ".SP3OM";
                
                default:
                    return ".Other";
            }
        }
    }
}
