/*
 * Wraps a REPOSITORY model for editing and exposes each of its columns as a property that reads
 * and writes through the ModelWrapper base by a string key. Each column also gets read-only
 * accessors for its original value and its changed state. The media-link and task lists of the
 * model become change-tracking collections of wrapper objects, built in
 * InitializeCollectionProperties and each registered against the model list it came from. The
 * model must arrive with both lists non-null, or that setup throws an ArgumentException.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using System;
using System.Linq;

namespace Fenvalix.DataService.Wrappers
{
    /// <summary>
    /// Every scalar column follows the same triple: a get/set property, an ...OriginalValue getter
    /// and an ...IsChanged getter. All three pass the identical key string to the base, and they
    /// must keep doing so or they would address different entries.
    /// </summary>
    public class REPOSITORYVM : ModelWrapper<REPOSITORY>
    {
        /// <summary>
        /// Plain auto-property kept only on the wrapper. Its value never passes through SetValue,
        /// so no ...IsChanged accessor covers it.
        /// </summary>
        public CRepository ExternalRepository { get; set; }
        /// <summary>
        /// Also a plain flag on the wrapper rather than a keyed column value, so the base's
        /// original-value and changed lookups do not include it.
        /// </summary>
        public bool IsNew { get; set; }
        //=======================================================
        public REPOSITORYVM(REPOSITORY model)
            : base(model)
        {
        }
        //-------------------------------------------------------
        public long REPOSITORYID
        {
            // The key is the column name as a string, and the type argument must match the
            // column's type, here a non-nullable long. A mismatched type argument or misspelled
            // key would not be caught by the compiler, because both are only checked through the
            // base at run time.
            get { return GetValue<long>("REPOSITORYID"); }
            set { SetValue(value, "REPOSITORYID"); }
        }

        /// <summary>
        /// Uses the same "REPOSITORYID" key as the editable property and passes the lookup to the
        /// base's original-value method. No value is cached here.
        /// </summary>
        public long REPOSITORYIDOriginalValue
        {
            get { return GetOriginalValue<long>("REPOSITORYID"); }
        }

        /// <summary>
        /// The changed flag comes entirely from the base for this key. No comparison of current and
        /// original values happens in this class.
        /// </summary>
        public bool REPOSITORYIDIsChanged
        {
            get { return GetIsChanged("REPOSITORYID"); }
        }

        public string REPOSITORYNAME
        {
            get { return GetValue<string>("REPOSITORYNAME"); }
            set { SetValue(value, "REPOSITORYNAME"); }
        }

        public string REPOSITORYNAMEOriginalValue
        {
            get { return GetOriginalValue<string>("REPOSITORYNAME"); }
        }

        public bool REPOSITORYNAMEIsChanged
        {
            get { return GetIsChanged("REPOSITORYNAME"); }
        }

        public string ALTERNATEID
        {
            get { return GetValue<string>("ALTERNATEID"); }
            set { SetValue(value, "ALTERNATEID"); }
        }

        public string ALTERNATEIDOriginalValue
        {
            get { return GetOriginalValue<string>("ALTERNATEID"); }
        }

        public bool ALTERNATEIDIsChanged
        {
            get { return GetIsChanged("ALTERNATEID"); }
        }

        public string ADDRESS1
        {
            get { return GetValue<string>("ADDRESS1"); }
            set { SetValue(value, "ADDRESS1"); }
        }

        public string ADDRESS1OriginalValue
        {
            get { return GetOriginalValue<string>("ADDRESS1"); }
        }

        public bool ADDRESS1IsChanged
        {
            get { return GetIsChanged("ADDRESS1"); }
        }

        public string ADDRESS2
        {
            get { return GetValue<string>("ADDRESS2"); }
            set { SetValue(value, "ADDRESS2"); }
        }

        public string ADDRESS2OriginalValue
        {
            get { return GetOriginalValue<string>("ADDRESS2"); }
        }

        public bool ADDRESS2IsChanged
        {
            get { return GetIsChanged("ADDRESS2"); }
        }

        /// <summary>
        /// Stored as long? so a missing id reads as null instead of 0; CITYID, STATEID and
        /// COUNTRYID all follow this pattern.
        /// </summary>
        public long? CITYID
        {
            get { return GetValue<long?>("CITYID"); }
            set { SetValue(value, "CITYID"); }
        }

        public long? CITYIDOriginalValue
        {
            get { return GetOriginalValue<long?>("CITYID"); }
        }

        public bool CITYIDIsChanged
        {
            get { return GetIsChanged("CITYID"); }
        }

        /// <summary>
        /// CITY is a separate key from CITYID. Neither setter touches the other key, so setting one
        /// leaves the other as it was.
        /// </summary>
        public string CITY
        {
            get { return GetValue<string>("CITY"); }
            set { SetValue(value, "CITY"); }
        }

        public string CITYOriginalValue
        {
            get { return GetOriginalValue<string>("CITY"); }
        }

        public bool CITYIsChanged
        {
            get { return GetIsChanged("CITY"); }
        }

        public long? STATEID
        {
            get { return GetValue<long?>("STATEID"); }
            set { SetValue(value, "STATEID"); }
        }

        public long? STATEIDOriginalValue
        {
            get { return GetOriginalValue<long?>("STATEID"); }
        }

        public bool STATEIDIsChanged
        {
            get { return GetIsChanged("STATEID"); }
        }

        public string STATE
        {
            get { return GetValue<string>("STATE"); }
            set { SetValue(value, "STATE"); }
        }

        public string STATEOriginalValue
        {
            get { return GetOriginalValue<string>("STATE"); }
        }

        public bool STATEIsChanged
        {
            get { return GetIsChanged("STATE"); }
        }

        /// <summary>
        /// Postal code is plain text with no format check in this wrapper; any string, including
        /// null, is passed straight to SetValue.
        /// </summary>
        public string POSTALCODE
        {
            get { return GetValue<string>("POSTALCODE"); }
            set { SetValue(value, "POSTALCODE"); }
        }

        public string POSTALCODEOriginalValue
        {
            get { return GetOriginalValue<string>("POSTALCODE"); }
        }

        public bool POSTALCODEIsChanged
        {
            get { return GetIsChanged("POSTALCODE"); }
        }

        public long? COUNTRYID
        {
            get { return GetValue<long?>("COUNTRYID"); }
            set { SetValue(value, "COUNTRYID"); }
        }

        public long? COUNTRYIDOriginalValue
        {
            get { return GetOriginalValue<long?>("COUNTRYID"); }
        }

        public bool COUNTRYIDIsChanged
        {
            get { return GetIsChanged("COUNTRYID"); }
        }

        public string COUNTRY
        {
            get { return GetValue<string>("COUNTRY"); }
            set { SetValue(value, "COUNTRY"); }
        }

        public string COUNTRYOriginalValue
        {
            get { return GetOriginalValue<string>("COUNTRY"); }
        }

        public bool COUNTRYIsChanged
        {
            get { return GetIsChanged("COUNTRY"); }
        }

        public string PHONE1
        {
            get { return GetValue<string>("PHONE1"); }
            set { SetValue(value, "PHONE1"); }
        }

        public string PHONE1OriginalValue
        {
            get { return GetOriginalValue<string>("PHONE1"); }
        }

        public bool PHONE1IsChanged
        {
            get { return GetIsChanged("PHONE1"); }
        }

        public string PHONE2
        {
            get { return GetValue<string>("PHONE2"); }
            set { SetValue(value, "PHONE2"); }
        }

        public string PHONE2OriginalValue
        {
            get { return GetOriginalValue<string>("PHONE2"); }
        }

        public bool PHONE2IsChanged
        {
            get { return GetIsChanged("PHONE2"); }
        }

        public string EMAIL
        {
            get { return GetValue<string>("EMAIL"); }
            set { SetValue(value, "EMAIL"); }
        }

        public string EMAILOriginalValue
        {
            get { return GetOriginalValue<string>("EMAIL"); }
        }

        public bool EMAILIsChanged
        {
            get { return GetIsChanged("EMAIL"); }
        }

        public string HOMEPAGEURL
        {
            get { return GetValue<string>("HOMEPAGEURL"); }
            set { SetValue(value, "HOMEPAGEURL"); }
        }

        public string HOMEPAGEURLOriginalValue
        {
            get { return GetOriginalValue<string>("HOMEPAGEURL"); }
        }

        public bool HOMEPAGEURLIsChanged
        {
            get { return GetIsChanged("HOMEPAGEURL"); }
        }

        public string ADDRNOTES
        {
            get { return GetValue<string>("ADDRNOTES"); }
            set { SetValue(value, "ADDRNOTES"); }
        }

        public string ADDRNOTESOriginalValue
        {
            get { return GetOriginalValue<string>("ADDRNOTES"); }
        }

        public bool ADDRNOTESIsChanged
        {
            get { return GetIsChanged("ADDRNOTES"); }
        }

        /// <summary>
        /// Held as a nullable long rather than a bool, so callers read it as a number or null.
        /// </summary>
        public long? DISPLAYONEDIT
        {
            get { return GetValue<long?>("DISPLAYONEDIT"); }
            set { SetValue(value, "DISPLAYONEDIT"); }
        }

        public long? DISPLAYONEDITOriginalValue
        {
            get { return GetOriginalValue<long?>("DISPLAYONEDIT"); }
        }

        public bool DISPLAYONEDITIsChanged
        {
            get { return GetIsChanged("DISPLAYONEDIT"); }
        }

        /// <summary>
        /// The audit columns are ordinary settable keys here. Nothing in this wrapper fills them in
        /// when a value is set.
        /// </summary>
        public long? CREATEDBYID
        {
            get { return GetValue<long?>("CREATEDBYID"); }
            set { SetValue(value, "CREATEDBYID"); }
        }

        public long? CREATEDBYIDOriginalValue
        {
            get { return GetOriginalValue<long?>("CREATEDBYID"); }
        }

        public bool CREATEDBYIDIsChanged
        {
            get { return GetIsChanged("CREATEDBYID"); }
        }

        /// <summary>
        /// DateTime? lets an unset creation date stay null instead of defaulting to
        /// DateTime.MinValue.
        /// </summary>
        public DateTime? CREATEDDATE
        {
            get { return GetValue<DateTime?>("CREATEDDATE"); }
            set { SetValue(value, "CREATEDDATE"); }
        }

        public DateTime? CREATEDDATEOriginalValue
        {
            get { return GetOriginalValue<DateTime?>("CREATEDDATE"); }
        }

        public bool CREATEDDATEIsChanged
        {
            get { return GetIsChanged("CREATEDDATE"); }
        }

        public long? UPDATEDBYID
        {
            get { return GetValue<long?>("UPDATEDBYID"); }
            set { SetValue(value, "UPDATEDBYID"); }
        }

        public long? UPDATEDBYIDOriginalValue
        {
            get { return GetOriginalValue<long?>("UPDATEDBYID"); }
        }

        public bool UPDATEDBYIDIsChanged
        {
            get { return GetIsChanged("UPDATEDBYID"); }
        }

        /// <summary>
        /// Same nullable date handling as CREATEDDATE, under its own key.
        /// </summary>
        public DateTime? UPDATEDDATE
        {
            get { return GetValue<DateTime?>("UPDATEDDATE"); }
            set { SetValue(value, "UPDATEDDATE"); }
        }

        public DateTime? UPDATEDDATEOriginalValue
        {
            get { return GetOriginalValue<DateTime?>("UPDATEDDATE"); }
        }

        public bool UPDATEDDATEIsChanged
        {
            get { return GetIsChanged("UPDATEDDATE"); }
        }

        //-------------------------------------------------------

        public ChangeTrackingCollection<MediaLinkModelVM> ReposMediaLinks { get; set; }
        /// <summary>
        /// Both collections are assigned in InitializeCollectionProperties together with a
        /// RegisterCollection call. Assigning a different collection through these public setters
        /// later does not call RegisterCollection for it.
        /// </summary>
        public ChangeTrackingCollection<TaskPanelRecordVM> Tasks { get; set; }

        //-------------------------------------------------------
        protected override void InitializeCollectionProperties(REPOSITORY model)
        {
            // The null check comes first, so a missing model list fails with this message instead
            // of a null dereference inside Select.
            if (model.ReposMediaLinks == null)
                throw new ArgumentException("ReposMediaLinks cannot be null");
            // Each model item gets its own MediaLinkModelVM, in the order of the model list.
            ReposMediaLinks = new ChangeTrackingCollection<MediaLinkModelVM>(
               model.ReposMediaLinks.Select(e => new MediaLinkModelVM(e)));
            // Hands the wrapper collection and the model list it was built from to the base as a
            // pair.
            RegisterCollection(ReposMediaLinks, model.ReposMediaLinks);
            //
            if (model.Tasks == null)
                throw new ArgumentException("Tasks cannot be null");
            // Tasks is checked only after ReposMediaLinks has been built and registered. A model
            // whose Tasks is null therefore throws with ReposMediaLinks already assigned.
            Tasks = new ChangeTrackingCollection<TaskPanelRecordVM>(
               model.Tasks.Select(e => new TaskPanelRecordVM(e)));
            // Same pairing as for the media links, this time between the task wrappers and
            // model.Tasks.
            RegisterCollection(Tasks, model.Tasks);
        }
        //-------------------------------------------------------
    }
}
