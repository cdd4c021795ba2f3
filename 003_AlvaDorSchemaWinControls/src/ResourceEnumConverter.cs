using System;
using System.ComponentModel;
using System.Globalization;
using System.Resources;

namespace AlvaDor.Schema.WinControls
{
    /// <summary>
    /// Shows each value of an enum by its text in the given resources, under the key
    /// "EnumName_ValueName" (for example "SiteType_SharePoint2007"), and reads a value back from that
    /// text. A value with no text in the resources is shown by its name.
    /// </summary>
    public class ResourceEnumConverter : EnumConverter
    {
        private readonly ResourceManager _resources;

        public ResourceEnumConverter(Type type, ResourceManager resources) : base(type)
        {
            _resources = resources;
        }

        private string GetText(object value, CultureInfo culture)
        {
            string text = _resources.GetString(EnumType.Name + "_" + value, culture);
            return string.IsNullOrEmpty(text) ? value.ToString() : text;
        }

        public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
        {
            if (destinationType == typeof(string) && value != null && value.GetType() == EnumType)
                return GetText(value, culture);
            return base.ConvertTo(context, culture, value, destinationType);
        }

        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
        {
            if (value is string)
            {
                foreach (object item in Enum.GetValues(EnumType))
                {
                    if (GetText(item, culture) == (string)value)
                        return item;
                }
            }
            return base.ConvertFrom(context, culture, value);
        }
    }
}
