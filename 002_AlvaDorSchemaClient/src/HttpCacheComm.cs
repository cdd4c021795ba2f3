/*
 * Holds a site's document classes and their SiteType as one KeyValuePair in
 * HttpContext.Current.Cache, so every call needs a current HTTP context. Each member reads the
 * entry afresh. An absent entry unboxes to a null pair, which makes IsSourceAvailable false and
 * GetDocumentClasses return null.
 */
using System;
using System.Collections.Generic;
using System.Web;

namespace AlvaDor.Schema.Client
{
    /// <summary>
    /// Keeps a site's schema in the ASP.NET cache of the running web application, keyed by the
    /// site URL, together with the kind of source it came from.
    /// </summary>
    internal class HttpCacheComm : CacheCommunicatorBase
    {
        internal HttpCacheComm(string rootUrl, System.Net.ICredentials creds)
            : base(rootUrl, creds)
        {
        }

        private string Key
        {
            get { return "AlvaDor.Schema:" + GetPathCompliantUrl(RootUrl); }
        }

        private KeyValuePair<SiteType, DocumentClassBase[]>? Cached
        {
            get { return (KeyValuePair<SiteType, DocumentClassBase[]>?)HttpContext.Current.Cache[Key]; }
        }

        internal override SiteType SchemaSource
        {
            get { return Cached.HasValue ? Cached.Value.Key : base.SchemaSource; }
        }

        internal override bool IsSourceAvailable(int timeOut)
        {
            return Cached.HasValue;
        }

        internal override List<DocumentClassBase> GetDocumentClasses()
        {
            return Cached.HasValue ? new ArrayConverter<DocumentClassBase>().ToGenericList(Cached.Value.Value) : null;
        }

        internal override bool CacheSchema(List<DocumentClassBase> docClasses, SiteType type)
        {
            if (docClasses == null) return false;
            // Insert replaces any entry under the same key and sets no expiration; the array holds
            // the same class objects the caller passed in.
            HttpContext.Current.Cache.Insert(Key, new KeyValuePair<SiteType, DocumentClassBase[]>(type, docClasses.ToArray()));
            return true;
        }

        internal override void DeleteCachedSchema()
        {
            HttpContext.Current.Cache.Remove(Key);
        }
    }
}
