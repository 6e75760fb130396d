/*
 * Data contracts for a contact entry's fields in the JSON form of the contacts feed, where members
 * use "gd$" names and "$t" holds text. Composite parts such as names, organization and postal
 * address hold PropertyValue objects created on first read, so a caller can write
 * name.GivenName.Value without building the chain. Phone, PostalAddress, Relation and Website keep
 * the raw "rel" string, strip its schema prefix when read, and derive a typed Type from it unless
 * a custom "label" is present, which forces Custom. PropertyValue converts line endings between LF
 * in storage and CRLF for callers, and PropertyDate converts the "when" string to a DateTime.
 */
using System;
using System.Net.Mime;
using System.Runtime.Serialization;
using BRIRENEX.Common;

namespace BRIRENEX.Cloud.GoogleContacts
{
	/// <summary>
    /// Operation Link info
    /// </summary>
    [Serializable]
    [DataContract]
    public class Link
    {
        /// <summary>
        /// link type: self/edit/photo(only query,edit/create/update is NULL)
        /// </summary>
        [DataMember(Name="rel")]
        public string Type { get; set; }

        /// <summary>
        /// Operation URL
        /// </summary>
        [DataMember(Name = "href")]
        public string ID { get; set; } 
    }

	/// <summary>
    /// Full name
    /// </summary>
    [Serializable]
    [DataContract]
    public class Name
    {
        /// <summary>
        /// Backing fields stay null until the matching property is read or set; each getter below
        /// replaces null with a new PropertyValue and keeps it.
        /// </summary>
        private PropertyValue _fullName;
        private PropertyValue _givenName;
        private PropertyValue _middleName;
        private PropertyValue _familyName;
        private PropertyValue _namePrefix;
        private PropertyValue _nameSuffix;

        /// <summary>
        /// Full Name
        /// </summary>
        [DataMember(Name = "gd$fullName")]
        public PropertyValue FullName
        {
            get
            {
                // Reading FullName on a fresh Name returns an empty PropertyValue whose Value
                // reads as an empty string; the serializer reads through this getter too, so it
                // also sees that object.
                _fullName = _fullName ?? new PropertyValue();
                return _fullName;
            }
            set
            {
                _fullName = value;
            }
        }
        /// <summary>
        /// Given Name(First name)
        /// </summary>
        [DataMember(Name = "gd$givenName")]
        public PropertyValue GivenName
        {
            get
            {
                _givenName = _givenName ?? new PropertyValue();
                return _givenName;
            }
            set
            {
                _givenName = value;
            }
        }
        /// <summary>
        /// Middle Name
        /// </summary>
        [DataMember(Name = "gd$middleName")]
        public PropertyValue MiddleName
        {
            get
            {
                _middleName = _middleName ?? new PropertyValue();
                return _middleName;
            }
            set
            {
                _middleName = value;
            }
        }
        /// <summary>
        /// Family Name(Last Name)
        /// </summary>
        [DataMember(Name = "gd$familyName")]
        public PropertyValue FamilyName
        {
            get
            {
                _familyName = _familyName ?? new PropertyValue();
                return _familyName;
            }
            set
            {
                _familyName = value;
            }
        }

        /// <summary>
        /// Name Prefix
        /// </summary>
        [DataMember(Name = "gd$namePrefix")]
        public PropertyValue NamePrefix
        {
            get
            {
                _namePrefix = _namePrefix ?? new PropertyValue();
                return _namePrefix;
            }
            set
            {
                _namePrefix = value;
            }
        }

        /// <summary>
        /// Name Suffix
        /// </summary>
        [DataMember(Name = "gd$nameSuffix")]
        public PropertyValue NameSuffix
        {
            get
            {
                _nameSuffix = _nameSuffix ?? new PropertyValue();
                return _nameSuffix;
            }
            set
            {
                _nameSuffix = value;
            }
        }
    }

    /// <summary>
    /// Organization name
    /// </summary>
    [Serializable]
    [DataContract]
    public class Organization
    {
        /// <summary>
        /// Null until first access; both getters use the same create-on-read pattern as Name.
        /// </summary>
        private PropertyValue _companyName;
        private PropertyValue _jobTitle;
        /// <summary>
        /// CompanyName
        /// </summary>
        [DataMember(Name = "gd$orgName")]
        public PropertyValue CompanyName
        {
            get
            {
                _companyName = _companyName ?? new PropertyValue();
                return _companyName;
            }
            set
            {
                _companyName = value;
            }
        }
        /// <summary>
        /// Job title(Position)
        /// </summary>
        [DataMember(Name = "gd$orgTitle")]
        public PropertyValue JobTitle
        {
            get
            {
                _jobTitle = _jobTitle ?? new PropertyValue();
                return _jobTitle;
            }
            set
            {
                _jobTitle = value;
            }
        }
    }

    /// <summary>
    /// Phone Number info
    /// </summary>
    [Serializable]
    [DataContract]
    public class Phone
    {
        /// <summary>
        /// Both fields are normalized from null to an empty string by their getters, so Number and
        /// TypeString never return null.
        /// </summary>
        private string _number;
        private string _type;

        /// <summary>
        /// Phone Number
        /// </summary>
        [DataMember(Name="$t")]
        public string Number 
        {
            get
            {
                _number = _number ?? string.Empty;
                return _number;
            }
            set
            {
                _number = value ;
            }
        }

        /// <summary>
        /// Serialized as "rel"; the getter removes the schema prefix, so a stored value ending in
        /// "#mobile" reads as "mobile", while the setter keeps text exactly as given. Because the
        /// serializer also reads through this getter, the "rel" written out carries the bare name.
        /// </summary>
        [DataMember(Name = "rel")]
        public string TypeString
        {
            get
            {
                _type = _type ?? string.Empty;
                // Replace removes every occurrence of the prefix; text without it comes back
                // unchanged.
                return _type.Replace("http://schemas.google.com/g/2005#", string.Empty);
            }
            set
            {
                _type = value;
            }
        }

        /// <summary>
        /// Phone type
        /// </summary>
        public GPhoneType Type
        {
            get
            {
                // A non-empty label takes precedence: Type is Custom whatever rel holds.
                if (string.IsNullOrEmpty(CustomType) == false)
                {
                    return GPhoneType.Custom;
                }
                else
                {
                    GPhoneType gp;
                    // Case-insensitive parse of the stripped name; an empty or unknown name yields
                    // the enum's zero value.
                    Enum.TryParse<GPhoneType>(TypeString, true, out gp);
                    return gp;
                }
            }
            set
            {
                // Stores the bare enum name, which passes through the prefix stripping unchanged;
                // CustomType is untouched, so Type still reads Custom while a label is set.
                _type = value.ToString();
            }
        }
        /// <summary>
        /// Free-text label; when non-empty it overrides the rel-based type.
        /// </summary>
        [DataMember(Name = "label")]
        public string CustomType { get; set; }

        /// <summary>
        /// Is the main number
        /// </summary>
        [DataMember(Name="primary")]
        public bool Primary { get; set; } 
    }

	/// <summary>
    /// Mail Address/Street Address...
    /// </summary>
    [Serializable]
    [DataContract]
    public class PostalAddress
    {
        /// <summary>
        /// Address parts follow the same create-on-read pattern, while _type and _customType are
        /// normalized to empty strings by their getters instead.
        /// </summary>
        private PropertyValue _address;
        private PropertyValue _street;
        private PropertyValue _postCode;
        private PropertyValue _city;
        private PropertyValue _country;
        private PropertyValue _region;
        private PropertyValue _neighborhood;
        private PropertyValue _pOBox;
        private string _type;
        private string _customType;

        /// <summary>
        /// Full address
        /// </summary>
        [DataMember(Name = "gd$formattedAddress")]
        public PropertyValue Address
        {
            get
            {
                _address = _address ?? new PropertyValue();
                return _address;
            }
            set
            {
                _address = value;
            }
        }
        /// <summary>
        /// Street
        /// </summary>
        [DataMember(Name = "gd$street")]
        public PropertyValue Street
        {
            get
            {
                _street = _street ?? new PropertyValue();
                return _street;
            }
            set
            {
                _street = value;
            }
        }
        /// <summary>
        /// Postcode
        /// </summary>
        [DataMember(Name = "gd$postcode")]
        public PropertyValue PostCode
        {
            get
            {
                _postCode = _postCode ?? new PropertyValue();
                return _postCode;
            }
            set
            {
                _postCode = value;
            }
        }
        /// <summary>
        /// City
        /// </summary>
        [DataMember(Name = "gd$city")]
        public PropertyValue City
        {
            get
            {
                _city = _city ?? new PropertyValue();
                return _city;
            }
            set
            {
                _city = value;
            }
        }
        /// <summary>
        /// Country
        /// </summary>
        [DataMember(Name = "gd$country")]
        public PropertyValue Country
        {
            get
            {
                _country = _country ?? new PropertyValue();
                return _country;
            }
            set
            {
                _country = value;
            }
        }
        /// <summary>
        /// Region
        /// </summary>
        [DataMember(Name = "gd$region")]
        public PropertyValue Region
        {
            get
            {
                _region = _region ?? new PropertyValue();
                return _region;
            }
            set
            {
                _region = value;
            }
        }
        /// <summary>
        /// Neighborhood
        /// </summary>
        [DataMember(Name = "gd$neighborhood")]
        public PropertyValue Neighborhood
        {
            get
            {
                _neighborhood = _neighborhood ?? new PropertyValue();
                return _neighborhood;
            }
            set
            {
                _neighborhood = value;
            }
        }
        /// <summary>
        /// PO Box
        /// </summary>
        [DataMember(Name = "gd$pobox")]
        public PropertyValue POBox
        {
            get
            {
                _pOBox = _pOBox ?? new PropertyValue();
                return _pOBox;
            }
            set
            {
                _pOBox = value;
            }
        }

        /// <summary>
        /// Type string
        /// </summary>
        [DataMember(Name ="rel")]
        public string TypeString
        {
            get
            {
                _type = _type ?? string.Empty;
                // Same prefix stripping as Phone.TypeString, so the serialized rel is the bare
                // name.
                return _type.Replace("http://schemas.google.com/g/2005#", string.Empty);
            }
            set
            {
                _type = value;
            }
        }
        /// <summary>
        /// Address type
        /// </summary>
        public GFieldType Type
        {
            get
            {
                // CustomType never returns null here, so this only tests for an empty label.
                if (string.IsNullOrEmpty(CustomType) == false)
                {
                    return GFieldType.Custom;
                }
                else
                {
                    GFieldType gp;
                    // An empty or unrecognized type string yields the GFieldType zero value.
                    Enum.TryParse<GFieldType>(TypeString, true, out gp);
                    return gp;
                }
            }
            set
            {
                // Writes the enum name as the raw rel; a non-empty CustomType still forces Custom
                // on read.
                _type = value.ToString();
            }
        }
        /// <summary>
        /// Custom field name
        /// </summary>
        [DataMember(Name = "label")]
        public string CustomType
        {
            get
            {
                // Null becomes an empty string, and since the serializer reads through this getter
                // a missing label is written as an empty label rather than null.
                _customType = _customType ?? string.Empty;
                return _customType;
            }
            set
            {
                _customType = value;
            }
        }

        /// <summary>
        /// Is the main address
        /// </summary>
        [DataMember(Name = "primary")]
        public bool Primary { get; set; } 
    }
    /// <summary>
    /// Adds the "id" member on top of GoogleContactsItemBase.
    /// </summary>
    [Serializable]
    [DataContract]
    public class ProfileBase : GoogleContactsItemBase
    {
        /// <summary>
        /// Account
        /// </summary>
        [DataMember(Name = "id")]
        public string Id { get; set; } 
    }

	/// <summary>
	/// Wraps a "when" date string, with Date converting to and from DateTime through the WLToDate
	/// and DateToWL extensions.
	/// </summary>
	[Serializable]
    [DataContract]
    public class PropertyDate
    {
        /// <summary>
        /// DateString
        /// </summary>
        [DataMember(Name="when")]
        private string _date { get; set; }
        /// <summary>
        /// Date Value
        /// </summary>
        public DateTime Date
        {
            get
            {
                // A missing value is normalized to an empty string first, so the checks below
                // never see null.
                _date = _date ?? string.Empty;
                // No date at all reads as 1 January 1753 rather than failing in the conversion.
                if (_date == string.Empty) return new DateTime(1753, 1, 1);
                else if (_date.Length < 10)
                {
                    // Strings shorter than ten characters get "1800" prepended before conversion,
                    // so a six-character value becomes ten characters long; strings of ten or more
                    // are converted as they are.
                    return (1800.ToString() + _date).WLToDate();
                }
                else return _date.WLToDate();
            }
            // Stores whatever DateToWL produces, replacing any short form that was read in.
            set { _date = value.DateToWL(); }
        }
    }

	/// <summary>
    /// Unique Key
    /// </summary>
    [Serializable]
    [DataContract]
    public class PropertyID
    {
        /// <summary>
        /// Unique Key(ID)
        /// </summary>
        [DataMember(Name = "$t")]
        public string Value { get; set; } 
    }

    /// <summary>
    /// Value and Type info
    /// </summary>
    [Serializable]
    [DataContract]
    public class PropertyValue
    {
        /// <summary>
        /// Stored with LF line breaks; the getter, which the serializer also uses, hands out CRLF.
        /// </summary>
        private string _value;

        /// <summary>
        /// Value
        /// </summary>
        [DataMember(Name = "$t")]
        public string Value 
        {
            get
            {
                _value = _value ?? string.Empty;
                // Converts each LF to CRLF on read, so stored "a\nb" reads as "a\r\nb"; null
                // storage reads as an empty string.
                return _value.Replace("\n", "\r\n");
            }
            set
            {
                // Converts CRLF to LF before storing, so "a\r\nb" is kept as "a\nb" and a lone LF
                // is kept as is. Assigning null throws, since Replace is called on it.
                _value = value.Replace("\r\n", "\n");
            }
        } 
    }

	/// <summary>
    /// Relation name and Relation Type
    /// </summary>
    [Serializable]
    [DataContract]
    public class Relation
    {
        /// <summary>
        /// Raw rel text, normalized to an empty string by the TypeString getter.
        /// </summary>
        private string _type;

        /// <summary>
        /// Value
        /// </summary>
        [DataMember(Name = "name")]
        public string Name { get; set; } 
        
        /// <summary>
        /// Relation type text
        /// </summary>
        [DataMember(Name = "rel")]
        public string TypeString
        {
            get
            {
                _type = _type ?? string.Empty;
                // Strips the schema prefix the same way the other TypeString getters do.
                return _type.Replace("http://schemas.google.com/g/2005#", string.Empty);
            }
            set
            {
                _type = value;
            }
        }

        /// <summary>
        /// Relation type
        /// </summary>
        public GRelationType Type
        {
            get
            {
                // A non-empty label forces Custom; CustomType may be null here, which
                // IsNullOrEmpty treats as no label.
                if (string.IsNullOrEmpty(CustomType) == false)
                {
                    return GRelationType.Custom;
                }
                else
                {
                    GRelationType gp;
                    // Empty or unknown names give the GRelationType zero value.
                    Enum.TryParse<GRelationType>(TypeString, true, out gp);
                    return gp;
                }
            }
            set
            {
                // Stores the bare enum name as the rel text.
                _type = value.ToString();
            }
        }
        /// <summary>
        /// Free-text label; left null when absent, unlike PostalAddress.CustomType.
        /// </summary>
        [DataMember(Name = "label")]
        public string CustomType { get; set; }
    }

	/// <summary>
    /// Website info
    /// </summary>
    [Serializable]
    [DataContract]
    public class Website
    {
        /// <summary>
        /// Raw rel text for the site type, normalized to an empty string on read.
        /// </summary>
        private string _type;
        
        /// <summary>
        /// URL
        /// </summary>
        [DataMember(Name = "href")]
        public string URL { get; set; } 
        
        /// <summary>
        /// Website type text
        /// </summary>
        [DataMember(Name = "rel")]
        public string TypeString 
        {
            get
            {
                _type = _type ?? string.Empty;
                // Same prefix stripping, so a stored rel ending in "#home" reads as "home".
                return _type.Replace("http://schemas.google.com/g/2005#", string.Empty);
            }
            set
            {
                _type = value;
            }
        }
        
        /// <summary>
        /// Website type
        /// </summary>
        public GWebsiteType Type
        {
            get
            {
                // The label wins over rel, as in Phone and Relation.
                if (string.IsNullOrEmpty(CustomType) == false)
                {
                    return GWebsiteType.Custom;
                }
                else
                {
                    GWebsiteType gp;
                    // Unrecognized rel text yields the GWebsiteType zero value.
                    Enum.TryParse<GWebsiteType>(TypeString, true, out gp);
                    return gp;
                }
            }
            set
            {
                // Writes the enum name without clearing CustomType.
                _type = value.ToString();
            }
        }
        /// <summary>
        /// Free-text label for a custom website type; when non-empty it forces Custom.
        /// </summary>
        [DataMember(Name = "label")]
        public string CustomType { get; set; }
    }
}
