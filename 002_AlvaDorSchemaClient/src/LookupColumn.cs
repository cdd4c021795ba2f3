/*
 * Builds a Lists service request for a lookup column's list that asks only for the shown column.
 * Each returned row becomes a LookupItem holding its item id and shown value. Any failure, whether
 * from the call or from parsing, ends as null with the message kept.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Xml;

namespace AlvaDor.Schema.Client
{
    /// <summary>
    /// Reads the items of a lookup column's list (col.LookupList, shown by col.LookupColumn) from
    /// the Lists service of the document class's site.
    /// </summary>
    internal class LookupColumn
    {
        /// <summary>
        /// Not cleared on success, so it can still hold the message of an earlier failure.
        /// </summary>
        private string _errMessage = string.Empty;

        internal string ErrorMessage
        {
            get { return _errMessage; }
        }

        /// <summary>
        /// Returns null, with ErrorMessage set, when the list cannot be read.
        /// </summary>
        internal List<LookupItem> GetLookupChoices(DocumentClassBase dc, ColumnBase col, ICredentials creds)
        {
            Lists2007.Lists lists = new Lists2007.Lists();
            try
            {
                // Trimming a trailing slash keeps the service path from being joined with a double
                // slash.
                lists.Url = dc.SiteUrl.TrimEnd('/') + "/_vti_bin/lists.asmx";
                if (creds != null)
                    lists.Credentials = creds;
                else
                    lists.UseDefaultCredentials = true;

                XmlDocument doc = new XmlDocument();
                XmlElement viewFields = doc.CreateElement("ViewFields");
                XmlElement fieldRef = doc.CreateElement("FieldRef");
                fieldRef.SetAttribute("Name", col.LookupColumn);
                viewFields.AppendChild(fieldRef);
                string webId = string.IsNullOrEmpty(col.LookupWebId) ? null : col.LookupWebId;
                XmlNode items = lists.GetListItems(col.LookupList, null, null, viewFields, null, null, webId);

                List<LookupItem> choices = new List<LookupItem>();
                // Matching on local-name finds the row elements whatever namespace they carry,
                // without a namespace manager.
                foreach (XmlElement row in items.SelectNodes("//*[local-name()='row']"))
                {
                    LookupItem item = new LookupItem();
                    // A row without ows_ID yields an empty string, so int.Parse throws and the
                    // whole result becomes null.
                    item.Id = int.Parse(row.GetAttribute("ows_ID"));
                    item.Value = row.GetAttribute("ows_" + col.LookupColumn);
                    choices.Add(item);
                }
                return choices;
            }
            catch (Exception ex)
            {
                _errMessage = ex.Message;
                return null;
            }
            finally
            {
                lists.Dispose();
            }
        }
    }
}
