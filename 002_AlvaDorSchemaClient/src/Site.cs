/*
 * Wraps a remote schema source, a local schema cache and direct or web-service database queries
 * behind one object. Most schema reads go through GetCommunicator(), which prefers the local cache
 * (HTTP cache under a web request, file system otherwise) and otherwise probes the remote site to
 * choose a communicator. Reads may refresh the cache when the remote source reports updates, and
 * every returned document class passes through the column filter. The detected or user-set
 * SiteType and the last error text are kept on the instance and carried between calls, so earlier
 * calls change how later ones behave. Query methods either run locally through ADO.NET providers
 * or send encrypted connection and SQL strings to a web service under the site URL.
 */
using System;
using System.Net;
using System.Data;
using System.Text;
using System.Globalization;
using System.Data.Odbc;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Data.OracleClient;
using System.Collections.Generic;
using AlvaDor.Schema.Client.KLDBAccess;

namespace AlvaDor.Schema.Client
{
	[Serializable]
	public class Site
	{

		public int[] LibraryTemplates
		{
			get { return _libraryTemplates; }
			set { _libraryTemplates = value; }
		}

		/// <summary>
		/// The setter always leaves a trailing slash, because the service path
		/// "_vti_bin/klindexing/dbaccess.asmx" is appended directly to this value.
		/// </summary>
		public string Url
		{
			get { return _url; }
			set
			{
				_url = value;
				if (!_url.EndsWith("/"))
					_url += "/";
			}
		}

		public ICredentials Credentials
		{
			get { return _creds; }
			set { _creds = value; }
		}

		public string ErrorMessage
		{
			get { return _errMessage; }
		}

		/// <summary>
		/// This is a reference comparison, so it is true only while the credentials are the default
		/// set assigned here, not an equal copy.
		/// </summary>
		public bool IsDefaultCredentials
		{
			get { return this._creds == CredentialCache.DefaultCredentials; }
		}

		/// <summary>
		/// Setting a type marks it as user-chosen, and after that cache and remote detection no
		/// longer overwrite it.
		/// </summary>
		public SiteType SiteSchemaType
		{
			get { return this._type; }
			set
			{
				this._type = value;
				this._isUserSiteType = true;
			}
		}

		public bool DirectDbQuery
		{
			get { return this._directDbQry; }
			set { this._directDbQry = value; }
		}

		/// <summary>
		/// Becomes true when a global lookup returned nothing and a SharePoint source was queried
		/// instead; nothing in this class resets it.
		/// </summary>
		public bool IsFallBack
		{
			get { return this._isFallBack; }
		}

		private SiteType _type = SiteType.Unknown;
		/// <summary>
		/// Once true, nothing in this class sets it false again. The fallback paths still assign
		/// _type directly.
		/// </summary>
		private bool _isUserSiteType = false;
		private string _url = string.Empty;
		private ICredentials _creds = CredentialCache.DefaultCredentials;
		/// <summary>
		/// Holds the message from the most recent operation and is overwritten by each one,
		/// sometimes with an empty communicator message. GetDocumentClassesByLibraryAndContentType
		/// reads it to decide whether to check for updates.
		/// </summary>
		private string _errMessage = string.Empty;
		private int[] _libraryTemplates;
		private bool _directDbQry = false;
		private bool _isFallBack = false;
		

		/// <summary>
		/// With no URL given, the stored URL becomes "/".
		/// </summary>
		public Site() : this(string.Empty,CredentialCache.DefaultCredentials) { }
		public Site(string url) : this(url, CredentialCache.DefaultCredentials) { }
		public Site(string url, ICredentials creds)
		{
			_url = url;
			_creds = creds;
			if (!_url.EndsWith("/"))
				_url += "/";
		}
		public Site(string url, SiteType type) : this(url, CredentialCache.DefaultCredentials, type) {}
		/// <summary>
		/// Runs the url/creds constructor first, so the slash normalisation also applies when a
		/// type is given.
		/// </summary>
		public Site(string url, ICredentials creds, SiteType type) : this(url,creds)
		{
			this._isUserSiteType = true;
			this.SiteSchemaType = type;
		}

		/// <summary>
		/// If the chosen communicator is a cache, it is replaced by the remote communicator for the
		/// known type, so the probe tests the real source and not the cache. When the type is still
		/// Unknown, GetCommunicator(type) returns the cache again.
		/// </summary>
		public bool IsSourceAvailable(int timeOut)
		{
			try
			{
				bool schemaResult = false;
				CommunicatorBase comm = this.GetCommunicator();
				if (comm is CacheCommunicatorBase)
				{
					if (!this._isUserSiteType)
						this._type = ((CacheCommunicatorBase)comm).SchemaSource;
					comm = this.GetCommunicator(this._type);
				}

				schemaResult = comm.IsSourceAvailable(timeOut);
				this._errMessage = comm.ErrorMessage;
				return schemaResult;
			}
			catch (Exception ex)
			{
				this._errMessage = ex.Message;
				return false;
			}
		}

		/// <summary>
		/// Uses the same cache-to-remote substitution as IsSourceAvailable, so credentials are
		/// checked against the real source when the type is known.
		/// </summary>
		public bool IsValidCredentials()
		{
			try
			{
				bool valid = false;
				CommunicatorBase comm = this.GetCommunicator();
				if (comm is CacheCommunicatorBase)
				{
					if (!this._isUserSiteType)
						this._type = ((CacheCommunicatorBase)comm).SchemaSource;
					comm = this.GetCommunicator(this._type);
				}

				valid = comm.IsValidCredentials();
				this._errMessage = comm.ErrorMessage;
				return valid;
			}
			catch (Exception ex)
			{
				this._errMessage = ex.Message;
				return false;
			}
		}

		public List<DocumentClassBase> GetDocumentClasses()
		{
			return this.GetDocumentClasses(true);
		}

		/// <summary>
		/// When the data came from the cache and checkForUpdates is true, a null or empty result or
		/// a positive HasUpdates discards the cache and reloads from the remote type. The result is
		/// written back to the cache on every path. An empty result for a global site falls back to
		/// SharePoint detection.
		/// </summary>
		public List<DocumentClassBase> GetDocumentClasses(bool checkForUpdates)
		{
			try
			{
				List<DocumentClassBase> docClasses = null;
				CommunicatorBase comm = this.GetCommunicator();
				docClasses = comm.GetDocumentClasses();
				this._errMessage = comm.ErrorMessage;
				
				if (comm is CacheCommunicatorBase && checkForUpdates != false)
				{
					if (this.CheckForUpdates(docClasses))
					{
						((CacheCommunicatorBase)comm).DeleteCachedSchema();
						comm = this.GetCommunicator(this._type);
						docClasses = comm.GetDocumentClasses();
						this._errMessage = comm.ErrorMessage;
					}
					// Reached only for cache communicators, so the cache is rewritten even when no
					// update was found.
					this.CacheSchema(docClasses); //Update the cache at every check everywhere
				}
				else
				{
					this.CacheSchema(docClasses);
				}

				//No schema found so check KLGlobal for default class
				if (docClasses == null || docClasses.Count < 1)
				{
					// This fallback replaces _type with the detected SharePoint type even if the
					// type was user-set, and it caches that SharePoint schema.
					if(_type == SiteType.AlvaDorGlobal)
					{
						_isFallBack = true;
						docClasses = GetDefaultAllDocumentClasses();
						CacheSchema(docClasses);
					}
				}
				return this.FilterDocClassesColumns(docClasses);
			}
			catch (Exception ex)
			{
				this._errMessage = ex.Message;
				return null;
			}
		}

		public List<DocumentClassBase> GetCachedDocumentClasses()
		{
			return this.GetCachedDocumentClasses(string.Empty);
		}

		/// <summary>
		/// Always reads the file-system cache, even under a web request. An empty schemaFile keeps
		/// the communicator's default key file. When the cache is unavailable, the method returns
		/// null without changing _errMessage.
		/// </summary>
		public List<DocumentClassBase> GetCachedDocumentClasses(string schemaFile)
		{
			try
			{
				List<DocumentClassBase> docClasses = null;
				FileSystemCacheComm cacheComm = new FileSystemCacheComm(this._url,this._creds);
				if (schemaFile != string.Empty)
				{
					cacheComm.SchemaKeyFile = schemaFile;
				}
				if (!cacheComm.IsSourceAvailable(0))
				{
					return null;
				}
				docClasses = cacheComm.GetDocumentClasses();
				this._errMessage = cacheComm.ErrorMessage;
				return this.FilterDocClassesColumns(docClasses);
			}
			catch (Exception ex)
			{
				this._errMessage = ex.Message;
				return null;
			}
		}

		/// <summary>
		/// Success does not clear _errMessage, so a stale message from an earlier call can remain.
		/// </summary>
		public bool DeleteCachedSchema()
		{
			CacheCommunicatorBase cacheComm = null;
			try
			{
				cacheComm = GetCachedCommunicator();
				cacheComm.DeleteCachedSchema();
				return true;
			}
			catch (Exception ex)
			{
				this._errMessage = ex.Message;
				return false;
			}
		}

		/// <summary>
		/// Writes the given classes to the named file and always tags them with AlvaDorGlobal as
		/// their source, whatever _type is. This method has no exception handling.
		/// </summary>
		public bool SaveSchema(List<DocumentClassBase> docClasses, string fileName)
		{
			FileSystemCacheComm cacheComm = new FileSystemCacheComm(this._url, this._creds);
			bool retVal = false;
			cacheComm.SchemaKeyFile = fileName;
			retVal = cacheComm.CacheSchema(docClasses,SiteType.AlvaDorGlobal);
			this._errMessage = cacheComm.ErrorMessage;
			return retVal;
		}

		public List<DocumentClassBase> GetDocumentClassesBySiteLibAndContentType(string url, string libName, string contentType)
		{
			return this.GetDocumentClassesBySiteLibAndContentType(url, libName, contentType, true);
		}
		public List<DocumentClassBase> GetDocumentClassesBySiteLibAndContentType(string url, string libName, string contentType, bool checkForUpdates)
		{
			List<DocumentClassBase> allDocs = null;
			List<DocumentClassBase> docs = null;
			allDocs = this.GetDocumentClassesByLibraryAndContentType(libName, contentType, checkForUpdates);
			if (allDocs != null)
			{
				docs = new List<DocumentClassBase>();
				foreach (DocumentClassBase dc in allDocs)
				{
					string siteUrl = dc.SiteUrl.ToUpper().TrimEnd('/');
					if (siteUrl == url.ToUpper().TrimEnd('/'))
					{
						docs.Add(dc);
					}
				}
			}
			//Check global for default
			if (docs == null || docs.Count < 1)
			{
				if(_type == SiteType.AlvaDorGlobal)
				{
					_isFallBack = true;
					docs = this.GetDefaultDocClassesForSiteLibAndContentType(url, libName, contentType);
				}
			}
			return this.FilterDocClassesColumns(docs);
		}

		public List<DocumentClassBase> GetDocumentClassesByLibraryAndContentType(string libName, string contentType)
		{
			return this.GetDocumentClassesByLibraryAndContentType(libName,contentType, true);
		}
		/// <summary>
		/// The cache path is taken only when no error text is left from earlier calls. When the
		/// communicator is remote, the full schema is fetched and cached first, and the library and
		/// content-type query then runs against the refreshed cache.
		/// </summary>
		public List<DocumentClassBase> GetDocumentClassesByLibraryAndContentType(string libName, string contentType, bool checkForUpdates)
		{
			try
			{
				CommunicatorBase comm = this.GetCommunicator();
				List<DocumentClassBase> allDocs = null;
				List<DocumentClassBase> docs = null;

				//If is the server and no error of no entries returned, try to update the cache as they may have been updated on the server
				if (string.IsNullOrEmpty(this._errMessage) && comm is CacheCommunicatorBase && checkForUpdates != false)
				{
					// Reads the filtered cached entries only to decide whether a refresh is
					// needed; the final result comes from the query below.
					allDocs = comm.GetDocumentClassesByLibraryAndContentType(libName, contentType);
					if (this.CheckForUpdates(allDocs))
					{
						((CacheCommunicatorBase)comm).DeleteCachedSchema();
						comm = this.GetCommunicator(this._type);
						docs = comm.GetDocumentClasses();
						this._errMessage = comm.ErrorMessage;
						this.CacheSchema(docs);
					}
				}
				//If is neither the PC nor the server, must have been cache or error, so get it from the server
				else if (!(comm is CacheCommunicatorBase))
				{
					comm = this.GetCommunicator(this._type);
					docs = comm.GetDocumentClasses();
					this._errMessage = comm.ErrorMessage;
					this.CacheSchema(docs);
				}

				//Make sure it is the PC controller or cache
				if (!(comm is CacheCommunicatorBase))
				{
					comm = this.GetCommunicator();
				}

				allDocs = comm.GetDocumentClassesByLibraryAndContentType(libName,contentType);
				this._errMessage = comm.ErrorMessage;

				return this.FilterDocClassesColumns(allDocs);
			}
			catch (Exception ex)
			{
				this._errMessage = ex.Message;
				return null;
			}
		}

		public DocumentClassBase GetDocumentClassByName(string name)
		{
			try
			{
				CommunicatorBase comm = this.GetCommunicator();
				DocumentClassBase docClass = null;
				docClass = comm.GetDocumentClassByName(name);
				this._errMessage = comm.ErrorMessage;
				return FilterDocClassColumns(docClass);
			}
			catch (Exception ex)
			{
				this._errMessage = ex.Message;
				return null;
			}
		}

		/// <summary>
		/// A null or empty list always counts as needing an update, so the remote HasUpdates call
		/// is skipped. With _type Unknown, the communicator here is the cache itself.
		/// </summary>
		public bool CheckForUpdates(List<DocumentClassBase> docClasses)
		{
			CommunicatorBase comm = this.GetCommunicator(this._type);
			if (docClasses == null || docClasses.Count < 1)
				return true;
			return comm.HasUpdates(docClasses);
		}

		public List<LookupItem> GetLookupChoices(DocumentClassBase dc, ColumnBase col)
		{
			LookupColumn lookupCol = new LookupColumn();
			List<LookupItem> items = null;
			items = lookupCol.GetLookupChoices(dc, col, this._creds);
			this._errMessage = lookupCol.ErrorMessage;
			return items;
		}

		public DataSet ExecuteGenericQuery(string connString, string sqlString, DataAccessType type)
		{
			return this.ExecuteGenericQuery(connString, sqlString, type, EncryptionType.ASCII);
		}
		/// <summary>
		/// With DirectDbQuery set, the plain strings run through a local ADO.NET provider.
		/// Otherwise both strings are encrypted with encryptionType (ASCII by default) and posted,
		/// together with the access type name, to the dbaccess web service under the site URL.
		/// </summary>
		public DataSet ExecuteGenericQuery(string connString, string sqlString, DataAccessType type, EncryptionType encryptionType)
		{
			if (this._directDbQry)
			{
				return this.RunGenericQuery(connString, sqlString, type);
			}
			else
			{
				DBAccess dba = new DBAccess();
				string URL = this._url + "_vti_bin/klindexing/dbaccess.asmx";
				string connStr = string.Empty;
				string sqlStr = string.Empty;

				try
				{
					dba.Url = URL;
					dba.Credentials = this._creds;
					connStr = Encryption.EncryptKey(connString, encryptionType); 
					sqlStr = Encryption.EncryptKey(sqlString, encryptionType);
					
					return dba.ExecuteQuery(connStr, sqlStr, type.ToString());
				}
				catch (Exception ex)
				{
					this._errMessage = ex.Message;
					return null;
				}
				finally
				{
					if (dba != null)
					{
						dba.Dispose();
					}
				}
			}
		}

		/// <summary>
		/// In this branch sqlStr holds the decrypted connection string and connStr the generated
		/// SELECT. They are passed in that order, matching the connection-then-SQL order used by
		/// ExecuteGenericQuery.
		/// </summary>
		public DataSet ExecuteAutoIndexQuery(AutoIndexSet ais, string queryValue)
		{
			if (this._directDbQry)
			{
				return this.RunAutoIndexQuery(ais, queryValue);
			}
			else
			{
				DBAccess dba = new DBAccess();
				string URL = this._url + "_vti_bin/klindexing/dbaccess.asmx";
				string connStr = string.Empty;
				string sqlStr = string.Empty;

				try
				{
					dba.Url = URL;
					dba.Credentials = this._creds;
					EncryptionType type = EncryptionType.Unknown;
					// The encryption type found while decrypting is reused to re-encrypt both
					// outgoing strings.
					sqlStr = Encryption.DecryptKey(ais.KeyColumn.Source.ConnectionString, out type);
					// The SQL must be built before the trailing '|' characters are trimmed,
					// because a connection string ending in "||" tells the generator to omit
					// square brackets.
					connStr = this.GenerateAutoIndexSql(ais, queryValue,sqlStr);
                    connStr = Encryption.EncryptKey(connStr, type);
                    sqlStr = FixConnectionString(sqlStr); //Remove garbage chars from end
					sqlStr = Encryption.EncryptKey(sqlStr, type);

					return dba.ExecuteQuery(sqlStr, connStr, ais.KeyColumn.Source.SourceType.ToString());
				}
				catch (Exception ex)
				{
					this._errMessage = ex.Message;
					return null;
				}
				finally
				{
					if (dba != null)
					{
						dba.Dispose();
					}
				}
			}
		}

		/// <summary>
		/// Builds a SELECT DISTINCT listing every value of the validation column, sorted ascending,
		/// and runs it locally or through the web service.
		/// </summary>
		public DataSet ExecuteValidationQuery(ValidationBase val)
		{
			if (this._directDbQry)
			{
				return this.RunValidationQuery(val);
			}
			else
			{
				DBAccess dba = new DBAccess();
				string URL = this._url + "_vti_bin/klindexing/dbaccess.asmx";
				string connStr = string.Empty;
				string sqlStr = string.Empty;

				try
				{
					dba.Url = URL;
					dba.Credentials = this._creds;
					EncryptionType type = EncryptionType.Unknown;
					sqlStr = Encryption.DecryptKey(val.Source.ConnectionString, out type);
					connStr = this.GenerateValidationSql(val, sqlStr);
                    connStr = Encryption.EncryptKey(connStr, type);
                    sqlStr = FixConnectionString(sqlStr); //Remove garbage chars from end
                    sqlStr = Encryption.EncryptKey(sqlStr, type);

					return dba.ExecuteQuery(sqlStr, connStr, val.Source.SourceType.ToString());
				}
				catch (Exception ex)
				{
					this._errMessage = ex.Message;
					return null;
				}
				finally
				{
					if (dba != null)
					{
						dba.Dispose();
					}
				}
			}
		}
		/// <summary>
		/// Builds a lookup of the given value in the validation column. It returns rows only if the
		/// value exists, so an empty DataSet means no match.
		/// </summary>
		public DataSet ExecuteValidationQuery(ValidationBase val, string value)
		{
			if (this._directDbQry)
			{
				return this.RunValidationQuery(val, value);
			}
			else
			{
				DBAccess dba = new DBAccess();
				string URL = this._url + "_vti_bin/klindexing/dbaccess.asmx";
				string connStr = string.Empty;
				string sqlStr = string.Empty;

				try
				{
					dba.Url = URL;
					dba.Credentials = this._creds;
					EncryptionType type = EncryptionType.Unknown;
					sqlStr = Encryption.DecryptKey(val.Source.ConnectionString, out type);
					connStr = this.GenerateWhereSql(val, value, sqlStr);
					connStr = Encryption.EncryptKey(connStr, type); 
					sqlStr = FixConnectionString(sqlStr); //Remove garbage chars from end
                    sqlStr = Encryption.EncryptKey(sqlStr, type);

					return dba.ExecuteQuery(sqlStr, connStr, val.Source.SourceType.ToString());
				}
				catch (Exception ex)
				{
					this._errMessage = ex.Message;
					return null;
				}
				finally
				{
					if (dba != null)
					{
						dba.Dispose();
					}
				}
			}
		}

		/// <summary>
		/// Always asks the global schema service, whatever _type is, and casts the communicator to
		/// KLSchemaComm. Any failure returns -1 and sets the error text.
		/// </summary>
		public int GetDefaultDocumentClassId(string siteUrl, string lib, string contentType)
		{
			try
			{
				CommunicatorBase comm = this.GetCommunicator(SiteType.AlvaDorGlobal);
				return ((KLSchemaComm)comm).GetDefaultDocumentClassId(siteUrl,lib,contentType);
			}
			catch (Exception ex)
			{
				this._errMessage = ex.Message;
				return -1;
			}
		}

		/// <summary>
		/// Probes the global schema service, then SharePoint 2007, then SharePoint 2003, each with
		/// a timeout argument of 10000, and returns the first that answers. If none answers, it
		/// throws, and callers such as GetCommunicator() let that exception reach their own catch.
		/// </summary>
		public SiteType GetRemoteSiteType()
		{
			KLSchemaComm kl = new KLSchemaComm(this._url, this._creds);
			SharePoint2Comm sp2 = new SharePoint2Comm(this._url, this._creds);
			SharePoint3Comm sp3 = new SharePoint3Comm(this._url, this._creds);
			bool schemaResult = false;

			//Try to acccess AlvaDor Schema.asmx first.
			schemaResult = kl.IsSourceAvailable(10000);
			if (schemaResult)
				return SiteType.AlvaDorGlobal;

			//Check for SharePoint 2007
			schemaResult = sp3.IsSourceAvailable(10000);
			if (schemaResult)
				return SiteType.SharePoint2007;

			//Check for SharePoint 2003
			schemaResult = sp2.IsSourceAvailable(10000);
			if (schemaResult)
				return SiteType.SharePoint2003;

			throw new Exception("Invalid credentials supplied or no site available for \"" + this._url + "\"");
		}

		public List<DocumentClassBase> GetDocumentClassesWithoutCaching(string libraryName)
		{
			return this.GetDocumentClassesWithoutCaching(libraryName, string.Empty);
		}
		/// <summary>
		/// Bypasses the cache completely. If _type is not a concrete remote type,
		/// GetCommunicator(type) yields a cache communicator, which is rejected, so the caller gets
		/// null and the message "SiteType must be specified". An empty contentType is passed on
		/// unchanged.
		/// </summary>
		public List<DocumentClassBase> GetDocumentClassesWithoutCaching(string libraryName, string contentType)
		{
			try
			{
				CommunicatorBase comm = this.GetCommunicator(this._type);
				if (comm is CacheCommunicatorBase)
				{
					throw new InvalidOperationException("SiteType must be specified");
				}
				
				List<DocumentClassBase> docClasses = comm.GetDocumentClassesByLibraryAndContentType(libraryName, contentType);
				this._errMessage = comm.ErrorMessage;
				return this.FilterDocClassesColumns(docClasses);
			}
			catch (Exception ex)
			{
				this._errMessage = ex.Message;
				return null;
			}
		}

		public List<DocumentClassBase> GetDocumentClassesWithoutCaching(string libraryName, string contentType,string originalUrl)
		{
			// This check sits outside the try block, so the InvalidOperationException reaches the
			// caller instead of becoming a null result.
			if (this._type != SiteType.AlvaDorGlobal)
			{
				throw new InvalidOperationException("Only valid for AlvaDorGlobal SiteType");
			}
			try
			{
				KLSchemaComm comm = (KLSchemaComm)this.GetCommunicator(this._type);

				List<DocumentClassBase> docClasses = comm.GetDocumentClassesByLibraryAndContentType(libraryName, contentType,originalUrl);
				this._errMessage = comm.ErrorMessage;
				return this.FilterDocClassesColumns(docClasses);
			}
			catch (Exception ex)
			{
				this._errMessage = ex.Message;
				return null;
			}
		}

		/// <summary>
		/// Returns null for null input. Otherwise it keeps list order, and null entries stay null.
		/// The classes themselves are modified in place, not copied.
		/// </summary>
		private List<DocumentClassBase> FilterDocClassesColumns(List<DocumentClassBase> docClasses)
		{
			DocumentClassBase dc = null;
			List<DocumentClassBase> list = null;

			if (docClasses == null)
				return null;

			list = new List<DocumentClassBase>();
			foreach (DocumentClassBase doc in docClasses)
			{
					dc = FilterDocClassColumns(doc);
					list.Add(dc);
			}
			return list;
		}
		/// <summary>
		/// Columns that are built in, named ContentType (case-insensitive), or of one of the listed
		/// data types are hidden and locked for indexing and editing, and unmasked. Other columns
		/// keep their existing flags. Running the filter twice sets the same flags, so repeated
		/// filtering is harmless.
		/// </summary>
		private DocumentClassBase FilterDocClassColumns(DocumentClassBase dc)
		{
			if (dc == null)
			{
				return null;
			}
			ArrayConverter<ColumnBase> converter = new ArrayConverter<ColumnBase>();
			List<ColumnBase> list = new List<ColumnBase>();
			bool specialCase = false;

			foreach (ColumnBase col in converter.ToGenericList(dc.Columns))
			{
				// A null data type is replaced with an empty string so the ToUpper call in the
				// switch below cannot fail.
				if (col.ColumnDataType == null)
				{
					col.ColumnDataType = string.Empty;
				}

				//List of datatypes that should be disabled always and not shown
				specialCase = col.FromBaseType || col.Name.ToUpper() == "CONTENTTYPE";

				switch (col.ColumnDataType.ToUpper())
				{
					case "WORKFLOWSTATUS":
					case "TAXONOMYFIELDTYPE":
					case "TAXONOMYFIELDTYPEMULTI":
					case "HTML":
					case "IMAGE":
					case "CALCULATED":
					case "LINK":
					case "SUMMARYLINKS":
					case "MEDIAFIELDTYPE": specialCase = true; break;
					default: break;
				}

				if (specialCase)
				{
					col.IsIndexDisabled = true;
					col.IsIndexHidden = true;
					col.IsMasked = false;
					col.IsModifyDisabled = true;
					col.IsModifyHidden = true;
				}
				list.Add(col);
			}
			dc.Columns = list.ToArray();
			return dc;
		}

		/// <summary>
		/// Builds a fresh cache communicator just for the probe; GetCommunicator() then creates
		/// another one to use.
		/// </summary>
		private bool CheckLocalCache()
		{
			CacheCommunicatorBase fileSystemComm = this.GetCachedCommunicator();
			return fileSystemComm.IsSourceAvailable(0);
		}

		/// <summary>
		/// Prefers the local cache whenever it is available. If there is none, the remote type is
		/// detected unless it was user-set, which can throw. Library templates, when set, are
		/// copied onto whichever communicator is returned.
		/// </summary>
		private CommunicatorBase GetCommunicator()
		{
			CommunicatorBase comm = null;
			if (this.CheckLocalCache())
			{
				comm = this.GetCachedCommunicator();
				if (!this._isUserSiteType)
				{
					this._type = ((CacheCommunicatorBase)comm).SchemaSource;
				}
			}
			else
			{
				if (!this._isUserSiteType)
				{
					this._type = this.GetRemoteSiteType();
				}
				comm = this.GetCommunicator(this._type);
			}
			if (this._libraryTemplates != null)
			{
				comm.LibraryTemplates = this._libraryTemplates;
			}
			return comm;
		}

		/// <summary>
		/// Unknown and any unlisted type fall back to the cache communicator, so callers that need
		/// a remote source must have a concrete _type first.
		/// </summary>
		private CommunicatorBase GetCommunicator(SiteType type)
		{
			CommunicatorBase comm = null;

			switch (type)
			{
				case SiteType.AlvaDorGlobal:
					comm = new KLSchemaComm(this._url, this._creds);
					break;
				case SiteType.SharePoint2007:
					comm = new SharePoint3Comm(this._url, this._creds);
					break;
				case SiteType.SharePoint2003:
					comm = new SharePoint2Comm(this._url, this._creds);
					break;
				case SiteType.SharePoint2007ObjectModel:
					comm = new SharePoint3OMComm(this._url, this._creds);
					break;
				case SiteType.Unknown:
				default:
					comm = this.GetCachedCommunicator();
					break;
			}
			if (this._libraryTemplates != null)
			{
				comm.LibraryTemplates = this._libraryTemplates;
			}
			return comm;
		}

		/// <summary>
		/// Under an ASP.NET request (HttpContext.Current not null) the HTTP cache is used,
		/// otherwise the file system. When the cache is available and the type is not user-set,
		/// this call also updates _type from the cache's recorded source.
		/// </summary>
		private CacheCommunicatorBase GetCachedCommunicator()
		{
			CacheCommunicatorBase fileSystemComm = null;
			if (System.Web.HttpContext.Current != null)
			{
				fileSystemComm = new HttpCacheComm(this._url, this._creds);
			}
			else
			{
				fileSystemComm = new FileSystemCacheComm(this._url, this._creds);
			}
			if (fileSystemComm.IsSourceAvailable(0) && !this._isUserSiteType)
			{
				this._type = fileSystemComm.SchemaSource;
			}
			return fileSystemComm;
		}

		/// <summary>
		/// Filters columns before writing and records the current _type as the schema's source.
		/// </summary>
		private void CacheSchema(List<DocumentClassBase> docClasses)
		{
			CacheCommunicatorBase cacheComm = this.GetCachedCommunicator();
			cacheComm.CacheSchema(this.FilterDocClassesColumns(docClasses),this._type);
		}

		/// <summary>
		/// Unknown and unlisted access types use OLE DB. Provider exceptions are caught here and
		/// turned into a null DataSet plus error text.
		/// </summary>
		private DataSet RunGenericQuery(string connString, string sqlString, DataAccessType type)
		{
			DataSet ds;

			try
			{
				switch (type)
				{
					case DataAccessType.Odbc:
						ds = this.ExecuteOdbcQuery(connString, sqlString);
						break;
					case DataAccessType.OleDb:
						ds = this.ExecuteOleDbQuery(connString, sqlString);
						break;
					case DataAccessType.SqlServer:
						ds = this.ExecuteSqlQuery(connString, sqlString);
						break;
					case DataAccessType.Oracle:
						ds = this.ExecuteOracleQuery(connString, sqlString);
						break;
					case DataAccessType.Unknown:
					default:
						ds = this.ExecuteOleDbQuery(connString, sqlString);
						break;
				}
			}
			catch (Exception ex)
			{
				this._errMessage = ex.Message;
				ds = null;
			}
			return ds;
		}

		/// <summary>
		/// The local path decrypts the stored connection string, builds the SQL while the "||"
		/// marker is still present, then trims the marker before connecting.
		/// </summary>
		private DataSet RunAutoIndexQuery(AutoIndexSet ais, string queryValue)
		{
			try
			{
				EncryptionType type = EncryptionType.Unknown;
				string connString = Encryption.DecryptKey(ais.KeyColumn.Source.ConnectionString, out type);
				string sqlString = GenerateAutoIndexSql(ais, queryValue, connString);
				//Remove garbage chars from end
				connString = FixConnectionString(connString);

				return RunGenericQuery(connString, sqlString, ais.KeyColumn.Source.SourceType);
			}
			catch (Exception ex)
			{
				this._errMessage = ex.Message;
				return null;
			}
		}

		private DataSet RunValidationQuery(ValidationBase val)
		{
			try
			{
				EncryptionType type = EncryptionType.Unknown;
				string connString = Encryption.DecryptKey(val.Source.ConnectionString, out type);
				string sqlString = GenerateValidationSql(val, connString);
				//Remove garbage chars from end
				connString = FixConnectionString(connString);

				return RunGenericQuery(connString, sqlString, val.Source.SourceType);
			}
			catch (Exception ex)
			{
				this._errMessage = ex.Message;
				return null;
			}
		}
		private DataSet RunValidationQuery(ValidationBase val, string value)
		{
			try
			{
				EncryptionType type = EncryptionType.Unknown;
				string connString = Encryption.DecryptKey(val.Source.ConnectionString, out type);
				string sqlString = GenerateWhereSql(val, value, connString);
				//Remove garbage chars from end
				connString = FixConnectionString(connString);

				return RunGenericQuery(connString, sqlString, val.Source.SourceType);
			}
			catch (Exception ex)
			{
				this._errMessage = ex.Message;
				return null;
			}
		}

		/// <summary>
		/// For column Code, table dbo.Items and brackets on, the result is "SELECT DISTINCT [Code]
		/// FROM dbo.[Items] ORDER BY [Code] ASC", with ";" added when the source asks for it.
		/// </summary>
		private string GenerateValidationSql(ValidationBase val, string connString)
		{
			StringBuilder sb = new StringBuilder();
			bool useBrackets = !connString.EndsWith("||");

			sb.Append("SELECT DISTINCT ");
			if (useBrackets)
				sb.Append("[");
			sb.Append(val.ColumnName);
			if (useBrackets)
				sb.Append("]");
			sb.Append(" FROM ");
			sb.Append(this.BuildTableName(useBrackets, val.TableName));
			sb.Append(" ORDER BY ");
			if (useBrackets)
				sb.Append("[");
			sb.Append(val.ColumnName);
			if (useBrackets)
				sb.Append("]");
			sb.Append(" ASC");
			if (val.Source.AppendSemicolon)
				sb.Append(";");

			return sb.ToString();
		}
		/// <summary>
		/// Non-numeric types are quoted with single quotes doubled. For "O'Neil" the clause is
		/// [Name]='O''Neil'. Numeric values are left unquoted, and a value that does not parse
		/// becomes NULL.
		/// </summary>
		private string GenerateWhereSql(ValidationBase val, string value, string connString)
		{
			StringBuilder sb = new StringBuilder();
			bool useBrackets = !connString.EndsWith("||");

			sb.Append("SELECT DISTINCT ");
			if (useBrackets)
				sb.Append("[");
			sb.Append(val.ColumnName);
			if (useBrackets)
				sb.Append("]");
			sb.Append(" FROM ");
			sb.Append(this.BuildTableName(useBrackets, val.TableName));
			sb.Append(" WHERE ");
			if (useBrackets)
				sb.Append("[");
			sb.Append(val.ColumnName);
			if (useBrackets)
				sb.Append("]");
			sb.Append("=");
			if (val.DataType != DBDataType.Numeric)
				sb.Append("'");
			if (val.DataType != DBDataType.Numeric)
				sb.Append(FixSql(value));
			else
				sb.Append(FixNumericSql(value));
			if (val.DataType != DBDataType.Numeric)
				sb.Append("'");
			if (val.Source.AppendSemicolon)
				sb.Append(";");

			return sb.ToString();
		}

		/// <summary>
		/// The value may hold several keys separated by ";#"; each becomes an equality test joined
		/// by OR. Columns A and B with value "1;#2" on a numeric key K give "SELECT [A], [B] FROM
		/// [T] WHERE [K]=1 OR [K]=2".
		/// </summary>
		private string GenerateAutoIndexSql(AutoIndexSet ais, string value, string connString)
		{
			StringBuilder sb = new StringBuilder();
			bool useBrackets = !connString.EndsWith("||");
			string[] values = value.Split(new string[] { ";#" }, StringSplitOptions.None);

			sb.Append("SELECT ");
			foreach (AutoIndexColumn aic in ais.AutoColumns)
			{
				if (useBrackets)
					sb.Append("[");
				sb.Append(aic.DatabaseColumnName);
				if (useBrackets)
					sb.Append("]");
				sb.Append(", ");
			}
			//Removed the last comma and space
			sb.Remove(sb.Length - 2, 1);

			sb.Append("FROM ");
			sb.Append(this.BuildTableName(useBrackets, ais.KeyColumn.DatabaseTableName));
			sb.Append(" WHERE ");
			for (int i = 0; i < values.Length; i++)
			{
				// Only DateTime and Unknown key types are quoted. Every other type, text included,
				// goes through numeric parsing.
				bool quoted = ais.KeyColumn.DataType == DBDataType.DateTime || ais.KeyColumn.DataType == DBDataType.Unknown;
				if (useBrackets)
					sb.Append("[");
				sb.Append(ais.KeyColumn.DatabaseColumnName);
				if (useBrackets)
					sb.Append("]");
				sb.Append("=");
				if (quoted)
					sb.Append("'");
				if (quoted)
					sb.Append(this.FixSql(values[i]));
				else
					sb.Append(this.FixNumericSql(values[i]));
				if (quoted)
					sb.Append("'");
				if (i < values.Length - 1)
					sb.Append(" OR ");
			}
			if (ais.KeyColumn.Source.AppendSemicolon)
				sb.Append(";");

			return sb.ToString();
		}

		/// <summary>
		/// A name with exactly one dot has only its second part bracketed: "dbo.Orders" becomes
		/// "dbo.[Orders]", and "Orders" becomes "[Orders]". A name with two dots is bracketed
		/// whole, so "a.b.c" becomes "[a.b.c]".
		/// </summary>
		private string BuildTableName(bool useBrackets, string tableName)
		{
			if (useBrackets)
			{
				string retVal = string.Empty;
				string[] list = tableName.Split(char.Parse("."));
				if (list.Length == 2)
				{
					retVal = list[0] + ".[" + list[1] + "]";
				}
				else
				{
					retVal = "[" + tableName + "]";
				}
				return retVal;
			}
			else
			{
				return tableName;
			}
		}

		private string FixSql(string value)
		{
			return value.Replace("'", "''");
		}

		/// <summary>
		/// Accepts any value that parses as an invariant-culture double. NumberStyles.Float allows
		/// surrounding whitespace, which is trimmed from the output. For example, " 12.5 " gives
		/// "12.5", while "abc" or null gives the SQL literal NULL.
		/// </summary>
		private string FixNumericSql(string value)
		{
			double number;
			if (value != null && double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out number))
				return value.Trim();
			return "NULL";
		}

		/// <summary>
		/// Trims every trailing '|', removing the "||" marker that turns off square brackets in the
		/// generated SQL.
		/// </summary>
		private string FixConnectionString(string str)
		{
			return str.TrimEnd(new char[]{
                '|'
            });
		}

		/// <summary>
		/// Exceptions are not caught here; they pass to RunGenericQuery. The finally block disposes
		/// the adapter and closes and disposes the connection on both success and failure.
		/// </summary>
		private DataSet ExecuteOleDbQuery(string connString, string sqlString)
		{
			OleDbConnection conn = null;
			OleDbDataAdapter da = null;
			DataSet ds = null;

			try
			{
				conn = new OleDbConnection(connString);
				conn.Open();

				// DB2 and IBMDA400 providers get every square bracket stripped from the statement,
				// undoing the identifier quoting added by the generators.
				if (conn.Provider.ToUpper().Contains("DB2") || conn.Provider.ToUpper().Contains("IBMDA400"))
				{
					//Remove brackets from table name and column name
					sqlString = sqlString.Replace("[", "").Replace("]", "");
				}

				ds = new DataSet();
				da = new OleDbDataAdapter(sqlString, conn);
				da.Fill(ds);
				return ds;
			}
			finally
			{
				if (da != null)
					da.Dispose();
				da = null;
				if (conn != null)
				{
					if (conn.State == ConnectionState.Open)
						conn.Close();
					conn.Dispose();
				}
				conn = null;
			}
		}

		private DataSet ExecuteOdbcQuery(string connString, string sqlString)
		{
			OdbcConnection conn = null;
			OdbcDataAdapter da = null;
			DataSet ds = null;

			try
			{
				conn = new OdbcConnection(connString);
				conn.Open();

				// For ODBC the DB2 check uses the driver name instead of the provider name.
				if (conn.Driver.ToUpper().Contains("DB2"))
				{
					//Remove brackets from table name and column name
					sqlString = sqlString.Replace("[", "").Replace("]", "");
				}

				ds = new DataSet();
				da = new OdbcDataAdapter(sqlString, conn);
				da.Fill(ds);
				return ds;
			}
			finally
			{
				if (da != null)
					da.Dispose();
				da = null;
				if (conn != null)
				{
					if (conn.State == ConnectionState.Open)
						conn.Close();
					conn.Dispose();
				}
				conn = null;
			}
		}

		private DataSet ExecuteOracleQuery(string connString, string sqlString)
		{
			OracleConnection conn = null;
			OracleDataAdapter da = null;
			DataSet ds = null;

			try
			{
				conn = new OracleConnection(connString);
				conn.Open();
				ds = new DataSet();
				da = new OracleDataAdapter(sqlString, conn);
				da.Fill(ds);
				return ds;
			}
			finally
			{
				if (da != null)
					da.Dispose();
				da = null;
				if (conn != null)
				{
					if (conn.State == ConnectionState.Open)
						conn.Close();
					conn.Dispose();
				}
				conn = null;
			}
		}

		private DataSet ExecuteSqlQuery(string connString, string sqlString)
		{
			SqlConnection conn = null;
			SqlDataAdapter da = null;
			DataSet ds = null;

			try
			{
				conn = new SqlConnection(connString);
				conn.Open();
				ds = new DataSet();
				da = new SqlDataAdapter(sqlString, conn);
				da.Fill(ds);
				return ds;
			}
			finally
			{
				if (da != null)
					da.Dispose();
				da = null;
				if (conn != null)
				{
					if (conn.State == ConnectionState.Open)
						conn.Close();
					conn.Dispose();
				}
				conn = null;
			}
		}

		/// <summary>
		/// Same probing as GetRemoteSiteType without the global schema service, so a fallback from
		/// a global site lands on a SharePoint source.
		/// </summary>
		private SiteType GetRemoteSharePointSiteType()
		{
			SharePoint2Comm sp2 = new SharePoint2Comm(this._url, this._creds);
			SharePoint3Comm sp3 = new SharePoint3Comm(this._url, this._creds);
			bool schemaResult = false;

			schemaResult = sp3.IsSourceAvailable(10000);
			if (schemaResult)
				return SiteType.SharePoint2007;

			schemaResult = sp2.IsSourceAvailable(10000);
			if (schemaResult)
				return SiteType.SharePoint2003;

			throw new Exception("Invalid credentials supplied or no site available for \"" + this._url + "\"");
		}

		/// <summary>
		/// Overwrites _type with the detected SharePoint type before querying. Any failure,
		/// including a failed detection, returns null with the error text set. Site URLs are
		/// matched the same way as in the public overload.
		/// </summary>
		private List<DocumentClassBase> GetDefaultDocClassesForSiteLibAndContentType(string url, string libName, string contentType)
		{
			CommunicatorBase comm = null;
			List<DocumentClassBase> docs = null;
			List<DocumentClassBase> matchedDocs = new List<DocumentClassBase>();
			try
			{
				this._type = GetRemoteSharePointSiteType();
				comm = this.GetCommunicator(this._type);
				docs = comm.GetDocumentClassesByLibraryAndContentType(libName,contentType);
				this._errMessage = comm.ErrorMessage;

				//No documents found
				if (docs == null)
					return null;

				//Match the site url
				foreach (DocumentClassBase dc in docs)
				{
					string siteUrl = dc.SiteUrl.ToUpper().TrimEnd('/');
					if (siteUrl == url.ToUpper().TrimEnd('/'))
					{
						matchedDocs.Add(dc);
					}
				}

				return matchedDocs;
			}
			catch(Exception ex)
			{
				this._errMessage = ex.Message;
				return null;
			}
		}
		/// <summary>
		/// No exception handling here; detection or query failures reach the catch in
		/// GetDocumentClasses. The caller filters the result again, which is harmless because
		/// filtering is repeatable.
		/// </summary>
		private List<DocumentClassBase> GetDefaultAllDocumentClasses()
		{
			List<DocumentClassBase> docClasses = null;
			CommunicatorBase comm = null;

			this._type = GetRemoteSharePointSiteType();
			comm = this.GetCommunicator(this._type);
			docClasses = comm.GetDocumentClasses();
			this._errMessage = comm.ErrorMessage;

			return this.FilterDocClassesColumns(docClasses);
		}
	}
}
