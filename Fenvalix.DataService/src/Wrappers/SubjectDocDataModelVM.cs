/*
 * Wraps a SubjectDocDataModel for editing. Each scalar value is a property whose getter and setter
 * go through the ModelWrapper base helpers, and each has a matching OriginalValue and IsChanged
 * pair. The constructor hands the model to the base. The InitializeCollectionProperties hook wraps
 * the model's Subjects and MediaLinks lists element by element into ChangeTrackingCollection
 * instances and registers each one against its source list. HIDDEN and THUMBNAIL sit outside that
 * scheme as plain auto-properties. The model must carry non-null Subjects and MediaLinks lists, or
 * InitializeCollectionProperties throws.
 */
using Fenvalix.Models;
using System;
using System.Linq;

namespace Fenvalix.DataService.Wrappers
{
    /// <summary>
    /// The type argument ties the base helpers to SubjectDocDataModel, which is also the type the
    /// constructor takes and InitializeCollectionProperties receives.
    /// </summary>
    public class SubjectDocDataModelVM: ModelWrapper<SubjectDocDataModel>
    {
        /// <summary>
        /// HIDDEN is a plain auto-property kept on the wrapper alone. It does not pass through
        /// SetValue and has no OriginalValue or IsChanged companion, so no IsChanged property in
        /// this class reports a change to it.
        /// </summary>
        public bool HIDDEN { get; set; }
        /// <summary>
        /// THUMBNAIL also bypasses the base helpers. It is nullable and stays null until some
        /// caller assigns it, because nothing in this class sets it.
        /// </summary>
        public byte[]? THUMBNAIL { get; set; }

        /// <summary>
        /// All setup is left to the base constructor; this class does no work of its own here.
        /// </summary>
        public SubjectDocDataModelVM(SubjectDocDataModel model): base(model)
        {
        }
        /// <summary>
        /// Every wrapped value follows one three-member shape: this accessor pair goes through
        /// GetValue&lt;T&gt; and SetValue, the OriginalValue member calls
        /// GetOriginalValue&lt;T&gt;, and the IsChanged member passes nameof of the accessor to
        /// GetIsChanged. The type argument must match the property's declared type: long here, and
        /// long? for the nullable ids.
        /// </summary>
        public long SUBJECTDOCUMENTID
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }

        public long SUBJECTDOCUMENTIDOriginalValue => GetOriginalValue<long>();
        /// <summary>
        /// nameof keeps the key passed to GetIsChanged in step with the property name, so renaming
        /// SUBJECTDOCUMENTID renames the key with it.
        /// </summary>
        public bool SUBJECTDOCUMENTIDIsChanged => GetIsChanged(nameof(SUBJECTDOCUMENTID));
        /// <summary>
        /// DOCUMENTID and SUBJECTID are nullable, unlike SUBJECTDOCUMENTID, so they can hold no
        /// value at all, and callers reading them must handle null.
        /// </summary>
        public long? DOCUMENTID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }

        public long? DOCUMENTIDOriginalValue => GetOriginalValue<long?>();
        public bool DOCUMENTIDIsChanged => GetIsChanged(nameof(DOCUMENTID));
        public long? SUBJECTID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }

        public long? SUBJECTIDOriginalValue => GetOriginalValue<long?>();
        public bool SUBJECTIDIsChanged => GetIsChanged(nameof(SUBJECTID));
        /// <summary>
        /// TEMPLATECODE is a nullable number, while TEMPLATETITLE further down is text. The two are
        /// separate values, and this class does nothing to keep them in step.
        /// </summary>
        public long? TEMPLATECODE
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }

        public long? TEMPLATECODEOriginalValue => GetOriginalValue<long?>();
        public bool TEMPLATECODEIsChanged => GetIsChanged(nameof(TEMPLATECODE));
        /// <summary>
        /// ACTUALNAME1 to ACTUALNAME4 are annotated as non-nullable strings, but that annotation
        /// only drives compiler warnings. The setter passes whatever it is given straight to
        /// SetValue.
        /// </summary>
        public string ACTUALNAME1
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string ACTUALNAME1OriginalValue => GetOriginalValue<string>();
        public bool ACTUALNAME1IsChanged => GetIsChanged(nameof(ACTUALNAME1));
        public string ACTUALNAME2
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string ACTUALNAME2OriginalValue => GetOriginalValue<string>();
        public bool ACTUALNAME2IsChanged => GetIsChanged(nameof(ACTUALNAME2));
        public string ACTUALNAME3
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string ACTUALNAME3OriginalValue => GetOriginalValue<string>();
        public bool ACTUALNAME3IsChanged => GetIsChanged(nameof(ACTUALNAME3));
        public string ACTUALNAME4
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string ACTUALNAME4OriginalValue => GetOriginalValue<string>();
        public bool ACTUALNAME4IsChanged => GetIsChanged(nameof(ACTUALNAME4));
        /// <summary>
        /// ISPRINCIPALSUBJECT is a non-nullable bool, so its OriginalValue companion is also a bool
        /// and cannot tell an unset value from false.
        /// </summary>
        public bool ISPRINCIPALSUBJECT
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool ISPRINCIPALSUBJECTOriginalValue => GetOriginalValue<bool>();
        public bool ISPRINCIPALSUBJECTIsChanged => GetIsChanged(nameof(ISPRINCIPALSUBJECT));
        public string ROLEDESC
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string ROLEDESCOriginalValue => GetOriginalValue<string>();
        public bool ROLEDESCIsChanged => GetIsChanged(nameof(ROLEDESC));
        /// <summary>
        /// CreatedDateStr, UpdatedDateStr, CreatedBy and UpdatedBy are nullable text. This wrapper
        /// stores these date strings as given and does no parsing or formatting of its own.
        /// </summary>
        public string? CreatedDateStr
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string? CreatedDateStrOriginalValue => GetOriginalValue<string>();
        public bool CreatedDateStrIsChanged => GetIsChanged(nameof(CreatedDateStr));
        public string? UpdatedDateStr
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string? UpdatedDateStrOriginalValue => GetOriginalValue<string>();
        public bool UpdatedDateStrIsChanged => GetIsChanged(nameof(UpdatedDateStr));
        public string? CreatedBy
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string? CreatedByOriginalValue => GetOriginalValue<string>();
        public bool CreatedByIsChanged => GetIsChanged(nameof(CreatedBy));
        public string? UpdatedBy
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string? UpdatedByOriginalValue => GetOriginalValue<string>();
        public bool UpdatedByIsChanged => GetIsChanged(nameof(UpdatedBy));
        /// <summary>
        /// Latitude and longitude are held as strings, and nothing in these accessors parses or
        /// range-checks them. Any text reaches SetValue unchanged.
        /// </summary>
        public string? PLACELATITUDE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string? PLACELATITUDEOriginalValue => GetOriginalValue<string>();
        public bool PLACELATITUDEIsChanged => GetIsChanged(nameof(PLACELATITUDE));
        public string? PLACELONGITUDE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string? PLACELONGITUDEOriginalValue => GetOriginalValue<string>();
        public bool PLACELONGITUDEIsChanged => GetIsChanged(nameof(PLACELONGITUDE));
        public string? SUBJECT
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string? SUBJECTOriginalValue => GetOriginalValue<string>();
        public bool SUBJECTIsChanged => GetIsChanged(nameof(SUBJECT));
        public string? INFORMANT
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string? INFORMANTOriginalValue => GetOriginalValue<string>();
        public bool INFORMANTIsChanged => GetIsChanged(nameof(INFORMANT));
        public string? RECIPIENT
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string? RECIPIENTOriginalValue => GetOriginalValue<string>();
        public bool RECIPIENTIsChanged => GetIsChanged(nameof(RECIPIENT));
        public string? TEMPLATETITLE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string? TEMPLATETITLEOriginalValue => GetOriginalValue<string>();
        public bool TEMPLATETITLEIsChanged => GetIsChanged(nameof(TEMPLATETITLE));
        public string? RepositoryName
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string? RepositoryNameOriginalValue => GetOriginalValue<string>();
        public bool RepositoryNameIsChanged => GetIsChanged(nameof(RepositoryName));
        public string? SourceTitle
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string? SourceTitleOriginalValue => GetOriginalValue<string>();
        public bool SourceTitleIsChanged => GetIsChanged(nameof(SourceTitle));
        public string? SourceLabel
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string? SourceLabelOriginalValue => GetOriginalValue<string>();
        public bool SourceLabelIsChanged => GetIsChanged(nameof(SourceLabel));
        public string? DESCRIPTION
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string? DESCRIPTIONOriginalValue => GetOriginalValue<string>();
        public bool DESCRIPTIONIsChanged => GetIsChanged(nameof(DESCRIPTION));
        public string? REMARKS
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string? REMARKSOriginalValue => GetOriginalValue<string>();
        public bool REMARKSIsChanged => GetIsChanged(nameof(REMARKS));
        public string? ALTERNATEID
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string? ALTERNATEIDOriginalValue => GetOriginalValue<string>();
        public bool ALTERNATEIDIsChanged => GetIsChanged(nameof(ALTERNATEID));
        /// <summary>
        /// YEAR, DocumentDate and SORTDATE are plain text. Any ordering or date handling on them
        /// has to happen in code that reads these values, because this class only passes them
        /// through.
        /// </summary>
        public string? YEAR
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string? YEAROriginalValue => GetOriginalValue<string>();
        public bool YEARIsChanged => GetIsChanged(nameof(YEAR));
        public string? DocumentDate
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string? DocumentDateOriginalValue => GetOriginalValue<string>();
        public bool DocumentDateIsChanged => GetIsChanged(nameof(DocumentDate));
        public string? SORTDATE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string? SORTDATEOriginalValue => GetOriginalValue<string>();
        public bool SORTDATEIsChanged => GetIsChanged(nameof(SORTDATE));
        public string? EventType
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string? EventTypeOriginalValue => GetOriginalValue<string>();
        public bool EventTypeIsChanged => GetIsChanged(nameof(EventType));
        public string? SubEventType
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string? SubEventTypeOriginalValue => GetOriginalValue<string>();
        public bool SubEventTypeIsChanged => GetIsChanged(nameof(SubEventType));
        public string? Country
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string? CountryOriginalValue => GetOriginalValue<string>();
        public bool CountryIsChanged => GetIsChanged(nameof(Country));
        /// <summary>
        /// AdminDiv1 to AdminDiv5 are five independent nullable fields. Nothing here requires a
        /// lower level to be set before a higher one.
        /// </summary>
        public string? AdminDiv1
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string? AdminDiv1OriginalValue => GetOriginalValue<string>();
        public bool AdminDiv1IsChanged => GetIsChanged(nameof(AdminDiv1));
        public string? AdminDiv2
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string? AdminDiv2OriginalValue => GetOriginalValue<string>();
        public bool AdminDiv2IsChanged => GetIsChanged(nameof(AdminDiv2));
        public string? AdminDiv3
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string? AdminDiv3OriginalValue => GetOriginalValue<string>();
        public bool AdminDiv3IsChanged => GetIsChanged(nameof(AdminDiv3));
        public string? AdminDiv4
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string? AdminDiv4OriginalValue => GetOriginalValue<string>();
        public bool AdminDiv4IsChanged => GetIsChanged(nameof(AdminDiv4));
        public string? AdminDiv5
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string? AdminDiv5OriginalValue => GetOriginalValue<string>();
        public bool AdminDiv5IsChanged => GetIsChanged(nameof(AdminDiv5));
        /// <summary>
        /// ACCESSDATE is a nullable long while AccessDateStr is text. This class does not link
        /// them, so setting one does nothing to the other here.
        /// </summary>
        public long? ACCESSDATE
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }

        public long? ACCESSDATEOriginalValue => GetOriginalValue<long?>();
        public bool ACCESSDATEIsChanged => GetIsChanged(nameof(ACCESSDATE));
        public string? AccessDateStr
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string? AccessDateStrOriginalValue => GetOriginalValue<string>();
        public bool AccessDateStrIsChanged => GetIsChanged(nameof(AccessDateStr));
        public string? PLACESUMMARY
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string? PLACESUMMARYOriginalValue => GetOriginalValue<string>();
        public bool PLACESUMMARYIsChanged => GetIsChanged(nameof(PLACESUMMARY));
        /// <summary>
        /// USERRATING is a nullable long with no range check in this wrapper; any long or null is
        /// passed to SetValue.
        /// </summary>
        public long? USERRATING
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }

        public long? USERRATINGOriginalValue => GetOriginalValue<long?>();
        public bool USERRATINGIsChanged => GetIsChanged(nameof(USERRATING));
        public string? URL
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string? URLOriginalValue => GetOriginalValue<string>();
        public bool URLIsChanged => GetIsChanged(nameof(URL));
        public string? SubjectName
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string? SubjectNameOriginalValue => GetOriginalValue<string>();
        public bool SubjectNameIsChanged => GetIsChanged(nameof(SubjectName));
        public long? SEARCHRESULTID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }

        public long? SEARCHRESULTIDOriginalValue => GetOriginalValue<long?>();
        public bool SEARCHRESULTIDIsChanged => GetIsChanged(nameof(SEARCHRESULTID));
        public long? TASKID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }

        public long? TASKIDOriginalValue => GetOriginalValue<long?>();
        public bool TASKIDIsChanged => GetIsChanged(nameof(TASKID));
        public string? ExportDateStr
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string? ExportDateStrOriginalValue => GetOriginalValue<string>();
        public bool ExportDateStrIsChanged => GetIsChanged(nameof(ExportDateStr));
        /// <summary>
        /// CHILDCOUNT is a non-nullable long like SUBJECTDOCUMENTID, so it reads through
        /// GetValue&lt;long&gt; and its original value is a long, not a long?.
        /// </summary>
        public long CHILDCOUNT
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }

        public long CHILDCOUNTOriginalValue => GetOriginalValue<long>();
        public bool CHILDCOUNTIsChanged => GetIsChanged(nameof(CHILDCOUNT));

        /// <summary>
        /// Subjects and MediaLinks are assigned inside InitializeCollectionProperties. Their
        /// setters are plain auto-properties that call no RegisterCollection, so a collection
        /// assigned from outside is not registered against the model's lists.
        /// </summary>
        public ChangeTrackingCollection<SubjectDataLinkModelVM> Subjects { get; set; }
        public ChangeTrackingCollection<MediaLinkModelVM> MediaLinks { get; set; }

        /// <summary>
        /// This base hook turns the model's two lists into wrapper collections. Subjects is
        /// validated, built and registered before MediaLinks is checked, so a model whose
        /// MediaLinks is null still gets Subjects assigned and registered before the
        /// ArgumentException is thrown.
        /// </summary>
        protected override void InitializeCollectionProperties(SubjectDocDataModel model)
        {
            // A null list is rejected with ArgumentException rather than treated as empty. An
            // empty list passes and yields an empty collection.
            if (model.Subjects == null)
                throw new ArgumentException($"{nameof(Subjects)} cannot be null");
            // Select is deferred, so a SubjectDataLinkModelVM is built for each model element only
            // when the sequence is enumerated. Select also keeps the model list's order.
            Subjects = new ChangeTrackingCollection<SubjectDataLinkModelVM>(model.Subjects.Select(e => new SubjectDataLinkModelVM(e)));
            // RegisterCollection receives both the wrapper collection and the model's own list,
            // pairing the two. It runs right after the assignment, so the registered instance is
            // the one the Subjects property returns.
            RegisterCollection(Subjects, model.Subjects);

            // This uses the same null check as Subjects. nameof yields the property name, so the
            // message reads "MediaLinks cannot be null".
            if (model.MediaLinks == null)
                throw new ArgumentException($"{nameof(MediaLinks)} cannot be null");
            // Each model element becomes a MediaLinkModelVM, again through a deferred Select that
            // keeps the model list's order.
            MediaLinks = new ChangeTrackingCollection<MediaLinkModelVM>(model.MediaLinks.Select(e => new MediaLinkModelVM(e)));
            // The new collection is registered against model.MediaLinks, mirroring the Subjects
            // steps, so both registered instances are the ones the properties return.
            RegisterCollection(MediaLinks, model.MediaLinks);
        }
    }
}
