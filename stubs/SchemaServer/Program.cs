// Stand-in server for the site web services of the schema client: SharePoint's Lists service
// (_vti_bin/lists.asmx, 2003 and 2007 forms), the index service (_vti_bin/klindexing/index.asmx)
// and the dbaccess service (_vti_bin/klindexing/dbaccess.asmx). It listens on 127.0.0.1 at the
// port given on its command line and answers for the sites in a folder (default: "sites" beside
// this program), one folder a site, reached as http://127.0.0.1:PORT/sites/NAME/. A site answers
// the Lists service when it has lists.xml and the index and dbaccess services when it has
// index.xml. A site's validation.sql, if any, is loaded into its SQLite database validation.db.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Odbc;
using System.IO;
using System.Net;
using System.Text;
using System.Xml;
using System.Xml.Serialization;
using AlvaDor.Schema.Client;

namespace SchemaServer
{
    internal static class Program
    {
        private const string SoapNs = "http://schemas.xmlsoap.org/soap/envelope/";
        private const string ListsNs = "http://schemas.microsoft.com/sharepoint/soap/";
        private const string IndexNs = "http://index-schema.example/index/2006/12";
        private const string DbNs = "http://index-schema.example/dbaccess/2006/12/";

        private static string _sites;

        // Built once each: XmlSerializer does not cache what it generates for a given root.
        private static readonly XmlSerializer ClassesReader = new XmlSerializer(typeof(DocumentClassBase[]), new XmlRootAttribute("ArrayOfDocumentClassBase") { Namespace = IndexNs });
        private static readonly Dictionary<Type, XmlSerializer> Writers = new Dictionary<Type, XmlSerializer>();

        private static int Main(string[] args)
        {
            if (args.Length < 1)
            {
                Console.Error.WriteLine("usage: SchemaServer PORT [SITES FOLDER]");
                return 2;
            }
            _sites = Path.GetFullPath(args.Length > 1 ? args[1] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sites"));
            foreach (string sql in Directory.GetFiles(_sites, "validation.sql", SearchOption.AllDirectories))
                LoadDatabase(Path.GetDirectoryName(sql));

            HttpListener listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + args[0] + "/");
            listener.Start();
            Console.WriteLine("serving " + _sites + " at http://127.0.0.1:" + args[0] + "/sites/");
            while (true)
            {
                HttpListenerContext ctx = listener.GetContext();
                try
                {
                    Answer(ctx);
                }
                catch (Exception ex)
                {
                    Write(ctx.Response, 500, Envelope("<soap:Fault><faultcode>soap:Server</faultcode><faultstring>" + System.Security.SecurityElement.Escape(ex.Message) + "</faultstring></soap:Fault>"));
                }
            }
        }

        private static void Answer(HttpListenerContext ctx)
        {
            string path = ctx.Request.Url.AbsolutePath;
            int vti = path.IndexOf("/_vti_bin/", StringComparison.OrdinalIgnoreCase);
            string sitePath = vti < 0 ? path : path.Substring(0, vti);
            string folder = Path.Combine(_sites, sitePath.TrimEnd('/').Substring(sitePath.TrimEnd('/').LastIndexOf('/') + 1));
            string service = vti < 0 ? string.Empty : path.Substring(vti + 10).ToLowerInvariant();
            string siteUrl = "http://" + ctx.Request.Url.Authority + sitePath.TrimEnd('/') + "/";

            bool lists = service == "lists.asmx" && File.Exists(Path.Combine(folder, "lists.xml"));
            bool index = (service == "klindexing/index.asmx" || service == "klindexing/dbaccess.asmx") && File.Exists(Path.Combine(folder, "index.xml"));
            // A GET gets 404 here, unlike SharePoint's asmx services, which answer it with a
            // description page; so does any service that the site's files do not provide.
            if (!lists && !index || ctx.Request.HttpMethod != "POST")
            {
                Write(ctx.Response, 404, "Not found");
                return;
            }

            XmlDocument request = new XmlDocument();
            request.Load(ctx.Request.InputStream);
            XmlElement call = (XmlElement)request.GetElementsByTagName("Body", SoapNs)[0].SelectSingleNode("*");
            string op = call.LocalName;
            string body;
            if (lists)
                body = Respond(ListsNs, op, ListsCall(folder, op, call).OuterXml);
            else if (service == "klindexing/index.asmx")
                body = IndexCall(folder, siteUrl, op, call);
            else
                body = Respond(DbNs, op, Serialize(ExecuteQuery(folder, Arg(call, "connectionString"), Arg(call, "sql"), Arg(call, "dataAccessType"))));
            Write(ctx.Response, 200, Envelope(body));
        }

        // ---- Lists service ----

        private static XmlElement ListsCall(string folder, string op, XmlElement call)
        {
            XmlDocument data = new XmlDocument();
            data.Load(Path.Combine(folder, "lists.xml"));
            XmlDocument doc = new XmlDocument();
            // Only these five Lists operations are served; any other ends as a SOAP fault with
            // status 500, whereas SharePoint's Lists service offers many more.
            switch (op)
            {
                case "GetListCollection":
                    XmlElement all = doc.CreateElement("Lists", ListsNs);
                    foreach (XmlElement list in data.DocumentElement.SelectNodes("List"))
                        all.AppendChild(Shallow(doc, list));
                    return all;
                case "GetList":
                    // Only the list's attributes and its Fields are returned, without the
                    // RegionalSettings and ServerSettings parts that SharePoint's GetList also
                    // sends.
                    XmlElement found = FindList(data, Arg(call, "listName"));
                    XmlElement result = Shallow(doc, found);
                    result.AppendChild(doc.ImportNode(found.SelectSingleNode("Fields"), true));
                    return result;
                case "GetListContentTypes":
                    XmlElement types = doc.CreateElement("ContentTypes", ListsNs);
                    foreach (XmlElement ct in FindList(data, Arg(call, "listName")).SelectNodes("ContentTypes/ContentType"))
                        types.AppendChild(Shallow(doc, ct));
                    return types;
                case "GetListContentType":
                    XmlElement owner = FindList(data, Arg(call, "listName"));
                    XmlElement type = (XmlElement)owner.SelectSingleNode("ContentTypes/ContentType[@ID='" + Arg(call, "contentTypeId") + "']");
                    if (type == null) throw new ArgumentException("Content type not found");
                    XmlElement ctNode = Shallow(doc, type);
                    XmlElement fields = doc.CreateElement("Fields", ListsNs);
                    foreach (XmlElement fieldRef in type.SelectNodes("FieldRefs/FieldRef"))
                    {
                        XmlNode field = owner.SelectSingleNode("Fields/Field[@Name='" + fieldRef.GetAttribute("Name") + "']");
                        if (field != null) fields.AppendChild(doc.ImportNode(field, true));
                    }
                    ctNode.AppendChild(fields);
                    return ctNode;
                case "GetListItems":
                    const string rs = "urn:schemas-microsoft-com:rowset", z = "#RowsetSchema";
                    XmlElement items = doc.CreateElement("listitems", ListsNs);
                    XmlElement rows = doc.CreateElement("rs", "data", rs);
                    items.AppendChild(rows);
                    // Every row of the list is returned, with each attribute prefixed ows_,
                    // whatever query, view fields or row limit the call carries; SharePoint's
                    // GetListItems applies those.
                    foreach (XmlElement row in FindList(data, Arg(call, "listName")).SelectNodes("Rows/Row"))
                    {
                        XmlElement zrow = doc.CreateElement("z", "row", z);
                        foreach (XmlAttribute a in row.Attributes)
                            zrow.SetAttribute("ows_" + a.Name, a.Value);
                        rows.AppendChild(zrow);
                    }
                    rows.SetAttribute("ItemCount", rows.ChildNodes.Count.ToString());
                    return items;
                default:
                    throw new NotSupportedException(op);
            }
        }

        /// <summary>A list is named by its Title, without case, or by its ID.</summary>
        private static XmlElement FindList(XmlDocument data, string name)
        {
            foreach (XmlElement list in data.DocumentElement.SelectNodes("List"))
            {
                if (string.Equals(list.GetAttribute("Title"), name, StringComparison.OrdinalIgnoreCase)
                    || string.Equals(list.GetAttribute("ID"), name, StringComparison.OrdinalIgnoreCase))
                    return list;
            }
            throw new ArgumentException("List does not exist: " + name);
        }

        private static XmlElement Shallow(XmlDocument doc, XmlElement source)
        {
            XmlElement copy = doc.CreateElement(source.LocalName, ListsNs);
            foreach (XmlAttribute a in source.Attributes)
                copy.SetAttribute(a.Name, a.Value);
            return copy;
        }

        // ---- index service ----

        private static string IndexCall(string folder, string siteUrl, string op, XmlElement call)
        {
            List<DocumentClassBase> classes = LoadClasses(folder, siteUrl);
            string lib = Arg(call, "libName"), contentType = Arg(call, "contentType"), site = Arg(call, "site");
            switch (op)
            {
                case "IsAvailable":
                    return Respond(IndexNs, op, "true");
                case "GetAllDocumentClasses":
                    return Respond(IndexNs, op, Serialize(classes.ToArray()));
                case "GetDocumentClass":
                    return Respond(IndexNs, op, Serialize(classes.Find(dc => dc.DocumentClassName == Arg(call, "documentClassName"))));
                case "GetDocumentClassesForLibrary":
                    return Respond(IndexNs, op, Serialize(classes.FindAll(dc => Match(dc, site, lib, null)).ToArray()));
                case "GetDocumentClassesForContentType":
                    return Respond(IndexNs, op, Serialize(classes.FindAll(dc => Match(dc, site, lib, contentType)).ToArray()));
                case "GetDefaultView":
                    DocumentClassBase first = classes.Find(dc => Match(dc, site, lib, contentType));
                    return Respond(IndexNs, op, first == null ? "-1" : first.DocumentClassId.ToString());
                case "RefreshAllDocumentClasses":
                    DateTime since = XmlConvert.ToDateTime(Arg(call, "lastUpdate"), XmlDateTimeSerializationMode.RoundtripKind);
                    List<string> ids = Values(call, "docClassIds"), versions = Values(call, "schemaVersions");
                    List<DocumentClassBase> changed = classes.FindAll(dc =>
                    {
                        int i = ids.IndexOf(dc.DocumentClassId.ToString());
                        return dc.LastUpdate > since || (i >= 0 && versions[i] != dc.RepositorySchemaVersion);
                    });
                    return Respond(IndexNs, op, changed.Count == 0 ? null : Serialize(changed.ToArray()));
                default:
                    throw new NotSupportedException(op);
            }
        }

        /// <summary>
        /// index.xml holds the site's document classes; a SiteUrl there is a path on this server,
        /// made absolute here.
        /// </summary>
        private static List<DocumentClassBase> LoadClasses(string folder, string siteUrl)
        {
            using (FileStream fs = File.OpenRead(Path.Combine(folder, "index.xml")))
            {
                List<DocumentClassBase> classes = new List<DocumentClassBase>((DocumentClassBase[])ClassesReader.Deserialize(fs));
                string root = siteUrl.Substring(0, siteUrl.IndexOf('/', "http://".Length));
                foreach (DocumentClassBase dc in classes)
                    dc.SiteUrl = string.IsNullOrEmpty(dc.SiteUrl) ? siteUrl : root + dc.SiteUrl;
                return classes;
            }
        }

        private static bool Match(DocumentClassBase dc, string site, string lib, string contentType)
        {
            return (site == null || string.Equals(dc.SiteUrl.TrimEnd('/'), site.TrimEnd('/'), StringComparison.OrdinalIgnoreCase))
                && (lib == null || string.Equals(dc.LibraryName, lib, StringComparison.OrdinalIgnoreCase))
                && (contentType == null || string.Equals(dc.ContentType, contentType, StringComparison.OrdinalIgnoreCase));
        }

        // ---- dbaccess service ----

        private static DataSet ExecuteQuery(string folder, string connectionString, string sql, string type)
        {
            EncryptionType encryption;
            connectionString = Encryption.DecryptKey(connectionString, out encryption);
            sql = Encryption.DecryptKey(sql, out encryption);
            if (type != DataAccessType.Odbc.ToString())
                throw new NotSupportedException("Only Odbc sources are served here, not " + type);
            // A relative database path is taken from the site's folder.
            Environment.CurrentDirectory = folder;
            using (OdbcConnection conn = new OdbcConnection(connectionString))
            using (OdbcDataAdapter da = new OdbcDataAdapter(sql, conn))
            {
                DataSet ds = new DataSet();
                da.Fill(ds);
                return ds;
            }
        }

        private static void LoadDatabase(string folder)
        {
            string db = Path.Combine(folder, "validation.db");
            if (File.Exists(db)) File.Delete(db);
            using (OdbcConnection conn = new OdbcConnection("Driver=SQLite3;Database=" + db))
            {
                conn.Open();
                foreach (string statement in File.ReadAllText(Path.Combine(folder, "validation.sql")).Split(';'))
                {
                    if (statement.Trim().Length == 0) continue;
                    using (OdbcCommand cmd = new OdbcCommand(statement, conn))
                        cmd.ExecuteNonQuery();
                }
            }
        }

        // ---- SOAP ----

        private static string Arg(XmlElement call, string name)
        {
            foreach (XmlNode child in call.ChildNodes)
            {
                if (child.LocalName == name) return child.InnerText;
            }
            return null;
        }

        private static List<string> Values(XmlElement call, string name)
        {
            List<string> values = new List<string>();
            foreach (XmlNode child in call.ChildNodes)
            {
                if (child.LocalName == name)
                    foreach (XmlNode item in child.ChildNodes) values.Add(item.InnerText);
            }
            return values;
        }

        private static string Serialize(object value)
        {
            if (value == null) return null;
            XmlSerializer writer;
            if (!Writers.TryGetValue(value.GetType(), out writer))
                Writers[value.GetType()] = writer = new XmlSerializer(value.GetType(), new XmlRootAttribute("Result") { Namespace = IndexNs });
            StringBuilder sb = new StringBuilder();
            using (XmlWriter w = XmlWriter.Create(sb, new XmlWriterSettings { OmitXmlDeclaration = true }))
                writer.Serialize(w, value);
            // Only the content of the element is wanted; the caller names the result element.
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(sb.ToString());
            return doc.DocumentElement.InnerXml;
        }

        private static string Respond(string ns, string op, string result)
        {
            string inner = result == null ? string.Empty : "<" + op + "Result>" + result + "</" + op + "Result>";
            return "<" + op + "Response xmlns=\"" + ns + "\">" + inner + "</" + op + "Response>";
        }

        private static string Envelope(string body)
        {
            return "<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"" + SoapNs + "\"><soap:Body>" + body + "</soap:Body></soap:Envelope>";
        }

        private static void Write(HttpListenerResponse response, int status, string text)
        {
            byte[] bytes = Encoding.UTF8.GetBytes(text);
            response.StatusCode = status;
            response.ContentType = "text/xml; charset=utf-8";
            response.ContentLength64 = bytes.Length;
            response.OutputStream.Write(bytes, 0, bytes.Length);
            response.Close();
        }
    }
}
