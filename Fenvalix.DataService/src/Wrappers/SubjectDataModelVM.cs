/*
 * Wraps a SubjectDataModel in a change-tracking view model for one subject record. Its text
 * columns are read and written through the ModelWrapper base's GetValue and SetValue, and each
 * column also exposes its original value and a changed flag. The two Initialize overrides wrap the
 * model's SUBJECT and every child list in view models, register them with the base, and throw
 * ArgumentException when any of them is null. RegenAsNew sets the subject's ID to -1 and rewrites
 * matching SUBJECT1ID values in the SubGroups of Events, Families and Groups, so the subject and
 * its assertions still refer to each other. GetFullName builds a display name through TextUtils.
 */
using System;
using System.Linq;
using Fenvalix.Common;
using Fenvalix.Models;

namespace Fenvalix.DataService.Wrappers
{
    public class SubjectDataModelVM : ModelWrapper<SubjectDataModel>
    {
        /// <summary>
        /// Holds the subject's ID as it was just before RegenAsNew overwrote it, and
        /// UpdateAssertions matches children against this value. It stays 0 until RegenAsNew has
        /// run, so UpdateAssertions is only meaningful when called from RegenAsNew after the
        /// capture.
        /// </summary>
        private long origID;
        public bool IsNew { get; set; }                         // property used to transmit attribute back to caller

        /// <summary>
        /// Traverses a list of AssertedTargetModels and changes childrem associated with the original ID of the subject
        /// this ensures that when new subject is commited back to db all assertions are correctly recorded
        /// Note the one level of grandchildren
        /// </summary>
        private void UpdateAssertions(ChangeTrackingCollection<AssertedTargetModelVM> targets)
        {
            // Only the SubGroups of each target and the SubGroups of those are examined. The
            // target's own SUBJECT1ID is left as it is, and nothing deeper than those two levels
            // is visited.
            foreach (var t in targets)
            {
                // A null SubGroups list is skipped. An empty list simply does nothing.
                if (t.SubGroups != null)
                {
                    foreach (AssertedTargetModelVM sg in t.SubGroups)
                    {
                        // For example, with origID 42 a child whose SUBJECT1ID is 42 becomes -1,
                        // while one holding 17 keeps 17. The -1 matches the value RegenAsNew gives
                        // SUBJECT.SUBJECTID, so the child still points at the renumbered subject.
                        if (sg.SUBJECT1ID == origID)
                            sg.SUBJECT1ID = -1;
                        // Grandchildren get the same match-and-replace rule as the children above,
                        // with their own null check.
                        if (sg.SubGroups != null)
                        {
                            foreach (AssertedTargetModelVM ssg in sg.SubGroups)
                            {
                                if (ssg.SUBJECT1ID == origID)
                                    ssg.SUBJECT1ID = -1;
                            }
                        }
                    }
                }
            }
        }

        // renumbers the subject as new
        public bool RegenAsNew()
        {
            // The capture must come before the overwrite below. If the order were swapped, origID
            // would be -1 and no child still holding the old ID would be rewritten. A second call
            // captures -1, which turns -1 into -1 and so changes nothing.
            origID = SUBJECT.SUBJECTID;
            // -1 is the ID the subject carries from here on, and UpdateAssertions copies it into
            // matching children.
            SUBJECT.SUBJECTID = -1;
            // need to update assertions to maintain integrity
            if (Events != null)
                UpdateAssertions(Events);
            // Each collection is null-checked separately because the setters are public and can be
            // cleared after initialization. Any non-null collection is still processed.
            if (Families != null)
                UpdateAssertions(Families);
            if (Groups != null)
                UpdateAssertions(Groups);

            // Returns true whenever it completes. No path in this method returns false.
            return true;
        }


        /// <summary>
        /// Formats a name 
        /// </summary>
        /// <returns>formated fullname representation</returns>
        /// 
        public string GetFullName()
        {
            // Passes the four name parts and SUBJECTTYPE, cast to ESubjectType, to
            // TextUtils.BuildFullName. SUBJECT must already be set, which
            // InitializeComplexProperties does.
            return TextUtils.BuildFullName(SUBJECT.Name1, SUBJECT.Name2, SUBJECT.Name3, SUBJECT.Name4, (ESubjectType)SUBJECT.SUBJECTTYPE);
        }


        /// <summary>
        /// Initializes a new instance of SubjectDataModelVM
        /// </summary>
        /// <param name="model">SubjectDataModel</param>
        public SubjectDataModelVM(SubjectDataModel model) : base(model)
        {
        }

        /// <summary>
        /// Each column here follows one three-member pattern. The value is read and written through
        /// the base's GetValue and SetValue, the OriginalValue member reads GetOriginalValue, and
        /// the IsChanged member passes the column name to GetIsChanged.
        /// </summary>
        public string SYNCID1
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        /// <summary>
        /// Reports what the base holds as the column's original value, which can differ from
        /// SYNCID1 once SetValue has been called.
        /// </summary>
        public string SYNCID1OriginalValue
        { get { return GetOriginalValue<string>(); } }

        /// <summary>
        /// nameof keeps the string passed to GetIsChanged in step with the property's name if the
        /// property is renamed.
        /// </summary>
        public bool SYNCID1IsChanged
        { get { return GetIsChanged(nameof(SYNCID1)); } }

        /// <summary>
        /// SYNCID2 through SYNCID4 repeat the SYNCID1 pattern exactly, each bound to its own column
        /// name.
        /// </summary>
        public string SYNCID2
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string SYNCID2OriginalValue
        { get { return GetOriginalValue<string>(); } }

        public bool SYNCID2IsChanged
        { get { return GetIsChanged(nameof(SYNCID2)); } }

        public string SYNCID3
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string SYNCID3OriginalValue
        { get { return GetOriginalValue<string>(); } }

        public bool SYNCID3IsChanged
        { get { return GetIsChanged(nameof(SYNCID3)); } }

        public string SYNCID4
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string SYNCID4OriginalValue
        { get { return GetOriginalValue<string>(); } }

        public bool SYNCID4IsChanged
        { get { return GetIsChanged(nameof(SYNCID4)); } }

        /// <summary>
        /// The Custom…Columns strings use the same value, OriginalValue and IsChanged trio as the
        /// SYNCID columns. Adding a column means adding all three members with matching names.
        /// </summary>
        public string CustomGenericColumns
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string CustomGenericColumnsOriginalValue
        { get { return GetOriginalValue<string>(); } }

        public bool CustomGenericColumnsIsChanged
        { get { return GetIsChanged(nameof(CustomGenericColumns)); } }

        public string CustomCensusColumns
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string CustomCensusColumnsOriginalValue
        { get { return GetOriginalValue<string>(); } }

        public bool CustomCensusColumnsIsChanged
        { get { return GetIsChanged(nameof(CustomCensusColumns)); } }

        public string CustomDirColumns
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string CustomDirColumnsOriginalValue
        { get { return GetOriginalValue<string>(); } }

        public bool CustomDirColumnsIsChanged
        { get { return GetIsChanged(nameof(CustomDirColumns)); } }

        public string CustomCivilColumns
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string CustomCivilColumnsOriginalValue
        { get { return GetOriginalValue<string>(); } }

        public bool CustomCivilColumnsIsChanged
        { get { return GetIsChanged(nameof(CustomCivilColumns)); } }

        public string CustomReligiousColumns
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string CustomReligiousColumnsOriginalValue
        { get { return GetOriginalValue<string>(); } }

        public bool CustomReligiousColumnsIsChanged
        { get { return GetIsChanged(nameof(CustomReligiousColumns)); } }

        public string CustomLandColumns
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string CustomLandColumnsOriginalValue
        { get { return GetOriginalValue<string>(); } }

        public bool CustomLandColumnsIsChanged
        { get { return GetIsChanged(nameof(CustomLandColumns)); } }

        /// <summary>
        /// Like the other columns, CustomNewsColumns is a plain string handed to the base, and this
        /// class never parses or validates it.
        /// </summary>
        public string CustomNewsColumns
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string CustomNewsColumnsOriginalValue
        { get { return GetOriginalValue<string>(); } }

        public bool CustomNewsColumnsIsChanged
        { get { return GetIsChanged(nameof(CustomNewsColumns)); } }

        public string CustomCommunicationColumns
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string CustomCommunicationColumnsOriginalValue
        { get { return GetOriginalValue<string>(); } }

        public bool CustomCommunicationColumnsIsChanged
        { get { return GetIsChanged(nameof(CustomCommunicationColumns)); } }

        public string CustomBusinessColumns
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string CustomBusinessColumnsOriginalValue
        { get { return GetOriginalValue<string>(); } }

        public bool CustomBusinessColumnsIsChanged
        { get { return GetIsChanged(nameof(CustomBusinessColumns)); } }

        public string CustomHistColumns
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string CustomHistColumnsOriginalValue
        { get { return GetOriginalValue<string>(); } }

        public bool CustomHistColumnsIsChanged
        { get { return GetIsChanged(nameof(CustomHistColumns)); } }

        public string CustomOtherColumns
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string CustomOtherColumnsOriginalValue
        { get { return GetOriginalValue<string>(); } }

        public bool CustomOtherColumnsIsChanged
        { get { return GetIsChanged(nameof(CustomOtherColumns)); } }

        /// <summary>
        /// CustomImageColumns follows the same base-backed pattern, so its change state comes only
        /// from GetIsChanged.
        /// </summary>
        public string CustomImageColumns
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string CustomImageColumnsOriginalValue
        { get { return GetOriginalValue<string>(); } }

        public bool CustomImageColumnsIsChanged
        { get { return GetIsChanged(nameof(CustomImageColumns)); } }

        public string CustomEventColumns
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string CustomEventColumnsOriginalValue
        { get { return GetOriginalValue<string>(); } }

        public bool CustomEventColumnsIsChanged
        { get { return GetIsChanged(nameof(CustomEventColumns)); } }

        public string CustomFamilyColumns
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string CustomFamilyColumnsOriginalValue
        { get { return GetOriginalValue<string>(); } }

        public bool CustomFamilyColumnsIsChanged
        { get { return GetIsChanged(nameof(CustomFamilyColumns)); } }

        public string CustomGroupColumns
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string CustomGroupColumnsOriginalValue
        { get { return GetOriginalValue<string>(); } }

        public bool CustomGroupColumnsIsChanged
        { get { return GetIsChanged(nameof(CustomGroupColumns)); } }

        public string CustomResearchColumns
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string CustomResearchColumnsOriginalValue
        { get { return GetOriginalValue<string>(); } }

        public bool CustomResearchColumnsIsChanged
        { get { return GetIsChanged(nameof(CustomResearchColumns)); } }

        /// <summary>
        /// CustomLinkColumns is the last tracked column and uses the same pattern as the rest.
        /// </summary>
        public string CustomLinkColumns
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string CustomLinkColumnsOriginalValue
        { get { return GetOriginalValue<string>(); } }

        public bool CustomLinkColumnsIsChanged
        { get { return GetIsChanged(nameof(CustomLinkColumns)); } }

        /// <summary>
        /// SUBJECT is a plain auto-property, not a GetValue/SetValue column. Assigning a new
        /// SUBJECTVM through this setter does not call RegisterComplex, so only the instance built
        /// in InitializeComplexProperties is registered with the base.
        /// </summary>
        public SUBJECTVM SUBJECT { get; set; }

        // the following are ChangeTrackingCollections of ViewModels 
        public ChangeTrackingCollection<SubjectDocDataModelVM> GenericRecs { get; set; }

        /// <summary>
        /// Like GenericRecs, each of the document collections below holds one SubjectDocDataModelVM
        /// per model item and is filled and registered in InitializeCollectionProperties.
        /// </summary>
        public ChangeTrackingCollection<SubjectDocDataModelVM> CensusDocuments { get; set; }

        public ChangeTrackingCollection<SubjectDocDataModelVM> Directories { get; set; }

        public ChangeTrackingCollection<SubjectDocDataModelVM> CivilRecs { get; set; }

        public ChangeTrackingCollection<SubjectDocDataModelVM> ReligiousRecs { get; set; }

        public ChangeTrackingCollection<SubjectDocDataModelVM> LandRecords { get; set; }

        public ChangeTrackingCollection<SubjectDocDataModelVM> NewsRecords { get; set; }

        public ChangeTrackingCollection<SubjectDocDataModelVM> CommunicationRecs { get; set; }

        public ChangeTrackingCollection<SubjectDocDataModelVM> BusinessRecs { get; set; }

        public ChangeTrackingCollection<SubjectDocDataModelVM> HistoricalRecs { get; set; }

        public ChangeTrackingCollection<SubjectDocDataModelVM> OtherRecords { get; set; }

        public ChangeTrackingCollection<SubjectDocDataModelVM> ImageDocuments { get; set; }

        /// <summary>
        /// Events, Families and Groups hold AssertedTargetModelVM items, and these three are the
        /// only collections RegenAsNew walks to rewrite SUBJECT1ID.
        /// </summary>
        public ChangeTrackingCollection<AssertedTargetModelVM> Events { get; set; }

        public ChangeTrackingCollection<AssertedTargetModelVM> Families { get; set; }

        public ChangeTrackingCollection<AssertedTargetModelVM> Groups { get; set; }

        /// <summary>
        /// Tasks is built and registered like the others, but RegenAsNew does not touch it.
        /// </summary>
        public ChangeTrackingCollection<TaskPanelRecordVM> Tasks { get; set; }

        /// <summary>
        /// Links wraps each model item in EXTERNALSYNCVM, and RegenAsNew does not touch it either.
        /// </summary>
        public ChangeTrackingCollection<EXTERNALSYNCVM> Links { get; set; }

        protected override void InitializeComplexProperties(SubjectDataModel model)
        {
            // Throws before anything is assigned. A null model itself fails on this member access
            // before reaching the check.
            if (model.SUBJECT == null)
                throw new ArgumentException("SUBJECT cannot be null");
            // The wrapper is built first and then handed to RegisterComplex, so the base tracks
            // the same SUBJECTVM instance that the SUBJECT property returns.
            SUBJECT = new SUBJECTVM(model.SUBJECT);
            RegisterComplex(SUBJECT);

        }

        protected override void InitializeCollectionProperties(SubjectDataModel model)
        {
            // Every collection below follows the same steps: reject null, wrap each model item in
            // a new view model via Select, then register the view-model collection together with
            // its model list. An empty model list yields an empty collection.
            if (model.GenericRecs == null)
                throw new ArgumentException("GenericRecs cannot be null");
            GenericRecs = new ChangeTrackingCollection<SubjectDocDataModelVM>(model.GenericRecs.Select(e => new SubjectDocDataModelVM(e)));
            // RegisterCollection receives the model list alongside the wrapper collection, which
            // ties the two together in the base.
            RegisterCollection(GenericRecs, model.GenericRecs);

            // The checks run in sequence. A null CensusDocuments throws after GenericRecs has
            // already been assigned and registered, leaving the object partly initialized.
            if (model.CensusDocuments == null)
                throw new ArgumentException("CensusDocuments cannot be null");
            CensusDocuments = new ChangeTrackingCollection<SubjectDocDataModelVM>(model.CensusDocuments.Select(e => new SubjectDocDataModelVM(e)));
            RegisterCollection(CensusDocuments, model.CensusDocuments);

            if (model.Directories == null)
                throw new ArgumentException("Directories cannot be null");
            Directories = new ChangeTrackingCollection<SubjectDocDataModelVM>(model.Directories.Select(e => new SubjectDocDataModelVM(e)));
            RegisterCollection(Directories, model.Directories);

            if (model.CivilRecs == null)
                throw new ArgumentException("CivilRecs cannot be null");
            CivilRecs = new ChangeTrackingCollection<SubjectDocDataModelVM>(model.CivilRecs.Select(e => new SubjectDocDataModelVM(e)));
            RegisterCollection(CivilRecs, model.CivilRecs);

            if (model.ReligiousRecs == null)
                throw new ArgumentException("ReligiousRecs cannot be null");
            ReligiousRecs = new ChangeTrackingCollection<SubjectDocDataModelVM>(model.ReligiousRecs.Select(e => new SubjectDocDataModelVM(e)));
            RegisterCollection(ReligiousRecs, model.ReligiousRecs);

            if (model.LandRecords == null)
                throw new ArgumentException("LandRecords cannot be null");
            LandRecords = new ChangeTrackingCollection<SubjectDocDataModelVM>(model.LandRecords.Select(e => new SubjectDocDataModelVM(e)));
            RegisterCollection(LandRecords, model.LandRecords);

            if (model.NewsRecords == null)
                throw new ArgumentException("NewsRecords cannot be null");
            NewsRecords = new ChangeTrackingCollection<SubjectDocDataModelVM>(model.NewsRecords.Select(e => new SubjectDocDataModelVM(e)));
            RegisterCollection(NewsRecords, model.NewsRecords);

            if (model.CommunicationRecs == null)
                throw new ArgumentException("CommunicationRecs cannot be null");
            CommunicationRecs = new ChangeTrackingCollection<SubjectDocDataModelVM>(model.CommunicationRecs.Select(e => new SubjectDocDataModelVM(e)));
            RegisterCollection(CommunicationRecs, model.CommunicationRecs);

            if (model.BusinessRecs == null)
                throw new ArgumentException("BusinessRecs cannot be null");
            BusinessRecs = new ChangeTrackingCollection<SubjectDocDataModelVM>(model.BusinessRecs.Select(e => new SubjectDocDataModelVM(e)));
            RegisterCollection(BusinessRecs, model.BusinessRecs);

            if (model.HistoricalRecs == null)
                throw new ArgumentException("HistoricalRecs cannot be null");
            HistoricalRecs = new ChangeTrackingCollection<SubjectDocDataModelVM>(model.HistoricalRecs.Select(e => new SubjectDocDataModelVM(e)));
            RegisterCollection(HistoricalRecs, model.HistoricalRecs);

            if (model.OtherRecords == null)
                throw new ArgumentException("OtherRecords cannot be null");
            OtherRecords = new ChangeTrackingCollection<SubjectDocDataModelVM>(model.OtherRecords.Select(e => new SubjectDocDataModelVM(e)));
            RegisterCollection(OtherRecords, model.OtherRecords);

            if (model.ImageDocuments == null)
                throw new ArgumentException("ImageDocuments cannot be null");
            ImageDocuments = new ChangeTrackingCollection<SubjectDocDataModelVM>(model.ImageDocuments.Select(e => new SubjectDocDataModelVM(e)));
            RegisterCollection(ImageDocuments, model.ImageDocuments);

            // Events, Families and Groups are filled here, and RegenAsNew relies on them. If
            // construction fails before this point, they stay null and RegenAsNew skips them
            // through its null checks.
            if (model.Events == null)
                throw new ArgumentException("Events cannot be null");
            Events = new ChangeTrackingCollection<AssertedTargetModelVM>(model.Events.Select(e => new AssertedTargetModelVM(e)));
            RegisterCollection(Events, model.Events);

            if (model.Families == null)
                throw new ArgumentException("Families cannot be null");
            Families = new ChangeTrackingCollection<AssertedTargetModelVM>(model.Families.Select(e => new AssertedTargetModelVM(e)));
            RegisterCollection(Families, model.Families);

            // Groups is the last collection RegenAsNew depends on.
            if (model.Groups == null)
                throw new ArgumentException("Groups cannot be null");
            Groups = new ChangeTrackingCollection<AssertedTargetModelVM>(model.Groups.Select(e => new AssertedTargetModelVM(e)));
            RegisterCollection(Groups, model.Groups);

            if (model.Tasks == null)
                throw new ArgumentException("Tasks cannot be null");
            // Each task model is wrapped in its own TaskPanelRecordVM, in the model list's order.
            Tasks = new ChangeTrackingCollection<TaskPanelRecordVM>(model.Tasks.Select(e => new TaskPanelRecordVM(e)));
            RegisterCollection(Tasks, model.Tasks);

            // Links is checked last, so a null here throws only after every earlier collection has
            // been assigned and registered.
            if (model.Links == null)
                throw new ArgumentException("Links cannot be null");
            Links = new ChangeTrackingCollection<EXTERNALSYNCVM>(model.Links.Select(e => new EXTERNALSYNCVM(e)));
            RegisterCollection(Links, model.Links);
        }
    }
}
