/*
 * Represents one email entry of a contact. The "rel" value arrives as a schema URI, and TypeString
 * strips it to a short name. Type turns that name into a GFieldType, and any custom label takes
 * priority.
 */
namespace BRIRENEX.Cloud.GoogleContacts
{
    using System;
    using System.Runtime.Serialization;

    [Serializable]
    [DataContract()]
    public class Email
    {
        private string _type;

        [DataMember(Name = "address")]
        public string Address { get; set; }
        
        [DataMember(Name = "rel")]
        public string TypeString { 
            get {
                _type = _type ?? string.Empty;
                return _type.Replace("http://schemas.google.com/g/2005#", string.Empty);
            } 
            set {
                _type = value;
            } 
        }
        public GFieldType Type
        {
            get
            {
                // Any non-empty label makes the type Custom, whatever "rel" holds.
                if(!string.IsNullOrEmpty(CustomType))
                    return GFieldType.Custom;  
                GFieldType type;
                // Parsing ignores case; if the name matches no member, type stays
                // default(GFieldType), the enum's zero value.
                Enum.TryParse(TypeString,true,out type);
                return type;
            }
            // Stores the enum name without the schema prefix and leaves CustomType alone, so a set
            // label still makes Type read back as Custom.
            set { _type = value.ToString(); }
        }
        [DataMember(Name = "label")]
        public string CustomType { get; set; }
        [DataMember(Name = "primary")]
        public bool Primary { get; set; }
    }
}
