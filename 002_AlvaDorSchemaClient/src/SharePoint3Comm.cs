/*
 * Reads a SharePoint 2007 site's libraries through the Lists web service and turns each library
 * content type into a DocumentClassBase with its columns. GetDocumentClasses fetches the list
 * collection, and GetDocumentClassesFromLibrary keeps lists whose template is in LibraryTemplates
 * and fetches their fields and content types. GetContentTypeDocumentClass then builds one class
 * per content type, with FilterColumns keeping only the fields that content type references. Each
 * public method opens its own proxy via InitListsObject and disposes it in finally. Failures are
 * caught, stored in _errMessage and reported as null or false rather than thrown.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Xml;

namespace AlvaDor.Schema.Client
{
    /// <summary>
    /// Executes web service calls to a SharePoint 2007 site to retrieve the repository schema (i.e. Document Classes) of that site.
    /// </summary>
    internal class SharePoint3Comm : CommunicatorBase
    {
        /// <summary>
        /// Joins library and content-type names into a class name: "Docs" and "Document" give
        /// "Docs_|_Document". GetDocumentClassByName splits on it.
        /// </summary>
        private const string LIBNAME_DELIM = "_|_";

        internal SharePoint3Comm(string rootUrl, System.Net.ICredentials creds)
            : base(rootUrl, creds)
        {
        }
        internal override List<DocumentClassBase> GetDocumentClasses()
        {
            List<DocumentClassBase> docClasses = null;
            XmlNode listNode = null;
            Lists2007.Lists spList = InitListsObject();

            try
            {
                // A failed proxy setup is rethrown with its stored message so the catch records it
                // and returns null.
                if (spList == null)
                {
                    throw new Exception(_errMessage);
                }
                listNode = spList.GetListCollection();
                if (listNode == null)
                {
                    // Null here means there is no list collection; an empty collection instead
                    // yields an empty list.
                    return docClasses;
                }
                docClasses = GetDocumentClassesFromXml(listNode);                
                return docClasses;
            }
            catch (Exception ex)
            {
                _errMessage = ex.Message;
                return null;
            }
            finally
            {
                if (spList != null)
                {
                    spList.Dispose();
                }
            }
        }

        /// <summary>
        /// Fetches one library by name and builds all its classes. It keeps those whose library
        /// name matches without case and whose content type matches without case or is null or
        /// empty. Returns null, not an empty list, when nothing matches, and also when reading the
        /// library fails.
        /// </summary>
        internal override List<DocumentClassBase> GetDocumentClassesByLibraryAndContentType(string libName, string contentType)
        {
            Lists2007.Lists spList = InitListsObject();
            XmlNode xnLib = null;
            List<DocumentClassBase> allDCs = null;
            List<DocumentClassBase> retVal = null;

            try
            {
                if (spList == null)
                {
                    // The stored message in this case comes from InitListsObject.
                    return null;
                }
                xnLib = spList.GetList(libName);
                allDCs = GetDocumentClassesFromLibrary(xnLib);
                foreach (DocumentClassBase dcBase in allDCs)
                {
                    if (dcBase.LibraryName.Equals(libName, StringComparison.CurrentCultureIgnoreCase))
                    {
                        if (dcBase.ContentType.Equals(contentType, StringComparison.CurrentCultureIgnoreCase) || string.IsNullOrEmpty(contentType))
                        {
                            if (retVal == null)
                            {
                                retVal = new List<DocumentClassBase>();
                            }
                            retVal.Add(dcBase);
                        }
                    }
                }
                return retVal;
            }
            catch (Exception ex)
            {
                _errMessage = ex.Message;
                return null;
            }
            finally
            {
                if (spList != null)
                {
                    spList.Dispose();
                }
            }
        }

        /// <summary>
        /// Reverses the naming in GetContentTypeDocumentClass: "Docs_|_Document" asks for library
        /// "Docs" and content type "Document" and returns the first hit. Names that do not split
        /// into exactly two non-empty parts give null, for example a part that itself contains the
        /// delimiter.
        /// </summary>
        internal override DocumentClassBase GetDocumentClassByName(string name)
        {
            if (string.IsNullOrEmpty(name))
            {
                return null;
            }
            string[] nameParts = name.Split(new string[] { LIBNAME_DELIM}, StringSplitOptions.RemoveEmptyEntries);
            if (nameParts.Length != 2)
            {
                return null;
            }
            List<DocumentClassBase> docClasses = GetDocumentClassesByLibraryAndContentType(nameParts[0], nameParts[1]);
            if (docClasses != null && docClasses.Count > 0)
            {
                return docClasses[0];
            }
            return null;
        }

        /// <summary>
        /// True when the site answers with no lists, or when its first list carries a WorkFlowId
        /// attribute. False when that attribute is missing or the call fails. Only the first list
        /// is inspected.
        /// </summary>
        internal override bool IsSourceAvailable(int timeOut)
        {
            Lists2007.Lists spList = InitListsObject();
            XmlNode listCollectionNode = null;

            try
            {
                // The caller's timeout is applied before the single call this check makes.
                spList.Timeout = timeOut;
                listCollectionNode = spList.GetListCollection();
                if (listCollectionNode.ChildNodes.Count > 0)
                {
                    XmlElement libNode = (XmlElement)listCollectionNode.ChildNodes[0];
                    if (libNode.HasAttribute("WorkFlowId"))
                    {
                        return true;
                    }
                    else
                    {
                        return false;
                    }
                }
                else
                {
                    return true;
                }
            }
            catch (Exception ex)
            {
                _errMessage = ex.Message;
                return false;
            }
            finally
            {
                if (spList != null)
                {
                    spList.Dispose();
                }
            }
        }
        /// <summary>
        /// Valid means the list collection call succeeds and returns a node; any exception gives
        /// false, with its message kept.
        /// </summary>
        internal override bool IsValidCredentials()
        {
            Lists2007.Lists spList = InitListsObject();
            XmlNode listCollectionNode = null;
            try
            {
                listCollectionNode = spList.GetListCollection();
                if (listCollectionNode == null)
                {
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                _errMessage = ex.Message;
                return false;
            }
            finally
            {
                if (spList != null)
                {
                    spList.Dispose();
                }
            }
        }

        /// <summary>
        /// Compares each server library's Title and Version with the given classes, using exact
        /// string comparison. Returns true at the first library whose title matches a class but
        /// whose version differs. A failure also returns false, so callers need ErrorMessage to
        /// tell "no updates" from "check failed".
        /// </summary>
        internal override bool HasUpdates(List<DocumentClassBase> docClasses)
        {
            XmlNode listCollectionNode = null;
            Lists2007.Lists spList = InitListsObject();
            try
            {
                if (spList != null)
                {
                    listCollectionNode = spList.GetListCollection();
                    foreach (XmlNode libNode in listCollectionNode.ChildNodes)
                    {
                        foreach (DocumentClassBase dc in docClasses)
                        {
                            if (dc.LibraryName == libNode.Attributes.GetNamedItem("Title").Value &&
                                dc.RepositorySchemaVersion != libNode.Attributes.GetNamedItem("Version").Value)
                            {
                                return true;
                            }
                        }
                    }
                    return false;
                }
                else
                {
                    throw new Exception(_errMessage);
                }
            }
            catch (Exception ex)
            {
                _errMessage = ex.Message;
                return false;
            }
            finally 
            {
                if (spList != null)
                {
                    spList.Dispose();
                }
            }
        }

        #region Helper Methods
        /// <summary>
        /// Points a new proxy at ListsUrl; with no credentials set, it uses the default
        /// credentials. The caller owns the returned proxy and disposes it.
        /// </summary>
        private Lists2007.Lists InitListsObject()
        {
            Lists2007.Lists spListsObj = new Lists2007.Lists();
            try
            {
                spListsObj.Url = this.ListsUrl;
                if (this.Credentials != null)
                {
                    spListsObj.Credentials = this.Credentials;
                }
                else
                {
                    spListsObj.UseDefaultCredentials = true;
                }
                return spListsObj;
            }
            catch (Exception ex)
            {
                _errMessage = ex.Message;
                return null;
            }
        }

        /// <summary>
        /// A library that fails returns null and is skipped, so one bad library does not discard
        /// the others; only an error in the loop itself yields null.
        /// </summary>
        private List<DocumentClassBase> GetDocumentClassesFromXml(XmlNode libList)
        {
            List<DocumentClassBase> retVal = new List<DocumentClassBase>();
            List<DocumentClassBase> docClasses = null;

            try
            {
                foreach (XmlNode xnLib in libList.ChildNodes)
                {
                    docClasses = GetDocumentClassesFromLibrary(xnLib);
                    if (docClasses != null)
                    {
                        retVal.AddRange(docClasses);
                    }
                }
                return retVal;
            }
            catch (Exception ex)
            {
                this._errMessage = ex.Message;
                return null;
            }
        }

        /// <summary>
        /// Lists whose template is not in LibraryTemplates give an empty list, not null. Opens its
        /// own proxy for the library's list and content-type calls and passes it down so
        /// FilterColumns reuses it. Any parse or service error aborts the whole library and returns
        /// null.
        /// </summary>
        private List<DocumentClassBase> GetDocumentClassesFromLibrary(XmlNode libNode)
        {
            DocumentClassBase dc = null;
            List<DocumentClassBase> retVal = new List<DocumentClassBase>();

            Lists2007.Lists spList = InitListsObject();
            XmlNode xnList = null;
            XmlNode xnCTs = null;

            string libName = string.Empty;
            string baseUrl = string.Empty;
            int serverTemplate = -1;
            string description = string.Empty;
            bool allowFolders = true;
            string libId = string.Empty;
            string repSchemaVersion = string.Empty;
            bool useVersions = false;
            List<ColumnBase> allLibColumns = null;
            try
            {
                // A missing ServerTemplate, ID, EnableVersioning or Version attribute, or a value
                // that does not parse, throws into the catch below.
                serverTemplate = int.Parse(libNode.Attributes.GetNamedItem("ServerTemplate").Value);
                if (Array.IndexOf(this.LibraryTemplates, serverTemplate) > -1)
                {
                    libName = libNode.Attributes.GetNamedItem("Title").Value;
                    baseUrl = GetBaseUrl(libNode);
                    description = XmlHelper.GetAttributeValue((XmlElement)libNode, "Description", string.Empty);
                    // Folders are always allowed; the library XML is not consulted for this.
                    allowFolders = true;
                    libId = libNode.Attributes.GetNamedItem("ID").Value;
                    useVersions = bool.Parse(libNode.Attributes.GetNamedItem("EnableVersioning").Value);
                    repSchemaVersion = libNode.Attributes.GetNamedItem("Version").Value;
                    // The library's full field set is read once; each content type gets its own
                    // column objects from it and keeps only the fields it references.
                    xnList = spList.GetList(libName);
                    xnCTs = spList.GetListContentTypes(libName, null);
                    foreach (XmlNode ctNode in xnCTs.ChildNodes)
                    {
                        // Content types whose ID starts with 0x0120 produce no document class.
                        if (ctNode.Attributes.GetNamedItem("ID").Value.StartsWith("0x0120"))
                        {
                            continue;
                        }
                        // A content type whose columns cannot be filtered yields no class.
                        allLibColumns = GetLibraryColumns(xnList);
                        dc = GetContentTypeDocumentClass(ref spList, libName, serverTemplate, allowFolders, libId, repSchemaVersion, useVersions, allLibColumns, ctNode);
                        if (dc != null)
                        {
                            retVal.Add(dc);
                        }
                    }
                }
                return retVal;
            }
            catch (Exception ex)
            {
                _errMessage = ex.Message;
                return null;
            }
            finally
            {
                if (spList != null)
                {
                    spList.Dispose();
                }
            }
        }

        /// <summary>
        /// spList is the caller's open proxy, reused by FilterColumns for the content-type call.
        /// </summary>
        private DocumentClassBase GetContentTypeDocumentClass(ref Lists2007.Lists spList, string libName, int serverTemplate, bool allowFolders, string libId, string repSchemaVersion, bool useVersions, List<ColumnBase> libraryColumns, XmlNode subNode)
        {
            DocumentClassBase dc = new DocumentClassBase();
            dc.DocumentClassName = libName + LIBNAME_DELIM + subNode.Attributes.GetNamedItem("Name").Value;
            dc.ContentType = subNode.Attributes.GetNamedItem("Name").Value;
            dc.LibraryName = libName;
            dc.SiteUrl = this.RootUrl;
            dc.ServerTemplate = serverTemplate;
            // The content type's ID, not its name, is passed to FilterColumns as its
            // contentTypeName argument.
            dc.Columns = FilterColumns(libraryColumns, libName, subNode.Attributes.GetNamedItem("ID").Value, ref spList);
            // Null here means FilterColumns failed, so the whole class is dropped.
            if (dc.Columns == null) return null;
            dc.Description = XmlHelper.GetAttributeValue((XmlElement)subNode, "Description", string.Empty);
            dc.DisplayName = dc.LibraryName + " (" + dc.ContentType + ")";
            dc.AllowFolders = allowFolders;
            dc.LibraryId = libId;
            dc.UseVersions = useVersions;
            dc.RepositorySchemaVersion = repSchemaVersion;
            dc.AutoIndexItems = null;
            dc.AlternateRequirements = null;
            // LastUpdate is the local time of this read, not a server timestamp.
            dc.LastUpdate = System.DateTime.Now;
            dc.Mnemonic = string.Empty;
            // The column objects are this content type's own, so each takes this class's name.
            foreach (ColumnBase cb in dc.Columns)
            {
                cb.DocumentClassName = dc.DocumentClassName;
                cb.DocumentClassId = dc.DocumentClassId;
            }
            return dc;
        }
    
        /// <summary>
        /// Derives the library's folder name from DefaultViewUrl. "/sites/a/Shared
        /// Documents/Forms/AllItems.aspx" loses "/AllItems.aspx", then everything from the last
        /// "/Forms", then everything up to the last "/", leaving "Shared Documents". Without
        /// "/Forms", "/sites/a/Lists/Tasks/AllItems.aspx" drops its first character and keeps the
        /// part after the last "/", giving "Tasks".
        /// </summary>
        private string GetBaseUrl(XmlNode node)
        {
            string retVal = node.Attributes["DefaultViewUrl"].Value;
            
            retVal = retVal.Replace("/AllItems.aspx", "");
            if (retVal.IndexOf("/Forms") < 0)
            {
                retVal = retVal.Substring(1, retVal.Length - 1);
                if (retVal.LastIndexOf("/") > -1)
                {
                    retVal = retVal.Substring(retVal.LastIndexOf("/") + 1);
                }
            }
            else
            {
                retVal = retVal.Substring(0, retVal.LastIndexOf("/Forms"));
                retVal = retVal.Substring(retVal.LastIndexOf("/") + 1);
            }
            return retVal;
        }

        /// <summary>
        /// Builds a column from each child element of the first child of the GetList result.
        /// Columns that fail to parse are left out rather than failing the library.
        /// </summary>
        private List<ColumnBase> GetLibraryColumns(XmlNode libNode)
        {
            List<ColumnBase> retVal = new List<ColumnBase>();
            ColumnBase cb = null;
            XmlNodeList cCols = null;
            cCols = libNode.ChildNodes[0].SelectNodes("*");
            if (cCols == null)
            {
                return null;
            }
            foreach (XmlNode colNode in cCols)
            {
                cb = GetColumn(colNode);
                if (cb != null)
                {
                    retVal.Add(cb);
                }
            }
            return retVal;
        }

        /// <summary>
        /// Missing attributes take the defaults given: no Decimals gives -1 and no Type gives
        /// "Text". Any number or boolean that does not parse, or a lookup column without a List
        /// attribute, throws, and the column is returned as null.
        /// </summary>
        private ColumnBase GetColumn(XmlNode colNode)
        {
            ColumnBase cBase = new ColumnBase();
            XmlElement colElem = (XmlElement)colNode;
            try
            {
                // Names are hex-decoded here and in FilterColumns, so both sides compare decoded
                // names.
                cBase.Name = XmlHelper.HexDecodeString(XmlHelper.GetAttributeValue(colElem, "Name", string.Empty));
                cBase.Description = XmlHelper.GetAttributeValue(colElem, "Description", string.Empty);
                cBase.DisplayName = XmlHelper.GetAttributeValue(colElem, "DisplayName", string.Empty);
                cBase.IndexLabel = cBase.DisplayName;
                cBase.DefaultValue = this.GetDefaultValue(colElem);
                cBase.DecimalPlaces = int.Parse(XmlHelper.GetAttributeValue(colElem, "Decimals", "-1"));
                cBase.FromBaseType = bool.Parse(XmlHelper.GetAttributeValue(colElem, "FromBaseType", "false"));
                cBase.IsRequired = bool.Parse(XmlHelper.GetAttributeValue(colElem, "Required", "false"));
                if (colElem.Attributes.GetNamedItem("ID") == null)
                {
                    // Fields without an ID attribute use their decoded Name as the repository id.
                    cBase.RepositoryColumnId = cBase.Name;
                }
                else
                {
                    cBase.RepositoryColumnId = colElem.Attributes.GetNamedItem("ID").Value;
                }
                cBase.IsIndexDisabled = bool.Parse(XmlHelper.GetAttributeValue(colElem, "ReadOnly", "false"));
                cBase.IsIndexHidden = bool.Parse(XmlHelper.GetAttributeValue(colElem, "Hidden", "false"));
                // ReadOnly disables indexing, modifying and searching alike; Hidden hides the
                // column in all four places, views included.
                cBase.IsModifyDisabled = cBase.IsIndexDisabled;
                cBase.IsModifyHidden = cBase.IsIndexHidden;
                cBase.IsSearchDisabled = cBase.IsIndexDisabled;
                cBase.IsSearchHidden = cBase.IsIndexHidden;
                cBase.IsViewHidden = cBase.IsIndexHidden;
                cBase.MaximumLength = int.Parse(XmlHelper.GetAttributeValue(colElem, "MaxLength", "0"));
                // Invariant culture makes "1.5" parse the same under any machine locale.
                cBase.MaximumValue = double.Parse(XmlHelper.GetAttributeValue(colElem, "Max", "0"), CultureInfo.InvariantCulture);
                cBase.MinimumValue = double.Parse(XmlHelper.GetAttributeValue(colElem, "Min", "0"), CultureInfo.InvariantCulture);
                cBase.NumberOfLines = int.Parse(XmlHelper.GetAttributeValue(colElem, "NumLines", "0"));
                cBase.ColumnDataType = XmlHelper.GetAttributeValue(colElem, "Type", "Text");
                cBase.DisplayFormat = XmlHelper.GetAttributeValue(colElem, "Format", string.Empty);
                cBase.AllowFillIns = bool.Parse(XmlHelper.GetAttributeValue(colElem, "FillInChoice", "false"));
                // Type is compared upper-cased, so "Lookup" and "LOOKUP" both count.
                if (cBase.ColumnDataType.ToUpper() == "USER" || cBase.ColumnDataType.ToUpper() == "LOOKUP" || cBase.ColumnDataType.ToUpper() == "LOOKUPMULTI")
                {
                    cBase.LookupList = colElem.Attributes.GetNamedItem("List").Value;
                    cBase.LookupColumn = XmlHelper.GetAttributeValue(colElem, "ShowField", "");
                    if (cBase.ColumnDataType.ToUpper() == "USER" && cBase.LookupColumn == string.Empty)
                    {
                        // A user column with no ShowField shows "Title".
                        cBase.LookupColumn += "Title";
                    }
                    cBase.LookupWebId = XmlHelper.GetAttributeValue(colElem, "WebId", string.Empty);
                }
                else
                {
                    cBase.LookupColumn = string.Empty;
                    cBase.LookupList = string.Empty;
                    cBase.LookupWebId = string.Empty;
                }
                cBase.Choices = GetChoices(colElem);
                cBase.InputMask = string.Empty;
                cBase.IsMasked = false;
                cBase.Validation = null;
                return cBase;
            }
            catch (Exception ex)
            {
                this._errMessage = ex.Message;
                return null;
            }
        }
    
        /// <summary>
        /// Returns the text of each child of the first CHOICES child, in order. Returns null, not
        /// an empty array, when the column has no CHOICES element. The element name match is
        /// case-sensitive.
        /// </summary>
        private string[] GetChoices(XmlElement colElem)
        {
            XmlNode choiceParent = null;
            List<string> retList = new List<string>();
            try
            {
                foreach (XmlNode node in colElem.ChildNodes)
                {
                    if (node.Name == "CHOICES")
                    {
                        choiceParent = node;
                        break;
                    }
                }
                if (choiceParent != null)
                {
                    foreach (XmlNode eChoice in choiceParent.ChildNodes)
                    {
                        retList.Add(eChoice.InnerText);
                    }
                    return retList.ToArray();
                }
                return null;
            }
            catch (Exception ex)
            {
                this._errMessage = ex.Message;
                return null;
            }
        }

        /// <summary>
        /// Returns the text of the first child named DEFAULT in any case, or an empty string when
        /// there is none.
        /// </summary>
        private string GetDefaultValue(XmlElement colElem)
        {
            string retVal = string.Empty;
            XmlNode defNode = null;
            if (colElem.HasChildNodes)
            {
                foreach (XmlNode eDefNode in colElem.ChildNodes)
                {
                    if (eDefNode.Name.ToUpper() == "DEFAULT")
                    {
                        defNode = eDefNode;
                        break;
                    }
                }
                if (defNode != null)
                {
                    retVal = defNode.InnerText;
                }
            }
            return retVal;
        }

        /// <summary>
        /// Returns columns in the order of the content type's field references, taking the first
        /// library column whose decoded name matches. References with no matching library column
        /// are skipped. A missing FIELDS node or a failed call returns null, which makes the caller
        /// drop the class.
        /// </summary>
        private ColumnBase[] FilterColumns(List<ColumnBase> libraryColumns, string libName, string contentTypeName, ref Lists2007.Lists spList)
        {
            List<ColumnBase> cfList = new List<ColumnBase>();
            XmlNode ctNode = null;
            XmlNode fields = null;
            string colName = string.Empty;

            try
            {
                ctNode = spList.GetListContentType(libName, contentTypeName);
                foreach (XmlNode node in ctNode.ChildNodes)
                {
                    if (node.Name.ToUpper() == "FIELDS")
                    {
                        fields = node;
                        break;
                    }
                }
                
                if (fields == null)
                {
                    throw new Exception("Fields node not found in content type Xml");
                }
                foreach (XmlNode colFieldRefs in fields.ChildNodes)
                {
                    // A field reference without a Name attribute throws and fails the whole
                    // filter.
                    colName = XmlHelper.HexDecodeString(colFieldRefs.Attributes["Name"].Value);
                    foreach (ColumnBase cb in libraryColumns)
                    {
                        if (cb.Name == colName)
                        {
                            cfList.Add(cb);
                            break;
                        }
                    }
                }
                return cfList.ToArray();
            }
            catch (Exception ex)
            {
                this._errMessage = ex.Message;
                return null;
            }
        }
        #endregion
    }
}
