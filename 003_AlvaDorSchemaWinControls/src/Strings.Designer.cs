namespace AlvaDor.Schema.WinControls {
    
    
    /// <summary>
    /// The class of the Strings resources (Strings.resx), which ResourceHelper and
    /// LocalizedEnumConverter read through a ResourceManager.
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class Strings {
        
        internal Strings() {
        }
    }
}
