/*
 * Static attribute helpers: GetAttributeValue falls back to the default only when the attribute is
 * absent, and HexDecodeString reverses XML name escapes, turning "My_x0020_Field" into "My Field".
 */
using System.Xml;

namespace AlvaDor.Schema.Client
{
    internal sealed class XmlHelper
    {
        internal static string GetAttributeValue(XmlElement xElem, string attName, string defValue)
        {
            string retVal = defValue;
            if (xElem.HasAttribute(attName))
            {
                retVal = xElem.Attributes.GetNamedItem(attName).Value;
            }
            return retVal;
        }

        internal static string HexDecodeString(string str)
        {
            return System.Xml.XmlConvert.DecodeName(str);
        }
    
    }
}
