/*
 * Wraps a RESEARCHOBJECTIVE model for editing in the same keyed way: each column has a get/set
 * property over the base's GetValue and SetValue, plus original-value and changed accessors. The
 * research-target and task lists become registered change-tracking collections of wrappers. The
 * class also holds context the model does not carry, such as the parent project and a project
 * list; Validate reads Project, and Clear releases these references. Validate reports a missing or
 * non-positive project id, and an objective left visible under a hidden project. CopyTo pushes the
 * column values onto another wrapper through its setters, and Clear cascades into each task
 * wrapper before dropping the tasks.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Linq;

namespace Fenvalix.DataService.Wrappers
{
    /// <summary>
    /// The settable properties from ParentProject through ForReportUse are plain auto-properties
    /// held only on the wrapper. None of them is stored through SetValue, so the keyed change
    /// tracking does not see them, and CopyTo does not copy them.
    /// </summary>
    public class RESEARCHOBJECTIVEVM : ModelWrapper<RESEARCHOBJECTIVE>
    {
        /// <summary>
        /// Wrapper of the parent project. Clear sets it to null, and Validate does not read it.
        /// </summary>
        public PROJECTVM ParentProject { get; set; }
        /// <summary>
        /// Raw parent project model. When it is set, Validate reads its HIDDEN flag; when it is
        /// null, the hidden-project rule is skipped entirely.
        /// </summary>
        public PROJECT Project { get; set; }
        public DynDataSet ObjectiveContent { get; set; }
        public string DefaultColumns { get; set; }
        /// <summary>
        /// Clear empties this list but keeps the same list object. Tasks, by contrast, is set to
        /// null.
        /// </summary>
        public List<IndexedNameListItem> ProjectList { get; set; }
        public bool HadTaskChanges { get; set; }
        public bool ForReportUse { get; set; }
        //=======================================================
        public void SetProjectID(long projectID)
        {
            // Takes a non-nullable id and assigns it to the nullable PROJECTID through its setter,
            // so the value goes through SetValue like any other edit. Passing 0 is accepted here
            // but later fails Validate.
            PROJECTID = projectID;
        }
        //-------------------------------------------------------
        public void Clear()
        {
            // Each task wrapper is cleared before the collection is dropped. Afterwards Tasks
            // reads null, so any later code that enumerates Tasks must handle null, and a second
            // Clear skips this block.
            if (Tasks != null)
            {
                 foreach (RESEARCHTASKVM task in Tasks)
                {
                    // Runs the task wrapper's own Clear, so tasks release their own state before
                    // this objective lets go of them.
                    task.Clear();
                }
                Tasks = null;
            }
            // The list is emptied in place, so any other holder of the same list object sees it
            // empty as well.
            if (ProjectList != null)
            {
                ProjectList.Clear();
            }
            // The project references are cleared last. With Project null, Validate's
            // hidden-project rule no longer applies until Project is set again.
            ParentProject = null;
            Project = null;
        }
        //-------------------------------------------------------
        public override IEnumerable<ValidationResult> Validate(ValidationContext validationContext)
        {
            // This is an iterator, so the rules are checked only as the results are enumerated,
            // and both rules can yield in one pass. Null, 0 or a negative id puts an error on
            // PROJECTID; for example, null or 0 fails while 12 passes.
            if (PROJECTID == null || PROJECTID <= 0)
                yield return new ValidationResult("Designation of the containing Project is required.", new[] { "PROJECTID" });
            // Applies only when Project is loaded. With Project.HIDDEN true and HIDDEN false, the
            // error is attached to HIDDEN; a hidden objective under a visible project passes.
            if (Project != null && Project.HIDDEN && !HIDDEN)
                yield return new ValidationResult("This objective must be hidden since the project containing it is hidden.", new[] { "HIDDEN" });
        }
        //-------------------------------------------------------
        public void CopyTo(RESEARCHOBJECTIVEVM target)
        {
            // Copies one column at a time by assigning through the target's property setters, so
            // each value reaches the target through its own SetValue. A null target throws on this
            // first assignment. ResearchTargets, Tasks, CustomTaskColumns and the plain
            // auto-properties are not copied, so the target keeps its own.
            target.RESEARCHOBJECTIVEID = RESEARCHOBJECTIVEID;
            target.PROJECTID = PROJECTID;
            target.ALTERNATEID = ALTERNATEID;
            target.TITLE = TITLE;
            target.OBJECTIVE = OBJECTIVE;
            target.KNOWNINFORMATION = KNOWNINFORMATION;
            target.HYPOTHESIS = HYPOTHESIS;
            target.CONCLUSION = CONCLUSION;
            // The ratings and flags are copied as they are, with no range or consistency check. A
            // visible objective copied under a hidden project is only reported when the target is
            // validated.
            target.PRIORITYRATING = PRIORITYRATING;
            target.USERRATING = USERRATING;
            target.STATUSNOTE = STATUSNOTE;
            target.COMMENTS = COMMENTS;
            target.COMPLETED = COMPLETED;
            target.HIDDEN = HIDDEN;
            target.CREATEDBYID = CREATEDBYID;
            target.CREATEDDATE = CREATEDDATE;
            target.UPDATEDBYID = UPDATEDBYID;
            target.UPDATEDDATE = UPDATEDDATE;
            target.URL = URL;
            // The creator and date display strings are copied as stored. They are not rebuilt from
            // CREATEDBYID or CREATEDDATE.
            target.CreatedBy = CreatedBy;
            target.CreatedDateStr = CreatedDateStr;
            target.UpdatedBy = UpdatedBy;
            target.UpdatedDateStr = UpdatedDateStr;
        }
        //=======================================================
        public RESEARCHOBJECTIVEVM(RESEARCHOBJECTIVE model)
            : base(model)
        {
        }
        //-------------------------------------------------------
        public long RESEARCHOBJECTIVEID
        {
            // The key is the column name as a string, and the type argument must match the
            // column's type, here a non-nullable long. A misspelled key or wrong type is not
            // caught by the compiler.
            get { return GetValue<long>("RESEARCHOBJECTIVEID"); }
            set { SetValue(value, "RESEARCHOBJECTIVEID"); }
        }

        /// <summary>
        /// Same key as the editable property, passed to the base's original-value lookup; nothing
        /// is cached here.
        /// </summary>
        public long RESEARCHOBJECTIVEIDOriginalValue
        {
            get { return GetOriginalValue<long>("RESEARCHOBJECTIVEID"); }
        }

        public bool RESEARCHOBJECTIVEIDIsChanged
        {
            get { return GetIsChanged("RESEARCHOBJECTIVEID"); }
        }

        /// <summary>
        /// Nullable, so an unset project reads as null. Validate treats null the same as 0 or a
        /// negative id.
        /// </summary>
        public long? PROJECTID
        {
            get { return GetValue<long?>("PROJECTID"); }
            set { SetValue(value, "PROJECTID"); }
        }

        public long? PROJECTIDOriginalValue
        {
            get { return GetOriginalValue<long?>("PROJECTID"); }
        }

        public bool PROJECTIDIsChanged
        {
            get { return GetIsChanged("PROJECTID"); }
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

        public string TITLE
        {
            get { return GetValue<string>("TITLE"); }
            set { SetValue(value, "TITLE"); }
        }

        public string TITLEOriginalValue
        {
            get { return GetOriginalValue<string>("TITLE"); }
        }

        public bool TITLEIsChanged
        {
            get { return GetIsChanged("TITLE"); }
        }

        public string OBJECTIVE
        {
            get { return GetValue<string>("OBJECTIVE"); }
            set { SetValue(value, "OBJECTIVE"); }
        }

        public string OBJECTIVEOriginalValue
        {
            get { return GetOriginalValue<string>("OBJECTIVE"); }
        }

        public bool OBJECTIVEIsChanged
        {
            get { return GetIsChanged("OBJECTIVE"); }
        }

        public string KNOWNINFORMATION
        {
            get { return GetValue<string>("KNOWNINFORMATION"); }
            set { SetValue(value, "KNOWNINFORMATION"); }
        }

        public string KNOWNINFORMATIONOriginalValue
        {
            get { return GetOriginalValue<string>("KNOWNINFORMATION"); }
        }

        public bool KNOWNINFORMATIONIsChanged
        {
            get { return GetIsChanged("KNOWNINFORMATION"); }
        }

        public string HYPOTHESIS
        {
            get { return GetValue<string>("HYPOTHESIS"); }
            set { SetValue(value, "HYPOTHESIS"); }
        }

        public string HYPOTHESISOriginalValue
        {
            get { return GetOriginalValue<string>("HYPOTHESIS"); }
        }

        public bool HYPOTHESISIsChanged
        {
            get { return GetIsChanged("HYPOTHESIS"); }
        }

        public string CONCLUSION
        {
            get { return GetValue<string>("CONCLUSION"); }
            set { SetValue(value, "CONCLUSION"); }
        }

        public string CONCLUSIONOriginalValue
        {
            get { return GetOriginalValue<string>("CONCLUSION"); }
        }

        public bool CONCLUSIONIsChanged
        {
            get { return GetIsChanged("CONCLUSION"); }
        }

        /// <summary>
        /// PRIORITYRATING is a non-nullable long, while USERRATING below is long?, so only the user
        /// rating can be unset.
        /// </summary>
        public long PRIORITYRATING
        {
            get { return GetValue<long>("PRIORITYRATING"); }
            set { SetValue(value, "PRIORITYRATING"); }
        }

        public long PRIORITYRATINGOriginalValue
        {
            get { return GetOriginalValue<long>("PRIORITYRATING"); }
        }

        public bool PRIORITYRATINGIsChanged
        {
            get { return GetIsChanged("PRIORITYRATING"); }
        }

        public long? USERRATING
        {
            get { return GetValue<long?>("USERRATING"); }
            set { SetValue(value, "USERRATING"); }
        }

        public long? USERRATINGOriginalValue
        {
            get { return GetOriginalValue<long?>("USERRATING"); }
        }

        public bool USERRATINGIsChanged
        {
            get { return GetIsChanged("USERRATING"); }
        }

        public string STATUSNOTE
        {
            get { return GetValue<string>("STATUSNOTE"); }
            set { SetValue(value, "STATUSNOTE"); }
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
            set { SetValue(value, "COMMENTS"); }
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
        /// COMPLETED and HIDDEN are non-nullable bools, so neither can be left unset.
        /// </summary>
        public bool COMPLETED
        {
            get { return GetValue<bool>("COMPLETED"); }
            set { SetValue(value, "COMPLETED"); }
        }

        public bool COMPLETEDOriginalValue
        {
            get { return GetOriginalValue<bool>("COMPLETED"); }
        }

        public bool COMPLETEDIsChanged
        {
            get { return GetIsChanged("COMPLETED"); }
        }

        /// <summary>
        /// This is the flag Validate compares against Project.HIDDEN.
        /// </summary>
        public bool HIDDEN
        {
            get { return GetValue<bool>("HIDDEN"); }
            set { SetValue(value, "HIDDEN"); }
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
        /// The URL is plain text with no format check in this wrapper.
        /// </summary>
        public string URL
        {
            get { return GetValue<string>("URL"); }
            set { SetValue(value, "URL"); }
        }

        public string URLOriginalValue
        {
            get { return GetOriginalValue<string>("URL"); }
        }

        public bool URLIsChanged
        {
            get { return GetIsChanged("URL"); }
        }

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

        /// <summary>
        /// CreatedBy, CreatedDateStr, UpdatedBy and UpdatedDateStr are string keys stored beside
        /// the id and date columns. Nothing in this wrapper derives them from those columns or
        /// keeps them in step.
        /// </summary>
        public string CreatedBy
        {
            get { return GetValue<string>("CreatedBy"); }
            set { SetValue(value, "CreatedBy"); }
        }

        public string CreatedByOriginalValue
        {
            get { return GetOriginalValue<string>("CreatedBy"); }
        }

        public bool CreatedByIsChanged
        {
            get { return GetIsChanged("CreatedBy"); }
        }

        public string CreatedDateStr
        {
            get { return GetValue<string>("CreatedDateStr"); }
            set { SetValue(value, "CreatedDateStr"); }
        }

        public string CreatedDateStrOriginalValue
        {
            get { return GetOriginalValue<string>("CreatedDateStr"); }
        }

        public bool CreatedDateStrIsChanged
        {
            get { return GetIsChanged("CreatedDateStr"); }
        }

        public string UpdatedBy
        {
            get { return GetValue<string>("UpdatedBy"); }
            set { SetValue(value, "UpdatedBy"); }
        }

        public string UpdatedByOriginalValue
        {
            get { return GetOriginalValue<string>("UpdatedBy"); }
        }

        public bool UpdatedByIsChanged
        {
            get { return GetIsChanged("UpdatedBy"); }
        }

        public string UpdatedDateStr
        {
            get { return GetValue<string>("UpdatedDateStr"); }
            set { SetValue(value, "UpdatedDateStr"); }
        }

        public string UpdatedDateStrOriginalValue
        {
            get { return GetOriginalValue<string>("UpdatedDateStr"); }
        }

        public bool UpdatedDateStrIsChanged
        {
            get { return GetIsChanged("UpdatedDateStr"); }
        }

        /// <summary>
        /// A string key like the others, but CopyTo does not carry it to a target wrapper.
        /// </summary>
        public string CustomTaskColumns
        {
            get { return GetValue<string>("CustomTaskColumns"); }
            set { SetValue(value, "CustomTaskColumns"); }
        }

        public string CustomTaskColumnsOriginalValue
        {
            get { return GetOriginalValue<string>("CustomTaskColumns"); }
        }

        public bool CustomTaskColumnsIsChanged
        {
            get { return GetIsChanged("CustomTaskColumns"); }
        }
        //-------------------------------------------------------

        public ChangeTrackingCollection<RESEARCHTARGETLINKVM> ResearchTargets { get; set; }
        /// <summary>
        /// Holds RESEARCHTASKVM items, which is the type Clear iterates. Clear sets this property
        /// to null.
        /// </summary>
        public ChangeTrackingCollection<RESEARCHTASKVM> Tasks { get; set; }

        //-------------------------------------------------------
        protected override void InitializeCollectionProperties(RESEARCHOBJECTIVE model)
        {
            // The null check comes first, so a missing model list fails with this message instead
            // of a null dereference inside Select.
            if (model.ResearchTargets == null)
                throw new ArgumentException("ResearchTargets cannot be null");
            // Each model item gets its own RESEARCHTARGETLINKVM, in the order of the model list.
            ResearchTargets = new ChangeTrackingCollection<RESEARCHTARGETLINKVM>(
               model.ResearchTargets.Select(e => new RESEARCHTARGETLINKVM(e)));
            // Hands the wrapper collection and its source model list to the base as a pair.
            RegisterCollection(ResearchTargets, model.ResearchTargets);
            //
            if (model.Tasks == null)
                throw new ArgumentException("Tasks cannot be null");
            // Tasks is checked only after ResearchTargets has been built and registered. A model
            // whose Tasks is null therefore throws with ResearchTargets already assigned.
            Tasks = new ChangeTrackingCollection<RESEARCHTASKVM>(
               model.Tasks.Select(e => new RESEARCHTASKVM(e)));
            // Pairs the task wrappers with model.Tasks. When Clear later sets the Tasks property
            // to null, it makes no call that undoes this registration.
            RegisterCollection(Tasks, model.Tasks);
        }
        //-------------------------------------------------------
    }
}
