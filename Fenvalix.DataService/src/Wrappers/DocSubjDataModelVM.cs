/*
 * Wraps a DocSubjDataModel so that its document, template, repository, source, place, user-field,
 * audit and subject-link columns can be edited with tracking per column through ModelWrapper.
 * Every column follows the same pattern of three members. A get/set property goes through GetValue
 * and SetValue, an OriginalValue accessor asks the base for the starting value, and an IsChanged
 * flag asks whether it differs. The last two pass the name that nameof yields. No member computes
 * anything from another, and the class keeps no fields, so all state sits in the base class and
 * the wrapped model. Date-like data comes in three shapes here: strings, a Nullable<long> and
 * Nullable<DateTime> values. Each is passed through unchanged, with no conversion between them.
 */
using System;
using Fenvalix.Models;
namespace Fenvalix.DataService.Wrappers
{
    /// <summary>
    /// The name stem of each member must match across its three members and keep the same type
    /// argument, because the OriginalValue and IsChanged lookups key on that exact name.
    /// </summary>
    public class DocSubjDataModelVM : ModelWrapper<DocSubjDataModel>
    {
        /// <summary>
        /// Passes the model to ModelWrapper as given and does nothing else, because every property
        /// reads and writes through the base.
        /// </summary>
        public DocSubjDataModelVM(DocSubjDataModel model) : base(model)
        {
        }
        /// <summary>
        /// Non-nullable here, while DOCUMENTCOMMONCONTENTVM types its DOCUMENTID as
        /// Nullable&lt;long&gt;. Copying a value from that wrapper to this one needs an explicit
        /// cast or a null check, since long? does not convert to long implicitly.
        /// </summary>
        public long DOCUMENTID
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }
        public long DOCUMENTIDOriginalValue { get { return GetOriginalValue<long>(nameof(DOCUMENTID)); } }
        public bool DOCUMENTIDIsChanged { get { return GetIsChanged(nameof(DOCUMENTID)); } }
        /// <summary>
        /// Nullable, so a document with no template reads as null. No check here keeps
        /// TEMPLATETITLE in step with this code when one of them changes.
        /// </summary>
        public Nullable<long> TEMPLATECODE
        {
            get { return GetValue<Nullable<long>>(); }
            set { SetValue(value); }
        }
        public Nullable<long> TEMPLATECODEOriginalValue { get { return GetOriginalValue<Nullable<long>>(nameof(TEMPLATECODE)); } }
        public bool TEMPLATECODEIsChanged { get { return GetIsChanged(nameof(TEMPLATECODE)); } }
        public string TEMPLATETITLE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string TEMPLATETITLEOriginalValue { get { return GetOriginalValue<string>(nameof(TEMPLATETITLE)); } }
        public bool TEMPLATETITLEIsChanged { get { return GetIsChanged(nameof(TEMPLATETITLE)); } }
        /// <summary>
        /// REPOSITORYID and RepositoryName are set independently. Changing the id does not refresh
        /// the name, and each reports its own IsChanged.
        /// </summary>
        public Nullable<long> REPOSITORYID
        {
            get { return GetValue<Nullable<long>>(); }
            set { SetValue(value); }
        }
        public Nullable<long> REPOSITORYIDOriginalValue { get { return GetOriginalValue<Nullable<long>>(nameof(REPOSITORYID)); } }
        public bool REPOSITORYIDIsChanged { get { return GetIsChanged(nameof(REPOSITORYID)); } }
        /// <summary>
        /// Mixed-case names are kept exactly as written. nameof yields "RepositoryName", which is a
        /// different key from an all-caps spelling, so a rename must change all three members
        /// together.
        /// </summary>
        public string RepositoryName
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string RepositoryNameOriginalValue { get { return GetOriginalValue<string>(nameof(RepositoryName)); } }
        public bool RepositoryNameIsChanged { get { return GetIsChanged(nameof(RepositoryName)); } }
        /// <summary>
        /// Nullable like the template and repository ids. A null here says nothing about
        /// SourceTitle or SourceLabel, which are tracked separately.
        /// </summary>
        public Nullable<long> SOURCEID
        {
            get { return GetValue<Nullable<long>>(); }
            set { SetValue(value); }
        }
        public Nullable<long> SOURCEIDOriginalValue { get { return GetOriginalValue<Nullable<long>>(nameof(SOURCEID)); } }
        public bool SOURCEIDIsChanged { get { return GetIsChanged(nameof(SOURCEID)); } }
        public string SourceTitle
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string SourceTitleOriginalValue { get { return GetOriginalValue<string>(nameof(SourceTitle)); } }
        public bool SourceTitleIsChanged { get { return GetIsChanged(nameof(SourceTitle)); } }
        public string SourceLabel
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string SourceLabelOriginalValue { get { return GetOriginalValue<string>(nameof(SourceLabel)); } }
        public bool SourceLabelIsChanged { get { return GetIsChanged(nameof(SourceLabel)); } }
        public string DESCRIPTION
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string DESCRIPTIONOriginalValue { get { return GetOriginalValue<string>(nameof(DESCRIPTION)); } }
        public bool DESCRIPTIONIsChanged { get { return GetIsChanged(nameof(DESCRIPTION)); } }
        /// <summary>
        /// Unlike the other ids in this class, this one is a string, so leading zeros and non-digit
        /// characters are kept as they are and not parsed.
        /// </summary>
        public string USERFILEID
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string USERFILEIDOriginalValue { get { return GetOriginalValue<string>(nameof(USERFILEID)); } }
        public bool USERFILEIDIsChanged { get { return GetIsChanged(nameof(USERFILEID)); } }
        /// <summary>
        /// Held as text, so no numeric range or format is enforced: "1850" and " 1850" are
        /// different values to this wrapper.
        /// </summary>
        public string YEAR
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string YEAROriginalValue { get { return GetOriginalValue<string>(nameof(YEAR)); } }
        public bool YEARIsChanged { get { return GetIsChanged(nameof(YEAR)); } }
        /// <summary>
        /// A string, not a DateTime. Whatever format the caller writes is stored verbatim, and
        /// nothing here validates or normalizes it.
        /// </summary>
        public string DocumentDate
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string DocumentDateOriginalValue { get { return GetOriginalValue<string>(nameof(DocumentDate)); } }
        public bool DocumentDateIsChanged { get { return GetIsChanged(nameof(DocumentDate)); } }
        /// <summary>
        /// Also a string, so any ordering on it is text order. Values sort chronologically only if
        /// every value uses the same fixed-width format.
        /// </summary>
        public string SORTDATE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string SORTDATEOriginalValue { get { return GetOriginalValue<string>(nameof(SORTDATE)); } }
        public bool SORTDATEIsChanged { get { return GetIsChanged(nameof(SORTDATE)); } }
        public string EventType
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string EventTypeOriginalValue { get { return GetOriginalValue<string>(nameof(EventType)); } }
        public bool EventTypeIsChanged { get { return GetIsChanged(nameof(EventType)); } }
        public string Country
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string CountryOriginalValue { get { return GetOriginalValue<string>(nameof(Country)); } }
        public bool CountryIsChanged { get { return GetIsChanged(nameof(Country)); } }
        /// <summary>
        /// Five separate string levels, AdminDiv1 to AdminDiv5. No hierarchy is enforced, so a
        /// lower level can be set while a higher one is null or empty.
        /// </summary>
        public string AdminDiv1
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string AdminDiv1OriginalValue { get { return GetOriginalValue<string>(nameof(AdminDiv1)); } }
        public bool AdminDiv1IsChanged { get { return GetIsChanged(nameof(AdminDiv1)); } }
        public string AdminDiv2
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string AdminDiv2OriginalValue { get { return GetOriginalValue<string>(nameof(AdminDiv2)); } }
        public bool AdminDiv2IsChanged { get { return GetIsChanged(nameof(AdminDiv2)); } }
        public string AdminDiv3
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string AdminDiv3OriginalValue { get { return GetOriginalValue<string>(nameof(AdminDiv3)); } }
        public bool AdminDiv3IsChanged { get { return GetIsChanged(nameof(AdminDiv3)); } }
        public string AdminDiv4
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string AdminDiv4OriginalValue { get { return GetOriginalValue<string>(nameof(AdminDiv4)); } }
        public bool AdminDiv4IsChanged { get { return GetIsChanged(nameof(AdminDiv4)); } }
        public string AdminDiv5
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string AdminDiv5OriginalValue { get { return GetOriginalValue<string>(nameof(AdminDiv5)); } }
        public bool AdminDiv5IsChanged { get { return GetIsChanged(nameof(AdminDiv5)); } }
        /// <summary>
        /// Stored independently of Country and the AdminDiv fields. Editing those parts does not
        /// rebuild this summary.
        /// </summary>
        public string PLACESUMMARY
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string PLACESUMMARYOriginalValue { get { return GetOriginalValue<string>(nameof(PLACESUMMARY)); } }
        public bool PLACESUMMARYIsChanged { get { return GetIsChanged(nameof(PLACESUMMARY)); } }
        /// <summary>
        /// Coordinates are strings with no parsing here, so any text is accepted. Converting to a
        /// number and checking the range is left to whoever reads the value.
        /// </summary>
        public string PLACELATITUDE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string PLACELATITUDEOriginalValue { get { return GetOriginalValue<string>(nameof(PLACELATITUDE)); } }
        public bool PLACELATITUDEIsChanged { get { return GetIsChanged(nameof(PLACELATITUDE)); } }
        public string PLACELONGITUDE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string PLACELONGITUDEOriginalValue { get { return GetOriginalValue<string>(nameof(PLACELONGITUDE)); } }
        public bool PLACELONGITUDEIsChanged { get { return GetIsChanged(nameof(PLACELONGITUDE)); } }
        /// <summary>
        /// The two user fields are free strings, each tracked under its own name, and have no link
        /// to USERFILEID.
        /// </summary>
        public string USERFIELD1
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string USERFIELD1OriginalValue { get { return GetOriginalValue<string>(nameof(USERFIELD1)); } }
        public bool USERFIELD1IsChanged { get { return GetIsChanged(nameof(USERFIELD1)); } }
        public string USERFIELD2
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string USERFIELD2OriginalValue { get { return GetOriginalValue<string>(nameof(USERFIELD2)); } }
        public bool USERFIELD2IsChanged { get { return GetIsChanged(nameof(USERFIELD2)); } }
        /// <summary>
        /// Held as Nullable&lt;long&gt;, not as a DateTime, so it cannot be compared directly with
        /// DTC or DTU without a conversion that this class does not provide.
        /// </summary>
        public Nullable<long> ACCESSDATE
        {
            get { return GetValue<Nullable<long>>(); }
            set { SetValue(value); }
        }
        public Nullable<long> ACCESSDATEOriginalValue { get { return GetOriginalValue<Nullable<long>>(nameof(ACCESSDATE)); } }
        public bool ACCESSDATEIsChanged { get { return GetIsChanged(nameof(ACCESSDATE)); } }
        /// <summary>
        /// The audit columns CreatedBy, CREATEDDATE, UpdatedBy and UPDATEDDATE are ordinary
        /// settable strings. Nothing here fills them automatically or stops them being overwritten.
        /// </summary>
        public string CreatedBy
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string CreatedByOriginalValue { get { return GetOriginalValue<string>(nameof(CreatedBy)); } }
        public bool CreatedByIsChanged { get { return GetIsChanged(nameof(CreatedBy)); } }
        public string CREATEDDATE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string CREATEDDATEOriginalValue { get { return GetOriginalValue<string>(nameof(CREATEDDATE)); } }
        public bool CREATEDDATEIsChanged { get { return GetIsChanged(nameof(CREATEDDATE)); } }
        public string UpdatedBy
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string UpdatedByOriginalValue { get { return GetOriginalValue<string>(nameof(UpdatedBy)); } }
        public bool UpdatedByIsChanged { get { return GetIsChanged(nameof(UpdatedBy)); } }
        public string UPDATEDDATE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string UPDATEDDATEOriginalValue { get { return GetOriginalValue<string>(nameof(UPDATEDDATE)); } }
        public bool UPDATEDDATEIsChanged { get { return GetIsChanged(nameof(UPDATEDDATE)); } }
        /// <summary>
        /// Nullable&lt;DateTime&gt;, passed through as given. This wrapper does not convert its
        /// DateTimeKind or time zone, so values of mixed kinds can sit side by side.
        /// </summary>
        public Nullable<DateTime> DTC
        {
            get { return GetValue<Nullable<DateTime>>(); }
            set { SetValue(value); }
        }
        public Nullable<DateTime> DTCOriginalValue { get { return GetOriginalValue<Nullable<DateTime>>(nameof(DTC)); } }
        public bool DTCIsChanged { get { return GetIsChanged(nameof(DTC)); } }
        /// <summary>
        /// Set independently of DTC. No ordering between the two dates is checked, so DTU may be
        /// earlier than DTC or null while DTC has a value.
        /// </summary>
        public Nullable<DateTime> DTU
        {
            get { return GetValue<Nullable<DateTime>>(); }
            set { SetValue(value); }
        }
        public Nullable<DateTime> DTUOriginalValue { get { return GetOriginalValue<Nullable<DateTime>>(nameof(DTU)); } }
        public bool DTUIsChanged { get { return GetIsChanged(nameof(DTU)); } }
        /// <summary>
        /// Non-nullable, like DOCUMENTID in this class. Both ids are plain longs set separately,
        /// and no check ties one to the other.
        /// </summary>
        public long SUBJECTDOCUMENTID
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }
        public long SUBJECTDOCUMENTIDOriginalValue { get { return GetOriginalValue<long>(nameof(SUBJECTDOCUMENTID)); } }
        public bool SUBJECTDOCUMENTIDIsChanged { get { return GetIsChanged(nameof(SUBJECTDOCUMENTID)); } }
        public string ACTUALNAME
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string ACTUALNAMEOriginalValue { get { return GetOriginalValue<string>(nameof(ACTUALNAME)); } }
        public bool ACTUALNAMEIsChanged { get { return GetIsChanged(nameof(ACTUALNAME)); } }
        /// <summary>
        /// A plain bool per wrapper. Nothing here limits how many subject rows for the same
        /// document have it set to true.
        /// </summary>
        public bool ISPRINCIPALSUBJECT
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }
        public bool ISPRINCIPALSUBJECTOriginalValue { get { return GetOriginalValue<bool>(nameof(ISPRINCIPALSUBJECT)); } }
        public bool ISPRINCIPALSUBJECTIsChanged { get { return GetIsChanged(nameof(ISPRINCIPALSUBJECT)); } }
        /// <summary>
        /// Free text. No list of allowed roles is checked in this wrapper, so any string or null is
        /// stored.
        /// </summary>
        public string Role
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string RoleOriginalValue { get { return GetOriginalValue<string>(nameof(Role)); } }
        public bool RoleIsChanged { get { return GetIsChanged(nameof(Role)); } }
    }
}
