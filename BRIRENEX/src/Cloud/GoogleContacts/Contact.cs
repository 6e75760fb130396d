/*
 * Maps one Google Contacts JSON entry onto properties whose serialized names use the feed's "gd$"
 * and "gContact$" prefixed keys. Every property except Id fills its backing field with an empty
 * object or list the first time it is read, so callers can read or add to any field without null
 * checks. Because the serializer reads members through these getters, a serialized contact carries
 * empty objects and lists for fields that were never set, rather than leaving them out. A setter
 * may store null, and the next read replaces that null with a fresh empty value.
 */
using BRIRENEX.Cloud.GoogleContacts;
using System.Collections.Generic;

namespace BRIRENEX.Cloud.GoogleContacts
{
    using System;
    using System.Runtime.Serialization;

    [Serializable]
    [DataContract]
    public class Contact
    {
        /// <summary>
        /// Backing fields start null, including after deserialization when a key is missing, and
        /// are filled only by the matching getter.
        /// </summary>
        private PropertyValue _title;
        private Name _name;
        private PropertyValue _notes;
        private PropertyValue _nickName;
        private PropertyDate _birthDay;
        private List<Website> _website;
        private List<Email> _email;
        private List<Phone> _phone;
        private List<PostalAddress> _postalAddress;
        private List<KeyValuePair> _userDefinedField;
        private List<Relation> _relation;
        private List<InstantMessenger> _instantMessenger;
        private List<GroupInfo> _groupInfo;
        private List<Organization> _organization;
        private List<Link> _link;

        /// <summary>
        /// Id has no lazy default, so unlike the other properties it can read as null when the
        /// entry has no "id" key.
        /// </summary>
        [DataMember(Name = "id")]
        public PropertyID Id { get; set; }

        [DataMember(Name = "title")]
        public PropertyValue Title
        {
            get
            {
                // The new instance is stored back in the field, so repeated reads return the same
                // object and changes made through it stay on the contact.
                _title = _title ?? new PropertyValue();
                return _title;
            }
            set { _title = value; }
        }

        /// <summary>
        /// The structured name object is kept under "gd$name"; reading it creates an empty Name
        /// that callers can fill in place.
        /// </summary>
        [DataMember(Name = "gd$name")]
        public Name Name
        {
            get
            {
                _name = _name ?? new Name();
                return _name;
            }
            set { _name = value; }
        }

        /// <summary>
        /// The entry's "content" key is exposed as Notes.
        /// </summary>
        [DataMember(Name = "content")]
        public PropertyValue Notes
        {
            get
            {
                _notes = _notes ?? new PropertyValue();
                return _notes;
            }
            set { _notes = value; }
        }

        [DataMember(Name = "gContact$nickname")]
        public PropertyValue NickName
        {
            get
            {
                _nickName = _nickName ?? new PropertyValue();
                return _nickName;
            }
            set { _nickName = value; }
        }

        /// <summary>
        /// Reading Birthday creates an empty PropertyDate, so an unset birthday still appears as an
        /// object when serialized.
        /// </summary>
        [DataMember(Name = "gContact$birthday")]
        public PropertyDate Birthday
        {
            get
            {
                _birthDay = _birthDay ?? new PropertyDate();
                return _birthDay;
            }
            set { _birthDay = value; }
        }

        /// <summary>
        /// Collection getters return the stored list itself, so Website.Add(...) changes the
        /// contact directly; assigning null only resets until the next read.
        /// </summary>
        [DataMember(Name = "gContact$website")]
        public List<Website> Website
        {
            get
            {
                _website = _website ?? new List<Website>();
                return _website;
            }
            set { _website = value; }
        }

        [DataMember(Name = "gd$email")]
        public List<Email> Email
        {
            get
            {
                _email = _email ?? new List<Email>();
                return _email;
            }
            set { _email = value; }
        }

        [DataMember(Name = "gd$phoneNumber")]
        public List<Phone> Phone
        {
            get
            {
                _phone = _phone ?? new List<Phone>();
                return _phone;
            }
            set { _phone = value; }
        }

        /// <summary>
        /// Each element is a structured address in the feed's "gd$structuredPostalAddress" array.
        /// </summary>
        [DataMember(Name = "gd$structuredPostalAddress")]
        public List<PostalAddress> PostalAddress
        {
            get
            {
                _postalAddress = _postalAddress ?? new List<PostalAddress>();
                return _postalAddress;
            }
            set { _postalAddress = value; }
        }

        [DataMember(Name = "gContact$userDefinedField")]
        public List<KeyValuePair> UserDefinedField
        {
            get
            {
                _userDefinedField = _userDefinedField ?? new List<KeyValuePair>();
                return _userDefinedField;
            }
            set { _userDefinedField = value; }
        }

        [DataMember(Name = "gContact$relation")]
        public List<Relation> Relation
        {
            get
            {
                _relation = _relation ?? new List<Relation>();
                return _relation;
            }
            set { _relation = value; }
        }

        [DataMember(Name = "gd$im")]
        public List<InstantMessenger> InstantMessenger
        {
            get
            {
                _instantMessenger = _instantMessenger ?? new List<InstantMessenger>();
                return _instantMessenger;
            }
            set { _instantMessenger = value; }
        }

        /// <summary>
        /// Group membership entries for the contact, kept under "gContact$groupMembershipInfo".
        /// </summary>
        [DataMember(Name = "gContact$groupMembershipInfo")]
        public List<GroupInfo> GroupInfo
        {
            get
            {
                _groupInfo = _groupInfo ?? new List<GroupInfo>();
                return _groupInfo;
            }
            set { _groupInfo = value; }
        }

        [DataMember(Name = "gd$organization")]
        public List<Organization> Organization
        {
            get
            {
                _organization = _organization ?? new List<Organization>();
                return _organization;
            }
            set { _organization = value; }
        }

        /// <summary>
        /// Serialized under the key "Link", which keeps the property's capitalization rather than a
        /// prefixed feed name.
        /// </summary>
        [DataMember(Name = "Link")]
        public List<Link> Link
        {
            get
            {
                _link = _link ?? new List<Link>();
                return _link;
            }
            set { _link = value; }
        }
    }
}
