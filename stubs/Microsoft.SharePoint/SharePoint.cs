// Stand-in for the SharePoint server's object model (Microsoft.SharePoint.dll), which cannot be
// had here. It holds only the members that SharePoint3OMComm calls, and reads a site from the same
// data files that the stand-in server (stubs/SchemaServer) serves: sites/<name>/lists.xml beside
// this assembly, where <name> is the last segment of the site URL.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Xml;

namespace Microsoft.SharePoint
{
    public enum SPBaseType { GenericList = 0, DocumentLibrary = 1 }
    public enum SPListTemplateType { }
    public enum SPNumberFormatTypes { Automatic = -1, NoDecimal, OneDecimal, TwoDecimals, ThreeDecimals, FourDecimals, FiveDecimals }
    public enum SPChoiceFormatType { Dropdown, RadioButtons }
    public enum SPDateTimeFieldFormatType { DateOnly, DateTime }
    public enum SPUrlFieldFormatType { Hyperlink, Image }

    public class SPSite : IDisposable
    {
        private readonly string _folder;

        public SPSite(string requestUrl)
        {
            string name = new Uri(requestUrl).AbsolutePath.TrimEnd('/');
            name = name.Substring(name.LastIndexOf('/') + 1);
            _folder = Path.Combine(Path.GetDirectoryName(typeof(SPSite).Assembly.Location), "sites", name);
            if (!File.Exists(Path.Combine(_folder, "lists.xml")))
                throw new FileNotFoundException("No site at " + requestUrl);
        }

        /// <summary>
        /// Setting this flag changes nothing in this stub, since nothing here checks access,
        /// whereas in SharePoint it decides whether an access-denied error is handled by the
        /// platform.
        /// </summary>
        public bool CatchAccessDeniedException { get; set; }

        public SPWeb OpenWeb()
        {
            XmlDocument doc = new XmlDocument();
            doc.Load(Path.Combine(_folder, "lists.xml"));
            return new SPWeb(doc.DocumentElement, this);
        }

        /// <summary>
        /// Dispose frees nothing here, unlike SharePoint, where disposing an SPSite or SPWeb
        /// releases the resources it holds.
        /// </summary>
        public void Dispose() { }
    }

    public class SPWeb : IDisposable
    {
        internal SPWeb(XmlElement lists, SPSite site) { Lists = new SPListCollection(lists); Site = site; }
        public SPListCollection Lists { get; private set; }
        public SPSite Site { get; private set; }
        public void Dispose() { }
    }

    public class SPListCollection : IEnumerable
    {
        private readonly List<SPList> _lists = new List<SPList>();

        internal SPListCollection(XmlElement lists)
        {
            foreach (XmlElement list in lists.SelectNodes("List"))
                _lists.Add(Attr(list, "BaseType") == "1" ? new SPDocumentLibrary(list) : new SPList(list));
        }

        public SPList this[int index] { get { return _lists[index]; } }

        public SPList this[string title]
        {
            get
            {
                SPList found = _lists.Find(l => string.Equals(l.Title, title, StringComparison.OrdinalIgnoreCase));
                if (found == null) throw new ArgumentException("List '" + title + "' does not exist.");
                return found;
            }
        }

        public IEnumerator GetEnumerator() { return _lists.GetEnumerator(); }

        internal static string Attr(XmlElement e, string name) { return e.HasAttribute(name) ? e.GetAttribute(name) : null; }
    }

    public class SPList
    {
        protected readonly XmlElement _xml;
        internal SPList(XmlElement xml) { _xml = xml; }
        public string Title { get { return _xml.GetAttribute("Title"); } }
        public SPBaseType BaseType { get { return (SPBaseType)int.Parse(_xml.GetAttribute("BaseType")); } }
        public SPListTemplateType BaseTemplate { get { return (SPListTemplateType)int.Parse(_xml.GetAttribute("ServerTemplate")); } }
        public Guid ID { get { return new Guid(_xml.GetAttribute("ID")); } }
        public bool EnableVersioning { get { return bool.Parse(_xml.GetAttribute("EnableVersioning")); } }
        public bool EnableFolderCreation { get { return _xml.GetAttribute("EnableFolderCreation") != "False"; } }
        public int Version { get { return int.Parse(_xml.GetAttribute("Version")); } }

        public SPContentTypeCollection ContentTypes
        {
            get { return new SPContentTypeCollection(_xml); }
        }
    }

    public class SPDocumentLibrary : SPList
    {
        internal SPDocumentLibrary(XmlElement xml) : base(xml) { }
    }

    public class SPContentTypeCollection : IEnumerable
    {
        private readonly List<SPContentType> _types = new List<SPContentType>();

        internal SPContentTypeCollection(XmlElement list)
        {
            foreach (XmlElement ct in list.SelectNodes("ContentTypes/ContentType"))
                _types.Add(new SPContentType(ct, list));
        }

        public SPContentType this[string name]
        {
            get { return _types.Find(t => t.Name == name); }
        }

        public IEnumerator GetEnumerator() { return _types.GetEnumerator(); }
    }

    public class SPContentTypeId
    {
        private readonly string _id;
        internal SPContentTypeId(string id) { _id = id; }
        public override string ToString() { return _id; }
    }

    public class SPContentType
    {
        private readonly XmlElement _xml;
        private readonly XmlElement _list;
        internal SPContentType(XmlElement xml, XmlElement list) { _xml = xml; _list = list; }
        public string Name { get { return _xml.GetAttribute("Name"); } }
        public string Description { get { return _xml.GetAttribute("Description"); } }
        public SPContentTypeId Id { get { return new SPContentTypeId(_xml.GetAttribute("ID")); } }

        /// <summary>The list's fields that the content type refers to, in the order of its FieldRefs.</summary>
        public SPFieldCollection Fields
        {
            get
            {
                SPFieldCollection fields = new SPFieldCollection();
                foreach (XmlElement fieldRef in _xml.SelectNodes("FieldRefs/FieldRef"))
                {
                    foreach (XmlElement field in _list.SelectNodes("Fields/Field"))
                    {
                        if (field.GetAttribute("Name") == fieldRef.GetAttribute("Name"))
                            fields.Add(SPField.Create(field));
                    }
                }
                return fields;
            }
        }
    }

    public class SPFieldCollection : List<SPField> { }

    public class SPField
    {
        protected readonly XmlElement _xml;
        internal SPField(XmlElement xml) { _xml = xml; }

        internal static SPField Create(XmlElement xml)
        {
            switch (xml.GetAttribute("Type"))
            {
                case "Number":
                case "Currency": return new SPFieldNumber(xml);
                case "Text": return new SPFieldText(xml);
                case "Note": return new SPFieldMultiLineText(xml);
                case "Choice": return new SPFieldChoice(xml);
                case "MultiChoice": return new SPFieldMultiChoice(xml);
                case "DateTime": return new SPFieldDateTime(xml);
                case "URL": return new SPFieldUrl(xml);
                case "Lookup":
                case "LookupMulti":
                case "User": return new SPFieldLookup(xml);
                default: return new SPField(xml);
            }
        }

        protected string Attr(string name, string defValue)
        {
            return _xml.HasAttribute(name) ? _xml.GetAttribute(name) : defValue;
        }

        public string InternalName { get { return _xml.GetAttribute("Name"); } }
        public string Title { get { return _xml.GetAttribute("DisplayName"); } }
        public string Description { get { return _xml.GetAttribute("Description"); } }
        public string TypeAsString { get { return _xml.GetAttribute("Type"); } }
        public Guid Id { get { return _xml.HasAttribute("ID") ? new Guid(_xml.GetAttribute("ID")) : Guid.Empty; } }
        public bool Required { get { return bool.Parse(Attr("Required", "false")); } }
        public bool Hidden { get { return bool.Parse(Attr("Hidden", "false")); } }
        public bool ReadOnlyField { get { return bool.Parse(Attr("ReadOnly", "false")); } }
        public bool FromBaseType { get { return bool.Parse(Attr("FromBaseType", "false")); } }

        public string DefaultValue
        {
            get
            {
                XmlNode def = _xml.SelectSingleNode("Default");
                return def == null ? null : def.InnerText;
            }
        }
    }

    public class SPFieldNumber : SPField
    {
        internal SPFieldNumber(XmlElement xml) : base(xml) { }
        public SPNumberFormatTypes DisplayFormat { get { return (SPNumberFormatTypes)int.Parse(Attr("Decimals", "-1")); } }
        public double MaximumValue { get { return _xml.HasAttribute("Max") ? double.Parse(_xml.GetAttribute("Max")) : double.MaxValue; } }
        public double MinimumValue { get { return _xml.HasAttribute("Min") ? double.Parse(_xml.GetAttribute("Min")) : double.MinValue; } }
    }

    public class SPFieldText : SPField
    {
        internal SPFieldText(XmlElement xml) : base(xml) { }
        public int MaxLength { get { return int.Parse(Attr("MaxLength", "255")); } }
    }

    public class SPFieldMultiLineText : SPField
    {
        internal SPFieldMultiLineText(XmlElement xml) : base(xml) { }
        public int NumberOfLines { get { return int.Parse(Attr("NumLines", "6")); } }
    }

    public class SPFieldMultiChoice : SPField
    {
        internal SPFieldMultiChoice(XmlElement xml) : base(xml) { }
        public bool FillInChoice { get { return bool.Parse(Attr("FillInChoice", "false")); } }

        public StringCollection Choices
        {
            get
            {
                StringCollection choices = new StringCollection();
                foreach (XmlNode choice in _xml.SelectNodes("CHOICES/CHOICE"))
                    choices.Add(choice.InnerText);
                return choices;
            }
        }
    }

    public class SPFieldChoice : SPFieldMultiChoice
    {
        internal SPFieldChoice(XmlElement xml) : base(xml) { }
        public SPChoiceFormatType EditFormat { get { return (SPChoiceFormatType)Enum.Parse(typeof(SPChoiceFormatType), Attr("Format", "Dropdown")); } }
    }

    public class SPFieldDateTime : SPField
    {
        internal SPFieldDateTime(XmlElement xml) : base(xml) { }
        public SPDateTimeFieldFormatType DisplayFormat { get { return (SPDateTimeFieldFormatType)Enum.Parse(typeof(SPDateTimeFieldFormatType), Attr("Format", "DateTime")); } }
    }

    public class SPFieldUrl : SPField
    {
        internal SPFieldUrl(XmlElement xml) : base(xml) { }
        public SPUrlFieldFormatType DisplayFormat { get { return (SPUrlFieldFormatType)Enum.Parse(typeof(SPUrlFieldFormatType), Attr("Format", "Hyperlink")); } }
    }

    public class SPFieldLookup : SPField
    {
        internal SPFieldLookup(XmlElement xml) : base(xml) { }
        public string LookupList { get { return _xml.GetAttribute("List"); } }
        public string LookupField { get { return Attr("ShowField", "Title"); } }
        public Guid LookupWebId { get { return _xml.HasAttribute("WebId") ? new Guid(_xml.GetAttribute("WebId")) : Guid.Empty; } }
    }
}
