/*
 * Holds the connection state shared by every communicator: the root URL, credentials, last error
 * text and the library template IDs used to pick libraries. It also declares the schema queries
 * each subclass must answer. The constructor derives the web-service endpoint URLs from the root
 * once, so they stay fixed for the object's life.
 */
using System;
using System.Collections.Generic;

namespace AlvaDor.Schema.Client
{
    /// <summary>
    /// Provides core functionality for the communicator classes.
    /// </summary>
    internal abstract class CommunicatorBase
    {
        private System.Net.ICredentials _creds;
        private string _listsUrl = string.Empty;
        private string _siteDataUrl = string.Empty;
        private string _globalSchemaUrl = string.Empty;
        private string _rootUrl = string.Empty;
        /// <summary>
        /// Server template IDs a list must carry to be read as a library; SharePoint3Comm tests
        /// each list against this set.
        /// </summary>
        private int[] _libTemplates = new int[] { 101, 165, 166, 501 };
        /// <summary>
        /// Error message if any exception occurs during operation.
        /// </summary>
        protected string _errMessage = string.Empty;
        
        internal CommunicatorBase(string rootUrl, System.Net.ICredentials creds)
        {
            _rootUrl = rootUrl;
            _creds = creds;
            if (!_rootUrl.EndsWith("/"))
            {
                _rootUrl += "/";
            }
            _listsUrl = _rootUrl + "_vti_bin/lists.asmx";
            _siteDataUrl = _rootUrl + "_vti_bin/sitedata.asmx";
            _globalSchemaUrl = _rootUrl + "_vti_bin/klindexing/index.asmx";
        }

        internal abstract List<DocumentClassBase> GetDocumentClasses();
        internal abstract List<DocumentClassBase> GetDocumentClassesByLibraryAndContentType(string libName, string contentType);
        internal abstract DocumentClassBase GetDocumentClassByName(string name);
        internal abstract bool IsSourceAvailable(int timeOut);
        internal abstract bool IsValidCredentials();
        internal abstract bool HasUpdates(List<DocumentClassBase> docClasses);


        internal System.Net.ICredentials Credentials
        {
            get { return _creds; }
            set { _creds = value; }
        }
        
        internal string RootUrl
        {
            get { return _rootUrl; }
        }

        internal string SiteDataUrl
        {
            get { return _siteDataUrl; }
        }

        internal string ListsUrl
        {
            get { return _listsUrl; }
        }

        internal string ErrorMessage
        {
            get { return _errMessage; }
        }

        /// <summary>
        /// The array itself is handed out, so changing its elements affects later library
        /// filtering.
        /// </summary>
        internal int[] LibraryTemplates
        {
            get { return _libTemplates; }
            set { _libTemplates = value; }
        }
        
    }
}
