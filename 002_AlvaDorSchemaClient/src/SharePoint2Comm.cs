using System;
using System.Collections.Generic;
using System.Globalization;
using System.Net;
using System.Xml;
using AlvaDor.Schema.Client.Lists2003;

namespace AlvaDor.Schema.Client
{
    /// <summary>
    /// Class to query 2003 source for needed data
    /// </summary>
    class SharePoint2Comm : CommunicatorBase
    {
        #region CanIUse Members

        
        /// <summary>
        /// Takes the site root URL and credentials; both are passed to the base class, which the
        /// list service calls use for their URL and authentication.
        /// </summary>
        internal SharePoint2Comm(string rootUrl, ICredentials creds)
            : base(rootUrl, creds)
        {

        }

        /// <summary>
        /// Get classes
        /// </summary>
        /// <returns></returns>
        internal override List<DocumentClassBase> GetDocumentClasses()
        {
            //initialize retVal
            List<DocumentClassBase> classes = null;
            XmlNode collection = null;

            // A null here means the service proxy could not be set up and the reason is already in
            // _errMessage; the else branch rethrows that message so the catch stores it again and
            // returns null.
            Lists2003.Lists lists = InitListsObject(); 
            

            try
            {
                //lists not null
                if (lists != null)
                {
                    collection = lists.GetListCollection();
                    //not really necessary but anyway
                    if (collection != null)
                    {
                        // Libraries whose ServerTemplate is not in LibraryTemplates come back as
                        // null from GetDocumentClassFromXml and are left out, so the list may be
                        // empty but is not null.
                        classes = GetDocumentClassesFromXml(collection);
                    }
                }
                else
                {
                    //lists is  null... something bad happened
                    throw new Exception(_errMessage);
                    
                }

                //let'em see if anything happened
                return classes;
            }
            catch (Exception ex)
            {
                //ruh roh
                _errMessage = ex.Message;
                // Every failure returns null and leaves the message in _errMessage, so callers
                // must tell null (failed) apart from an empty list (no supported libraries).
                return null;
            }
            finally
            {
                //dispose of service reference
                if (lists != null)
                    lists.Dispose();
            }

        }

        /// <summary>
        /// Get the classes
        /// </summary>
        /// <param name="libName">Library name</param>
        /// <param name="contentType">Content type within the library</param>
        /// <returns></returns>
        internal override List<DocumentClassBase> GetDocumentClassesByLibraryAndContentType(string libName, string contentType)
        {
            // Only libName is used. The contentType argument is ignored, because this source
            // builds one document class per library with an empty ContentType.
            Lists lists = InitListsObject();
            XmlNode library = null;
            List<DocumentClassBase> classes = null;
            DocumentClassBase dc = null;
            try
            {
                if (lists != null)
                {
                    library = lists.GetList(libName);
                    // If GetDocumentClassFromXml rejects the template or fails, a null entry is
                    // still added, so a caller can get a one-element list that holds null.
                    if (library == null) return null;
                    
                    classes = new List<DocumentClassBase>();
                    dc = GetDocumentClassFromXml(library);
                    classes.Add(dc);
                    return classes;
                    
                }
                else
                    return null;
            }
            catch (Exception ex)
            {
                _errMessage = ex.Message;
                return null;
            }
            finally
            {
                if (lists != null)
                    lists.Dispose();
            }

        }

        /// <summary>
        /// The name is passed to GetList as a library name. This works because classes from this
        /// source use the library title as DocumentClassName.
        /// </summary>
        internal override DocumentClassBase GetDocumentClassByName(string name)
        {
            Lists lists = InitListsObject();
            XmlNode dcAsXml = null;
            try
            {
                if (lists != null)
                {
                    dcAsXml = lists.GetList(name);
                    return GetDocumentClassFromXml(dcAsXml);
                }
                else
                    throw new Exception(_errMessage);
            }
            catch (Exception ex)
            {
                _errMessage = ex.Message;
                return null;
            }
            finally
            {
                if (lists != null)
                    lists.Dispose();
            }
        }

        internal override bool IsSourceAvailable(int timeOut)
        {
            Lists lists = InitListsObject();
            XmlNode collection = null;
            try
            {
                // This is the only call on this source that honours the timeOut argument; the
                // other methods use the proxy's default timeout.
                lists.Timeout = timeOut;
                collection = lists.GetListCollection();
                // An empty collection still counts as available. If the proxy is null,
                // collection.ChildNodes throws, and the catch turns that into false.
                if (collection.ChildNodes.Count > 0)
                {
                    // If the first list element carries a WorkFlowId attribute, the source is
                    // reported as not available, so only a collection without that attribute
                    // counts as usable.
                    if (((XmlElement)(collection.ChildNodes[0])).HasAttribute("WorkFlowId")) return false;
                    else return true;
                }
                else return true;                
            }
            catch (Exception ex)
            {
                _errMessage = ex.Message;
                return false;
            }
            finally
            {
                if (lists != null)
                    lists.Dispose();
            }
        }

        internal override bool IsValidCredentials()
        {
            // There is no null check on lists here; if setup failed, the null reference is caught
            // below and reported as invalid credentials.
            Lists lists = InitListsObject();
            XmlNode collection = null;
            try
            {
                collection = lists.GetListCollection();
                if (collection == null) return false;
                else return true;
            }
            catch (Exception ex)
            {
                _errMessage = ex.Message;
                return false;
            }
            finally
            {
                if (lists != null)
                    lists.Dispose();
            }
        }

        /// <summary>
        /// Determines if any classes have been updated
        /// </summary>
        /// <param name="docClasses">classes to check</param>
        /// <returns>true if class got updated; false if not updated</returns>
        internal override bool HasUpdates(List<DocumentClassBase> docClasses)
        {
            XmlNode collection = null;
            Lists lists = InitListsObject();
            try
            {
                if (lists != null)
                {
                    // Each server list is matched to a cached class by Title against LibraryName.
                    // The first version mismatch returns true at once.
                    collection = lists.GetListCollection();

                    foreach (XmlNode node in collection.ChildNodes)
                    {
                        // A cached class with no list of the same title on the server is never
                        // flagged, so a deleted or renamed library does not count as an update.
                        foreach (DocumentClassBase dc in docClasses)
                        {
                            //schema versions are off
                            if (dc.LibraryName == node.Attributes.GetNamedItem("Title").Value
                                && dc.RepositorySchemaVersion != node.Attributes.GetNamedItem("Version").Value)
                            {
                                return true;
                            }
                        }
                    }

                    //if we make it through the loop, we're OK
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
                // A failed check reports "no updates", so a network error leaves the cached
                // schemas in use.
                return false;
            }
            finally
            {
                if (lists != null)
                    lists.Dispose();
            }


        }

        #endregion CanIUse Members

        #region Shared Methods
        #endregion

        #region Helpers
        /// <summary>
        /// Creates a new proxy on every call; each caller disposes it in its own finally block.
        /// Explicit credentials win; otherwise the process identity is used.
        /// </summary>
        private Lists2003.Lists InitListsObject()
        {
            Lists2003.Lists lists = new Lists2003.Lists();
            try
            {
                lists.Url = ListsUrl;
                if (Credentials != null)
                    lists.Credentials = Credentials;
                else
                    lists.UseDefaultCredentials = true;
                return lists;
            }
            catch (Exception ex)
            {
                _errMessage = ex.Message;
                return null;
            }
        }

        /// <summary>
        /// Get the data and convert it to List
        /// </summary>
        /// <param name="libList"></param>
        /// <returns></returns>
        private List<DocumentClassBase> GetDocumentClassesFromXml(XmlNode libList)
        {
            List<DocumentClassBase> docClasses = new List<DocumentClassBase>();
            DocumentClassBase dc = null;
            try
            {
                // Each child of the list collection describes one library; libraries that are
                // unsupported or fail to parse are skipped rather than failing the whole batch.
                foreach (XmlNode node in libList.ChildNodes)
                {
                    dc = GetDocumentClassFromXml(node);
                    if (dc != null)
                        docClasses.Add(dc);
                }
                return docClasses;
            }
            catch (Exception ex)
            {
                _errMessage = ex.Message;
                return null;
            }
        }

        private DocumentClassBase GetDocumentClassFromXml(XmlNode libNode)
        {
            int templateId = -1;
            DocumentClassBase dc = null;
            string baseUrl = string.Empty;
            string libName = string.Empty;
            // Any missing attribute or bad number here (ServerTemplate, ID, EnableVersioning,
            // Version) makes the whole library come back as null, with the reason in _errMessage.
            try
            {
                //determine type of library; only handle supported types.
                templateId = int.Parse(libNode.Attributes.GetNamedItem("ServerTemplate").Value);
                //Is template supported
                if (Array.IndexOf<int>(LibraryTemplates, templateId) > -1)
                {
                    //Only do all the hooplad. If we have a doc lib!!!!!!
                    libName = libNode.Attributes.GetNamedItem("Title").Value;
                    // The computed baseUrl is not stored on the document class.
                    baseUrl = GetBaseUrl(libNode);

                    dc = new DocumentClassBase();
                    // Here the class name, library name and display name are all the library
                    // title, which is why HasUpdates and GetDocumentClassByName can match on
                    // title.
                    dc.DocumentClassName = libName;
                    dc.LibraryName = libName;
                    dc.SiteUrl = RootUrl;
                    dc.ServerTemplate = templateId;
                    // Columns are read before LibraryId and the other fields are set, but
                    // GetColumns only needs LibraryName (for a fallback fetch) and
                    // DocumentClassName/DocumentClassId.
                    dc.Columns = GetColumns(libNode, dc);
                    dc.Description = XmlHelper.GetAttributeValue((XmlElement)libNode, "Description", string.Empty);
                    dc.DisplayName = libName;
                    dc.AllowFolders = true;
                    // LibraryId is taken as-is from the ID attribute, with no braces added.
                    dc.LibraryId = libNode.Attributes.GetNamedItem("ID").Value;
                    dc.UseVersions = bool.Parse(libNode.Attributes.GetNamedItem("EnableVersioning").Value);
                    dc.RepositorySchemaVersion = libNode.Attributes.GetNamedItem("Version").Value;
                    dc.AlternateRequirements = null;
                    dc.AutoIndexItems = null;
                    dc.ContentType = string.Empty;
                    dc.Mnemonic = string.Empty;
                    // The stamp is the local fetch time, not a server modification time.
                    dc.LastUpdate = DateTime.Now;
                    return dc;
                }
                else
                    return null;
            }
            catch (Exception ex)
            {
                _errMessage = ex.Message;
                return null;
            }
           
        }

        /// <summary>
        /// Get the baseUrl for the library
        /// </summary>
        /// <param name="node">XmlNode containing library info</param>
        /// <returns></returns>
        private string GetBaseUrl(XmlNode node)
        {
            // Example: "/sites/a/Shared Documents/Forms/AllItems.aspx" becomes "Shared Documents";
            // a view URL with no /Forms segment keeps only its last path segment.
            string path = node.Attributes["DefaultViewUrl"].Value;
            path = path.Replace("/AllItems.aspx", "");
            if (path.IndexOf("/Forms") < 0)
            {
                // This drops the leading character, on the assumption that the path starts with
                // "/". A path of length 0 would throw here.
                path = path.Substring(1, path.Length - 1);
                //folders in the library affect the way the url is built. Need to
                // check for any folders and remove them from the string
                if (path.LastIndexOf("/") > -1)
                {
                    path = path.Substring(path.LastIndexOf("/") + 1);
                }
            }
            else
            {
                // The /Forms branch needs at least one "/" before /Forms; if there is none,
                // LastIndexOf returns -1 and the Substring keeps the whole string.
                path = path.Substring(0, path.LastIndexOf("/Forms"));
                //folders in the library affect the way the url is built. Need to
                // check for any folders and remove them from the string
                path = path.Substring(path.LastIndexOf("/") + 1);
            }

            return path;
        }

        /// <summary>
        /// Gets columns for a given document class source on a list
        /// </summary>
        /// <param name="libNode">XML node containing library info</param>
        /// <param name="dc">Document class instnace being updated with the columns found</param>
        /// <returns></returns>
        private ColumnBase[] GetColumns(XmlNode libNode, DocumentClassBase dc)
        {
            List<ColumnBase> cols = new List<ColumnBase>();
            ColumnBase col = null;
            if (libNode == null) throw new Exception("Cannot load columns from a null library");
            XmlNodeList children = null;
            // GetListCollection returns library nodes without field definitions, so in that case
            // the full list schema is fetched by name through a second service call.
            if (libNode.ChildNodes.Count < 1)
            {
                //get list definition not available by default(?)
                libNode = GetListXml(dc);
            }

            // The first child of the library node is taken to be the Fields element, and each of
            // its element children is one column. A node that still has no children throws here.
            children = libNode.ChildNodes[0].SelectNodes("*");

            // SelectNodes does not return null for a valid node, so this null check returns
            // nothing in practice; an empty Fields element gives an empty array.
            if (children == null) return null;

            //get the field and then stuff it into the columns collection
            foreach (XmlNode node in children)
            {
                col = GetColumn(node, dc);
                // Columns that fail to parse are dropped without error; only the last failure
                // message stays in _errMessage.
                if (col != null)
                    cols.Add(col);
            }

            return cols.ToArray();
        }

        private XmlNode GetListXml(DocumentClassBase dc)
        {
            Lists2003.Lists lstService = null;
            XmlNode node = null;
            try
            {
                // This uses a separate proxy from the caller's, and it is disposed here even when
                // GetList throws; the exception goes on to the caller.
                lstService = InitListsObject();
                if (lstService != null)
                    node = lstService.GetList(dc.LibraryName);
                return node;
            }
            catch { throw; }
            finally
            {
                if (lstService != null)
                    lstService.Dispose();
            }


        }

        /// <summary>
        /// Gets a <see cref="ColumnBase" /> from an xml node
        /// </summary>
        /// <param name="colNode">the node</param>
        /// <param name="dc">the document class the column belongs to</param>
        /// <returns>a column</returns>
        private ColumnBase GetColumn(XmlNode colNode, DocumentClassBase dc)
        {
            ColumnBase col = new ColumnBase();
            XmlElement colElem = (XmlElement)colNode;
            try
            {
                // Internal names from the server are hex-encoded (for example, spaces in column
                // names), so they are decoded before being stored as the column name.
                col.Name = XmlHelper.HexDecodeString(XmlHelper.GetAttributeValue(colElem, "Name", string.Empty));
                col.Description = XmlHelper.GetAttributeValue(colElem, "Description", string.Empty);
                col.DisplayName = XmlHelper.GetAttributeValue(colElem, "DisplayName", string.Empty);
                col.IndexLabel = col.DisplayName;
                col.DefaultValue = GetDefaultValue(colElem);
                // The attribute defaults (-1 decimals, 0 for lengths and bounds) mean "not set". A
                // value that is present but not numeric or boolean fails the whole column.
                col.DecimalPlaces = int.Parse(XmlHelper.GetAttributeValue(colElem, "Decimals", "-1"));
                col.DocumentClassName = dc.DocumentClassName;
                col.DocumentClassId = dc.DocumentClassId;
                col.FromBaseType = bool.Parse(XmlHelper.GetAttributeValue(colElem,"FromBaseType","false"));
                col.IsRequired = bool.Parse(XmlHelper.GetAttributeValue(colElem, "Required", "false"));
                // Columns without an ID attribute fall back to their decoded name, so
                // RepositoryColumnId is never empty while Name is set.
                col.RepositoryColumnId = (colElem.Attributes.GetNamedItem("ID") == null) ? col.Name : colElem.Attributes.GetNamedItem("ID").Value;
                col.IsIndexDisabled = bool.Parse(XmlHelper.GetAttributeValue(colElem, "ReadOnly", "false"));
                col.IsIndexHidden = bool.Parse(XmlHelper.GetAttributeValue(colElem, "Hidden", "false"));
                // The server has only ReadOnly and Hidden, so one flag drives the disabled state
                // and one the hidden state for index, modify, search and view alike.
                col.IsModifyDisabled = col.IsIndexDisabled;
                col.IsModifyHidden = col.IsIndexHidden;
                col.IsSearchDisabled = col.IsIndexDisabled;
                col.IsSearchHidden = col.IsIndexHidden;
                col.IsViewHidden = col.IsIndexHidden;
                col.MaximumLength = int.Parse(XmlHelper.GetAttributeValue(colElem, "MaxLength", "0"));
                col.MaximumValue = double.Parse(XmlHelper.GetAttributeValue(colElem, "Max", "0"), CultureInfo.InvariantCulture);
                col.MinimumValue = double.Parse(XmlHelper.GetAttributeValue(colElem, "Min", "0"), CultureInfo.InvariantCulture);
                col.NumberOfLines = int.Parse(XmlHelper.GetAttributeValue(colElem, "NumLines", "0"));
                col.ColumnDataType = XmlHelper.GetAttributeValue(colElem, "Type", "Text");
                col.DisplayFormat = XmlHelper.GetAttributeValue(colElem, "Format", string.Empty);
                col.AllowFillIns = bool.Parse(XmlHelper.GetAttributeValue(colElem, "FillInChoice", "false"));
                //paying attention to WebId should not be necessary, but if we run into problems. 
                //or if we want to try to support lookup to lists in a different site instead of 
                //the same site, then here is where we should set this to proper value.
                //this will always default to empty string for now because I believe a lookup to another site means SPQ. ARGH
                col.LookupWebId = string.Empty;
                
                //some types have to be handled. User and Lookup
                if ((col.ColumnDataType.ToUpper() == "USER")
                    || (col.ColumnDataType.ToUpper() == "LOOKUP"))
                {
                    // The List attribute is required for User and Lookup columns; if it is
                    // missing, GetNamedItem returns null, this line throws, and the column is
                    // dropped.
                    col.LookupList = colNode.Attributes.GetNamedItem("List").Value;
                    col.LookupColumn = XmlHelper.GetAttributeValue(colElem, "ShowField", string.Empty);
                    // User columns with no ShowField fall back to showing the Title column.
                    if (col.ColumnDataType.ToUpper() == "USER" && col.LookupColumn == string.Empty)
                        col.LookupColumn += "Title";
                }
                else
                {
                    col.LookupColumn = string.Empty;
                    col.LookupList = string.Empty;
                }

                //some types have to be handled again... attributes are not immediately stored... choice
                col.Choices = GetChoices(colElem);

                col.InputMask = string.Empty;
                col.IsMasked = false;
                col.Validation = null;
                return col;
            }
            catch (Exception ex)
            {
                _errMessage = ex.Message;
                return null;
            }
        }

        /// <summary>
        /// Converts Choices xml child node into string[] of choices for an Optionlist column
        /// </summary>
        /// <param name="colElem">XML element to get choices from</param>
        /// <returns>An array of strings of all options availble for a Choice control</returns>
        private string[] GetChoices(XmlElement colElem)
        {
            XmlNode choicesNode = null;
            List<string> choiceList = new List<string>();
            try
            {
                //Find the "Choices" node
                foreach (XmlNode node in colElem.ChildNodes)
                {
                    // The match is case-sensitive, unlike the DEFAULT lookup in GetDefaultValue.
                    if (node.Name == "CHOICES")
                    {
                        choicesNode = node;
                        break;
                    }
                }

                // Null means the column has no choices element, while an empty array means a
                // choices element with no entries.
                if (choicesNode != null)
                {
                    //Retrieve all choices from the Choices node.
                    foreach (XmlNode node in choicesNode.ChildNodes)
                    {
                        choiceList.Add(node.InnerText);
                    }
                }
                else
                    return null;

                //Feturn the string array of choices.
                return choiceList.ToArray();
            }
            catch (Exception ex)
            {
                _errMessage = ex.Message;
                return null;
            }
        }

        /// <summary>
        /// Gets default value from xml node containing a column definition
        /// </summary>
        /// <param name="colElem">Column definition xml node</param>
        /// <returns>Default value of the column or empty string if none</returns>
        private string GetDefaultValue(XmlElement colElem)
        {
            string defValue = string.Empty;
            XmlNode defNode = null;
            if (colElem.HasChildNodes)
            {
                //Find the "Default" node
                foreach (XmlNode node in colElem.ChildNodes)
                {
                    // The comparison ignores case, so "Default" and "DEFAULT" child elements both
                    // match; only the first one is used.
                    if (node.Name.ToUpper() == "DEFAULT")
                    {
                        defNode = node;
                        break;
                    }
                }

                //node found, set it to default value.
                if (defNode != null)
                    defValue = defNode.InnerText;
            }

            return defValue;
        }
        #endregion Helpers
    }
}
