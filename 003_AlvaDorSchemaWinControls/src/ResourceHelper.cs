/*
 * Looks up strings in the Strings resources through one shared ResourceManager. The lookup first
 * tries the Culture property, then the lookup with no culture argument, then the key reformatted
 * as an "Error Code" entry. If all of these give nothing, the key itself is returned. A missing or
 * empty value counts as failure at each step.
 */
using System;
using System.Resources;
using System.Globalization;

namespace AlvaDor.Schema.WinControls
{
    public static class ResourceHelper
    {
        static ResourceHelper()
        {
            _resourceMan = new ResourceManager("AlvaDor.Schema.WinControls.Strings", typeof(Strings).Assembly);
            // Captured once at type initialisation, so later changes to the thread's UI culture
            // are ignored unless Culture is set.
            _resourceCulture = CultureInfo.CurrentUICulture;            
        }

        private static ResourceManager _resourceMan;
        private static CultureInfo _resourceCulture;

        public static CultureInfo Culture
        {
            get { return _resourceCulture; }
            set { _resourceCulture = value; }
        }

        public static string GetString(string Key)
        {
            try
            {
                string Value = _resourceMan.GetString(Key, _resourceCulture);

                // A null or empty result is thrown so it takes the same fallback path as a lookup
                // exception.
                if (string.IsNullOrEmpty(Value))
                {
                    throw new Exception();
                }
                
                return Value;
            }
            catch
            {
                string Value = GetEnglishString(Key);

                if (string.IsNullOrEmpty(Value))
                {
                    return Key;
                }

                return Value;
            }
        }

        public static string GetEnglishString(string Key)
        {
            try
            {
                // Without a culture argument, ResourceManager resolves against the thread's
                // current UI culture, not a fixed English one.
                string Value = _resourceMan.GetString(Key);

                if (string.IsNullOrEmpty(Value))
                {
                    throw new Exception();
                }

                return Value;
            }
            catch
            {
                // The result may be null; GetString then returns the bare key.
                return _resourceMan.GetString(string.Format("Error Code: {0}", Key));
            }
        }
    }
}
