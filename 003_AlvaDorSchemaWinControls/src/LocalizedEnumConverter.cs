/*
 * Hands ResourceEnumConverter the given type plus a ResourceManager over the Strings resources in
 * the Strings type's assembly.
 */
using System;
using System.Resources;

namespace AlvaDor.Schema.WinControls
{
    public class LocalizedEnumConverter : ResourceEnumConverter
    {
        public LocalizedEnumConverter(Type type) : base(type, new ResourceManager("AlvaDor.Schema.WinControls.Strings", typeof(Strings).Assembly))
        {
        }
    }
}
