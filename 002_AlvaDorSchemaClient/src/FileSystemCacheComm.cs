/*
 * Stores and reloads a site's document classes as an XML-serialized DocumentClassBase array in one
 * file. The file's extension records the kind of source: CacheSchema picks the extension from the
 * type it is given, and SchemaSource and CachedFile find it again by trying every SiteType.
 * IsSourceAvailable, GetDocumentClasses and DeleteCachedSchema all go through CachedFile, so a set
 * SchemaKeyFile redirects each of them to that file. Failures are kept in _errMessage and reported
 * as null or false.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;

namespace AlvaDor.Schema.Client
{
    /// <summary>
    /// Keeps a site's schema in a file. Unless SchemaKeyFile names one, the file is kept per site
    /// URL in the user's local application data, named after the URL with the extension of the
    /// kind of source it came from (GetSiteTypeExtension), so SchemaSource is read back from it.
    /// </summary>
    internal class FileSystemCacheComm : CacheCommunicatorBase
    {
        private readonly string _urlFile;

        internal FileSystemCacheComm(string rootUrl, System.Net.ICredentials creds)
            : base(rootUrl, creds)
        {
            string folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "AlvaDor");
            // The path has no extension yet; a type's extension is appended each time the file is
            // looked up or written.
            _urlFile = Path.Combine(Path.Combine(folder, "SchemaCache"), GetPathCompliantUrl(RootUrl));
        }

        /// <summary>
        /// The file in use: SchemaKeyFile when set, else the one cached for the URL; null if none.
        /// </summary>
        private string CachedFile
        {
            get
            {
                if (SchemaKeyFile != string.Empty) return SchemaKeyFile;
                // Enum.GetValues lists the types in ascending value, so if files exist for several
                // types the first in that order is used.
                foreach (SiteType type in Enum.GetValues(typeof(SiteType)))
                {
                    if (File.Exists(_urlFile + GetSiteTypeExtension(type))) return _urlFile + GetSiteTypeExtension(type);
                }
                return null;
            }
        }

        internal override SiteType SchemaSource
        {
            get
            {
                string file = CachedFile;
                if (file == null) return base.SchemaSource;
                foreach (SiteType type in Enum.GetValues(typeof(SiteType)))
                {
                    if (file.EndsWith(GetSiteTypeExtension(type), StringComparison.OrdinalIgnoreCase)) return type;
                }
                // Reached when the file, for example one named by SchemaKeyFile, ends with no
                // type's extension.
                return SiteType.Unknown;
            }
        }

        internal override bool IsSourceAvailable(int timeOut)
        {
            return CachedFile != null && File.Exists(CachedFile);
        }

        internal override List<DocumentClassBase> GetDocumentClasses()
        {
            try
            {
                // With no cached file the path is null, the open throws, and the catch returns
                // null.
                using (FileStream fs = File.OpenRead(CachedFile))
                {
                    return new ArrayConverter<DocumentClassBase>().ToGenericList((DocumentClassBase[])new XmlSerializer(typeof(DocumentClassBase[])).Deserialize(fs));
                }
            }
            catch (Exception ex)
            {
                _errMessage = ex.Message;
                return null;
            }
        }

        internal override bool CacheSchema(List<DocumentClassBase> docClasses, SiteType type)
        {
            try
            {
                if (docClasses == null) return false;
                string file = SchemaKeyFile;
                if (file == string.Empty)
                {
                    // Removing every file kept for the URL first leaves only the new one, so
                    // SchemaSource cannot read an older type back.
                    DeleteCachedSchema();
                    file = _urlFile + GetSiteTypeExtension(type);
                }
                Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(file)));
                using (FileStream fs = File.Create(file))
                {
                    new XmlSerializer(typeof(DocumentClassBase[])).Serialize(fs, docClasses.ToArray());
                }
                return true;
            }
            catch (Exception ex)
            {
                _errMessage = ex.Message;
                return false;
            }
        }

        internal override void DeleteCachedSchema()
        {
            string file;
            while ((file = CachedFile) != null && File.Exists(file))
            {
                File.Delete(file);
            }
        }
    }
}
