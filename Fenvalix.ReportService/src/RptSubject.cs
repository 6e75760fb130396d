/*
 * Converts one subject view record into a flat report model whose properties carry designer labels
 * and tooltips. The record stores its names and extra data in generic Name1–Name4 and
 * EXTRA1–EXTRA3 columns. The main constructor casts the record's type code to ESubjectType once
 * and uses it to route those columns into fields named for what they hold. Other columns are
 * copied across directly. The data service is called only to turn the creator and updater IDs into
 * names.
 */
using System;
using System.ComponentModel;

using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;

namespace Fenvalix.ReportService
{
    /// <summary>
    /// Report-side model of a subject. Every property is a plain auto-property, so report code can
    /// fill one by hand or build it from a SUBJECTVM.
    /// </summary>
    public class RptSubject
    {
        #region Field metadata (for labels, tooltips, field lists in designer)

        /// <summary>
        /// The Description and DisplayName attributes come from System.ComponentModel. Tools that
        /// read component metadata show them as tooltip and label text, so changing them changes
        /// what report designers see.
        /// </summary>
        [Description("The identifier Fenvalix uses for this subject record.")]
        [DisplayName("Subject ID")]
        public long SubjectID { get; set; }

        /// <summary>
        /// Holds the raw integer copied from SUBJECTTYPE. The constructor casts the same value to
        /// ESubjectType to decide how the generic name and extra columns are read.
        /// </summary>
        [Description("Person(1), Business(2), Real Estate/Property(4), Ship(8), or Artifact(16)")]
        [DisplayName("Subject Type ID")]
        public int SubjectTypeID { get; set; }

        [Description("Person, Business, Real Estate/Property, Ship, or Artifact")]
        [DisplayName("Subject Type")]
        public string SubjectType { get; set; }

        [Description("Person's name (full), business name, property name, ship name, or artifact name, depending on the type of subject.")]
        [DisplayName("Subject Name")]
        public string SubjectName { get; set; }

        /// <summary>
        /// Copied from Name1 for every subject type. For a Person it holds the same value as
        /// Surname.
        /// </summary>
        [Description("Surname, business name, property name, ship name, or artifact name, depending on the type of subject.")]
        [DisplayName("Name Field")]
        public string Name1 { get; set; }

        [Description("The surname of a person")]
        [DisplayName("Surname")]
        public string Surname { get; set; }

        [Description("The given names of a person")]
        [DisplayName("Given Name(s)")]
        public string GivenNames { get; set; }

        [Description("The prefix for a person's name.")]
        [DisplayName("Name Prefix")]
        public string Prefix { get; set; }

        [Description("The suffix in a person's name.")]
        [DisplayName("Name Suffix")]
        public string Suffix { get; set; }

        /// <summary>
        /// Filled from Name2 for Business and from Name4 for Ship and Artifact. The default branch
        /// sets it to an empty string, and the Building branch does not assign it.
        /// </summary>
        [Description("The current owner's name of a business, ship, or artifact owner.")]
        [DisplayName("Owner's Name")]
        public string OwnersName { get; set; }

        [Description("Street number of a building or real estate property.")]
        [DisplayName("Street No")]
        public string StreetNumber { get; set; }

        [Description("Current name of street where a building or real estate property is located.")]
        [DisplayName("Current Street")]
        public string CurrentStreet { get; set; }

        [Description("Former name of street where a building or real estate property is located.")]
        [DisplayName("Former Street")]
        public string FormerStreet { get; set; }

        [Description("A ship's country of registration.")]
        [DisplayName("Country of Registration")]
        public string CountryRegistration { get; set; }

        [Description("A ship's call sign.")]
        [DisplayName("Call Sign")]
        public string CallSign { get; set; }

        [Description("The original owner of an artifact.")]
        [DisplayName("Original Owner")]
        public string OriginalOwner { get; set; }

        [Description("The name of the artifact's maker.")]
        [DisplayName("Artifact Maker")]
        public string ArtifactMaker { get; set; }

        [Description("Another name a person was known by.")]
        [DisplayName("Alias")]
        public string Alias { get; set; }

        [Description("A common, informal name a person used.")]
        [DisplayName("Nickname")]
        public string Nickname { get; set; }

        [Description("An identifier chosen by the user for this subject.")]
        [DisplayName("Alternate ID")]
        public string AlternateID { get; set; }

        [Description("An identifier chosen by the user for this subject.")]
        [DisplayName("User Field 1")]
        public string ALTFIELD1 { get; set; }

        [Description("An identifier chosen by the user for this subject.")]
        [DisplayName("User Field 2")]
        public string ALTFIELD2 { get; set; }

        [Description("Birth Date, Date Opened, Date Built, Date of 1st Voyage, Date made - depending on subject type.")]
        [DisplayName("Vital Event 1 Date")]
        public string EVENT1DATE { get; set; }

        [Description("Location of a person's birth, business opening, or location where artifact was made (depending on subject type)")]
        [DisplayName("Vital Event 1 Location")]
        public string EVENT1LOCATION { get; set; }

        /// <summary>
        /// Copied unchanged from the view. Like the other sort dates, it stays a string, so it is
        /// not parsed here.
        /// </summary>
        [Description("Date in standardized numeric form suitable for use in sorting.")]
        [DisplayName("Vital Event 1 SortDate")]
        public string EVENT1SORTDATE { get; set; }

        [Description("Marriage date, date business closed, date building destroyed, date of ship's last voyage, date artifact made.")]
        [DisplayName("Vital Event 2 Date")]
        public string EVENT2DATE { get; set; }

        [Description("Location of a person's marriage, business closing, or location where artifact was destroyed or lost.")]
        [DisplayName("Vital Event 2 Location")]
        public string EVENT2LOCATION { get; set; }

        [Description("Date in standardized numeric form suitable for use in sorting.")]
        [DisplayName("Vital Event 2 SortDate")]
        public string EVENT2SORTDATE { get; set; }

        [Description("Date of a person's death.")]
        [DisplayName("Vital Event 3 Date")]
        public string EVENT3DATE { get; set; }

        [Description("Location of a person's death.")]
        [DisplayName("Vital Event 3 Location")]
        public string EVENT3LOCATION { get; set; }

        [Description("Date in standardized numeric form suitable for use in sorting.")]
        [DisplayName("Vital Event 3 SortDate")]
        public string EVENT3SORTDATE { get; set; }

        [Description("The country in which the real estate / building is located.")]
        [DisplayName("Country")]
        public string Country { get; set; }

        [Description("The name of the 1st level of administrative sub-division in which the property is located.")]
        [DisplayName("Admin Sub-Div 1")]
        public string Admn1Place { get; set; }

        [Description("The name of the 2nd level of administrative sub-division in which the property is located.")]
        [DisplayName("Admin Sub-Div 2")]
        public string Admn2Place { get; set; }

        [Description("The name of the 3rd level of administrative sub-division in which the property is located.")]
        [DisplayName("Admin Sub-Div 3")]
        public string Admn3Place { get; set; }

        [Description("The name of the 4th level of administrative sub-division in which the property is located.")]
        [DisplayName("Admin Sub-Div 4")]
        public string Admn4Place { get; set; }

        [Description("The name of the 5th level of administrative sub-division in which the property is located.")]
        [DisplayName("Admin Sub-Div 5")]
        public string Admn5Place { get; set; }

        [Description("The latitude of the real estate or building.")]
        [DisplayName("Place Latitude")]
        public string PlaceLatitude { get; set; }

        [Description("The longitude of the real estate or building")]
        [DisplayName("Place Longitude")]
        public string PlaceLongitude { get; set; }

        [Description("Text generated to show full location (all admin levels, Country last).")]
        [DisplayName("Place Summary")]
        public string PlaceSummary { get; set; }

        [Description("Text generated to show full location (all admin levels, Country first).")]
        [DisplayName("Place Summary (Reversed)")]
        public string PlaceSummaryRev { get; set; }

        [Description("A list of the various surnames (or surname spellings) a person is known to had.")]
        [DisplayName("Other Surnames")]
        public string OtherSurnames { get; set; }

        [Description("A list of the married names (other than their birth surname) a person had.")]
        [DisplayName("Married Names")]
        public string MarriedNames { get; set; }

        [Description("The gender of a person.")]
        [DisplayName("Sex")]
        public string Sex { get; set; }

        [Description("True is the person is believed to be still living.")]
        [DisplayName("IsLiving")]
        public bool IsLiving { get; set; }

        [Description("Person's address (person subjects only).")]
        [DisplayName("Contact Address")]
        public string ContactAddress { get; set; }

        [Description("Person's phone number (person subjects only).")]
        [DisplayName("Contact Phone No.")]
        public string ContactPhoneNo { get; set; }

        [Description("Person's email address (person subjects only).")]
        [DisplayName("Contact EMail")]
        public string ContactEmail { get; set; }

        /// <summary>
        /// Assigned only for Artifact subjects, from EXTRA2. For every other type the constructor
        /// leaves it null.
        /// </summary>
        [Description("Contact information for the owner of an artifact.")]
        [DisplayName("Owner's Contact Info")]
        public string OwnerContactInfo { get; set; }

        /// <summary>
        /// Starts as an empty string, so an object made with the parameterless constructor has ""
        /// here rather than null.
        /// </summary>
        [Description("Type of business, building, ship or artifact.")]
        [DisplayName("EntityType")]
        public string EntityType { get; set; } = string.Empty;

        [Description("Information describing a business, property/building, ship or artifact.")]
        [DisplayName("Description")]
        public string Description { get; set; }

        [Description("Information describing the transfer history of the articact.")]
        [DisplayName("Provenance")]
        public string Provenance { get; set; }

        [Description("General remarks regarding the subject.")]
        [DisplayName("Remarks")]
        public string Remarks { get; set; }

        /// <summary>
        /// Nullable, so a record without a timestamp is carried as null rather than a default date.
        /// </summary>
        [Description("The date this source record was created in Fenvalix.")]
        [DisplayName("Record Creation Date")]
        public DateTime? CreatedDate { get; set; }

        [Description("The date this source record was last updated in Fenvalix.")]
        [DisplayName("Date of Last Update")]
        public DateTime? UpdatedDate { get; set; }

        [Description("Name of the user who entered the record into Fenvalix.")]
        [DisplayName("Created By")]
        public string CreatedBy { get; set; }

        [Description("Name of the user last updating the record in Fenvalix.")]
        [DisplayName("Updated By")]
        public string UpdatedBy { get; set; }

        /// <summary>
        /// The constructor never assigns this count or the two counts below, so an object built
        /// from a SUBJECTVM has 0 in all three.
        /// </summary>
        [Description("Count of events this subject is linked to.")]
        [DisplayName("Event Count")]
        public int EventsCount { get; set; }

        [Description("Count of family groups this subject is linked to.")]
        [DisplayName("Family Group Count")]
        public int FamiliesCount { get; set; }

        [Description("Count of Information Records this subject is linked to.")]
        [DisplayName("Information Record Count")]
        public int InfoRecsCount { get; set; }

        #endregion

        /// <summary>
        /// Leaves every property at its default: null strings, zero numbers, false for IsLiving,
        /// and EntityType as "".
        /// </summary>
        public RptSubject()
        {
        }

        /// <summary>
        /// Both arguments are dereferenced without checks, so a null subject or dsvc throws. The
        /// type routing must finish before nothing else depends on it, since the fields filled
        /// later are independent of the switch.
        /// </summary>
        public RptSubject(SUBJECTVM subject, IDataService dsvc)
        {
            // Cast once and reused by every type test below. A type code that matches no case in
            // the switch falls to the default branch.
            var stype = (ESubjectType)subject.SUBJECTTYPE;

            SubjectID = subject.SUBJECTID;
            SubjectTypeID = subject.SUBJECTTYPE;
            SubjectType = ((ESubjectType)subject.SUBJECTTYPE).GetLabel();
            // All four name parts and the type go to TextUtils.BuildFullName, which produces the
            // combined display name.
            SubjectName = TextUtils.BuildFullName(subject.Name1, subject.Name2, subject.Name3, subject.Name4, stype);

            // See below for detailed explanation of named variabales.
            Name1 = subject.Name1;
            // A Person maps its names by position. For example, Name1 "Smith", Name2 "John", Name3
            // "Dr", Name4 "Jr" become Surname, GivenNames, Prefix and Suffix in that order. For
            // every other type these four fields are empty strings.
            Surname = stype == ESubjectType.Person ? subject.Name1 : String.Empty;
            GivenNames = stype == ESubjectType.Person ? subject.Name2 : String.Empty;
            Prefix = stype == ESubjectType.Person ? subject.Name3 : String.Empty;
            Suffix = stype == ESubjectType.Person ? subject.Name4 : String.Empty;
            // These type-specific fields are set to empty strings before the switch. The switch
            // then overwrites only the ones that apply, so the rest read "" instead of null.
            StreetNumber = String.Empty;
            CurrentStreet = String.Empty;
            FormerStreet = String.Empty;
            CountryRegistration = String.Empty;
            CallSign = String.Empty;
            OriginalOwner = String.Empty;
            ArtifactMaker = String.Empty;

            // NOTE: Name2 is used differently, depending on the subject type
            switch (stype)
            {
                // A Business keeps its owner in Name2. Name3 and Name4 are not read for this type.
                case ESubjectType.Business:
                    // Provide some more intuitive names for name2/name3 that depend on the subject type
                    // For business, the "owner" is in Name2
                    OwnersName = subject.Name2;
                    break;

                // For a Building, Name2, Name3 and Name4 hold the street number, current street
                // and former street.
                case ESubjectType.Building:
                    StreetNumber = subject.Name2;
                    CurrentStreet = subject.Name3;
                    FormerStreet = subject.Name4;
                    break;

                // For a Ship, Name2 is the country of registration, Name3 the call sign and Name4
                // the owner.
                case ESubjectType.Ship:
                    CountryRegistration = subject.Name2;
                    CallSign = subject.Name3;
                    OwnersName = subject.Name4;
                    break;

                // An Artifact uses the columns in this order: Name2 is the maker, Name3 the
                // original owner and Name4 the current owner.
                case ESubjectType.Artifact:
                    OwnersName = subject.Name4;
                    OriginalOwner = subject.Name3;
                    ArtifactMaker = subject.Name2;
                    break;

                // Reached for Person and for any code not listed above. Here only OwnersName is
                // cleared, because Person names were already handled before the switch.
                default:
                    OwnersName = string.Empty;
                    break;
            }

            // Use properties of generated view class to populate much of our report model:
            Alias = subject.ALIAS;
            Nickname = subject.NICKNAME;
            AlternateID = subject.ALTERNATEID;
            ALTFIELD1 = subject.ALTFIELD1;
            ALTFIELD2 = subject.ALTFIELD2;

            // The three event slots are copied as date, location and sort-date triples. What each
            // slot means for each subject type is described in the property attributes above.
            EVENT1DATE = subject.EVENT1DATE;
            EVENT1LOCATION = subject.EVENT1LOCATION;
            EVENT1SORTDATE = subject.EVENT1SORTDATE;
            EVENT2DATE = subject.EVENT2DATE;
            EVENT2LOCATION = subject.EVENT2LOCATION;
            EVENT2SORTDATE = subject.EVENT2SORTDATE;
            EVENT3DATE = subject.EVENT3DATE;
            EVENT3LOCATION = subject.EVENT3LOCATION;
            EVENT3SORTDATE = subject.EVENT3SORTDATE;
            // ADM0PLACE is the country level. ADM1PLACE through ADM5PLACE map one-to-one onto
            // Admn1Place through Admn5Place.
            Country = subject.ADM0PLACE;
            Admn1Place = subject.ADM1PLACE;
            Admn2Place = subject.ADM2PLACE;
            Admn3Place = subject.ADM3PLACE;
            Admn4Place = subject.ADM4PLACE;
            Admn5Place = subject.ADM5PLACE;

            PlaceLatitude = subject.PLACELATITUDE;
            PlaceLongitude = subject.PLACELONGITUDE;

            PlaceSummary = null;

            PlaceSummaryRev = null;

            OtherSurnames = subject.OTHERSURNAMES;
            MarriedNames = subject.MARRIEDNAMES;
            Sex = subject.SEX;
            IsLiving = subject.ISLIVING;

            // For a Person, EXTRA1, EXTRA2 and EXTRA3 are the address, phone and email. Every
            // other type gets empty strings here, even though an Artifact reads some of the same
            // columns below.
            ContactAddress = stype == ESubjectType.Person ? subject.EXTRA1 : string.Empty;
            ContactPhoneNo = stype == ESubjectType.Person ? subject.EXTRA2 : string.Empty;
            ContactEmail = stype == ESubjectType.Person ? subject.EXTRA3 : String.Empty;

            // An Artifact reads EXTRA1 as its provenance and EXTRA2 as its owner's contact
            // details. For other types these two fields stay null.
            if (stype == ESubjectType.Artifact)
            {
                OwnerContactInfo = subject.EXTRA2;
                Provenance = subject.EXTRA1;
            }

            // A Person never gets an entity type, even when ENTITYTYPE holds a value. Every other
            // type copies the column.
            EntityType = stype == ESubjectType.Person ? String.Empty : subject.ENTITYTYPE;

            Description = subject.DESCRIPTION;
            Remarks = subject.REMARKS;

            CreatedDate = subject.CREATEDDATE;
            UpdatedDate = subject.UPDATEDDATE;

            // Makes one data-service lookup for each ID and reads NAME from the result. The result
            // is not checked for null, so an ID with no matching researcher throws.
            CreatedBy = dsvc.GetResearcherByID(subject.CREATEDBYID).NAME;
            UpdatedBy = dsvc.GetResearcherByID(subject.UPDATEDBYID).NAME;
        }

    }
}
