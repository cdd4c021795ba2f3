namespace AlvaDor.Schema.WinControls {
    
    
    /// <summary>
    /// The class of the Strings resources (Strings.resx), which ResourceHelper and
    /// LocalizedEnumConverter read through a ResourceManager.
    /// </summary>
    internal class Strings {
    }
}
