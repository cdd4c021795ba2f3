namespace AlvaDor.Schema.Client.Validation {
    
    
    /// <summary>
    /// The database a validation or auto-index column reads from. The connection string is kept
    /// encrypted (see Encryption); ending it with "||" asks for SQL without [brackets].
    /// </summary>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3053")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://index-schema.example/index/2006/12")]
    public partial class DataSource {
        
        private string connectionStringField;
        
        private global::AlvaDor.Schema.Client.DataAccessType sourceTypeField;
        
        private bool appendSemicolonField;
        
        public string ConnectionString {
            get {
                return this.connectionStringField;
            }
            set {
                this.connectionStringField = value;
            }
        }
        
        public global::AlvaDor.Schema.Client.DataAccessType SourceType {
            get {
                return this.sourceTypeField;
            }
            set {
                this.sourceTypeField = value;
            }
        }
        
        public bool AppendSemicolon {
            get {
                return this.appendSemicolonField;
            }
            set {
                this.appendSemicolonField = value;
            }
        }
    }
}
