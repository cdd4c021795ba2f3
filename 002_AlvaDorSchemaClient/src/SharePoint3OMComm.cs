/*
 * Reads document class schemas straight from a SharePoint site through the server object model.
 * GetSPWeb opens the site and web for RootUrl, and every public method disposes both with nested
 * using blocks. Each document library with a supported template yields one document class per
 * content type, named library title plus LIBNAME_DELIM plus content type name.
 * GetDocumentClassByName splits such a name back apart and routes it through the library and
 * content type lookup. Columns come from the content type's fields. The library Version is stored
 * as the schema version, which HasUpdates later compares against the live library.
 */
using System;
using System.Collections.Generic;
using Microsoft.SharePoint;
using System.Net;
using AlvaDor.Schema.Client.Validation;

namespace AlvaDor.Schema.Client
{
    /// <summary>
    /// This communicator provides ability to talk to MOSS2007
    /// server side dll
    /// </summary>
    class SharePoint3OMComm : CommunicatorBase
    {
        /// <summary>
        /// Joins library title and content type name into DocumentClassName. For example
        /// "Contracts" and "Invoice" become "Contracts_|_Invoice", which GetDocumentClassByName
        /// splits back into those two parts.
        /// </summary>
        private const string LIBNAME_DELIM = "_|_";
        #region CanIUse Members

        internal SharePoint3OMComm(string rootUrl, ICredentials creds) : base(rootUrl, creds)
        {
        }
        #endregion CanIUse Members

        #region Shared Methods
        /// <summary>
        /// Get classes
        /// </summary>
        /// <returns></returns>
        internal override List<DocumentClassBase> GetDocumentClasses()
        {
            //initialize retVal
            List<DocumentClassBase> classes = new List<DocumentClassBase>();
            try
            {
                // GetSPWeb returns null on failure; the null reference from web.Site is caught
                // below, so the method returns null with _errMessage set.
                using (SPWeb web = GetSPWeb())
                using (web.Site)
                {
                    // Only lists whose base type is a document library are considered;
                    // GetDocumentClassesFromLibrary then filters them further by template.
                    foreach (SPList list in web.Lists)
                    {
                        //assumes document library has latest schema; open or update as needed
                        if (list.BaseType == SPBaseType.DocumentLibrary)
                        {
                            classes.AddRange(GetDocumentClassesFromLibrary((SPDocumentLibrary)list));
                        }
                    }
                }

                //return it 
                return ((classes == null) || (classes.Count == 0)) ? null : classes;
            }
            catch (Exception ex)
            {
                _errMessage = ex.Message;
                return null;
            }
        }


        /// <summary>
        /// Use with Sharepoint 3.0 repos
        /// </summary>
        /// <param name="libName">Library name</param>
        /// <param name="contentType">Content type within the library</param>
        /// <returns>List of <see cref="DocumentClassBase"/></returns>
        internal override List<DocumentClassBase> GetDocumentClassesByLibraryAndContentType(string libName, string contentType)
        {
            List<DocumentClassBase> classes = new List<DocumentClassBase>();
            try
            {
                using (SPWeb web = GetSPWeb())
                using (web.Site)
                {
                    // The cast throws for a list that is not a document library, and the catch
                    // turns that into a null result.
                    SPDocumentLibrary lib = (SPDocumentLibrary)web.Lists[libName];
                    if (string.IsNullOrEmpty(contentType))
                        classes.AddRange(GetDocumentClassesFromLibrary(lib));
                    else
                    {
                        // When no content type is found for the name, nothing is added, the list
                        // stays empty and the method returns null.
                        SPContentType docClass = lib.ContentTypes[contentType];
                        if (docClass != null)
                            classes.AddRange(GetDocumentClassesFromLibrary(lib, docClass));
                    }
                }

                // An empty result is reported as null, the same value a failure returns; only
                // _errMessage distinguishes the two.
                return ((classes == null) || (classes.Count == 0)) ? null : classes;
            }
            catch (Exception ex)
            {
                _errMessage = ex.Message;
                return null;
            }
        }

        internal override DocumentClassBase GetDocumentClassByName(string name)
        {
            if (string.IsNullOrEmpty(name)) return null;
            // A title or content type name that itself contains the delimiter splits into more
            // than two parts and is rejected. Empty parts are dropped, so "Contracts_|_" also
            // fails the length check.
            string[] split = name.Split(new string[] { LIBNAME_DELIM }, StringSplitOptions.RemoveEmptyEntries);
            if (split.Length != 2) return null;

            List<DocumentClassBase> dcList = GetDocumentClassesByLibraryAndContentType(split[0], split[1]);

            // Only the first match is returned; a full content type name yields at most one class.
            if (dcList == null || dcList.Count == 0) return null;
            return dcList[0];
        }

        internal override bool IsSourceAvailable(int timeOut)
        {
            try
            {
                using (SPWeb web = GetSPWeb())
                using (web.Site)
                {
                    // The timeout argument is not used. Reading the first list forces a real
                    // access; any failure, including a null web from GetSPWeb, lands in the catch
                    // and returns false without recording a message.
                    return (web.Lists != null) && (web.Lists[0] != null);
                }
            }
            catch
            {
                return false;
            }
        }

        internal override bool IsValidCredentials()
        {
            try
            {
                // Uses the same check as IsSourceAvailable, so a reachable site is taken as proof
                // of valid credentials.
                using (SPWeb web = GetSPWeb())
                using (web.Site)
                {
                    return (web.Lists != null) && (web.Lists[0] != null);
                }
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Determines if any classes have been updated
        /// </summary>
        /// <param name="docClasses">classes to check</param>
        /// <returns>true if class got updated; false if not updated</returns>
        internal override bool HasUpdates(List<DocumentClassBase> docClasses)
        {
            try
            {
                using (SPWeb web = GetSPWeb())
                using (web.Site)
                {
                    // Every cached class is compared; the first one whose library changed ends the
                    // check.
                    foreach (DocumentClassBase dc in docClasses)
                    {
                        // Compares the stored version string with the live library's Version;
                        // classes built by this communicator store exactly lib.Version.ToString(),
                        // so an unchanged library compares equal. A null docClasses list, or a
                        // missing or non-library entry, throws and is reported as updated.
                        SPDocumentLibrary lib = (SPDocumentLibrary)web.Lists[dc.LibraryName];
                        if (dc.RepositorySchemaVersion != lib.Version.ToString())
                            return true;
                    }
                    return false;
                }
            }
            catch (Exception ex)
            {
                _errMessage = ex.Message;
                return true;//we want to update in case of failure.
            }
        }
        #endregion Shared Methods

        #region Helpers
        /// <summary>
        /// Gets SPWeb instance from the root url; the caller disposes the web and its Site
        /// </summary>
        /// <returns></returns>
        private SPWeb GetSPWeb()
        {
            SPSite site = null;
            try
            {
                // Removes at most one trailing slash before the URL is handed to SPSite.
                string strippedUrl = this.RootUrl.EndsWith("/") ? this.RootUrl.Substring(0, this.RootUrl.Length - 1) : this.RootUrl;

                site = new SPSite(strippedUrl);
                // With this off, access-denied conditions raise exceptions that reach this code's
                // catch blocks instead of being handled by the platform.
                site.CatchAccessDeniedException = false;
                // The opened web keeps its SPSite, which callers dispose through web.Site. On
                // failure the site is disposed here and null is returned.
                return site.OpenWeb();
            }
            catch (Exception ex)
            {
                _errMessage = ex.Message;
                if (site != null)
                    site.Dispose();
                return null;
            }
        }

        private List<DocumentClassBase> GetDocumentClassesFromLibrary(SPDocumentLibrary lib)
        {
            return GetDocumentClassesFromLibrary(lib, null);
        }
        /// <summary>
        /// A null contentType means every content type of the library; otherwise only the given
        /// one. Libraries whose BaseTemplate is not in LibraryTemplates produce an empty list, not
        /// null.
        /// </summary>
        private List<DocumentClassBase> GetDocumentClassesFromLibrary(SPDocumentLibrary lib, SPContentType contentType)
        {
            List<DocumentClassBase> dcList = new List<DocumentClassBase>();

            //ensures we're only returning supported templates; omits form libs and others
            if (Array.Exists<int>(LibraryTemplates, delegate(int i) { return i == (int)lib.BaseTemplate; }))
            {
                if (contentType == null)
                {
                    foreach (SPContentType ct in lib.ContentTypes)
                    {
                        DocumentClassBase dc = CreateDocumentClassFromLibraryAndContentType(lib, ct);
                        if (dc != null)
                            dcList.Add(dc);
                    }
                }
                else
                {
                    DocumentClassBase dc = CreateDocumentClassFromLibraryAndContentType(lib, contentType);
                    if (dc != null)
                        dcList.Add(dc);

                }
            }

            return dcList;
        }

        private DocumentClassBase CreateDocumentClassFromLibraryAndContentType(SPDocumentLibrary lib, SPContentType contentType)
        {
            // Content types whose Id begins with this prefix produce no class; returning null
            // makes the callers skip them.
            if (contentType.Id.ToString().StartsWith("0x0120")) return null;
            DocumentClassBase dc = new DocumentClassBase();

            // For library "Contracts" and content type "Invoice", the name is
            // "Contracts_|_Invoice" and the display name "Contracts (Invoice)".
            dc.DocumentClassName = lib.Title + LIBNAME_DELIM + contentType.Name;
            dc.ContentType = contentType.Name;
            dc.LibraryName = lib.Title;
            dc.SiteUrl = RootUrl;
            dc.ServerTemplate = (int)lib.BaseTemplate;
            dc.Description = contentType.Description;
            dc.DisplayName = dc.LibraryName + " (" + dc.ContentType + ")";
            dc.AllowFolders = lib.EnableFolderCreation;
            // The list GUID is wrapped in braces to form LibraryId; column ids below use the same
            // form.
            dc.LibraryId = "{" + lib.ID.ToString() + "}";
            dc.UseVersions = lib.EnableVersioning;
            dc.RepositorySchemaVersion = lib.Version.ToString();
            // DocumentClassId is passed as the new object holds it, because this method assigns no
            // id before building the columns.
            dc.Columns = CreateColumnsFromContentType(dc.DocumentClassName, dc.DocumentClassId, contentType);
            dc.AutoIndexItems = null;
            dc.AlternateRequirements = null;
            dc.LastUpdate = DateTime.Now;
            dc.Mnemonic = string.Empty;
            return dc;
        }


        /// <summary>
        /// Gets columns for a given document class source on a list
        /// </summary>
        /// <param name="documentClassName">name of the document class the columns belong to</param>
        /// <param name="documentClassId">id of the document class the columns belong to</param>
        /// <param name="contentType">SPContentType whose fields are converted to ColumnBase[]</param>
        /// <returns></returns>
        private ColumnBase[] CreateColumnsFromContentType(string documentClassName, int documentClassId, SPContentType contentType)
        {
            List<ColumnBase> cols = new List<ColumnBase>();
            foreach (SPField field in contentType.Fields)
            {
                ColumnBase col = new ColumnBase();
                col.DocumentClassId = documentClassId;
                col.DocumentClassName = documentClassName;
                // The internal field name goes through XmlHelper.HexDecodeString, the same
                // treatment the column Name gets when read from list XML.
                col.Name = XmlHelper.HexDecodeString(field.InternalName);
                col.Description = field.Description;
                col.DisplayName = field.Title;
                col.IndexLabel = col.DisplayName;
                col.DefaultValue = field.DefaultValue != null ? field.DefaultValue : string.Empty;
                col.FromBaseType = field.FromBaseType;
                col.IsRequired = field.Required;
                col.RepositoryColumnId = "{" + field.Id.ToString() + "}";
                col.ColumnDataType = field.TypeAsString;
                col.IsIndexDisabled = field.ReadOnlyField;
                col.IsIndexHidden = field.Hidden;
                // The read-only and hidden flags are copied into every modify, search and view
                // flag, so one field setting controls all of them.
                col.IsModifyDisabled = col.IsIndexDisabled;
                col.IsModifyHidden = col.IsIndexHidden;
                col.IsSearchDisabled = col.IsIndexDisabled;
                col.IsSearchHidden = col.IsIndexHidden;
                col.IsViewHidden = col.IsIndexHidden;

                SPFieldNumber fieldNum = field as SPFieldNumber;
                // For number fields the DisplayFormat enum is cast to an int to give the decimal
                // places; other fields get -1.
                col.DecimalPlaces = fieldNum != null ? (int)fieldNum.DisplayFormat : -1;
                // A bound equal to Double.MaxValue or Double.MinValue is stored as 0, the same
                // value non-number fields get.
                col.MaximumValue = fieldNum != null && fieldNum.MaximumValue != Double.MaxValue ? fieldNum.MaximumValue : 0;
                col.MinimumValue = fieldNum != null && fieldNum.MinimumValue != Double.MinValue ? fieldNum.MinimumValue : 0;
                SPFieldText fieldTxt = field as SPFieldText;
                col.MaximumLength = fieldTxt != null ? fieldTxt.MaxLength : 0;
                SPFieldMultiLineText fieldMlt = field as SPFieldMultiLineText;
                col.NumberOfLines = fieldMlt != null ? fieldMlt.NumberOfLines : 0;
                // SPFieldChoice derives from SPFieldMultiChoice, so single-choice fields also get
                // their fill-in flag and choices copied here.
                SPFieldMultiChoice fieldMc = field as SPFieldMultiChoice;
                col.AllowFillIns = fieldMc != null ? fieldMc.FillInChoice : false;
                if (fieldMc != null)
                {
                    string[] choices = new string[fieldMc.Choices.Count];
                    for (int i = 0; i < fieldMc.Choices.Count; i++)
                        choices[i] = fieldMc.Choices[i];
                    col.Choices = choices;
                }

                //The above types house the attribute displayFormat, but do not parent it. 
                //Check them all to get a good value.
                if (string.IsNullOrEmpty(col.DisplayFormat))
                {
                    SPFieldChoice fieldC = field as SPFieldChoice;
                    col.DisplayFormat = fieldC != null ? fieldC.EditFormat.ToString() : string.Empty;
                }
                if (col.DisplayFormat == string.Empty)
                {
                    SPFieldDateTime fieldD = field as SPFieldDateTime;
                    col.DisplayFormat = fieldD != null ? fieldD.DisplayFormat.ToString() : string.Empty;
                }
                if (col.DisplayFormat == string.Empty)
                {
                    SPFieldUrl fieldU = field as SPFieldUrl;
                    col.DisplayFormat = fieldU != null ? fieldU.DisplayFormat.ToString() : string.Empty;
                }

                SPFieldLookup fieldL = field as SPFieldLookup;
                col.LookupList = fieldL != null ? fieldL.LookupList : string.Empty;
                col.LookupColumn = fieldL != null ? fieldL.LookupField : string.Empty;
                // SPFieldUser derives from SPFieldLookup, so user fields enter this branch too. A
                // lookup whose list is "UserInfo" gets an empty web id, while other lookups keep
                // the web id from the field.
                col.LookupWebId = (fieldL != null && col.LookupList != "UserInfo") ? fieldL.LookupWebId.ToString() : string.Empty;


                col.InputMask = string.Empty;
                col.IsMasked = false;
                col.Validation = null;

                cols.Add(col);
            }
          
            // One column is produced per field of the content type, with no filtering by hidden or
            // read-only state.
            return cols.ToArray();
        }
        #endregion Helpers

        
    }
}
