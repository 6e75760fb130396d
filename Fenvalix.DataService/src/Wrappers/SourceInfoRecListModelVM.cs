/*
 * Exposes each column of a SourceInfoRecListModel row as a bindable property. No state is held
 * here: every getter and setter forwards to the ModelWrapper base, keyed by the property's name.
 * Each column comes as a trio: the live value, an OriginalValue reader and an IsChanged flag. All
 * three members of a trio pass the same nameof key, so they always ask the base about the same
 * entry. The only required order is construction with a model before any property is touched.
 */
using System;
using Fenvalix.Models;

namespace Fenvalix.DataService.Wrappers
{
    /// <summary>
    /// Declares no fields, so the ModelWrapper base is the only place a value can live. Adding a
    /// column means adding a full trio with the same generic type argument in GetValue and
    /// GetOriginalValue.
    /// </summary>
    public class SourceInfoRecListModelVM : ModelWrapper<SourceInfoRecListModel>
    {
        /// <summary>
        /// Hands the model to the base unchanged; there is no null check here, so any null handling
        /// rests with ModelWrapper.
        /// </summary>
        public SourceInfoRecListModelVM(SourceInfoRecListModel model) : base(model)
        {
        }

        /// <summary>
        /// A non-nullable long, so unlike SOURCEID or REPOSITORYID it has no null state for "no
        /// value". nameof turns into the string "ID", so renaming the property also renames the key
        /// the base is asked for.
        /// </summary>
        public long ID
        {
            get { return GetValue<long>(nameof(ID)); }
            set { SetValue(value, nameof(ID)); }
        }

        /// <summary>
        /// Passes nameof(ID), not its own name, so it reads the original for the same key the ID
        /// property writes. It has no setter, so the original cannot be altered through this class.
        /// </summary>
        public long IDOriginalValue
        {
            get { return GetOriginalValue<long>(nameof(ID)); }
        }

        /// <summary>
        /// Read-only, with the same key as ID: whether ID counts as changed is decided by the base,
        /// not computed here.
        /// </summary>
        public bool IDIsChanged
        {
            get { return GetIsChanged(nameof(ID)); }
        }

        /// <summary>
        /// The setter passes the string on as given, with no trimming, length check or
        /// null-to-empty conversion. Any difference between null and "" is left to the base.
        /// </summary>
        public string DESCRIPTION
        {
            get { return GetValue<string>(nameof(DESCRIPTION)); }
            set { SetValue(value, nameof(DESCRIPTION)); }
        }

        public string DESCRIPTIONOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(DESCRIPTION)); }
        }

        public bool DESCRIPTIONIsChanged
        {
            get { return GetIsChanged(nameof(DESCRIPTION)); }
        }

        /// <summary>
        /// Held as a string, separate from the long ID above; nothing here converts between the two
        /// or keeps them in step.
        /// </summary>
        public string ALTERNATEID
        {
            get { return GetValue<string>(nameof(ALTERNATEID)); }
            set { SetValue(value, nameof(ALTERNATEID)); }
        }

        public string ALTERNATEIDOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(ALTERNATEID)); }
        }

        public bool ALTERNATEIDIsChanged
        {
            get { return GetIsChanged(nameof(ALTERNATEID)); }
        }

        /// <summary>
        /// Nullable, so null and 0 are different values. There is no range check, so any long,
        /// negative included, reaches the base.
        /// </summary>
        public long? USERRATING
        {
            get { return GetValue<long?>(nameof(USERRATING)); }
            set { SetValue(value, nameof(USERRATING)); }
        }

        /// <summary>
        /// Uses the same long? type as the live property, so a null original is read back as null,
        /// not as 0.
        /// </summary>
        public long? USERRATINGOriginalValue
        {
            get { return GetOriginalValue<long?>(nameof(USERRATING)); }
        }

        public bool USERRATINGIsChanged
        {
            get { return GetIsChanged(nameof(USERRATING)); }
        }

        /// <summary>
        /// COLUMN0 through COLUMN3 each use their own key. Setting one column never touches the
        /// other three, and each has its own IsChanged flag.
        /// </summary>
        public string COLUMN0
        {
            get { return GetValue<string>(nameof(COLUMN0)); }
            set { SetValue(value, nameof(COLUMN0)); }
        }

        public string COLUMN0OriginalValue
        {
            get { return GetOriginalValue<string>(nameof(COLUMN0)); }
        }

        public bool COLUMN0IsChanged
        {
            get { return GetIsChanged(nameof(COLUMN0)); }
        }

        public string COLUMN1
        {
            get { return GetValue<string>(nameof(COLUMN1)); }
            set { SetValue(value, nameof(COLUMN1)); }
        }

        public string COLUMN1OriginalValue
        {
            get { return GetOriginalValue<string>(nameof(COLUMN1)); }
        }

        public bool COLUMN1IsChanged
        {
            get { return GetIsChanged(nameof(COLUMN1)); }
        }

        public string COLUMN2
        {
            get { return GetValue<string>(nameof(COLUMN2)); }
            set { SetValue(value, nameof(COLUMN2)); }
        }

        public string COLUMN2OriginalValue
        {
            get { return GetOriginalValue<string>(nameof(COLUMN2)); }
        }

        public bool COLUMN2IsChanged
        {
            get { return GetIsChanged(nameof(COLUMN2)); }
        }

        public string COLUMN3
        {
            get { return GetValue<string>(nameof(COLUMN3)); }
            set { SetValue(value, nameof(COLUMN3)); }
        }

        public string COLUMN3OriginalValue
        {
            get { return GetOriginalValue<string>(nameof(COLUMN3)); }
        }

        public bool COLUMN3IsChanged
        {
            get { return GetIsChanged(nameof(COLUMN3)); }
        }

        /// <summary>
        /// Kept apart from FILEPATH further down; nothing in this class derives a file name from a
        /// path or the other way round.
        /// </summary>
        public string FILENAME
        {
            get { return GetValue<string>(nameof(FILENAME)); }
            set { SetValue(value, nameof(FILENAME)); }
        }

        public string FILENAMEOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(FILENAME)); }
        }

        public bool FILENAMEIsChanged
        {
            get { return GetIsChanged(nameof(FILENAME)); }
        }

        /// <summary>
        /// Stored as text only. Nothing here parses it into a date or keeps it in step with
        /// SORTDATE or DocumentDate.
        /// </summary>
        public string VitalDatesSort
        {
            get { return GetValue<string>(nameof(VitalDatesSort)); }
            set { SetValue(value, nameof(VitalDatesSort)); }
        }

        public string VitalDatesSortOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(VitalDatesSort)); }
        }

        public bool VitalDatesSortIsChanged
        {
            get { return GetIsChanged(nameof(VitalDatesSort)); }
        }

        /// <summary>
        /// Non-nullable long, unlike the nullable USERRATING, so "no priority" cannot be shown as
        /// null here.
        /// </summary>
        public long PRIORITYRATING
        {
            get { return GetValue<long>(nameof(PRIORITYRATING)); }
            set { SetValue(value, nameof(PRIORITYRATING)); }
        }

        public long PRIORITYRATINGOriginalValue
        {
            get { return GetOriginalValue<long>(nameof(PRIORITYRATING)); }
        }

        public bool PRIORITYRATINGIsChanged
        {
            get { return GetIsChanged(nameof(PRIORITYRATING)); }
        }

        /// <summary>
        /// A plain settable value, not counted from any collection in this class. The setter
        /// accepts any long, zero or negative included, and is not tied to SubjectCount.
        /// </summary>
        public long CHILDCOUNT
        {
            get { return GetValue<long>(nameof(CHILDCOUNT)); }
            set { SetValue(value, nameof(CHILDCOUNT)); }
        }

        public long CHILDCOUNTOriginalValue
        {
            get { return GetOriginalValue<long>(nameof(CHILDCOUNT)); }
        }

        public bool CHILDCOUNTIsChanged
        {
            get { return GetIsChanged(nameof(CHILDCOUNT)); }
        }

        /// <summary>
        /// Non-nullable bool, so there are only two states. GetValue&lt;bool&gt; and
        /// GetOriginalValue&lt;bool&gt; must keep the same type argument as the live property.
        /// </summary>
        public bool HIDDEN
        {
            get { return GetValue<bool>(nameof(HIDDEN)); }
            set { SetValue(value, nameof(HIDDEN)); }
        }

        public bool HIDDENOriginalValue
        {
            get { return GetOriginalValue<bool>(nameof(HIDDEN)); }
        }

        public bool HIDDENIsChanged
        {
            get { return GetIsChanged(nameof(HIDDEN)); }
        }

        /// <summary>
        /// A separate key from ID. The two longs are never compared or copied into each other here.
        /// </summary>
        public long DOCUMENTID
        {
            get { return GetValue<long>(nameof(DOCUMENTID)); }
            set { SetValue(value, nameof(DOCUMENTID)); }
        }

        public long DOCUMENTIDOriginalValue
        {
            get { return GetOriginalValue<long>(nameof(DOCUMENTID)); }
        }

        public bool DOCUMENTIDIsChanged
        {
            get { return GetIsChanged(nameof(DOCUMENTID)); }
        }

        /// <summary>
        /// Kept apart from TEMPLATETITLE. Changing the code does not refresh the title, so both
        /// must be set to keep the pair consistent.
        /// </summary>
        public long? TEMPLATECODE
        {
            get { return GetValue<long?>(nameof(TEMPLATECODE)); }
            set { SetValue(value, nameof(TEMPLATECODE)); }
        }

        public long? TEMPLATECODEOriginalValue
        {
            get { return GetOriginalValue<long?>(nameof(TEMPLATECODE)); }
        }

        public bool TEMPLATECODEIsChanged
        {
            get { return GetIsChanged(nameof(TEMPLATECODE)); }
        }

        /// <summary>
        /// Text only; it is not looked up from TEMPLATECODE here.
        /// </summary>
        public string TEMPLATETITLE
        {
            get { return GetValue<string>(nameof(TEMPLATETITLE)); }
            set { SetValue(value, nameof(TEMPLATETITLE)); }
        }

        public string TEMPLATETITLEOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(TEMPLATETITLE)); }
        }

        public bool TEMPLATETITLEIsChanged
        {
            get { return GetIsChanged(nameof(TEMPLATETITLE)); }
        }

        /// <summary>
        /// Nullable key paired with RepositoryName below. As with the template pair, the name is
        /// not refreshed when the id changes.
        /// </summary>
        public long? REPOSITORYID
        {
            get { return GetValue<long?>(nameof(REPOSITORYID)); }
            set { SetValue(value, nameof(REPOSITORYID)); }
        }

        public long? REPOSITORYIDOriginalValue
        {
            get { return GetOriginalValue<long?>(nameof(REPOSITORYID)); }
        }

        public bool REPOSITORYIDIsChanged
        {
            get { return GetIsChanged(nameof(REPOSITORYID)); }
        }

        /// <summary>
        /// Stored and tracked on its own key, so setting it leaves REPOSITORYIDIsChanged as the
        /// base reports it.
        /// </summary>
        public string RepositoryName
        {
            get { return GetValue<string>(nameof(RepositoryName)); }
            set { SetValue(value, nameof(RepositoryName)); }
        }

        public string RepositoryNameOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(RepositoryName)); }
        }

        public bool RepositoryNameIsChanged
        {
            get { return GetIsChanged(nameof(RepositoryName)); }
        }

        /// <summary>
        /// Nullable. SourceTitle and SourceLabel are separate keys and are not derived from it in
        /// this class.
        /// </summary>
        public long? SOURCEID
        {
            get { return GetValue<long?>(nameof(SOURCEID)); }
            set { SetValue(value, nameof(SOURCEID)); }
        }

        public long? SOURCEIDOriginalValue
        {
            get { return GetOriginalValue<long?>(nameof(SOURCEID)); }
        }

        public bool SOURCEIDIsChanged
        {
            get { return GetIsChanged(nameof(SOURCEID)); }
        }

        public string SourceTitle
        {
            get { return GetValue<string>(nameof(SourceTitle)); }
            set { SetValue(value, nameof(SourceTitle)); }
        }

        public string SourceTitleOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(SourceTitle)); }
        }

        public bool SourceTitleIsChanged
        {
            get { return GetIsChanged(nameof(SourceTitle)); }
        }

        /// <summary>
        /// A third source-related string, tracked apart from SourceTitle. Editing one never marks
        /// the other as changed.
        /// </summary>
        public string SourceLabel
        {
            get { return GetValue<string>(nameof(SourceLabel)); }
            set { SetValue(value, nameof(SourceLabel)); }
        }

        public string SourceLabelOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(SourceLabel)); }
        }

        public bool SourceLabelIsChanged
        {
            get { return GetIsChanged(nameof(SourceLabel)); }
        }

        /// <summary>
        /// YEAR, DAY and MonthName are three independent strings with no date check. For example,
        /// DAY "31" with any MonthName is passed to the base as given.
        /// </summary>
        public string YEAR
        {
            get { return GetValue<string>(nameof(YEAR)); }
            set { SetValue(value, nameof(YEAR)); }
        }

        public string YEAROriginalValue
        {
            get { return GetOriginalValue<string>(nameof(YEAR)); }
        }

        public bool YEARIsChanged
        {
            get { return GetIsChanged(nameof(YEAR)); }
        }

        public string DAY
        {
            get { return GetValue<string>(nameof(DAY)); }
            set { SetValue(value, nameof(DAY)); }
        }

        public string DAYOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(DAY)); }
        }

        public bool DAYIsChanged
        {
            get { return GetIsChanged(nameof(DAY)); }
        }

        /// <summary>
        /// Stored as a name string, not a month number, and never joined with YEAR or DAY here.
        /// </summary>
        public string MonthName
        {
            get { return GetValue<string>(nameof(MonthName)); }
            set { SetValue(value, nameof(MonthName)); }
        }

        public string MonthNameOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(MonthName)); }
        }

        public bool MonthNameIsChanged
        {
            get { return GetIsChanged(nameof(MonthName)); }
        }

        /// <summary>
        /// Not built from YEAR, DAY or MonthName in this class, so editing those parts leaves
        /// DocumentDate as it was.
        /// </summary>
        public string DocumentDate
        {
            get { return GetValue<string>(nameof(DocumentDate)); }
            set { SetValue(value, nameof(DocumentDate)); }
        }

        public string DocumentDateOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(DocumentDate)); }
        }

        public bool DocumentDateIsChanged
        {
            get { return GetIsChanged(nameof(DocumentDate)); }
        }

        /// <summary>
        /// A string, so any ordering that uses it depends on how the text is written; nothing here
        /// formats or checks it.
        /// </summary>
        public string SORTDATE
        {
            get { return GetValue<string>(nameof(SORTDATE)); }
            set { SetValue(value, nameof(SORTDATE)); }
        }

        public string SORTDATEOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(SORTDATE)); }
        }

        public bool SORTDATEIsChanged
        {
            get { return GetIsChanged(nameof(SORTDATE)); }
        }

        /// <summary>
        /// EventType and SubEventType are independent keys. Nothing checks that a sub type fits its
        /// event type.
        /// </summary>
        public string EventType
        {
            get { return GetValue<string>(nameof(EventType)); }
            set { SetValue(value, nameof(EventType)); }
        }

        public string EventTypeOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(EventType)); }
        }

        public bool EventTypeIsChanged
        {
            get { return GetIsChanged(nameof(EventType)); }
        }

        public string SubEventType
        {
            get { return GetValue<string>(nameof(SubEventType)); }
            set { SetValue(value, nameof(SubEventType)); }
        }

        public string SubEventTypeOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(SubEventType)); }
        }

        public bool SubEventTypeIsChanged
        {
            get { return GetIsChanged(nameof(SubEventType)); }
        }

        /// <summary>
        /// Country and AdminDiv1 to AdminDiv5 are six separate string keys. Their order exists only
        /// in the names; no member here enforces a hierarchy.
        /// </summary>
        public string Country
        {
            get { return GetValue<string>(nameof(Country)); }
            set { SetValue(value, nameof(Country)); }
        }

        public string CountryOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(Country)); }
        }

        public bool CountryIsChanged
        {
            get { return GetIsChanged(nameof(Country)); }
        }

        /// <summary>
        /// Each AdminDiv level from 1 to 5 follows the same trio pattern, and a change to one level
        /// marks only that level as changed.
        /// </summary>
        public string AdminDiv1
        {
            get { return GetValue<string>(nameof(AdminDiv1)); }
            set { SetValue(value, nameof(AdminDiv1)); }
        }

        public string AdminDiv1OriginalValue
        {
            get { return GetOriginalValue<string>(nameof(AdminDiv1)); }
        }

        public bool AdminDiv1IsChanged
        {
            get { return GetIsChanged(nameof(AdminDiv1)); }
        }

        public string AdminDiv2
        {
            get { return GetValue<string>(nameof(AdminDiv2)); }
            set { SetValue(value, nameof(AdminDiv2)); }
        }

        public string AdminDiv2OriginalValue
        {
            get { return GetOriginalValue<string>(nameof(AdminDiv2)); }
        }

        public bool AdminDiv2IsChanged
        {
            get { return GetIsChanged(nameof(AdminDiv2)); }
        }

        public string AdminDiv3
        {
            get { return GetValue<string>(nameof(AdminDiv3)); }
            set { SetValue(value, nameof(AdminDiv3)); }
        }

        public string AdminDiv3OriginalValue
        {
            get { return GetOriginalValue<string>(nameof(AdminDiv3)); }
        }

        public bool AdminDiv3IsChanged
        {
            get { return GetIsChanged(nameof(AdminDiv3)); }
        }

        public string AdminDiv4
        {
            get { return GetValue<string>(nameof(AdminDiv4)); }
            set { SetValue(value, nameof(AdminDiv4)); }
        }

        public string AdminDiv4OriginalValue
        {
            get { return GetOriginalValue<string>(nameof(AdminDiv4)); }
        }

        public bool AdminDiv4IsChanged
        {
            get { return GetIsChanged(nameof(AdminDiv4)); }
        }

        public string AdminDiv5
        {
            get { return GetValue<string>(nameof(AdminDiv5)); }
            set { SetValue(value, nameof(AdminDiv5)); }
        }

        public string AdminDiv5OriginalValue
        {
            get { return GetOriginalValue<string>(nameof(AdminDiv5)); }
        }

        public bool AdminDiv5IsChanged
        {
            get { return GetIsChanged(nameof(AdminDiv5)); }
        }

        /// <summary>
        /// Not assembled from Country or the AdminDiv levels here. Editing those parts leaves the
        /// summary text and its IsChanged flag alone.
        /// </summary>
        public string PLACESUMMARY
        {
            get { return GetValue<string>(nameof(PLACESUMMARY)); }
            set { SetValue(value, nameof(PLACESUMMARY)); }
        }

        public string PLACESUMMARYOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(PLACESUMMARY)); }
        }

        public bool PLACESUMMARYIsChanged
        {
            get { return GetIsChanged(nameof(PLACESUMMARY)); }
        }

        /// <summary>
        /// VenueName1 and VenueName2 are separate keys with no link to each other or to
        /// PLACESUMMARY.
        /// </summary>
        public string VenueName1
        {
            get { return GetValue<string>(nameof(VenueName1)); }
            set { SetValue(value, nameof(VenueName1)); }
        }

        public string VenueName1OriginalValue
        {
            get { return GetOriginalValue<string>(nameof(VenueName1)); }
        }

        public bool VenueName1IsChanged
        {
            get { return GetIsChanged(nameof(VenueName1)); }
        }

        public string VenueName2
        {
            get { return GetValue<string>(nameof(VenueName2)); }
            set { SetValue(value, nameof(VenueName2)); }
        }

        public string VenueName2OriginalValue
        {
            get { return GetOriginalValue<string>(nameof(VenueName2)); }
        }

        public bool VenueName2IsChanged
        {
            get { return GetIsChanged(nameof(VenueName2)); }
        }

        /// <summary>
        /// Nullable DateTime, stored apart from ExportDateStr. Setting one never updates the other,
        /// so after setting only ExportDate, ExportDateStrIsChanged reflects only its own key.
        /// </summary>
        public System.DateTime? ExportDate
        {
            get { return GetValue<System.DateTime?>(nameof(ExportDate)); }
            set { SetValue(value, nameof(ExportDate)); }
        }

        public System.DateTime? ExportDateOriginalValue
        {
            get { return GetOriginalValue<System.DateTime?>(nameof(ExportDate)); }
        }

        public bool ExportDateIsChanged
        {
            get { return GetIsChanged(nameof(ExportDate)); }
        }

        /// <summary>
        /// The string form is held on its own key; nothing here formats it from ExportDate.
        /// </summary>
        public string ExportDateStr
        {
            get { return GetValue<string>(nameof(ExportDateStr)); }
            set { SetValue(value, nameof(ExportDateStr)); }
        }

        public string ExportDateStrOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(ExportDateStr)); }
        }

        public bool ExportDateStrIsChanged
        {
            get { return GetIsChanged(nameof(ExportDateStr)); }
        }

        /// <summary>
        /// A string id, distinct from the numeric ID and DOCUMENTID keys.
        /// </summary>
        public string USERFILEID
        {
            get { return GetValue<string>(nameof(USERFILEID)); }
            set { SetValue(value, nameof(USERFILEID)); }
        }

        public string USERFILEIDOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(USERFILEID)); }
        }

        public bool USERFILEIDIsChanged
        {
            get { return GetIsChanged(nameof(USERFILEID)); }
        }

        /// <summary>
        /// Latitude and longitude are strings with no numeric parse or range check here, so text
        /// such as "abc" is accepted and forwarded.
        /// </summary>
        public string PLACELATITUDE
        {
            get { return GetValue<string>(nameof(PLACELATITUDE)); }
            set { SetValue(value, nameof(PLACELATITUDE)); }
        }

        public string PLACELATITUDEOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(PLACELATITUDE)); }
        }

        public bool PLACELATITUDEIsChanged
        {
            get { return GetIsChanged(nameof(PLACELATITUDE)); }
        }

        public string PLACELONGITUDE
        {
            get { return GetValue<string>(nameof(PLACELONGITUDE)); }
            set { SetValue(value, nameof(PLACELONGITUDE)); }
        }

        public string PLACELONGITUDEOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(PLACELONGITUDE)); }
        }

        public bool PLACELONGITUDEIsChanged
        {
            get { return GetIsChanged(nameof(PLACELONGITUDE)); }
        }

        /// <summary>
        /// USERFIELD1 and USERFIELD2 are free-form strings, each tracked on its own key.
        /// </summary>
        public string USERFIELD1
        {
            get { return GetValue<string>(nameof(USERFIELD1)); }
            set { SetValue(value, nameof(USERFIELD1)); }
        }

        public string USERFIELD1OriginalValue
        {
            get { return GetOriginalValue<string>(nameof(USERFIELD1)); }
        }

        public bool USERFIELD1IsChanged
        {
            get { return GetIsChanged(nameof(USERFIELD1)); }
        }

        public string USERFIELD2
        {
            get { return GetValue<string>(nameof(USERFIELD2)); }
            set { SetValue(value, nameof(USERFIELD2)); }
        }

        public string USERFIELD2OriginalValue
        {
            get { return GetOriginalValue<string>(nameof(USERFIELD2)); }
        }

        public bool USERFIELD2IsChanged
        {
            get { return GetIsChanged(nameof(USERFIELD2)); }
        }

        /// <summary>
        /// SUBJECT, INFORMANT and RECIPIENT are independent strings. SubjectCount is not counted
        /// from SUBJECT.
        /// </summary>
        public string SUBJECT
        {
            get { return GetValue<string>(nameof(SUBJECT)); }
            set { SetValue(value, nameof(SUBJECT)); }
        }

        public string SUBJECTOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(SUBJECT)); }
        }

        public bool SUBJECTIsChanged
        {
            get { return GetIsChanged(nameof(SUBJECT)); }
        }

        public string INFORMANT
        {
            get { return GetValue<string>(nameof(INFORMANT)); }
            set { SetValue(value, nameof(INFORMANT)); }
        }

        public string INFORMANTOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(INFORMANT)); }
        }

        public bool INFORMANTIsChanged
        {
            get { return GetIsChanged(nameof(INFORMANT)); }
        }

        public string RECIPIENT
        {
            get { return GetValue<string>(nameof(RECIPIENT)); }
            set { SetValue(value, nameof(RECIPIENT)); }
        }

        public string RECIPIENTOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(RECIPIENT)); }
        }

        public bool RECIPIENTIsChanged
        {
            get { return GetIsChanged(nameof(RECIPIENT)); }
        }

        /// <summary>
        /// Stored apart from FILENAME; setting a path does not split out or update the file name.
        /// </summary>
        public string FILEPATH
        {
            get { return GetValue<string>(nameof(FILEPATH)); }
            set { SetValue(value, nameof(FILEPATH)); }
        }

        public string FILEPATHOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(FILEPATH)); }
        }

        public bool FILEPATHIsChanged
        {
            get { return GetIsChanged(nameof(FILEPATH)); }
        }

        /// <summary>
        /// Free text passed to the base unchanged, with no length limit in this class.
        /// </summary>
        public string REMARKS
        {
            get { return GetValue<string>(nameof(REMARKS)); }
            set { SetValue(value, nameof(REMARKS)); }
        }

        public string REMARKSOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(REMARKS)); }
        }

        public bool REMARKSIsChanged
        {
            get { return GetIsChanged(nameof(REMARKS)); }
        }

        /// <summary>
        /// Nullable int rather than long like most numbers here. Null and 0 are distinct, and no
        /// range is enforced.
        /// </summary>
        public int? AUTHORED
        {
            get { return GetValue<int?>(nameof(AUTHORED)); }
            set { SetValue(value, nameof(AUTHORED)); }
        }

        public int? AUTHOREDOriginalValue
        {
            get { return GetOriginalValue<int?>(nameof(AUTHORED)); }
        }

        public bool AUTHOREDIsChanged
        {
            get { return GetIsChanged(nameof(AUTHORED)); }
        }

        /// <summary>
        /// Same int? pattern as AUTHORED. OriginalValue keeps the int? type, so a null original is
        /// read back as null.
        /// </summary>
        public int? ORIGINALITY
        {
            get { return GetValue<int?>(nameof(ORIGINALITY)); }
            set { SetValue(value, nameof(ORIGINALITY)); }
        }

        public int? ORIGINALITYOriginalValue
        {
            get { return GetOriginalValue<int?>(nameof(ORIGINALITY)); }
        }

        public bool ORIGINALITYIsChanged
        {
            get { return GetIsChanged(nameof(ORIGINALITY)); }
        }

        /// <summary>
        /// Not composed from other columns in this class; it is set and tracked like any other
        /// string.
        /// </summary>
        public string DISPLAYNAME
        {
            get { return GetValue<string>(nameof(DISPLAYNAME)); }
            set { SetValue(value, nameof(DISPLAYNAME)); }
        }

        public string DISPLAYNAMEOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(DISPLAYNAME)); }
        }

        public bool DISPLAYNAMEIsChanged
        {
            get { return GetIsChanged(nameof(DISPLAYNAME)); }
        }

        /// <summary>
        /// The string form of the access date, kept apart from ACCESSDATE with no conversion either
        /// way.
        /// </summary>
        public string AccessDateStr
        {
            get { return GetValue<string>(nameof(AccessDateStr)); }
            set { SetValue(value, nameof(AccessDateStr)); }
        }

        public string AccessDateStrOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(AccessDateStr)); }
        }

        public bool AccessDateStrIsChanged
        {
            get { return GetIsChanged(nameof(AccessDateStr)); }
        }

        /// <summary>
        /// A nullable long, not a DateTime like CREATEDDATE and UPDATEDDATE, so the two date styles
        /// are never mixed by this class.
        /// </summary>
        public long? ACCESSDATE
        {
            get { return GetValue<long?>(nameof(ACCESSDATE)); }
            set { SetValue(value, nameof(ACCESSDATE)); }
        }

        public long? ACCESSDATEOriginalValue
        {
            get { return GetOriginalValue<long?>(nameof(ACCESSDATE)); }
        }

        public bool ACCESSDATEIsChanged
        {
            get { return GetIsChanged(nameof(ACCESSDATE)); }
        }

        /// <summary>
        /// Held as a plain string; there is no URL format check here.
        /// </summary>
        public string URL
        {
            get { return GetValue<string>(nameof(URL)); }
            set { SetValue(value, nameof(URL)); }
        }

        public string URLOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(URL)); }
        }

        public bool URLIsChanged
        {
            get { return GetIsChanged(nameof(URL)); }
        }

        /// <summary>
        /// CreatedBy, CreatedDateStr, UpdatedBy and UpdatedDateStr are four independent strings.
        /// Setting UpdatedBy does not touch UpdatedDateStr or UPDATEDDATE.
        /// </summary>
        public string CreatedBy
        {
            get { return GetValue<string>(nameof(CreatedBy)); }
            set { SetValue(value, nameof(CreatedBy)); }
        }

        public string CreatedByOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(CreatedBy)); }
        }

        public bool CreatedByIsChanged
        {
            get { return GetIsChanged(nameof(CreatedBy)); }
        }

        public string CreatedDateStr
        {
            get { return GetValue<string>(nameof(CreatedDateStr)); }
            set { SetValue(value, nameof(CreatedDateStr)); }
        }

        public string CreatedDateStrOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(CreatedDateStr)); }
        }

        public bool CreatedDateStrIsChanged
        {
            get { return GetIsChanged(nameof(CreatedDateStr)); }
        }

        public string UpdatedBy
        {
            get { return GetValue<string>(nameof(UpdatedBy)); }
            set { SetValue(value, nameof(UpdatedBy)); }
        }

        public string UpdatedByOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(UpdatedBy)); }
        }

        public bool UpdatedByIsChanged
        {
            get { return GetIsChanged(nameof(UpdatedBy)); }
        }

        public string UpdatedDateStr
        {
            get { return GetValue<string>(nameof(UpdatedDateStr)); }
            set { SetValue(value, nameof(UpdatedDateStr)); }
        }

        public string UpdatedDateStrOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(UpdatedDateStr)); }
        }

        public bool UpdatedDateStrIsChanged
        {
            get { return GetIsChanged(nameof(UpdatedDateStr)); }
        }

        /// <summary>
        /// Nullable DateTime, separate from CreatedDateStr. Both must be set if the text and the
        /// value are to agree.
        /// </summary>
        public System.DateTime? CREATEDDATE
        {
            get { return GetValue<System.DateTime?>(nameof(CREATEDDATE)); }
            set { SetValue(value, nameof(CREATEDDATE)); }
        }

        public System.DateTime? CREATEDDATEOriginalValue
        {
            get { return GetOriginalValue<System.DateTime?>(nameof(CREATEDDATE)); }
        }

        public bool CREATEDDATEIsChanged
        {
            get { return GetIsChanged(nameof(CREATEDDATE)); }
        }

        /// <summary>
        /// Same pattern as CREATEDDATE: updating UPDATEDDATE leaves UpdatedDateStr and its
        /// IsChanged flag untouched.
        /// </summary>
        public System.DateTime? UPDATEDDATE
        {
            get { return GetValue<System.DateTime?>(nameof(UPDATEDDATE)); }
            set { SetValue(value, nameof(UPDATEDDATE)); }
        }

        public System.DateTime? UPDATEDDATEOriginalValue
        {
            get { return GetOriginalValue<System.DateTime?>(nameof(UPDATEDDATE)); }
        }

        public bool UPDATEDDATEIsChanged
        {
            get { return GetIsChanged(nameof(UPDATEDDATE)); }
        }

        /// <summary>
        /// Non-nullable int, so zero rather than null means "none". It is not derived from SUBJECT
        /// or Principals here.
        /// </summary>
        public int SubjectCount
        {
            get { return GetValue<int>(nameof(SubjectCount)); }
            set { SetValue(value, nameof(SubjectCount)); }
        }

        public int SubjectCountOriginalValue
        {
            get { return GetOriginalValue<int>(nameof(SubjectCount)); }
        }

        public bool SubjectCountIsChanged
        {
            get { return GetIsChanged(nameof(SubjectCount)); }
        }

        /// <summary>
        /// The last trio, a plain string. New columns follow this same three-member pattern with a
        /// matching key and type.
        /// </summary>
        public string Principals
        {
            get { return GetValue<string>(nameof(Principals)); }
            set { SetValue(value, nameof(Principals)); }
        }

        public string PrincipalsOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(Principals)); }
        }

        public bool PrincipalsIsChanged
        {
            get { return GetIsChanged(nameof(Principals)); }
        }
    }
}
