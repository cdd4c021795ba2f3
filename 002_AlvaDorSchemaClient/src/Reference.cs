namespace AlvaDor.Schema.Client {
    using System.Diagnostics;
    using System.Web.Services;
    using System.Web.Services.Protocols;
    using System;
    using System.Xml.Serialization;
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name="IndexSoap", Namespace="http://index-schema.example/index/2006/12")]
    public partial class Index : System.Web.Services.Protocols.SoapHttpClientProtocol {
        
        private System.Threading.SendOrPostCallback IsAvailableOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetDefaultViewOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetDocumentClassOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetAllDocumentClassesOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetDocumentClassesForSiteOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetDocumentClassesForLibraryOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetDocumentClassesForContentTypeOperationCompleted;
        
        private System.Threading.SendOrPostCallback RefreshDocumentClassOperationCompleted;
        
        private System.Threading.SendOrPostCallback RefreshDocumentClassesForSiteOperationCompleted;
        
        private System.Threading.SendOrPostCallback RefreshAllDocumentClassesOperationCompleted;
        
        private bool useDefaultCredentialsSetExplicitly;
        
        public Index() {
            this.Url = global::AlvaDor.Schema.Client.Properties.Settings.Default.AlvaDor_Index_Client_KLSchema_Index;
            if ((this.IsLocalFileSystemWebService(this.Url) == true)) {
                this.UseDefaultCredentials = true;
                this.useDefaultCredentialsSetExplicitly = false;
            }
            else {
                this.useDefaultCredentialsSetExplicitly = true;
            }
        }
        
        public new string Url {
            get {
                return base.Url;
            }
            set {
                if (((this.IsLocalFileSystemWebService(base.Url) == true) 
                            && (this.useDefaultCredentialsSetExplicitly == false) 
                            && (this.IsLocalFileSystemWebService(value) == false))) {
                    base.UseDefaultCredentials = false;
                }
                base.Url = value;
            }
        }
        
        public new bool UseDefaultCredentials {
            get {
                return base.UseDefaultCredentials;
            }
            set {
                base.UseDefaultCredentials = value;
                this.useDefaultCredentialsSetExplicitly = true;
            }
        }
        
        public event IsAvailableCompletedEventHandler IsAvailableCompleted;
        
        public event GetDefaultViewCompletedEventHandler GetDefaultViewCompleted;
        
        public event GetDocumentClassCompletedEventHandler GetDocumentClassCompleted;
        
        public event GetAllDocumentClassesCompletedEventHandler GetAllDocumentClassesCompleted;
        
        public event GetDocumentClassesForSiteCompletedEventHandler GetDocumentClassesForSiteCompleted;
        
        public event GetDocumentClassesForLibraryCompletedEventHandler GetDocumentClassesForLibraryCompleted;
        
        public event GetDocumentClassesForContentTypeCompletedEventHandler GetDocumentClassesForContentTypeCompleted;
        
        public event RefreshDocumentClassCompletedEventHandler RefreshDocumentClassCompleted;
        
        public event RefreshDocumentClassesForSiteCompletedEventHandler RefreshDocumentClassesForSiteCompleted;
        
        public event RefreshAllDocumentClassesCompletedEventHandler RefreshAllDocumentClassesCompleted;
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://index-schema.example/index/2006/12/IsAvailable", RequestNamespace="http://index-schema.example/index/2006/12", ResponseNamespace="http://index-schema.example/index/2006/12", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public bool IsAvailable() {
            object[] results = this.Invoke("IsAvailable", new object[0]);
            return ((bool)(results[0]));
        }
        
        public void IsAvailableAsync() {
            this.IsAvailableAsync(null);
        }
        
        public void IsAvailableAsync(object userState) {
            if ((this.IsAvailableOperationCompleted == null)) {
                this.IsAvailableOperationCompleted = new System.Threading.SendOrPostCallback(this.OnIsAvailableOperationCompleted);
            }
            this.InvokeAsync("IsAvailable", new object[0], this.IsAvailableOperationCompleted, userState);
        }
        
        private void OnIsAvailableOperationCompleted(object arg) {
            if ((this.IsAvailableCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.IsAvailableCompleted(this, new IsAvailableCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://index-schema.example/index/2006/12/GetDefaultView", RequestNamespace="http://index-schema.example/index/2006/12", ResponseNamespace="http://index-schema.example/index/2006/12", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public int GetDefaultView(string contentType, string libName, string site) {
            object[] results = this.Invoke("GetDefaultView", new object[] {
                        contentType,
                        libName,
                        site});
            return ((int)(results[0]));
        }
        
        public void GetDefaultViewAsync(string contentType, string libName, string site) {
            this.GetDefaultViewAsync(contentType, libName, site, null);
        }
        
        public void GetDefaultViewAsync(string contentType, string libName, string site, object userState) {
            if ((this.GetDefaultViewOperationCompleted == null)) {
                this.GetDefaultViewOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetDefaultViewOperationCompleted);
            }
            this.InvokeAsync("GetDefaultView", new object[] {
                        contentType,
                        libName,
                        site}, this.GetDefaultViewOperationCompleted, userState);
        }
        
        private void OnGetDefaultViewOperationCompleted(object arg) {
            if ((this.GetDefaultViewCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetDefaultViewCompleted(this, new GetDefaultViewCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://index-schema.example/index/2006/12/GetDocumentClass", RequestNamespace="http://index-schema.example/index/2006/12", ResponseNamespace="http://index-schema.example/index/2006/12", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public DocumentClassBase GetDocumentClass(string documentClassName) {
            object[] results = this.Invoke("GetDocumentClass", new object[] {
                        documentClassName});
            return ((DocumentClassBase)(results[0]));
        }
        
        public void GetDocumentClassAsync(string documentClassName) {
            this.GetDocumentClassAsync(documentClassName, null);
        }
        
        public void GetDocumentClassAsync(string documentClassName, object userState) {
            if ((this.GetDocumentClassOperationCompleted == null)) {
                this.GetDocumentClassOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetDocumentClassOperationCompleted);
            }
            this.InvokeAsync("GetDocumentClass", new object[] {
                        documentClassName}, this.GetDocumentClassOperationCompleted, userState);
        }
        
        private void OnGetDocumentClassOperationCompleted(object arg) {
            if ((this.GetDocumentClassCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetDocumentClassCompleted(this, new GetDocumentClassCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://index-schema.example/index/2006/12/GetAllDocumentClasses", RequestNamespace="http://index-schema.example/index/2006/12", ResponseNamespace="http://index-schema.example/index/2006/12", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public DocumentClassBase[] GetAllDocumentClasses() {
            object[] results = this.Invoke("GetAllDocumentClasses", new object[0]);
            return ((DocumentClassBase[])(results[0]));
        }
        
        public void GetAllDocumentClassesAsync() {
            this.GetAllDocumentClassesAsync(null);
        }
        
        public void GetAllDocumentClassesAsync(object userState) {
            if ((this.GetAllDocumentClassesOperationCompleted == null)) {
                this.GetAllDocumentClassesOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetAllDocumentClassesOperationCompleted);
            }
            this.InvokeAsync("GetAllDocumentClasses", new object[0], this.GetAllDocumentClassesOperationCompleted, userState);
        }
        
        private void OnGetAllDocumentClassesOperationCompleted(object arg) {
            if ((this.GetAllDocumentClassesCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetAllDocumentClassesCompleted(this, new GetAllDocumentClassesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://index-schema.example/index/2006/12/GetDocumentClassesForSite", RequestNamespace="http://index-schema.example/index/2006/12", ResponseNamespace="http://index-schema.example/index/2006/12", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public DocumentClassBase[] GetDocumentClassesForSite(string site) {
            object[] results = this.Invoke("GetDocumentClassesForSite", new object[] {
                        site});
            return ((DocumentClassBase[])(results[0]));
        }
        
        public void GetDocumentClassesForSiteAsync(string site) {
            this.GetDocumentClassesForSiteAsync(site, null);
        }
        
        public void GetDocumentClassesForSiteAsync(string site, object userState) {
            if ((this.GetDocumentClassesForSiteOperationCompleted == null)) {
                this.GetDocumentClassesForSiteOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetDocumentClassesForSiteOperationCompleted);
            }
            this.InvokeAsync("GetDocumentClassesForSite", new object[] {
                        site}, this.GetDocumentClassesForSiteOperationCompleted, userState);
        }
        
        private void OnGetDocumentClassesForSiteOperationCompleted(object arg) {
            if ((this.GetDocumentClassesForSiteCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetDocumentClassesForSiteCompleted(this, new GetDocumentClassesForSiteCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://index-schema.example/index/2006/12/GetDocumentClassesForLibrary", RequestNamespace="http://index-schema.example/index/2006/12", ResponseNamespace="http://index-schema.example/index/2006/12", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public DocumentClassBase[] GetDocumentClassesForLibrary(string libName, string site) {
            object[] results = this.Invoke("GetDocumentClassesForLibrary", new object[] {
                        libName,
                        site});
            return ((DocumentClassBase[])(results[0]));
        }
        
        public void GetDocumentClassesForLibraryAsync(string libName, string site) {
            this.GetDocumentClassesForLibraryAsync(libName, site, null);
        }
        
        public void GetDocumentClassesForLibraryAsync(string libName, string site, object userState) {
            if ((this.GetDocumentClassesForLibraryOperationCompleted == null)) {
                this.GetDocumentClassesForLibraryOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetDocumentClassesForLibraryOperationCompleted);
            }
            this.InvokeAsync("GetDocumentClassesForLibrary", new object[] {
                        libName,
                        site}, this.GetDocumentClassesForLibraryOperationCompleted, userState);
        }
        
        private void OnGetDocumentClassesForLibraryOperationCompleted(object arg) {
            if ((this.GetDocumentClassesForLibraryCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetDocumentClassesForLibraryCompleted(this, new GetDocumentClassesForLibraryCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://index-schema.example/index/2006/12/GetDocumentClassesForContentType", RequestNamespace="http://index-schema.example/index/2006/12", ResponseNamespace="http://index-schema.example/index/2006/12", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public DocumentClassBase[] GetDocumentClassesForContentType(string contentType, string libName, string site) {
            object[] results = this.Invoke("GetDocumentClassesForContentType", new object[] {
                        contentType,
                        libName,
                        site});
            return ((DocumentClassBase[])(results[0]));
        }
        
        public void GetDocumentClassesForContentTypeAsync(string contentType, string libName, string site) {
            this.GetDocumentClassesForContentTypeAsync(contentType, libName, site, null);
        }
        
        public void GetDocumentClassesForContentTypeAsync(string contentType, string libName, string site, object userState) {
            if ((this.GetDocumentClassesForContentTypeOperationCompleted == null)) {
                this.GetDocumentClassesForContentTypeOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetDocumentClassesForContentTypeOperationCompleted);
            }
            this.InvokeAsync("GetDocumentClassesForContentType", new object[] {
                        contentType,
                        libName,
                        site}, this.GetDocumentClassesForContentTypeOperationCompleted, userState);
        }
        
        private void OnGetDocumentClassesForContentTypeOperationCompleted(object arg) {
            if ((this.GetDocumentClassesForContentTypeCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetDocumentClassesForContentTypeCompleted(this, new GetDocumentClassesForContentTypeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://index-schema.example/index/2006/12/RefreshDocumentClass", RequestNamespace="http://index-schema.example/index/2006/12", ResponseNamespace="http://index-schema.example/index/2006/12", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public DocumentClassBase RefreshDocumentClass(string documentClassName, System.DateTime lastUpate, string schemaVersion) {
            object[] results = this.Invoke("RefreshDocumentClass", new object[] {
                        documentClassName,
                        lastUpate,
                        schemaVersion});
            return ((DocumentClassBase)(results[0]));
        }
        
        public void RefreshDocumentClassAsync(string documentClassName, System.DateTime lastUpate, string schemaVersion) {
            this.RefreshDocumentClassAsync(documentClassName, lastUpate, schemaVersion, null);
        }
        
        public void RefreshDocumentClassAsync(string documentClassName, System.DateTime lastUpate, string schemaVersion, object userState) {
            if ((this.RefreshDocumentClassOperationCompleted == null)) {
                this.RefreshDocumentClassOperationCompleted = new System.Threading.SendOrPostCallback(this.OnRefreshDocumentClassOperationCompleted);
            }
            this.InvokeAsync("RefreshDocumentClass", new object[] {
                        documentClassName,
                        lastUpate,
                        schemaVersion}, this.RefreshDocumentClassOperationCompleted, userState);
        }
        
        private void OnRefreshDocumentClassOperationCompleted(object arg) {
            if ((this.RefreshDocumentClassCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.RefreshDocumentClassCompleted(this, new RefreshDocumentClassCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://index-schema.example/index/2006/12/RefreshDocumentClassesForSite", RequestNamespace="http://index-schema.example/index/2006/12", ResponseNamespace="http://index-schema.example/index/2006/12", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public DocumentClassBase[] RefreshDocumentClassesForSite(string site, System.DateTime lastUpdate, int[] docClassIds, string[] schemaVersions) {
            object[] results = this.Invoke("RefreshDocumentClassesForSite", new object[] {
                        site,
                        lastUpdate,
                        docClassIds,
                        schemaVersions});
            return ((DocumentClassBase[])(results[0]));
        }
        
        public void RefreshDocumentClassesForSiteAsync(string site, System.DateTime lastUpdate, int[] docClassIds, string[] schemaVersions) {
            this.RefreshDocumentClassesForSiteAsync(site, lastUpdate, docClassIds, schemaVersions, null);
        }
        
        public void RefreshDocumentClassesForSiteAsync(string site, System.DateTime lastUpdate, int[] docClassIds, string[] schemaVersions, object userState) {
            if ((this.RefreshDocumentClassesForSiteOperationCompleted == null)) {
                this.RefreshDocumentClassesForSiteOperationCompleted = new System.Threading.SendOrPostCallback(this.OnRefreshDocumentClassesForSiteOperationCompleted);
            }
            this.InvokeAsync("RefreshDocumentClassesForSite", new object[] {
                        site,
                        lastUpdate,
                        docClassIds,
                        schemaVersions}, this.RefreshDocumentClassesForSiteOperationCompleted, userState);
        }
        
        private void OnRefreshDocumentClassesForSiteOperationCompleted(object arg) {
            if ((this.RefreshDocumentClassesForSiteCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.RefreshDocumentClassesForSiteCompleted(this, new RefreshDocumentClassesForSiteCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://index-schema.example/index/2006/12/RefreshAllDocumentClasses", RequestNamespace="http://index-schema.example/index/2006/12", ResponseNamespace="http://index-schema.example/index/2006/12", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public DocumentClassBase[] RefreshAllDocumentClasses(System.DateTime lastUpdate, int[] docClassIds, string[] schemaVersions) {
            object[] results = this.Invoke("RefreshAllDocumentClasses", new object[] {
                        lastUpdate,
                        docClassIds,
                        schemaVersions});
            return ((DocumentClassBase[])(results[0]));
        }
        
        public void RefreshAllDocumentClassesAsync(System.DateTime lastUpdate, int[] docClassIds, string[] schemaVersions) {
            this.RefreshAllDocumentClassesAsync(lastUpdate, docClassIds, schemaVersions, null);
        }
        
        public void RefreshAllDocumentClassesAsync(System.DateTime lastUpdate, int[] docClassIds, string[] schemaVersions, object userState) {
            if ((this.RefreshAllDocumentClassesOperationCompleted == null)) {
                this.RefreshAllDocumentClassesOperationCompleted = new System.Threading.SendOrPostCallback(this.OnRefreshAllDocumentClassesOperationCompleted);
            }
            this.InvokeAsync("RefreshAllDocumentClasses", new object[] {
                        lastUpdate,
                        docClassIds,
                        schemaVersions}, this.RefreshAllDocumentClassesOperationCompleted, userState);
        }
        
        private void OnRefreshAllDocumentClassesOperationCompleted(object arg) {
            if ((this.RefreshAllDocumentClassesCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.RefreshAllDocumentClassesCompleted(this, new RefreshAllDocumentClassesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        public new void CancelAsync(object userState) {
            base.CancelAsync(userState);
        }
        
        private bool IsLocalFileSystemWebService(string url) {
            if (((url == null) 
                        || (url == string.Empty))) {
                return false;
            }
            System.Uri wsUri = new System.Uri(url);
            if (((wsUri.Port >= 1024) 
                        && (string.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) == 0))) {
                return true;
            }
            return false;
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3053")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://index-schema.example/index/2006/12")]
    public partial class DocumentClassBase {
        
        private int documentClassIdField;
        
        private string documentClassNameField;
        
        private string libraryIdField;
        
        private string libraryNameField;
        
        private string folderNameField;
        
        private string displayNameField;
        
        private string descriptionField;
        
        private string siteUrlField;
        
        private System.DateTime lastUpdateField;
        
        private string mnemonicField;
        
        private int serverTemplateField;
        
        private bool useVersionsField;
        
        private bool allowFoldersField;
        
        private ColumnBase[] columnsField;
        
        private AlternateRequirement[] alternateRequirementsField;
        
        private AutoIndexSet[] autoIndexItemsField;
        
        private string contentTypeField;
        
        private string repositorySchemaVersionField;
        
        public int DocumentClassId {
            get {
                return this.documentClassIdField;
            }
            set {
                this.documentClassIdField = value;
            }
        }
        
        public string DocumentClassName {
            get {
                return this.documentClassNameField;
            }
            set {
                this.documentClassNameField = value;
            }
        }
        
        public string LibraryId {
            get {
                return this.libraryIdField;
            }
            set {
                this.libraryIdField = value;
            }
        }
        
        public string LibraryName {
            get {
                return this.libraryNameField;
            }
            set {
                this.libraryNameField = value;
            }
        }
        
        public string FolderName {
            get {
                return this.folderNameField;
            }
            set {
                this.folderNameField = value;
            }
        }
        
        public string DisplayName {
            get {
                return this.displayNameField;
            }
            set {
                this.displayNameField = value;
            }
        }
        
        public string Description {
            get {
                return this.descriptionField;
            }
            set {
                this.descriptionField = value;
            }
        }
        
        public string SiteUrl {
            get {
                return this.siteUrlField;
            }
            set {
                this.siteUrlField = value;
            }
        }
        
        public System.DateTime LastUpdate {
            get {
                return this.lastUpdateField;
            }
            set {
                this.lastUpdateField = value;
            }
        }
        
        public string Mnemonic {
            get {
                return this.mnemonicField;
            }
            set {
                this.mnemonicField = value;
            }
        }
        
        public int ServerTemplate {
            get {
                return this.serverTemplateField;
            }
            set {
                this.serverTemplateField = value;
            }
        }
        
        public bool UseVersions {
            get {
                return this.useVersionsField;
            }
            set {
                this.useVersionsField = value;
            }
        }
        
        public bool AllowFolders {
            get {
                return this.allowFoldersField;
            }
            set {
                this.allowFoldersField = value;
            }
        }
        
        public ColumnBase[] Columns {
            get {
                return this.columnsField;
            }
            set {
                this.columnsField = value;
            }
        }
        
        public AlternateRequirement[] AlternateRequirements {
            get {
                return this.alternateRequirementsField;
            }
            set {
                this.alternateRequirementsField = value;
            }
        }
        
        public AutoIndexSet[] AutoIndexItems {
            get {
                return this.autoIndexItemsField;
            }
            set {
                this.autoIndexItemsField = value;
            }
        }
        
        public string ContentType {
            get {
                return this.contentTypeField;
            }
            set {
                this.contentTypeField = value;
            }
        }
        
        public string RepositorySchemaVersion {
            get {
                return this.repositorySchemaVersionField;
            }
            set {
                this.repositorySchemaVersionField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3053")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://index-schema.example/index/2006/12")]
    public partial class ColumnBase {
        
        private int documentClassIdField;
        
        private string documentClassNameField;
        
        private string nameField;
        
        private string descriptionField;
        
        private string displayNameField;
        
        private string indexLabelField;
        
        private string defaultValueField;
        
        private string columnDataTypeField;
        
        private string displayFormatField;
        
        private int decimalPlacesField;
        
        private double minimumValueField;
        
        private double maximumValueField;
        
        private int maximumLengthField;
        
        private int numberOfLinesField;
        
        private bool fromBaseTypeField;
        
        private bool isRequiredField;
        
        private string repositoryColumnIdField;
        
        private bool isIndexDisabledField;
        
        private bool isIndexHiddenField;
        
        private bool isModifyDisabledField;
        
        private bool isModifyHiddenField;
        
        private bool isSearchDisabledField;
        
        private bool isSearchHiddenField;
        
        private bool isViewHiddenField;
        
        private bool allowFillInsField;
        
        private string[] choicesField;
        
        private string lookupListField;
        
        private string lookupColumnField;
        
        private string lookupWebIdField;
        
        private string inputMaskField;
        
        private bool isMaskedField;
        
        private ValidationBase validationField;
        
        public int DocumentClassId {
            get {
                return this.documentClassIdField;
            }
            set {
                this.documentClassIdField = value;
            }
        }
        
        public string DocumentClassName {
            get {
                return this.documentClassNameField;
            }
            set {
                this.documentClassNameField = value;
            }
        }
        
        public string Name {
            get {
                return this.nameField;
            }
            set {
                this.nameField = value;
            }
        }
        
        public string Description {
            get {
                return this.descriptionField;
            }
            set {
                this.descriptionField = value;
            }
        }
        
        public string DisplayName {
            get {
                return this.displayNameField;
            }
            set {
                this.displayNameField = value;
            }
        }
        
        public string IndexLabel {
            get {
                return this.indexLabelField;
            }
            set {
                this.indexLabelField = value;
            }
        }
        
        public string DefaultValue {
            get {
                return this.defaultValueField;
            }
            set {
                this.defaultValueField = value;
            }
        }
        
        public string ColumnDataType {
            get {
                return this.columnDataTypeField;
            }
            set {
                this.columnDataTypeField = value;
            }
        }
        
        public string DisplayFormat {
            get {
                return this.displayFormatField;
            }
            set {
                this.displayFormatField = value;
            }
        }
        
        public int DecimalPlaces {
            get {
                return this.decimalPlacesField;
            }
            set {
                this.decimalPlacesField = value;
            }
        }
        
        public double MinimumValue {
            get {
                return this.minimumValueField;
            }
            set {
                this.minimumValueField = value;
            }
        }
        
        public double MaximumValue {
            get {
                return this.maximumValueField;
            }
            set {
                this.maximumValueField = value;
            }
        }
        
        public int MaximumLength {
            get {
                return this.maximumLengthField;
            }
            set {
                this.maximumLengthField = value;
            }
        }
        
        public int NumberOfLines {
            get {
                return this.numberOfLinesField;
            }
            set {
                this.numberOfLinesField = value;
            }
        }
        
        public bool FromBaseType {
            get {
                return this.fromBaseTypeField;
            }
            set {
                this.fromBaseTypeField = value;
            }
        }
        
        public bool IsRequired {
            get {
                return this.isRequiredField;
            }
            set {
                this.isRequiredField = value;
            }
        }
        
        public string RepositoryColumnId {
            get {
                return this.repositoryColumnIdField;
            }
            set {
                this.repositoryColumnIdField = value;
            }
        }
        
        public bool IsIndexDisabled {
            get {
                return this.isIndexDisabledField;
            }
            set {
                this.isIndexDisabledField = value;
            }
        }
        
        public bool IsIndexHidden {
            get {
                return this.isIndexHiddenField;
            }
            set {
                this.isIndexHiddenField = value;
            }
        }
        
        public bool IsModifyDisabled {
            get {
                return this.isModifyDisabledField;
            }
            set {
                this.isModifyDisabledField = value;
            }
        }
        
        public bool IsModifyHidden {
            get {
                return this.isModifyHiddenField;
            }
            set {
                this.isModifyHiddenField = value;
            }
        }
        
        public bool IsSearchDisabled {
            get {
                return this.isSearchDisabledField;
            }
            set {
                this.isSearchDisabledField = value;
            }
        }
        
        public bool IsSearchHidden {
            get {
                return this.isSearchHiddenField;
            }
            set {
                this.isSearchHiddenField = value;
            }
        }
        
        public bool IsViewHidden {
            get {
                return this.isViewHiddenField;
            }
            set {
                this.isViewHiddenField = value;
            }
        }
        
        public bool AllowFillIns {
            get {
                return this.allowFillInsField;
            }
            set {
                this.allowFillInsField = value;
            }
        }
        
        public string[] Choices {
            get {
                return this.choicesField;
            }
            set {
                this.choicesField = value;
            }
        }
        
        public string LookupList {
            get {
                return this.lookupListField;
            }
            set {
                this.lookupListField = value;
            }
        }
        
        public string LookupColumn {
            get {
                return this.lookupColumnField;
            }
            set {
                this.lookupColumnField = value;
            }
        }
        
        public string LookupWebId {
            get {
                return this.lookupWebIdField;
            }
            set {
                this.lookupWebIdField = value;
            }
        }
        
        public string InputMask {
            get {
                return this.inputMaskField;
            }
            set {
                this.inputMaskField = value;
            }
        }
        
        public bool IsMasked {
            get {
                return this.isMaskedField;
            }
            set {
                this.isMaskedField = value;
            }
        }
        
        public ValidationBase Validation {
            get {
                return this.validationField;
            }
            set {
                this.validationField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3053")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://index-schema.example/index/2006/12")]
    public partial class ValidationBase {
        
        private global::AlvaDor.Schema.Client.Validation.DataSource sourceField;
        
        private string tableNameField;
        
        private string columnNameField;
        
        private DBDataType dataTypeField;
        
        public global::AlvaDor.Schema.Client.Validation.DataSource Source {
            get {
                return this.sourceField;
            }
            set {
                this.sourceField = value;
            }
        }
        
        public string TableName {
            get {
                return this.tableNameField;
            }
            set {
                this.tableNameField = value;
            }
        }
        
        public string ColumnName {
            get {
                return this.columnNameField;
            }
            set {
                this.columnNameField = value;
            }
        }
        
        public DBDataType DataType {
            get {
                return this.dataTypeField;
            }
            set {
                this.dataTypeField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3053")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://index-schema.example/index/2006/12")]
    public partial class AlternateRequirement {
        
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3053")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://index-schema.example/index/2006/12")]
    public partial class AutoIndexSet {
        
        private AutoIndexColumn keyColumnField;
        
        private AutoIndexColumn[] autoColumnsField;
        
        public AutoIndexColumn KeyColumn {
            get {
                return this.keyColumnField;
            }
            set {
                this.keyColumnField = value;
            }
        }
        
        public AutoIndexColumn[] AutoColumns {
            get {
                return this.autoColumnsField;
            }
            set {
                this.autoColumnsField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3053")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://index-schema.example/index/2006/12")]
    public partial class AutoIndexColumn {
        
        private global::AlvaDor.Schema.Client.Validation.DataSource sourceField;
        
        private string databaseTableNameField;
        
        private string databaseColumnNameField;
        
        private DBDataType dataTypeField;
        
        public global::AlvaDor.Schema.Client.Validation.DataSource Source {
            get {
                return this.sourceField;
            }
            set {
                this.sourceField = value;
            }
        }
        
        public string DatabaseTableName {
            get {
                return this.databaseTableNameField;
            }
            set {
                this.databaseTableNameField = value;
            }
        }
        
        public string DatabaseColumnName {
            get {
                return this.databaseColumnNameField;
            }
            set {
                this.databaseColumnNameField = value;
            }
        }
        
        public DBDataType DataType {
            get {
                return this.dataTypeField;
            }
            set {
                this.dataTypeField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3053")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://index-schema.example/index/2006/12")]
    public enum DBDataType {
        
        Unknown,
        
        Numeric,
        
        DateTime
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3053")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://index-schema.example/index/2006/12")]
    public enum DataAccessType {
        
        Unknown,
        
        Odbc,
        
        OleDb,
        
        SqlServer,
        
        Oracle
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")]
    public delegate void IsAvailableCompletedEventHandler(object sender, IsAvailableCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class IsAvailableCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        
        private object[] results;
        
        internal IsAvailableCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            this.results = results;
        }
        
        public bool Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((bool)(this.results[0]));
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")]
    public delegate void GetDefaultViewCompletedEventHandler(object sender, GetDefaultViewCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class GetDefaultViewCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        
        private object[] results;
        
        internal GetDefaultViewCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            this.results = results;
        }
        
        public int Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((int)(this.results[0]));
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")]
    public delegate void GetDocumentClassCompletedEventHandler(object sender, GetDocumentClassCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class GetDocumentClassCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        
        private object[] results;
        
        internal GetDocumentClassCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            this.results = results;
        }
        
        public DocumentClassBase Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((DocumentClassBase)(this.results[0]));
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")]
    public delegate void GetAllDocumentClassesCompletedEventHandler(object sender, GetAllDocumentClassesCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class GetAllDocumentClassesCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        
        private object[] results;
        
        internal GetAllDocumentClassesCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            this.results = results;
        }
        
        public DocumentClassBase[] Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((DocumentClassBase[])(this.results[0]));
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")]
    public delegate void GetDocumentClassesForSiteCompletedEventHandler(object sender, GetDocumentClassesForSiteCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class GetDocumentClassesForSiteCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        
        private object[] results;
        
        internal GetDocumentClassesForSiteCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            this.results = results;
        }
        
        public DocumentClassBase[] Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((DocumentClassBase[])(this.results[0]));
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")]
    public delegate void GetDocumentClassesForLibraryCompletedEventHandler(object sender, GetDocumentClassesForLibraryCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class GetDocumentClassesForLibraryCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        
        private object[] results;
        
        internal GetDocumentClassesForLibraryCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            this.results = results;
        }
        
        public DocumentClassBase[] Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((DocumentClassBase[])(this.results[0]));
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")]
    public delegate void GetDocumentClassesForContentTypeCompletedEventHandler(object sender, GetDocumentClassesForContentTypeCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class GetDocumentClassesForContentTypeCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        
        private object[] results;
        
        internal GetDocumentClassesForContentTypeCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            this.results = results;
        }
        
        public DocumentClassBase[] Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((DocumentClassBase[])(this.results[0]));
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")]
    public delegate void RefreshDocumentClassCompletedEventHandler(object sender, RefreshDocumentClassCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class RefreshDocumentClassCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        
        private object[] results;
        
        internal RefreshDocumentClassCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            this.results = results;
        }
        
        public DocumentClassBase Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((DocumentClassBase)(this.results[0]));
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")]
    public delegate void RefreshDocumentClassesForSiteCompletedEventHandler(object sender, RefreshDocumentClassesForSiteCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class RefreshDocumentClassesForSiteCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        
        private object[] results;
        
        internal RefreshDocumentClassesForSiteCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            this.results = results;
        }
        
        public DocumentClassBase[] Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((DocumentClassBase[])(this.results[0]));
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")]
    public delegate void RefreshAllDocumentClassesCompletedEventHandler(object sender, RefreshAllDocumentClassesCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class RefreshAllDocumentClassesCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        
        private object[] results;
        
        internal RefreshAllDocumentClassesCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            this.results = results;
        }
        
        public DocumentClassBase[] Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((DocumentClassBase[])(this.results[0]));
            }
        }
    }
}
