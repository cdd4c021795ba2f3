/*
 * Queries a schema indexing web service under RootUrl for document class definitions. Each call
 * builds a fresh proxy through InitSchemaObject, with the base credentials and a timeout from app
 * settings, makes one request and disposes the proxy in a finally block. Failures are swallowed:
 * most record the message in _errMessage, and the method returns null, false or -1. HasUpdates is
 * the only writer of _updatedClasses. Once it has succeeded, lookups by name and by library and
 * content type check that cache before asking the service, so calling HasUpdates earlier changes
 * where those lookups get their data.
 */
using System;
using System.Collections.Generic;
using System.Net;
using AlvaDor.Schema.Client.Validation;
using System.Configuration;

namespace AlvaDor.Schema.Client
{
    /// <summary>
    /// Class to query the schema web service for schema needs
    /// </summary>
    class KLSchemaComm : CommunicatorBase
    {
        /// <summary>
        /// Set only by a successful HasUpdates to the changed classes. Lookups by name, and by
        /// library and content type, are answered from it when it holds a match; anything else
        /// asks the service.
        /// </summary>
        private List<DocumentClassBase> _updatedClasses;

        /// <summary>
        /// Returns -1 on any failure, including a null proxy from InitSchemaObject, which makes the
        /// GetDefaultView call throw inside the try; no error message is recorded on this path.
        /// </summary>
        public int GetDefaultDocumentClassId(string siteUrl, string lib, string contentType)
        {
            Index indx = InitSchemaObject();

            try
            {
                return indx.GetDefaultView(contentType, lib, siteUrl);
            }
            catch
            {
                return -1;
            }
            finally
            {
                if (indx != null)
                    indx.Dispose();
            }
        }


        #region CanIUse Members
        internal KLSchemaComm(string rootUrl, ICredentials creds) : base(rootUrl, creds)
        {

        }

        /// <summary>
        /// Get classes
        /// </summary>
        /// <returns></returns>
        internal override List<DocumentClassBase> GetDocumentClasses()
        {
            Index indxService = null;
            List<DocumentClassBase> classes = null;
            DocumentClassBase[] resp = null;
            ArrayConverter<DocumentClassBase> arrConverter = new ArrayConverter<DocumentClassBase>();


            
            try
            {
                indxService = InitSchemaObject();
                resp = indxService.GetAllDocumentClasses();
                // ToGenericList turns a null service response into a null list, so null here means
                // either an empty answer or a failure; only _errMessage tells them apart.
                classes = arrConverter.ToGenericList(resp);
                return classes;
            }
            catch (Exception ex)
            {
                _errMessage = ex.Message;
                return null;
            }
            finally
            {
                if (indxService != null)
                    indxService.Dispose();
            }


        }


        /// <summary>
        /// Gets document classes
        /// </summary>
        /// <param name="libName"></param>
        /// <param name="contentType"></param>
        /// <returns></returns>
        internal override List<DocumentClassBase> GetDocumentClassesByLibraryAndContentType(string libName, string contentType)
        {
            // The overload without a URL scopes the lookup to the communicator's own RootUrl.
            return GetDocumentClassesByLibraryAndContentType(libName, contentType, RootUrl);
        }

        /// <summary>
        /// The url argument is the site used both to filter cached classes and to scope the service
        /// request.
        /// </summary>
        internal List<DocumentClassBase> GetDocumentClassesByLibraryAndContentType(string libName, string contentType, string url)
        {
            Index indxService = null;
            DocumentClassBase[] resp = null;
            List<DocumentClassBase> classes = null;
            ArrayConverter<DocumentClassBase> arrConverter = new ArrayConverter<DocumentClassBase>();

            try
            {
                // The cached path filters by site, library and content type while ignoring case.
                // It serves a content type only, since it may hold just some classes of a
                // library; with no cached match the service is asked.
                if (_updatedClasses != null && !String.IsNullOrEmpty(contentType))
                {
                    classes = new List<DocumentClassBase>();
                    foreach (DocumentClassBase dc in _updatedClasses)
                    {
                        // A null SiteUrl counts as empty, and trailing slashes are trimmed on both
                        // sides, so a site URL with and without a final slash compares equal.
                        if (dc.LibraryName.Equals(libName,StringComparison.CurrentCultureIgnoreCase) && String.Equals((dc.SiteUrl ?? "").TrimEnd('/'), url.TrimEnd('/'), StringComparison.OrdinalIgnoreCase))
                        {
                            if (dc.ContentType.Equals(contentType, StringComparison.CurrentCultureIgnoreCase))
                            {
                                classes.Add(dc);
                            }
                        }
                    }
                    // An empty match is discarded and control falls through to the service, which
                    // overwrites classes with the service's answer.
                    if (classes.Count > 0)
                        return classes;
                }

                indxService = InitSchemaObject();

                // An empty content type asks for every class in the library, otherwise only those
                // of that content type in the library.
                if (String.IsNullOrEmpty(contentType))
                    resp = indxService.GetDocumentClassesForLibrary(libName, url);
                else
                    resp = indxService.GetDocumentClassesForContentType(contentType, libName, url);


                classes = arrConverter.ToGenericList(resp);
                return classes;
            }
            catch (Exception ex)
            {
                _errMessage = ex.Message;
                return null;
            }
            finally
            {
                if (indxService != null)
                    indxService.Dispose();
            }
        }

            /// <summary>
        /// Gets a <see cref="DocumentClassBase" /> from the source
        /// </summary>
        /// <param name="name">The name</param>
        /// <returns>the document class</returns>
        internal override DocumentClassBase GetDocumentClassByName(string name)
        {
            Index indxService = null;
            DocumentClassBase dc = null;
            try
            {
                if (_updatedClasses != null)
                {
                    foreach (DocumentClassBase uDc in _updatedClasses)
                    {
                        // This cache match uses exact, case-sensitive equality, unlike the
                        // case-insensitive library and content type matching above.
                        if (uDc.DocumentClassName == name)
                            return uDc;
                    }
                }

                indxService = InitSchemaObject();
                dc = indxService.GetDocumentClass(name);
                return dc;
            }
            catch (Exception ex)
            {
                _errMessage = ex.Message;
                return null;
            }
            finally
            {
                if (indxService != null)
                    indxService.Dispose();
            }
        }

        /// <summary>
        /// Determines if the source is available
        /// </summary>
        /// <param name="timeOut">not used by this source; the configured schema timeout applies</param>
        /// <returns>false if there is a source issue</returns>
        internal override bool IsSourceAvailable(int timeOut)
        {
            // A null proxy is not checked before the try, so it surfaces as an exception there and
            // the method returns false.
            Index indxService = InitSchemaObject();

            try
            {
                return indxService.IsAvailable();
            }
            catch (Exception ex)
            {
                _errMessage = ex.Message;
                return false;
            }
            finally
            {
                if (indxService != null)
                    indxService.Dispose();
            }
        }

        internal override bool IsValidCredentials()
        {
            // Credentials are judged only by whether the service answers IsAvailable; the timeout
            // argument is ignored.
            return IsSourceAvailable(0);
        }

        /// <summary>
        /// Determines if any classes have been updated
        /// </summary>
        /// <param name="docClasses">classes to check</param>
        /// <returns>true if class got updated; false if not updated</returns>
        internal override bool HasUpdates(List<DocumentClassBase> docClasses)
        {
            Index indxService = InitSchemaObject();
            DocumentClassBase[] resp = null;
            int i = 0;
            int[] ints = null;
            string[] strings = null;
            ArrayConverter<DocumentClassBase> arrConverter = new ArrayConverter<DocumentClassBase>();
            DateTime[] times = null;

            try
            {
                // With no classes to compare, everything is reported as updated so the caller
                // reloads.
                if (docClasses == null) return true;

                // The three arrays are filled in step so index i describes the same class in each;
                // only ints and strings keep that alignment, since times is sorted afterwards.
                ints = new int[docClasses.Count];
                strings = new string[docClasses.Count];
                times = new DateTime[docClasses.Count];
                foreach (DocumentClassBase dc in docClasses)
                {
                    ints[i] = dc.DocumentClassId;
                    strings[i] = dc.RepositorySchemaVersion;
                    times[i] = dc.LastUpdate;
                    i++;
                }

                // Sorting ascending puts the latest LastUpdate last, e.g. times t2, t1, t3 become
                // t1, t2, t3 and t3 is sent. An empty docClasses list leaves times empty, so the
                // index below throws and the catch returns false.
                Array.Sort<DateTime>(times);

                resp = indxService.RefreshAllDocumentClasses(times[times.Length - 1], ints, strings);

                // A null response means no changes; the previous cache is then left in place. A
                // non-null response replaces the cache and makes HasUpdates return true.
                if (resp != null)
                {
                    _updatedClasses = arrConverter.ToGenericList(resp);
                }
                return resp != null;

            }
            catch (Exception ex)
            {
                _errMessage = ex.Message;
                return false;
            }
            finally
            {
                if (indxService != null)
                    indxService.Dispose();
            }


        }

        #endregion CanIUse Members

        #region Shared Methods
        /// <summary>
        /// Creates a schema object
        /// </summary>
        /// <returns>KLIndexing object</returns>
        private Index InitSchemaObject()
        {
            Index indxService = new Index();
            try
            {

                // The service path is appended directly with no separator, so RootUrl has to end
                // with a slash for the address to be well formed.
                indxService.Url = RootUrl + "_vti_bin/klindexing/index.asmx";
                indxService.Credentials = Credentials;
                // The timeout is read from configuration on each proxy creation, so a changed
                // setting applies from the next call.
                indxService.Timeout = GetSchemaTimeout();
                return indxService;
            }
            catch (Exception ex)
            {
                _errMessage = ex.Message;
                return null;
            }
        }

        /// <summary>
        /// Gets the schema timeout
        /// </summary>
        /// <returns>timeout in milliseconds</returns>
        private int GetSchemaTimeout()
        {
            // The default is 240000 ms, i.e. four minutes.
            int timeOut = 240000;
            try
            {                
                string timeOutAppSetting = ConfigurationManager.AppSettings["SchemaTimeout"];
                if (timeOutAppSetting != null)
                {
                    // A non-numeric value throws here and is swallowed below; a value of zero or
                    // less is ignored. For example "60000" gives 60000, while "0" and "abc" both
                    // keep 240000.
                    int setTimeOut = Convert.ToInt32(timeOutAppSetting);
                    if (setTimeOut > 0)
                    {
                        timeOut = setTimeOut;
                    }
                }
            }
            catch (Exception )
            {
            }

            return timeOut;
        }

        #endregion
    }
}
