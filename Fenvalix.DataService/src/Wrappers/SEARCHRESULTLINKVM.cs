/*
 * Wraps a SEARCHRESULTLINK so that each of its columns becomes a property that reads and writes
 * through the ModelWrapper base's GetValue and SetValue. Each such property comes with an
 * OriginalValue member and an IsChanged member, and both ask the base about that column by a
 * hand-written name. Several dates appear twice, once as a string and once as a typed value, and
 * this class stores the two independently. A few auto-properties at the end live only on the
 * wrapper and bypass the base. SetTaskID writes through the tracked TASKID setter, while Clear
 * only drops the ParentTask reference.
 */
using System;
using Fenvalix.Models;
using DevExpress.Mvvm;
namespace Fenvalix.DataService.Wrappers
{
    /// <summary>
    /// Every tracked column below is a three-member group. The first is the property itself, whose
    /// getter calls GetValue with no name and whose setter calls SetValue. The second is its
    /// OriginalValue, and the third is its IsChanged. The type argument in all three must agree,
    /// for example long? for DOCUMENTID, so changing a column's type means editing the whole group.
    /// </summary>
    public class SEARCHRESULTLINKVM : ModelWrapper<SEARCHRESULTLINK>
    {
        /// <summary>
        /// All tracked reads and writes in this class go to the model instance handed to the base
        /// here.
        /// </summary>
        public SEARCHRESULTLINKVM(SEARCHRESULTLINK model) : base(model) { }


        /// <summary>
        /// Declared as a non-nullable long, unlike DOCUMENTID and TASKID, so it cannot hold null.
        /// </summary>
        public long SEARCHRESULTID
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }
        /// <summary>
        /// The key "SEARCHRESULTID" is written out by hand, so renaming the property leaves this
        /// lookup using the old name.
        /// </summary>
        public long SEARCHRESULTIDOriginalValue
        {
            get { return GetOriginalValue<long>("SEARCHRESULTID"); }
        }

        /// <summary>
        /// Asks the base whether this column counts as changed, by the same literal key as the
        /// OriginalValue above.
        /// </summary>
        public bool SEARCHRESULTIDIsChanged
        {
            get { return GetIsChanged("SEARCHRESULTID"); }
        }



        /// <summary>
        /// Nullable, so a link may carry no document id; callers must handle null before using it
        /// as a number.
        /// </summary>
        public long? DOCUMENTID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }
        public long? DOCUMENTIDOriginalValue
        {
            get { return GetOriginalValue<long?>("DOCUMENTID"); }
        }

        public bool DOCUMENTIDIsChanged
        {
            get { return GetIsChanged("DOCUMENTID"); }
        }

        /// <summary>
        /// Also written by SetTaskID, which goes through this setter, so both paths are seen by the
        /// base the same way.
        /// </summary>
        public long? TASKID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }
        public long? TASKIDOriginalValue
        {
            get { return GetOriginalValue<long?>("TASKID"); }
        }

        public bool TASKIDIsChanged
        {
            get { return GetIsChanged("TASKID"); }
        }

        /// <summary>
        /// Held apart from CREATEDDATE: setting the string does not update the DateTime? value, and
        /// setting the DateTime? does not update the string.
        /// </summary>
        public string CreatedDateStr
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string CreatedDateStrOriginalValue
        {
            get { return GetOriginalValue<string>("CreatedDateStr"); }
        }

        public bool CreatedDateStrIsChanged
        {
            get { return GetIsChanged("CreatedDateStr"); }
        }

        /// <summary>
        /// Typed counterpart of CreatedDateStr, tracked under its own key "CREATEDDATE".
        /// </summary>
        public DateTime? CREATEDDATE
        {
            get { return GetValue<DateTime?>(); }
            set { SetValue(value); }
        }
        public DateTime? CREATEDDATEOriginalValue
        {
            get { return GetOriginalValue<DateTime?>("CREATEDDATE"); }
        }

        public bool CREATEDDATEIsChanged
        {
            get { return GetIsChanged("CREATEDDATE"); }
        }

        /// <summary>
        /// Paired with UPDATEDDATE in the same way as CreatedDateStr is paired with CREATEDDATE,
        /// with no conversion between the two in this class.
        /// </summary>
        public string UpdatedDateStr
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string UpdatedDateStrOriginalValue
        {
            get { return GetOriginalValue<string>("UpdatedDateStr"); }
        }

        public bool UpdatedDateStrIsChanged
        {
            get { return GetIsChanged("UpdatedDateStr"); }
        }

        public DateTime? UPDATEDDATE
        {
            get { return GetValue<DateTime?>(); }
            set { SetValue(value); }
        }
        public DateTime? UPDATEDDATEOriginalValue
        {
            get { return GetOriginalValue<DateTime?>("UPDATEDDATE"); }
        }

        public bool UPDATEDDATEIsChanged
        {
            get { return GetIsChanged("UPDATEDDATE"); }
        }

        /// <summary>
        /// CreatedBy and UpdatedBy are free-text strings tracked like any other column. Nothing
        /// here sets them from the date columns or the other way round.
        /// </summary>
        public string CreatedBy
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string CreatedByOriginalValue
        {
            get { return GetOriginalValue<string>("CreatedBy"); }
        }

        public bool CreatedByIsChanged
        {
            get { return GetIsChanged("CreatedBy"); }
        }

        public string UpdatedBy
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string UpdatedByOriginalValue
        {
            get { return GetOriginalValue<string>("UpdatedBy"); }
        }

        public bool UpdatedByIsChanged
        {
            get { return GetIsChanged("UpdatedBy"); }
        }

        /// <summary>
        /// The template title is tracked through the base, while TEMPLATECODE further down is a
        /// plain auto-property that is not.
        /// </summary>
        public string TEMPLATETITLE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string TEMPLATETITLEOriginalValue
        {
            get { return GetOriginalValue<string>("TEMPLATETITLE"); }
        }

        public bool TEMPLATETITLEIsChanged
        {
            get { return GetIsChanged("TEMPLATETITLE"); }
        }

        public string RepositoryName
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string RepositoryNameOriginalValue
        {
            get { return GetOriginalValue<string>("RepositoryName"); }
        }

        public bool RepositoryNameIsChanged
        {
            get { return GetIsChanged("RepositoryName"); }
        }

        public string SourceTitle
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string SourceTitleOriginalValue
        {
            get { return GetOriginalValue<string>("SourceTitle"); }
        }

        public bool SourceTitleIsChanged
        {
            get { return GetIsChanged("SourceTitle"); }
        }

        public string SourceLabel
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string SourceLabelOriginalValue
        {
            get { return GetOriginalValue<string>("SourceLabel"); }
        }

        public bool SourceLabelIsChanged
        {
            get { return GetIsChanged("SourceLabel"); }
        }

        public string DESCRIPTION
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string DESCRIPTIONOriginalValue
        {
            get { return GetOriginalValue<string>("DESCRIPTION"); }
        }

        public bool DESCRIPTIONIsChanged
        {
            get { return GetIsChanged("DESCRIPTION"); }
        }

        public string REMARKS
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string REMARKSOriginalValue
        {
            get { return GetOriginalValue<string>("REMARKS"); }
        }

        public bool REMARKSIsChanged
        {
            get { return GetIsChanged("REMARKS"); }
        }

        public string ALTERNATEID
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string ALTERNATEIDOriginalValue
        {
            get { return GetOriginalValue<string>("ALTERNATEID"); }
        }

        public bool ALTERNATEIDIsChanged
        {
            get { return GetIsChanged("ALTERNATEID"); }
        }

        /// <summary>
        /// YEAR, DocumentDate and SORTDATE are all strings. Any ordering or comparison done on them
        /// through this class works on text, not on parsed dates.
        /// </summary>
        public string YEAR
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string YEAROriginalValue
        {
            get { return GetOriginalValue<string>("YEAR"); }
        }

        public bool YEARIsChanged
        {
            get { return GetIsChanged("YEAR"); }
        }

        public string DocumentDate
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string DocumentDateOriginalValue
        {
            get { return GetOriginalValue<string>("DocumentDate"); }
        }

        public bool DocumentDateIsChanged
        {
            get { return GetIsChanged("DocumentDate"); }
        }

        public string SORTDATE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string SORTDATEOriginalValue
        {
            get { return GetOriginalValue<string>("SORTDATE"); }
        }

        public bool SORTDATEIsChanged
        {
            get { return GetIsChanged("SORTDATE"); }
        }

        public string EventType
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string EventTypeOriginalValue
        {
            get { return GetOriginalValue<string>("EventType"); }
        }

        public bool EventTypeIsChanged
        {
            get { return GetIsChanged("EventType"); }
        }

        /// <summary>
        /// Country and AdminDiv1 to AdminDiv5 are separate tracked strings. PLACESUMMARY is not
        /// computed from them here, so changing one level does not alter the summary.
        /// </summary>
        public string Country
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string CountryOriginalValue
        {
            get { return GetOriginalValue<string>("Country"); }
        }

        public bool CountryIsChanged
        {
            get { return GetIsChanged("Country"); }
        }

        public string AdminDiv1
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string AdminDiv1OriginalValue
        {
            get { return GetOriginalValue<string>("AdminDiv1"); }
        }

        public bool AdminDiv1IsChanged
        {
            get { return GetIsChanged("AdminDiv1"); }
        }

        public string AdminDiv2
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string AdminDiv2OriginalValue
        {
            get { return GetOriginalValue<string>("AdminDiv2"); }
        }

        public bool AdminDiv2IsChanged
        {
            get { return GetIsChanged("AdminDiv2"); }
        }

        public string AdminDiv3
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string AdminDiv3OriginalValue
        {
            get { return GetOriginalValue<string>("AdminDiv3"); }
        }

        public bool AdminDiv3IsChanged
        {
            get { return GetIsChanged("AdminDiv3"); }
        }

        public string AdminDiv4
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string AdminDiv4OriginalValue
        {
            get { return GetOriginalValue<string>("AdminDiv4"); }
        }

        public bool AdminDiv4IsChanged
        {
            get { return GetIsChanged("AdminDiv4"); }
        }

        public string AdminDiv5
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string AdminDiv5OriginalValue
        {
            get { return GetOriginalValue<string>("AdminDiv5"); }
        }

        public bool AdminDiv5IsChanged
        {
            get { return GetIsChanged("AdminDiv5"); }
        }

        public string PLACESUMMARY
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string PLACESUMMARYOriginalValue
        {
            get { return GetOriginalValue<string>("PLACESUMMARY"); }
        }

        public bool PLACESUMMARYIsChanged
        {
            get { return GetIsChanged("PLACESUMMARY"); }
        }

        /// <summary>
        /// AUTHORED and ORIGINALITY are int? values, so either may be null. No range is checked in
        /// this class.
        /// </summary>
        public int? AUTHORED
        {
            get { return GetValue<int?>(); }
            set { SetValue(value); }
        }
        public int? AUTHOREDOriginalValue
        {
            get { return GetOriginalValue<int?>("AUTHORED"); }
        }

        public bool AUTHOREDIsChanged
        {
            get { return GetIsChanged("AUTHORED"); }
        }

        public int? ORIGINALITY
        {
            get { return GetValue<int?>(); }
            set { SetValue(value); }
        }
        public int? ORIGINALITYOriginalValue
        {
            get { return GetOriginalValue<int?>("ORIGINALITY"); }
        }

        public bool ORIGINALITYIsChanged
        {
            get { return GetIsChanged("ORIGINALITY"); }
        }

        public string SUBJECT
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string SUBJECTOriginalValue
        {
            get { return GetOriginalValue<string>("SUBJECT"); }
        }

        public bool SUBJECTIsChanged
        {
            get { return GetIsChanged("SUBJECT"); }
        }

        public string INFORMANT
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string INFORMANTOriginalValue
        {
            get { return GetOriginalValue<string>("INFORMANT"); }
        }

        public bool INFORMANTIsChanged
        {
            get { return GetIsChanged("INFORMANT"); }
        }

        public string RECIPIENT
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string RECIPIENTOriginalValue
        {
            get { return GetOriginalValue<string>("RECIPIENT"); }
        }

        public bool RECIPIENTIsChanged
        {
            get { return GetIsChanged("RECIPIENT"); }
        }

        /// <summary>
        /// FILEPATH and FILENAME are kept separately. This class does not join them or check that
        /// one matches the other.
        /// </summary>
        public string FILEPATH
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string FILEPATHOriginalValue
        {
            get { return GetOriginalValue<string>("FILEPATH"); }
        }

        public bool FILEPATHIsChanged
        {
            get { return GetIsChanged("FILEPATH"); }
        }

        public string FILENAME
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string FILENAMEOriginalValue
        {
            get { return GetOriginalValue<string>("FILENAME"); }
        }

        public bool FILENAMEIsChanged
        {
            get { return GetIsChanged("FILENAME"); }
        }

        /// <summary>
        /// The string form of the access date, paired with ACCESSDATE below, which is a long?
        /// rather than a DateTime? as CREATEDDATE is.
        /// </summary>
        public string AccessDateStr
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string AccessDateStrOriginalValue
        {
            get { return GetOriginalValue<string>("AccessDateStr"); }
        }

        public bool AccessDateStrIsChanged
        {
            get { return GetIsChanged("AccessDateStr"); }
        }

        /// <summary>
        /// Numeric and nullable. This class does not convert between it and AccessDateStr.
        /// </summary>
        public long? ACCESSDATE
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }
        public long? ACCESSDATEOriginalValue
        {
            get { return GetOriginalValue<long?>("ACCESSDATE"); }
        }

        public bool ACCESSDATEIsChanged
        {
            get { return GetIsChanged("ACCESSDATE"); }
        }

        /// <summary>
        /// Nullable long with no bounds enforced here; any value the model accepts passes straight
        /// through.
        /// </summary>
        public long? USERRATING
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }
        public long? USERRATINGOriginalValue
        {
            get { return GetOriginalValue<long?>("USERRATING"); }
        }

        public bool USERRATINGIsChanged
        {
            get { return GetIsChanged("USERRATING"); }
        }

        public string URL
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string URLOriginalValue
        {
            get { return GetOriginalValue<string>("URL"); }
        }

        public bool URLIsChanged
        {
            get { return GetIsChanged("URL"); }
        }

        /// <summary>
        /// Unlike the created, updated and access dates, this export date has only a string form in
        /// this class.
        /// </summary>
        public string ExportDateStr
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string ExportDateStrOriginalValue
        {
            get { return GetOriginalValue<string>("ExportDateStr"); }
        }

        public bool ExportDateStrIsChanged
        {
            get { return GetIsChanged("ExportDateStr"); }
        }

        /// <summary>
        /// Non-nullable long that is set like any other column. Nothing in this class counts
        /// children to fill it.
        /// </summary>
        public long CHILDCOUNT
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }
        public long CHILDCOUNTOriginalValue
        {
            get { return GetOriginalValue<long>("CHILDCOUNT"); }
        }

        public bool CHILDCOUNTIsChanged
        {
            get { return GetIsChanged("CHILDCOUNT"); }
        }




        /// <summary>
        /// This and the three auto-properties after it are stored on the wrapper object only and
        /// have no OriginalValue or IsChanged members.
        /// </summary>
        public RESEARCHTASKVM ParentTask { get; set; }
        /// <summary>
        /// A nullable long that is separate from the tracked TEMPLATETITLE.
        /// </summary>
        public long? TEMPLATECODE { get; set; }
        /// <summary>
        /// The setter keeps the array reference it is given, so changes a caller later makes to
        /// that array show up here.
        /// </summary>
        public byte[] THUMBNAIL { get; set; }
        public bool HIDDEN { get; set; }

        /// <summary>
        /// Goes through the TASKID setter and therefore through SetValue. ParentTask is left as it
        /// was, so the two can point at different tasks.
        /// </summary>
        public void SetTaskID(long taskID)
        {
            this.TASKID = taskID;
        }

        /// <summary>
        /// Only drops the ParentTask reference. TASKID and every other tracked column keep their
        /// current values.
        /// </summary>
        public void Clear()
        {
            this.ParentTask = null;
        }


    }
}
