using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using BRIRENEX.Cloud.Base;

namespace BRIRENEX.Cloud.GoogleContacts
{
    /// <summary>
    /// An object of the contacts feed that knows the object holding it.
    /// </summary>
    [Serializable]
    [DataContract]
    public abstract class GoogleContactsItemBase : ICloudComponent
    {
        object ICloudComponent.Parent { get; set; }
    }

    /// <summary>
    /// The "feed" member of a contacts response: its contact entries.
    /// </summary>
    [Serializable]
    [DataContract]
    public class Items
    {
        [DataMember(Name = "entry")]
        public List<Contact> Entries { get; set; }
    }

    /// <summary>
    /// A contact group entry.
    /// </summary>
    [Serializable]
    [DataContract]
    public class Group
    {
        [DataMember(Name = "id")]
        public PropertyValue Id { get; set; }

        [DataMember(Name = "title")]
        public PropertyValue Title { get; set; }
    }

    /// <summary>
    /// Membership of a contact in a group (the group's id in href).
    /// </summary>
    [Serializable]
    [DataContract]
    public class GroupInfo
    {
        [DataMember(Name = "href")]
        public string Href { get; set; }

        [DataMember(Name = "deleted")]
        public string Deleted { get; set; }
    }

    [Serializable]
    [DataContract]
    public class InstantMessenger
    {
        [DataMember(Name = "address")]
        public string Address { get; set; }

        [DataMember(Name = "protocol")]
        public string Protocol { get; set; }

        [DataMember(Name = "rel")]
        public string Rel { get; set; }
    }

    /// <summary>
    /// A user-defined field of a contact.
    /// </summary>
    [Serializable]
    [DataContract]
    public class KeyValuePair
    {
        [DataMember(Name = "key")]
        public string Key { get; set; }

        [DataMember(Name = "value")]
        public string Value { get; set; }
    }

    /// <summary>
    /// Email and address kinds ("rel" without the schema prefix).
    /// </summary>
    public enum GFieldType
    {
        Other,
        Home,
        Work,
        Custom
    }

    public enum GPhoneType
    {
        Other,
        Main,
        Home,
        Work,
        Mobile,
        Home_Fax,
        Work_Fax,
        Pager,
        Custom
    }

    public enum GRelationType
    {
        Assistant,
        Brother,
        Child,
        Domestic_Partner,
        Father,
        Friend,
        Manager,
        Mother,
        Parent,
        Partner,
        Referred_By,
        Relative,
        Sister,
        Spouse,
        Custom
    }

    public enum GWebsiteType
    {
        Other,
        Home_Page,
        Blog,
        Profile,
        Home,
        Work,
        Ftp,
        Custom
    }
}
