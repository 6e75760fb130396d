/*
 * Wraps a SOURCE model as a view-model that tracks changes. Each tracked scalar property reads and
 * writes through the base ModelWrapper's GetValue and SetValue, and has two companion properties,
 * OriginalValue and IsChanged, that look up the base class's tracking by property name. The two
 * overridden initialisers wrap the model's Repository and its four child lists in their own
 * view-model types and register each wrapper with the base class. The plain auto-properties hold
 * extra state that does not pass through the model. Validate adds no rules of its own.
 */
using Fenvalix.Models;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Linq;

namespace Fenvalix.DataService.Wrappers
{
    public class SOURCEVM:ModelWrapper<SOURCE>
    {
        #region property wrappers
        /// <summary>
        /// The auto-properties in this region are plain fields, not GetValue/SetValue wrappers, so
        /// no IsChanged property here tracks them and this class never copies them into the wrapped
        /// SOURCE.
        /// </summary>
        public long V3SourceID { get; set; }
        public Common.CSource ExternalSource { get; set; }
        /// <summary>
        /// SourceContent and SourceContentRecs are unrelated members: only SourceContentRecs is
        /// built from the model and registered for change tracking.
        /// </summary>
        public DynDataSet SourceContent { get; set; }
        public bool IsNew { get; set; }
        public string DefaultColumns { get; set; }
        public string IRJurisdiction { get; set; }
        public string IRAccessDate { get; set; }
        public string DocArticleTitle { get; set; }
        public string DocYear { get; set; }
        /// <summary>
        /// DocMonth is an int while DocYear and DocDay are strings, so any code that combines them
        /// into a date must convert between the two forms.
        /// </summary>
        public int DocMonth { get; set; }
        public string DocDay { get; set; }

        #endregion property wrappers


        #region propBack wrappers


        /// <summary>
        /// Tracked-property pattern, repeated for every property in this region: the getter and
        /// setter pass no property name to GetValue and SetValue, while the OriginalValue and
        /// IsChanged companions pass nameof(SOURCEID). Renaming the property with nameof keeps the
        /// companions pointed at the same key.
        /// </summary>
        public long SOURCEID
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }
        /// <summary>
        /// Returns the value the base class recorded for SOURCEID, not the current one, so a caller
        /// can compare it with SOURCEID to see the pending edit.
        /// </summary>
        public long SOURCEIDOriginalValue
        {
            get { return GetOriginalValue<long>(nameof(SOURCEID)); }
        }

        /// <summary>
        /// Reports the base class's change flag for SOURCEID by name; this class stores no change
        /// state of its own.
        /// </summary>
        public bool SOURCEIDIsChanged
        {
            get { return GetIsChanged(nameof(SOURCEID)); }
        }

        public string ALTERNATEID
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string ALTERNATEIDOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(ALTERNATEID)); }
        }

        public bool ALTERNATEIDIsChanged
        {
            get { return GetIsChanged(nameof(ALTERNATEID)); }
        }

        public string SOURCETITLE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string SOURCETITLEOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(SOURCETITLE)); }
        }

        public bool SOURCETITLEIsChanged
        {
            get { return GetIsChanged(nameof(SOURCETITLE)); }
        }

        public string SOURCELABEL
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string SOURCELABELOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(SOURCELABEL)); }
        }

        public bool SOURCELABELIsChanged
        {
            get { return GetIsChanged(nameof(SOURCELABEL)); }
        }

        public string ARTICLETITLE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string ARTICLETITLEOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(ARTICLETITLE)); }
        }

        public bool ARTICLETITLEIsChanged
        {
            get { return GetIsChanged(nameof(ARTICLETITLE)); }
        }

        public string COLLECTIONNAME
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string COLLECTIONNAMEOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(COLLECTIONNAME)); }
        }

        public bool COLLECTIONNAMEIsChanged
        {
            get { return GetIsChanged(nameof(COLLECTIONNAME)); }
        }

        /// <summary>
        /// Nullable longs such as this one let the property hold null. GetValue&lt;long?&gt; then
        /// returns null rather than 0, so code reading it must handle the missing case.
        /// </summary>
        public long? SOURCETEMPLATECODE
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }
        public long? SOURCETEMPLATECODEOriginalValue
        {
            get { return GetOriginalValue<long?>(nameof(SOURCETEMPLATECODE)); }
        }

        public bool SOURCETEMPLATECODEIsChanged
        {
            get { return GetIsChanged(nameof(SOURCETEMPLATECODE)); }
        }

        public long? SOURCEAUTHORID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }
        public long? SOURCEAUTHORIDOriginalValue
        {
            get { return GetOriginalValue<long?>(nameof(SOURCEAUTHORID)); }
        }

        public bool SOURCEAUTHORIDIsChanged
        {
            get { return GetIsChanged(nameof(SOURCEAUTHORID)); }
        }

        public long? WEBSITEOWNERID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }
        public long? WEBSITEOWNERIDOriginalValue
        {
            get { return GetOriginalValue<long?>(nameof(WEBSITEOWNERID)); }
        }

        public bool WEBSITEOWNERIDIsChanged
        {
            get { return GetIsChanged(nameof(WEBSITEOWNERID)); }
        }

        public long? PUBLISHERID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }
        public long? PUBLISHERIDOriginalValue
        {
            get { return GetOriginalValue<long?>(nameof(PUBLISHERID)); }
        }

        public bool PUBLISHERIDIsChanged
        {
            get { return GetIsChanged(nameof(PUBLISHERID)); }
        }

        public long? REPOSITORYID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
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
        /// URL and QUICKURL are tracked separately, so each has its own original value and change
        /// flag.
        /// </summary>
        public string URL
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string URLOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(URL)); }
        }

        public bool URLIsChanged
        {
            get { return GetIsChanged(nameof(URL)); }
        }

        public string QUICKURL
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string QUICKURLOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(QUICKURL)); }
        }

        public bool QUICKURLIsChanged
        {
            get { return GetIsChanged(nameof(QUICKURL)); }
        }

        public string BULKCAPTURE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string BULKCAPTUREOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(BULKCAPTURE)); }
        }

        public bool BULKCAPTUREIsChanged
        {
            get { return GetIsChanged(nameof(BULKCAPTURE)); }
        }

        /// <summary>
        /// ACCESSDATE is held as a long?, unlike CREATEDDATE and UPDATEDDATE, which are DateTime?.
        /// The string IRAccessDate auto-property is a separate, untracked value.
        /// </summary>
        public long? ACCESSDATE
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }
        public long? ACCESSDATEOriginalValue
        {
            get { return GetOriginalValue<long?>(nameof(ACCESSDATE)); }
        }

        public bool ACCESSDATEIsChanged
        {
            get { return GetIsChanged(nameof(ACCESSDATE)); }
        }

        public long? USERRATING
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }
        public long? USERRATINGOriginalValue
        {
            get { return GetOriginalValue<long?>(nameof(USERRATING)); }
        }

        public bool USERRATINGIsChanged
        {
            get { return GetIsChanged(nameof(USERRATING)); }
        }

        public long? MEDIATYPEID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }
        public long? MEDIATYPEIDOriginalValue
        {
            get { return GetOriginalValue<long?>(nameof(MEDIATYPEID)); }
        }

        public bool MEDIATYPEIDIsChanged
        {
            get { return GetIsChanged(nameof(MEDIATYPEID)); }
        }

        public string SOURCELOCATION
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string SOURCELOCATIONOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(SOURCELOCATION)); }
        }

        public bool SOURCELOCATIONIsChanged
        {
            get { return GetIsChanged(nameof(SOURCELOCATION)); }
        }

        public string REMARKS
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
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
        /// DISPLAYONEDIT is a long?, not a bool, so callers that treat it as a flag must decide how
        /// to read null and non-zero values.
        /// </summary>
        public long? DISPLAYONEDIT
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }
        public long? DISPLAYONEDITOriginalValue
        {
            get { return GetOriginalValue<long?>(nameof(DISPLAYONEDIT)); }
        }

        public bool DISPLAYONEDITIsChanged
        {
            get { return GetIsChanged(nameof(DISPLAYONEDIT)); }
        }

        public string DETAILOVERRIDE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string DETAILOVERRIDEOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(DETAILOVERRIDE)); }
        }

        public bool DETAILOVERRIDEIsChanged
        {
            get { return GetIsChanged(nameof(DETAILOVERRIDE)); }
        }

        public long? CREATEDBYID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }
        public long? CREATEDBYIDOriginalValue
        {
            get { return GetOriginalValue<long?>(nameof(CREATEDBYID)); }
        }

        public bool CREATEDBYIDIsChanged
        {
            get { return GetIsChanged(nameof(CREATEDBYID)); }
        }

        /// <summary>
        /// A DateTime? follows the same pattern. OriginalValue returns null when the recorded value
        /// was null.
        /// </summary>
        public DateTime? CREATEDDATE
        {
            get { return GetValue<DateTime?>(); }
            set { SetValue(value); }
        }
        public DateTime? CREATEDDATEOriginalValue
        {
            get { return GetOriginalValue<DateTime?>(nameof(CREATEDDATE)); }
        }

        public bool CREATEDDATEIsChanged
        {
            get { return GetIsChanged(nameof(CREATEDDATE)); }
        }

        public long? UPDATEDBYID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }
        public long? UPDATEDBYIDOriginalValue
        {
            get { return GetOriginalValue<long?>(nameof(UPDATEDBYID)); }
        }

        public bool UPDATEDBYIDIsChanged
        {
            get { return GetIsChanged(nameof(UPDATEDBYID)); }
        }

        public DateTime? UPDATEDDATE
        {
            get { return GetValue<DateTime?>(); }
            set { SetValue(value); }
        }
        public DateTime? UPDATEDDATEOriginalValue
        {
            get { return GetOriginalValue<DateTime?>(nameof(UPDATEDDATE)); }
        }

        public bool UPDATEDDATEIsChanged
        {
            get { return GetIsChanged(nameof(UPDATEDDATE)); }
        }

        /// <summary>
        /// CustomDocColumns is the only mixed-case tracked property, but it follows the same
        /// pattern. The DefaultColumns auto-property is separate and untracked.
        /// </summary>
        public string CustomDocColumns
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string CustomDocColumnsOriginalValue
        {
            get { return GetOriginalValue<string>(nameof(CustomDocColumns)); }
        }

        public bool CustomDocColumnsIsChanged
        {
            get { return GetIsChanged(nameof(CustomDocColumns)); }
        }


        #endregion propBack wrappers


        #region complex wrappers
        /// <summary>
        /// Repository is set and registered in InitializeComplexProperties. Giving it a new object
        /// later through this public setter skips RegisterComplex, so the base class would not know
        /// about the new object.
        /// </summary>
        public REPOSITORYVM Repository { get; set; }
        #endregion

        #region multi-value wrappers
        /// <summary>
        /// Each collection below is built and registered in InitializeCollectionProperties,
        /// together with the model list it came from. Assigning a fresh collection through a public
        /// setter afterwards leaves it unregistered.
        /// </summary>
        public ChangeTrackingCollection<SOURCEFIELDCONTENTVM> SourceContentRecs { get; set; }
        public ChangeTrackingCollection<MediaLinkModelVM> SourceMediaLinks { get; set; }
        public ChangeTrackingCollection<TaskPanelRecordVM> Tasks { get; set; }
        public ChangeTrackingCollection<SourceInfoRecListModelVM> InfoRecs { get; set; }
        #endregion

        #region constructors and wrapper init functions
        /// <summary>
        /// The constructor only passes the model to ModelWrapper. Wrapping Repository and the
        /// collections happens in the overrides below, not here.
        /// </summary>
        public SOURCEVM(SOURCE model): base(model)
        { 
        }

        /// <summary>
        /// A SOURCE must have its Repository loaded before it is wrapped: a null Repository throws
        /// ArgumentException instead of leaving the wrapper half-built.
        /// </summary>
        protected override void InitializeComplexProperties(SOURCE model)
        {
            #region complex properties initialization
            if (model.Repository == null)
            {
                throw new ArgumentException("Repository cannot be null");
            }
            // The REPOSITORYVM is created from the model's own Repository object, and that same
            // instance is both exposed through Repository and passed to RegisterComplex.
            Repository = new REPOSITORYVM(model.Repository);
            RegisterComplex(Repository);
            #endregion
        }

        /// <summary>
        /// Handles the four lists in a fixed order: SourceContentRecs, SourceMediaLinks, Tasks,
        /// InfoRecs. A null list throws ArgumentException. An empty list gives an empty collection.
        /// If a later list is null, for example Tasks, the earlier collections have already been
        /// built and registered before the throw.
        /// </summary>
        protected override void InitializeCollectionProperties(SOURCE model)
        {
            #region collection properties initialization
            // Each model element is turned into a new SOURCEFIELDCONTENTVM through Select, so a
            // model list with three records gives a tracking collection of three wrappers in the
            // same order.
            if (model.SourceContentRecs == null)
                throw new ArgumentException("SourceContentRecs cannot be null");
            else
                this.SourceContentRecs = new ChangeTrackingCollection<SOURCEFIELDCONTENTVM>(model.SourceContentRecs.Select(e => new SOURCEFIELDCONTENTVM(e)));
            // RegisterCollection receives both the wrapper collection and the model list it came
            // from, so the base class has both sides of the pair. It runs only after the null
            // check, because a null list throws first.
            RegisterCollection(SourceContentRecs, model.SourceContentRecs);

            if (model.SourceMediaLinks == null)
                throw new ArgumentException("SourceMediaLinks cannot be null");
            else
                this.SourceMediaLinks = new ChangeTrackingCollection<MediaLinkModelVM>(model.SourceMediaLinks.Select(e => new MediaLinkModelVM(e)));
            // The same wrap-then-register steps, here for media links, each wrapped as a
            // MediaLinkModelVM.
            RegisterCollection(SourceMediaLinks, model.SourceMediaLinks);

            if (model.Tasks == null)
                throw new ArgumentException("Tasks cannot be null");
            else
                this.Tasks = new ChangeTrackingCollection<TaskPanelRecordVM>(model.Tasks.Select(e => new TaskPanelRecordVM(e)));
            // Tasks are wrapped as TaskPanelRecordVM and registered with model.Tasks, the list
            // they came from.
            RegisterCollection(Tasks, model.Tasks);

            if (model.InfoRecs == null)
                throw new ArgumentException("InfoRecs cannot be null");
            else
                this.InfoRecs = new ChangeTrackingCollection<SourceInfoRecListModelVM>(model.InfoRecs.Select(e => new SourceInfoRecListModelVM(e)));
            // InfoRecs is the last collection handled, so it is set only if all three earlier
            // lists were non-null.
            RegisterCollection(InfoRecs, model.InfoRecs);
            #endregion
        }
        #endregion

        /// <summary>
        /// Returns an empty sequence, so validation through this override never reports an error
        /// for a SOURCEVM. Any checks must come from attributes or other validation code.
        /// </summary>
        public override IEnumerable<ValidationResult> Validate(ValidationContext validationContext)
        {
            yield break;
        }
    }
}
