/*
 * Wraps a TaskPanelRecord model as a tree: scalar fields become tracked properties, one child
 * object becomes a wrapper of its own, and the child list becomes a change-tracking collection of
 * the same type. Scalar properties go through GetValue and SetValue with string keys.
 * InitializeComplexProperties wraps the Objective and hands it to RegisterComplex.
 * InitializeCollectionProperties wraps each entry in model.Children and hands the new collection
 * and the model list to RegisterCollection. Both hooks reject a null input with an
 * ArgumentException, so a model must supply an Objective and a Children list, even an empty one.
 */
using Fenvalix.Common;
using System;
using System.Linq;

namespace Fenvalix.DataService.Wrappers
{
    public class TaskPanelRecordVM : ModelWrapper<Fenvalix.Models.TaskPanelRecord>
    {
        public TaskPanelRecordVM(Fenvalix.Models.TaskPanelRecord model) : base(model) { }

        public long ID
        {
            get { return GetValue<long>("ID"); }
            set { SetValue<long>(value, "ID"); }
        }
        public long IDOriginalValue
        {
            get { return GetOriginalValue<long>("ID"); }
        }
        public bool IDIsChanged
        {
            get { return GetIsChanged("ID"); }
        }

        /// <summary>
        /// TypeStr, ProjectTitle, ObjectiveTitle and DescStr are plain tracked strings. They are
        /// set independently of the ProjectID and ObjectiveID keys below, and nothing here keeps
        /// the titles in line with those IDs.
        /// </summary>
        public string TypeStr
        {
            get { return GetValue<string>("TypeStr"); }
            set { SetValue<string>(value, "TypeStr"); }
        }
        public string TypeStrOriginalValue
        {
            get { return GetOriginalValue<string>("TypeStr"); }
        }
        public bool TypeStrIsChanged
        {
            get { return GetIsChanged("TypeStr"); }
        }

        public string ProjectTitle
        {
            get { return GetValue<string>("ProjectTitle"); }
            set { SetValue<string>(value, "ProjectTitle"); }
        }
        public string ProjectTitleOriginalValue
        {
            get { return GetOriginalValue<string>("ProjectTitle"); }
        }
        public bool ProjectTitleIsChanged
        {
            get { return GetIsChanged("ProjectTitle"); }
        }

        public string ObjectiveTitle
        {
            get { return GetValue<string>("ObjectiveTitle"); }
            set { SetValue<string>(value, "ObjectiveTitle"); }
        }
        public string ObjectiveTitleOriginalValue
        {
            get { return GetOriginalValue<string>("ObjectiveTitle"); }
        }
        public bool ObjectiveTitleIsChanged
        {
            get { return GetIsChanged("ObjectiveTitle"); }
        }

        public string TITLE
        {
            get { return GetValue<string>("TITLE"); }
            set { SetValue<string>(value, "TITLE"); }
        }
        public string TITLEOriginalValue
        {
            get { return GetOriginalValue<string>("TITLE"); }
        }
        public bool TITLEIsChanged
        {
            get { return GetIsChanged("TITLE"); }
        }

        public string DescStr
        {
            get { return GetValue<string>("DescStr"); }
            set { SetValue<string>(value, "DescStr"); }
        }
        public string DescStrOriginalValue
        {
            get { return GetOriginalValue<string>("DescStr"); }
        }
        public bool DescStrIsChanged
        {
            get { return GetIsChanged("DescStr"); }
        }

        public string ALTERNATEID
        {
            get { return GetValue<string>("ALTERNATEID"); }
            set { SetValue<string>(value, "ALTERNATEID"); }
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
        /// COMPLETED and HIDDEN are non-nullable bools, so every record is always either completed
        /// or not and either hidden or not.
        /// </summary>
        public bool COMPLETED
        {
            get { return GetValue<bool>("COMPLETED"); }
            set { SetValue<bool>(value, "COMPLETED"); }
        }
        public bool COMPLETEDOriginalValue
        {
            get { return GetOriginalValue<bool>("COMPLETED"); }
        }
        public bool COMPLETEDIsChanged
        {
            get { return GetIsChanged("COMPLETED"); }
        }

        public bool HIDDEN
        {
            get { return GetValue<bool>("HIDDEN"); }
            set { SetValue<bool>(value, "HIDDEN"); }
        }
        public bool HIDDENOriginalValue
        {
            get { return GetOriginalValue<bool>("HIDDEN"); }
        }
        public bool HIDDENIsChanged
        {
            get { return GetIsChanged("HIDDEN"); }
        }

        /// <summary>
        /// USERRATING is nullable, but PRIORITYRATING below is a plain long. A record can lack a
        /// user rating but always carries a priority number.
        /// </summary>
        public Nullable<long> USERRATING
        {
            get { return GetValue<Nullable<long>>("USERRATING"); }
            set { SetValue<Nullable<long>>(value, "USERRATING"); }
        }
        public Nullable<long> USERRATINGOriginalValue
        {
            get { return GetOriginalValue<Nullable<long>>("USERRATING"); }
        }
        public bool USERRATINGIsChanged
        {
            get { return GetIsChanged("USERRATING"); }
        }

        public long PRIORITYRATING
        {
            get { return GetValue<long>("PRIORITYRATING"); }
            set { SetValue<long>(value, "PRIORITYRATING"); }
        }
        public long PRIORITYRATINGOriginalValue
        {
            get { return GetOriginalValue<long>("PRIORITYRATING"); }
        }
        public bool PRIORITYRATINGIsChanged
        {
            get { return GetIsChanged("PRIORITYRATING"); }
        }

        public string STATUSNOTE
        {
            get { return GetValue<string>("STATUSNOTE"); }
            set { SetValue<string>(value, "STATUSNOTE"); }
        }
        public string STATUSNOTEOriginalValue
        {
            get { return GetOriginalValue<string>("STATUSNOTE"); }
        }
        public bool STATUSNOTEIsChanged
        {
            get { return GetIsChanged("STATUSNOTE"); }
        }

        public string COMMENTS
        {
            get { return GetValue<string>("COMMENTS"); }
            set { SetValue<string>(value, "COMMENTS"); }
        }
        public string COMMENTSOriginalValue
        {
            get { return GetOriginalValue<string>("COMMENTS"); }
        }
        public bool COMMENTSIsChanged
        {
            get { return GetIsChanged("COMMENTS"); }
        }

        /// <summary>
        /// URL is held as a plain string with no format check in this class.
        /// </summary>
        public string URL
        {
            get { return GetValue<string>("URL"); }
            set { SetValue<string>(value, "URL"); }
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
        /// LevelType is tracked as an enum value under its own key. Like every other key here, it
        /// must match the model's property name.
        /// </summary>
        public Fenvalix.Common.ETemplateLevelType LevelType
        {
            get { return GetValue<Fenvalix.Common.ETemplateLevelType>("LevelType"); }
            set { SetValue<Fenvalix.Common.ETemplateLevelType>(value, "LevelType"); }
        }
        public Fenvalix.Common.ETemplateLevelType LevelTypeOriginalValue
        {
            get { return GetOriginalValue<Fenvalix.Common.ETemplateLevelType>("LevelType"); }
        }
        public bool LevelTypeIsChanged
        {
            get { return GetIsChanged("LevelType"); }
        }

        /// <summary>
        /// ProjectID and ObjectiveID are nullable, so a record can lack either or both. They are
        /// separate from the wrapped Objective object below.
        /// </summary>
        public Nullable<long> ProjectID
        {
            get { return GetValue<Nullable<long>>("ProjectID"); }
            set { SetValue<Nullable<long>>(value, "ProjectID"); }
        }
        public Nullable<long> ProjectIDOriginalValue
        {
            get { return GetOriginalValue<Nullable<long>>("ProjectID"); }
        }
        public bool ProjectIDIsChanged
        {
            get { return GetIsChanged("ProjectID"); }
        }

        public Nullable<long> ObjectiveID
        {
            get { return GetValue<Nullable<long>>("ObjectiveID"); }
            set { SetValue<Nullable<long>>(value, "ObjectiveID"); }
        }
        public Nullable<long> ObjectiveIDOriginalValue
        {
            get { return GetOriginalValue<Nullable<long>>("ObjectiveID"); }
        }
        public bool ObjectiveIDIsChanged
        {
            get { return GetIsChanged("ObjectiveID"); }
        }


        /// <summary>
        /// Objective and Children are plain auto-properties, not routed through SetValue. Assigning
        /// a new object to either does not go through the keyed accessors, and it replaces the
        /// wrapper built in the hooks below.
        /// </summary>
        public RESEARCHOBJECTIVEVM Objective { get; set; }
        public ChangeTrackingCollection<TaskPanelRecordVM> Children { get; set; }

        /// <summary>
        /// Builds the wrapper for the single nested objective and registers it with the base
        /// through RegisterComplex.
        /// </summary>
        protected override void InitializeComplexProperties(Fenvalix.Models.TaskPanelRecord model)
        {
            // Null is rejected with ArgumentException rather than leaving Objective unset, so
            // later code can rely on a non-null Objective once this hook has run.
            if (model.Objective == null)
                throw new ArgumentException("Objective cannot be null");

            // A new RESEARCHOBJECTIVEVM is created around the model's own objective instance. The
            // record and its objective wrapper therefore refer to the same model object.
            Objective = new RESEARCHOBJECTIVEVM(model.Objective);

            // Registration passes the RESEARCHOBJECTIVE model type explicitly. It happens after
            // Objective is assigned, so the base receives the wrapper that the property exposes.
            RegisterComplex<Fenvalix.Models.RESEARCHOBJECTIVE>(Objective);
        }

        /// <summary>
        /// Builds the child list by wrapping each model child in a new TaskPanelRecordVM. The same
        /// class is therefore used at every depth of the tree.
        /// </summary>
        protected override void InitializeCollectionProperties(Fenvalix.Models.TaskPanelRecord model)
        {
            // A null list throws ArgumentException. An empty list is accepted and yields an empty
            // collection.
            if (model.Children == null)
                throw new ArgumentException("Children cannot be null");

            // Children come out in the same order as model.Children. For example, a model with
            // three children gives a collection of three wrappers in that order.
            Children = new ChangeTrackingCollection<TaskPanelRecordVM>(model.Children.Select(e => new TaskPanelRecordVM(e)));

            // Both the wrapper collection and the model list go to RegisterCollection, which ties
            // each wrapper collection to the list it was built from.
            RegisterCollection(Children, model.Children);
        }
    }
}
