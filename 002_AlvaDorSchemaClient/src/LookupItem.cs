/*
 * Serializable id/text pair; Id starts at -1 and Value starts empty, and ToString returns Value,
 * so an unset item prints as an empty string.
 */
using System;

namespace AlvaDor.Schema.Client
{
    [Serializable()]
    public class LookupItem
    {
        private int _id = -1;
        private string _value = string.Empty;
        
        public LookupItem()
        { }
        
        public int Id
        {
            get { return _id; }
            set { _id = value; }
        }

        public string Value
        {
            get { return _value; }
            set { _value = value; }
        }
    
        public override string ToString()
        {
            return _value;
        }
    
    }
}
