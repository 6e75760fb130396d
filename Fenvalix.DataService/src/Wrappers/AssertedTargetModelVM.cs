/*
 * Wraps an AssertedTargetModel record for editing, exposing each of its fields as a property with
 * a matching original value and a changed flag, all read and written through the ModelWrapper base
 * helpers. InitializeCollectionProperties turns the model's sub-group, tree row and media link
 * lists into change-tracking collections of wrappers and registers each against its model list,
 * throwing if a list is null. Beside the tracked fields sits a set of plain auto-properties that
 * bypass those helpers. CopyATM overwrites this record with another's contents field by field,
 * refills the tree and media collections, then matches SubGroups to the source's length and copies
 * each sub-group recursively.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.Models;
using System;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using System.Text;

namespace Fenvalix.DataService.Wrappers
{
    /// <summary>
    /// Each wrapped field uses the same three members: a read-write property whose getter and
    /// setter call GetValue and SetValue without a name argument, an ...OriginalValue property from
    /// GetOriginalValue, and an ...IsChanged property from GetIsChanged. Adding a field means
    /// copying that block with only the type and names changed, and adding a line to CopyATM if
    /// copies should carry it.
    /// </summary>
    public class AssertedTargetModelVM : ModelWrapper<AssertedTargetModel>
    {
        /// <summary>
        /// The model is handed straight to the base constructor with no checks of its own, so a
        /// null model or null lists are dealt with only by the base class and by
        /// InitializeCollectionProperties.
        /// </summary>
        public AssertedTargetModelVM(AssertedTargetModel model) : base(model)
        {
        }

        /// <summary>
        /// First of the tracked fields; the three-member block it starts repeats for every model
        /// field down to IsObsolete.
        /// </summary>
        public bool IsTargetItem
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }
        public bool IsTargetItemOriginalValue => GetOriginalValue<bool>();
        public bool IsTargetItemIsChanged => GetIsChanged();

        /// <summary>
        /// CopyATM leaves ItemID and ParentItemID untouched, so a copy keeps its own values for
        /// both, and each sub-group CopyATM has to create gets ItemID -1 with this record's ItemID
        /// as its ParentItemID.
        /// </summary>
        public long ItemID
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }
        public long ItemIDOriginalValue => GetOriginalValue<long>();
        public bool ItemIDIsChanged => GetIsChanged();

        public long? ParentItemID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }
        public long? ParentItemIDOriginalValue => GetOriginalValue<long?>();
        public bool ParentItemIDIsChanged => GetIsChanged();

        public long? DOCUMENTID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }
        public long? DOCUMENTIDOriginalValue => GetOriginalValue<long?>();
        public bool DOCUMENTIDIsChanged => GetIsChanged();

        /// <summary>
        /// AssertType and PARENTCHILD are the only enum-typed tracked fields; CopyATM copies both
        /// by plain assignment like the rest.
        /// </summary>
        public EAssertionSubjType AssertType
        {
            get { return GetValue<EAssertionSubjType>(); }
            set { SetValue(value); }
        }
        public EAssertionSubjType AssertTypeOriginalValue => GetOriginalValue<EAssertionSubjType>();
        public bool AssertTypeIsChanged => GetIsChanged();

        public long? TargetTypeCode
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }
        public long? TargetTypeCodeOriginalValue => GetOriginalValue<long?>();
        public bool TargetTypeCodeIsChanged => GetIsChanged();

        public string TargetTitle
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string TargetTitleOriginalValue => GetOriginalValue<string>();
        public bool TargetTitleIsChanged => GetIsChanged();

        public string TargetSubjectTitle
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string TargetSubjectTitleOriginalValue => GetOriginalValue<string>();
        public bool TargetSubjectTitleIsChanged => GetIsChanged();

        public bool TargetTitleLocked
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }
        public bool TargetTitleLockedOriginalValue => GetOriginalValue<bool>();
        public bool TargetTitleLockedIsChanged => GetIsChanged();

        /// <summary>
        /// TargetDATE is held as text and TargetSORTDATE as an int; nothing in this class derives
        /// one from the other, so they are stored, tracked and copied independently.
        /// </summary>
        public string TargetDATE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string TargetDATEOriginalValue => GetOriginalValue<string>();
        public bool TargetDATEIsChanged => GetIsChanged();

        public int TargetSORTDATE
        {
            get { return GetValue<int>(); }
            set { SetValue(value); }
        }
        public int TargetSORTDATEOriginalValue => GetOriginalValue<int>();
        public bool TargetSORTDATEIsChanged => GetIsChanged();

        public string PLACESUMMARY
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string PLACESUMMARYOriginalValue => GetOriginalValue<string>();
        public bool PLACESUMMARYIsChanged => GetIsChanged();

        public string PLACEDETAIL
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string PLACEDETAILOriginalValue => GetOriginalValue<string>();
        public bool PLACEDETAILIsChanged => GetIsChanged();

        public string DESCRIPTION
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string DESCRIPTIONOriginalValue => GetOriginalValue<string>();
        public bool DESCRIPTIONIsChanged => GetIsChanged();

        public string REMARKS
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string REMARKSOriginalValue => GetOriginalValue<string>();
        public bool REMARKSIsChanged => GetIsChanged();

        public bool IsMainEvent
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }
        public bool IsMainEventOriginalValue => GetOriginalValue<bool>();
        public bool IsMainEventIsChanged => GetIsChanged();

        public string TIP
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string TIPOriginalValue => GetOriginalValue<string>();
        public bool TIPIsChanged => GetIsChanged();

        public long? CREATEDBYID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }
        public long? CREATEDBYIDOriginalValue => GetOriginalValue<long?>();
        public bool CREATEDBYIDIsChanged => GetIsChanged();

        /// <summary>
        /// CREATEDDATE and UPDATEDDATE are nullable DateTime values, while CreatedDate and
        /// UpdatedDate further down are separate string fields; each is tracked and copied on its
        /// own, with no conversion between them here.
        /// </summary>
        public DateTime? CREATEDDATE
        {
            get { return GetValue<DateTime?>(); }
            set { SetValue(value); }
        }
        public DateTime? CREATEDDATEOriginalValue => GetOriginalValue<DateTime?>();
        public bool CREATEDDATEIsChanged => GetIsChanged();

        public long? UPDATEDBYID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }
        public long? UPDATEDBYIDOriginalValue => GetOriginalValue<long?>();
        public bool UPDATEDBYIDIsChanged => GetIsChanged();

        public DateTime? UPDATEDDATE
        {
            get { return GetValue<DateTime?>(); }
            set { SetValue(value); }
        }
        public DateTime? UPDATEDDATEOriginalValue => GetOriginalValue<DateTime?>();
        public bool UPDATEDDATEIsChanged => GetIsChanged();

        public string CreatedDate
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string CreatedDateOriginalValue => GetOriginalValue<string>();
        public bool CreatedDateIsChanged => GetIsChanged();

        public string UpdatedDate
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string UpdatedDateOriginalValue => GetOriginalValue<string>();
        public bool UpdatedDateIsChanged => GetIsChanged();

        /// <summary>
        /// The subject, sequence and role code fields are all nullable longs, so an unset value
        /// reads back as null rather than 0.
        /// </summary>
        public long? SUBJECT1TYPE
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }
        public long? SUBJECT1TYPEOriginalValue => GetOriginalValue<long?>();
        public bool SUBJECT1TYPEIsChanged => GetIsChanged();

        public long? SUBJECT1ID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }
        public long? SUBJECT1IDOriginalValue => GetOriginalValue<long?>();
        public bool SUBJECT1IDIsChanged => GetIsChanged();

        public long? SEQUENCENO
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }
        public long? SEQUENCENOOriginalValue => GetOriginalValue<long?>();
        public bool SEQUENCENOIsChanged => GetIsChanged();

        public long? SUBJECT2TYPE
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }
        public long? SUBJECT2TYPEOriginalValue => GetOriginalValue<long?>();
        public bool SUBJECT2TYPEIsChanged => GetIsChanged();

        public long? SUBJECT2ID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }
        public long? SUBJECT2IDOriginalValue => GetOriginalValue<long?>();
        public bool SUBJECT2IDIsChanged => GetIsChanged();

        public long? ROLE1CODE
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }
        public long? ROLE1CODEOriginalValue => GetOriginalValue<long?>();
        public bool ROLE1CODEIsChanged => GetIsChanged();

        public long? ROLE2CODE
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }
        public long? ROLE2CODEOriginalValue => GetOriginalValue<long?>();
        public bool ROLE2CODEIsChanged => GetIsChanged();

        public string RATIONALE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string RATIONALEOriginalValue => GetOriginalValue<string>();
        public bool RATIONALEIsChanged => GetIsChanged();

        public string INFORMANT
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string INFORMANTOriginalValue => GetOriginalValue<string>();
        public bool INFORMANTIsChanged => GetIsChanged();

        public long? INFORATING
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }
        public long? INFORATINGOriginalValue => GetOriginalValue<long?>();
        public bool INFORATINGIsChanged => GetIsChanged();

        public string EVIDENCEASSESSMENT
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string EVIDENCEASSESSMENTOriginalValue => GetOriginalValue<string>();
        public bool EVIDENCEASSESSMENTIsChanged => GetIsChanged();

        public bool ISPRINCIPAL
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }
        public bool ISPRINCIPALOriginalValue => GetOriginalValue<bool>();
        public bool ISPRINCIPALIsChanged => GetIsChanged();

        public string CAUSE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string CAUSEOriginalValue => GetOriginalValue<string>();
        public bool CAUSEIsChanged => GetIsChanged();

        public string AGE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string AGEOriginalValue => GetOriginalValue<string>();
        public bool AGEIsChanged => GetIsChanged();

        public EParentChild PARENTCHILD
        {
            get { return GetValue<EParentChild>(); }
            set { SetValue(value); }
        }
        public EParentChild PARENTCHILDOriginalValue => GetOriginalValue<EParentChild>();
        public bool PARENTCHILDIsChanged => GetIsChanged();

        public string SOURCEDETAIL
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string SOURCEDETAILOriginalValue => GetOriginalValue<string>();
        public bool SOURCEDETAILIsChanged => GetIsChanged();

        public string SOURCEDETAILCOMMENTS
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string SOURCEDETAILCOMMENTSOriginalValue => GetOriginalValue<string>();
        public bool SOURCEDETAILCOMMENTSIsChanged => GetIsChanged();

        public string AKANOTE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string AKANOTEOriginalValue => GetOriginalValue<string>();
        public bool AKANOTEIsChanged => GetIsChanged();

        public string TITLE2
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string TITLE2OriginalValue => GetOriginalValue<string>();
        public bool TITLE2IsChanged => GetIsChanged();

        public string SubjectName
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string SubjectNameOriginalValue => GetOriginalValue<string>();
        public bool SubjectNameIsChanged => GetIsChanged();

        public string ActualName
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string ActualNameOriginalValue => GetOriginalValue<string>();
        public bool ActualNameIsChanged => GetIsChanged();

        public string Role1
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string Role1OriginalValue => GetOriginalValue<string>();
        public bool Role1IsChanged => GetIsChanged();

        public string Role2
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string Role2OriginalValue => GetOriginalValue<string>();
        public bool Role2IsChanged => GetIsChanged();

        public string Sex
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string SexOriginalValue => GetOriginalValue<string>();
        public bool SexIsChanged => GetIsChanged();

        public string Surname
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string SurnameOriginalValue => GetOriginalValue<string>();
        public bool SurnameIsChanged => GetIsChanged();

        public string GivenName
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string GivenNameOriginalValue => GetOriginalValue<string>();
        public bool GivenNameIsChanged => GetIsChanged();

        public string Prefix
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string PrefixOriginalValue => GetOriginalValue<string>();
        public bool PrefixIsChanged => GetIsChanged();

        public string Suffix
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string SuffixOriginalValue => GetOriginalValue<string>();
        public bool SuffixIsChanged => GetIsChanged();

        public string ActualSurname
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string ActualSurnameOriginalValue => GetOriginalValue<string>();
        public bool ActualSurnameIsChanged => GetIsChanged();

        public string ActualGiven
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string ActualGivenOriginalValue => GetOriginalValue<string>();
        public bool ActualGivenIsChanged => GetIsChanged();

        public string ActualPrefix
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string ActualPrefixOriginalValue => GetOriginalValue<string>();
        public bool ActualPrefixIsChanged => GetIsChanged();

        public string ActualSuffix
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string ActualSuffixOriginalValue => GetOriginalValue<string>();
        public bool ActualSuffixIsChanged => GetIsChanged();

        public string TargetTypeName
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string TargetTypeNameOriginalValue => GetOriginalValue<string>();
        public bool TargetTypeNameIsChanged => GetIsChanged();

        public bool IsUserdefineable
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }
        public bool IsUserdefineableOriginalValue => GetOriginalValue<bool>();
        public bool IsUserdefineableIsChanged => GetIsChanged();

        public string UpdatedBy
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string UpdatedByOriginalValue => GetOriginalValue<string>();
        public bool UpdatedByIsChanged => GetIsChanged();

        public string CreatedBy
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string CreatedByOriginalValue => GetOriginalValue<string>();
        public bool CreatedByIsChanged => GetIsChanged();

        public string DocumentDate
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string DocumentDateOriginalValue => GetOriginalValue<string>();
        public bool DocumentDateIsChanged => GetIsChanged();

        public string DocumentType
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string DocumentTypeOriginalValue => GetOriginalValue<string>();
        public bool DocumentTypeIsChanged => GetIsChanged();

        public bool IsExisting
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }
        public bool IsExistingOriginalValue => GetOriginalValue<bool>();
        public bool IsExistingIsChanged => GetIsChanged();

        public bool IsObsolete
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }
        public bool IsObsoleteOriginalValue => GetOriginalValue<bool>();
        public bool IsObsoleteIsChanged => GetIsChanged();

        /// <summary>
        /// Built by InitializeCollectionProperties from the model's sub-group list; CopyATM then
        /// grows or trims this same collection in place rather than assigning a new one, so the
        /// collection registered there stays the one this property returns.
        /// </summary>
        public ChangeTrackingCollection<AssertedTargetModelVM> SubGroups { get; set; }
        // Flag to determine if a href should be constructed for existing inline document
        public bool DocDateForEvent { get; set; } = false;
        /// <summary>
        /// Like DocDateForEvent, these and the auto-properties below are plain fields of the
        /// wrapper: they do not go through GetValue or SetValue and have no OriginalValue or
        /// IsChanged partner. CopyATM assigns each of them explicitly.
        /// </summary>
        public bool RoleIsRelation { get; set; } = false;
        public bool HadChanges { get; set; } = false;
        // For "child-to-parents" that only need parents, at least for now;
        // NOTE: Now the parent-to-children uses this as well
        public EVENTTYPELOOKUP eventTypeRec { get; set; } = null;
        // For when an event is made a 'prime source'
        public bool PrimeSource { get; set; } = false;
        // For when an event is concluded
        public bool HIDDEN { get; set; } = false;

        /// <summary>
        /// Page, Line and Column start as empty strings rather than null, so a fresh wrapper can be
        /// concatenated or length-tested without a null check; CopyATM can still set them to null
        /// if the source holds null.
        /// </summary>
        public string Page { get; set; } = "";
        public string Line { get; set; } = "";
        public string Column { get; set; } = "";
        /// <summary>
        /// Each instance starts with its own empty StringBuilder from the initializer.
        /// </summary>
        public StringBuilder EventSummary { get; set; } = new StringBuilder();
        // For INDI
        public long RIN { get; set; } = -1;
        // For "misc" types
        public string BMD { get; set; } = "";
        // For "DocumentFiling" types
        public string FilingRef { get; set; } = "";
        /// <summary>
        /// Handles the three lists in turn, each step checking the list, building a
        /// ChangeTrackingCollection with one new wrapper per element in list order, then
        /// registering the pair. Because the checks run in this order, a model with several null
        /// lists reports SubGroups first, and a throw on a later list leaves the collections built
        /// before it already assigned.
        /// </summary>
        protected override void InitializeCollectionProperties(AssertedTargetModel model)
        {
            // A null list is rejected with an ArgumentException naming the list, instead of
            // reaching Select, which would throw a less specific ArgumentNullException.
            if (model.SubGroups == null)
            {
                throw new ArgumentException($"{nameof(model.SubGroups)} cannot be null");
            }

            // Every sub-group element gets a new AssertedTargetModelVM, so nested sub-groups are
            // wrapped by this same class; for a model with two sub-groups, SubGroups holds two
            // wrappers at indices matching model.SubGroups[0] and [1].
            SubGroups = new ChangeTrackingCollection<AssertedTargetModelVM>(model.SubGroups
               .Select(e => new AssertedTargetModelVM(e)));
            // Registration pairs the wrapper collection with the model list it mirrors, so it must
            // follow construction, and the property must not be replaced later or the registered
            // collection would no longer be the one SubGroups returns.
            RegisterCollection(SubGroups, model.SubGroups);

            // The same check, wrap and register steps repeat for TreeRecord here and MediaLinks
            // below, with TreeGridRecordVM and MediaLinkModelVM wrapping the elements.
            if (model.TreeRecord == null)
            {
                throw new ArgumentException($"{nameof(model.TreeRecord)} cannot be null");
            }
            TreeRecord = new ChangeTrackingCollection<TreeGridRecordVM>(model.TreeRecord
               .Select(e => new TreeGridRecordVM(e)));
            RegisterCollection(TreeRecord, model.TreeRecord);

            if (model.MediaLinks == null)
            {
                throw new ArgumentException($"{nameof(model.MediaLinks)} cannot be null");
            }

            MediaLinks = new ChangeTrackingCollection<MediaLinkModelVM>(model.MediaLinks
               .Select(e => new MediaLinkModelVM(e)));
            RegisterCollection(MediaLinks, model.MediaLinks);
        }
        /// <summary>
        /// Declared after the method but assigned in InitializeCollectionProperties; CopyATM clears
        /// and refills both rather than assigning them, for the same registration reason as
        /// SubGroups.
        /// </summary>
        public ChangeTrackingCollection<TreeGridRecordVM> TreeRecord { get; set; }
        public ChangeTrackingCollection<MediaLinkModelVM> MediaLinks { get; set; }
		/// <summary>
		/// Makes this record a copy of srcATM while keeping its own ItemID, ParentItemID and
		/// collection objects. Tracked fields go through their setters, TreeRecord and MediaLinks
		/// are refilled with the source's items, plain properties are assigned directly, and
		/// SubGroups is matched to the source's count and copied recursively. srcATM and its three
		/// collections must be non-null, since each is read without a check.
		/// </summary>
		public void CopyATM(AssertedTargetModelVM srcATM)
		{
			// Tracked fields are assigned through their property setters, so every assignment
			// passes through SetValue just as an edit would, even when the copied value equals the
			// current one.
			IsTargetItem = srcATM.IsTargetItem;
			DOCUMENTID = srcATM.DOCUMENTID;
			AssertType = srcATM.AssertType;
			TargetTypeCode = srcATM.TargetTypeCode;
			TargetTitle = srcATM.TargetTitle;
			TargetSubjectTitle = srcATM.TargetSubjectTitle;
			TargetTitleLocked = srcATM.TargetTitleLocked;
			TargetDATE = srcATM.TargetDATE;
			TargetSORTDATE = srcATM.TargetSORTDATE;
			PLACESUMMARY = srcATM.PLACESUMMARY;
			PLACEDETAIL = srcATM.PLACEDETAIL;
			DESCRIPTION = srcATM.DESCRIPTION;
			REMARKS = srcATM.REMARKS;
			IsMainEvent = srcATM.IsMainEvent;
			TIP = srcATM.TIP;
			CREATEDBYID = srcATM.CREATEDBYID;
			CREATEDDATE = srcATM.CREATEDDATE;
			UPDATEDBYID = srcATM.UPDATEDBYID;
			UPDATEDDATE = srcATM.UPDATEDDATE;
			CreatedDate = srcATM.CreatedDate;
			UpdatedDate = srcATM.UpdatedDate;
			SUBJECT1TYPE = srcATM.SUBJECT1TYPE;
			SUBJECT1ID = srcATM.SUBJECT1ID;
			SEQUENCENO = srcATM.SEQUENCENO;
			SUBJECT2TYPE = srcATM.SUBJECT2TYPE;
			SUBJECT2ID = srcATM.SUBJECT2ID;
			ROLE1CODE = srcATM.ROLE1CODE;
			ROLE2CODE = srcATM.ROLE2CODE;
			RATIONALE = srcATM.RATIONALE;
			INFORMANT = srcATM.INFORMANT;
			INFORATING = srcATM.INFORATING;
			EVIDENCEASSESSMENT = srcATM.EVIDENCEASSESSMENT;
			ISPRINCIPAL = srcATM.ISPRINCIPAL;
			CAUSE = srcATM.CAUSE;
			AGE = srcATM.AGE;
			PARENTCHILD = srcATM.PARENTCHILD;
			SOURCEDETAIL = srcATM.SOURCEDETAIL;
			SOURCEDETAILCOMMENTS = srcATM.SOURCEDETAILCOMMENTS;
			AKANOTE = srcATM.AKANOTE;
			TITLE2 = srcATM.TITLE2;
			SubjectName = srcATM.SubjectName;
			ActualName = srcATM.ActualName;
			Role1 = srcATM.Role1;
			Role2 = srcATM.Role2;
			Sex = srcATM.Sex;
			Surname = srcATM.Surname;
			GivenName = srcATM.GivenName;
			Prefix = srcATM.Prefix;
			Suffix = srcATM.Suffix;
			ActualSurname = srcATM.ActualSurname;
			ActualGiven = srcATM.ActualGiven;
			ActualPrefix = srcATM.ActualPrefix;
			ActualSuffix = srcATM.ActualSuffix;
			TargetTypeName = srcATM.TargetTypeName;
			IsUserdefineable = srcATM.IsUserdefineable;
			// TreeRecord and MediaLinks take the source's items into this record's own collections,
			// registered in InitializeCollectionProperties, so this record's model lists follow them
			// and adding or removing an item on one record leaves the other's lists alone.
			TreeRecord.Clear();
			// The source's wrapper objects themselves are added, not new wrappers, so for a source
			// with three tree rows TreeRecord ends with those same three objects in the same
			// order, and an edit made through one of them is seen from both records.
			foreach (TreeGridRecordVM treeRec in srcATM.TreeRecord) TreeRecord.Add(treeRec);
			MediaLinks.Clear();
			foreach (MediaLinkModelVM mediaLink in srcATM.MediaLinks) MediaLinks.Add(mediaLink);
			UpdatedBy = srcATM.UpdatedBy;
			CreatedBy = srcATM.CreatedBy;
			DocumentDate = srcATM.DocumentDate;
			DocumentType = srcATM.DocumentType;
			IsExisting = srcATM.IsExisting;
			IsObsolete = srcATM.IsObsolete;
			// From here on the assignments go to the plain auto-properties, which store the value
			// with no change tracking.
			DocDateForEvent = srcATM.DocDateForEvent;
			Page = srcATM.Page;
			Line = srcATM.Line;
			Column = srcATM.Column;
			EventSummary = srcATM.EventSummary;
			RoleIsRelation = srcATM.RoleIsRelation;
			RIN = srcATM.RIN;
			BMD = srcATM.BMD;
			FilingRef = srcATM.FilingRef;
			HadChanges = srcATM.HadChanges;
			eventTypeRec = srcATM.eventTypeRec;
			PrimeSource = srcATM.PrimeSource;
			AGE = srcATM.AGE;
			HIDDEN = srcATM.HIDDEN;
			// NOTE: We don't expect more than two levels currently
			var n = srcATM.SubGroups.Count;
            // Walks the source's sub-groups by index: where this record already has a sub-group at
            // index i it is reused, otherwise a placeholder is appended first, and either way
            // CopyATM on it copies the source sub-group. With 3 source sub-groups and 1 here,
            // index 0 is reused while indices 1 and 2 are appended then filled.
            for (int i = 0; i < n; i++)
            {
				if (i >= SubGroups.Count)
				{
					// Count can only equal i here, since each earlier pass found or added one
					// item, so Add places the new sub-group exactly at index i. Its model's ItemID
					// -1 and ParentItemID are what it keeps, because CopyATM overwrites neither.
					SubGroups.Add(new AssertedTargetModelVM(new AssertedTargetModel { ItemID = -1, ParentItemID = ItemID }));
				}
				// The recursive call applies the same merge one level down, so a nested sub-group
				// list is resized and copied the same way.
				SubGroups[i].CopyATM(srcATM.SubGroups[i]);
			}
			// NOTE: Surplus atm should be removed last to first
			if (n < SubGroups.Count)
			{
				// Removal runs from the last index down to n, so each RemoveAt hits the current
				// end and no surviving index shifts. With n = 1 and 3 sub-groups here, it removes
				// index 2 then index 1 and keeps index 0; with n = 0 every sub-group is removed.
				for (int i = SubGroups.Count; i > n; i--)
				{
					// Subtracts one because i starts at Count, one past the last valid index.
					SubGroups.RemoveAt(i - 1);
				}
			}	
		}    
    }
}
