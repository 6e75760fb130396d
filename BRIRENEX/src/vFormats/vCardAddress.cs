/*
 * Value types for vCard fields: postal address, e-mail, structured name and phone. Encode turns
 * each type's properties into the inherited Value text and Params for a given vCard version, and
 * Decode reverses that. Address and name pack their parts into one ';'-delimited StringList by
 * fixed position. E-mail and phone keep their text as it is and carry type and preference in
 * parameters. The address and phone classes leave their vCalendar overloads empty.
 */
using System;
using BRIRENEX.Common;

namespace BRIRENEX.vFormats
{
	public class vCardAddress : vTypeBase 
	{
		public string PoBox {get;set;}

	    public string Number { get; set; }

        public string Street;

        public string City { get; set; }

        public string Region { get; set; }

        public string PostCode { get; set; }

        public string Country { get; set; }

        /// <summary>
        /// Holds the label lines; Encode joins them into the LABEL parameter.
        /// </summary>
        private StringList _mailingLabel = new StringList();
        public StringList MailingLabel
        {
            get { return _mailingLabel; }
            set { _mailingLabel = value; }
        }

	    public String AddressTypeString { get; set; }

        public vAddressType AddressType { get; set; }

		/// <summary>
		/// Preferred is the Pref bit of AddressType. Setting it true ORs the bit in, setting it
		/// false masks it out, and other type bits stay as they are.
		/// </summary>
		public bool Preferred
		{
			get 
			{
				return (AddressType & vAddressType.Pref) > 0;
			}
			set 
			{
                AddressType = value ? AddressType | vAddressType.Pref :
                                             AddressType & ~vAddressType.Pref;
			}
		}

	    /// <summary>
	    /// Params is cleared first, so each Encode rebuilds the parameters from scratch. The
	    /// preferred flag and address type are then added in the version-dependent form chosen by
	    /// vUtility.
	    /// </summary>
	    public override void Encode(vCardVersion version)
	    {
	        Params.Clear();
            vUtility.AddPreferredToParams(Preferred, Params, version);
            vUtility.AddFieldTypeToParams(AddressType, Params, version);

	        if (MailingLabel.Count > 0)
	        {
	            // Lines are joined with a literal backslash-n, so lines "A" and "B" become A\nB.
	            // No LABEL value is set when MailingLabel is empty.
	            Params["LABEL"].Value = string.Join("\\n", MailingLabel);
	        }

	        // Seven parts in fixed order: PO box, number, street, city, region, post code,
	        // country; Decode reads them back by the same positions.
	        StringList value = new StringList();
            value.Delimiter = ';';
	        value.Add(PoBox);
	        value.Add(Number);
	        value.Add(Street);
	        value.Add(City);
	        value.Add(Region);
	        value.Add(PostCode);
	        value.Add(Country);
	        Value = value.CommaText;

	    }

	    public override void Decode(vCardVersion version)
	    {
	        AddressType = vUtility.StrToAddressType(Params, version);
	        // The label's lines are joined with the vCard \n line break, as Encode writes them.
	        MailingLabel.Text = Params["LABEL"].Value?.Replace("\\n", Environment.NewLine);

	        var value = new StringList();
            value.Delimiter = ';';
	        value.CommaText = Value;

	        // Parts are assigned by index and any past the seventh are ignored. When fewer than
	        // seven arrive, the remaining properties keep their earlier values rather than being
	        // cleared.
	        for (int i = 0; i < value.Count; i ++)
	        {
	            switch (i)
	            {
                    case 0:
                        PoBox = value[i];
                        break;
                    case 1:
                        Number = value[i];
                        break;
                    case 2:
                        Street = value[i];
                        break;
                    case 3:
                        City = value[i];
                        break;
                    case 4:
                        Region = value[i];
                        break;
                    case 5:
                        PostCode = value[i];
                        break;
                    case 6:
                        Country = value[i];
                        break;
	            }
	        }
	    }


	    /// <summary>
	    /// Addresses have no vCalendar form; both calendar overloads leave the object unchanged.
	    /// </summary>
	    public override void Encode(vCalenderVersion version)
	    {
	    }

	    public override void Decode(vCalenderVersion version)
	    {
	    }


	    public override vValueType ValueType
        {
            get { return vValueType.CardAddress; }
        }
	}


    public class vCardEmail : vTypeBase
    {
        public String EmailAddress { get; set; }
        public vEmailType EmailType { get; set; }
        public bool Preferred { get; set; }

        /// <summary>
        /// Version 2.1 marks the address with a bare INTERNET parameter flagged Required; later
        /// versions use TYPE=INTERNET. Params is not cleared here, unlike in the address and phone
        /// encoders.
        /// </summary>
        public override void Encode(vCardVersion version)
	    {
	        if (version == vCardVersion.v21)
	        {
	            Params["INTERNET"].Value = "";
	            Params["INTERNET"].Required = true;
	        }
	        else
	        {
	            Params["TYPE"].Value = "INTERNET";
	        }

	        vUtility.AddPreferredToParams(Preferred, Params, version);

	        Value = EmailAddress;
	    }

        public override void Decode(vCardVersion version)
	    {
	        // Reads the preference from Params and takes Value as the address.
	        Preferred = vUtility.StrToPreferred(Params, version);

	        EmailAddress = Value;
	    }

	    public override vValueType ValueType
        {
            get { return vValueType.CardEmail; }
        }
    }


    /// <summary>
    /// N value: five ';'-separated name parts, family;given;additional;prefix;suffix; Encode and
    /// Decode use the same positions.
    /// </summary>
    public class vCardName : vTypeBase
    {
        private string _firstName;

        public string FirstName
        {
            get { return _firstName; }
            set { _firstName = value; }
        }

        public string LastName { get; set; }
        public string MiddleName { get; set; }
        public string NamePrefix { get; set; }
        public string NameSuffix { get; set; }


        public override void Encode(vCardVersion version)
	    {
	        var stringList = new StringList { Delimiter = ';', };

	        stringList.Add(LastName);
	        stringList.Add(FirstName);
	        stringList.Add(MiddleName);
	        stringList.Add(NamePrefix);
	        stringList.Add(NameSuffix);

	        Value = stringList.CommaText;
	    }

	    /// <summary>
	    /// Each part is taken only if present, so a short value such as "Doe;Jane" sets LastName
	    /// and FirstName and leaves the other three untouched.
	    /// </summary>
	    public override void Decode(vCardVersion version)
	    {
	        var stringList = new StringList {Delimiter = ';'};

	        stringList.CommaText = Value;

	        if (stringList.Count > 0)
	            LastName = stringList[0];

	        if (stringList.Count > 1)
	            FirstName = stringList[1];

	        if (stringList.Count > 2)
	            MiddleName = stringList[2];

	        if (stringList.Count > 3)
	            NamePrefix = stringList[3];

	        if (stringList.Count > 4)
	            NameSuffix = stringList[4];
	    }
    }


    public class vCardPhone : vTypeBase
    {
        public String PhoneNumber { get; set; }
        public vPhoneTypes PhoneType { get; set; }

        public override void Encode(vCalenderVersion version)
        {
        }

        public override void Decode(vCalenderVersion version)
        {
        }

        /// <summary>
        /// Rebuilds Params from PhoneType alone, then stores the number as the value.
        /// </summary>
        public override void Encode(vCardVersion version)
	    {
            Params.Clear();
            vUtility.AddPhoneTypeToParams(PhoneType, Params, version);

	        Value = PhoneNumber;
	    }

	    public override void Decode(vCardVersion version)
	    {
	        PhoneType = vUtility.PhoneTypeFromParams(Params, version);
            
            PhoneNumber = Value;
	    }

	    public override vValueType ValueType
        {
            get { return vValueType.CardPhone; }
        }

        /// <summary>
        /// Preferred toggles the Pref bit inside PhoneType, so it travels with the other type flags
        /// through AddPhoneTypeToParams.
        /// </summary>
        public bool Preferred
        {
            get
            {
                return (PhoneType & vPhoneTypes.Pref) > 0;
            }
            set
            {
                PhoneType = value ? PhoneType | vPhoneTypes.Pref :
                                             PhoneType & ~vPhoneTypes.Pref;
            }
        }
    }
}
