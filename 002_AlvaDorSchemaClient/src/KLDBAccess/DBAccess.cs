namespace AlvaDor.Schema.Client.KLDBAccess {
    using System.Web.Services;
    using System.Web.Services.Protocols;
    using System.Xml.Serialization;
    
    
    /// <summary>
    /// Proxy of the dbaccess service (_vti_bin/klindexing/dbaccess.asmx): runs a query whose connection string and SQL arrive encrypted.
    /// </summary>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name="DBAccessSoap", Namespace="http://index-schema.example/dbaccess/2006/12/")]
    public partial class DBAccess : System.Web.Services.Protocols.SoapHttpClientProtocol {
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://index-schema.example/dbaccess/2006/12/ExecuteQuery", RequestNamespace="http://index-schema.example/dbaccess/2006/12/", ResponseNamespace="http://index-schema.example/dbaccess/2006/12/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public System.Data.DataSet ExecuteQuery(string connectionString, string sql, string dataAccessType) {
            object[] results = this.Invoke("ExecuteQuery", new object[] {
                        connectionString,
                        sql,
                        dataAccessType});
            return ((System.Data.DataSet)(results[0]));
        }
    }
}
