/*
 * Wraps a RESEARCHTASK model for editing. Each model and support property reads and writes through
 * the ModelWrapper base using GetValue/SetValue, and exposes its starting value and changed flag
 * through GetOriginalValue/GetIsChanged. The two Initialize overrides wrap the model's Source and
 * ResultInfoRecs and register them with the base. They throw if the model lacks either one.
 * Validate checks the parent objective and project IDs and a hidden-flag rule. CopyTo pushes this
 * wrapper's tracked values into another wrapper, and Clear drops the references this wrapper
 * holds.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel.DataAnnotations;
using System.Linq;

using Fenvalix.Models;
using Fenvalix.Common;

namespace Fenvalix.DataService.Wrappers {

  public class RESEARCHTASKVM : ModelWrapper<RESEARCHTASK> {
    
    public RESEARCHTASKVM( RESEARCHTASK model ) : base( model ) { }

    /// <summary>
    /// These plain auto-properties are stored on the wrapper, not through GetValue/SetValue, so
    /// they have no original value or changed flag and CopyTo does not copy them.
    /// </summary>
    public RESEARCHOBJECTIVEVM ParentResearchObjective { get; set; }
    public string ProjectTitle { get; set; }
    /// <summary>
    /// Validate reads only this loaded objective, not RESEARCHOBJECTIVEID, for its hidden rule;
    /// while it is null that rule is skipped.
    /// </summary>
    public RESEARCHOBJECTIVE ResearchObjective { get; set; }
    public DynDataSet TaskContent { get; set; }
    public string DefaultColumns { get; set; }
    public List<IndexedNameListItem> ProjectList { get; set; }
    public List<IndexedNameListItem> ObjectiveList { get; set; }

    public bool ForReportUse { get; set; }

    /// <summary>
    /// Assigns through the tracked RESEARCHOBJECTIVEID setter, so it counts as an ordinary edit;
    /// passing 0 or a negative value makes Validate report the objective as missing.
    /// </summary>
    public void SetResearchObjectiveID( long objectiveID ) {
      this.RESEARCHOBJECTIVEID = objectiveID;
    }

    /// <summary>
    /// ResultInfoRecs is emptied and then set to null, so code that runs after Clear must
    /// null-check it. ProjectList and ObjectiveList stay as empty lists rather than null, and
    /// Source, TaskContent, DefaultColumns and the tracked properties are left as they are.
    /// </summary>
    public void Clear() {
      if( this.ResultInfoRecs != null ) {
        this.ResultInfoRecs.Clear();
        this.ResultInfoRecs = null;
      }
      this.ParentResearchObjective = null;
      this.ResearchObjective = null;
      if( this.ProjectList != null ) this.ProjectList.Clear();
      if( this.ObjectiveList != null ) this.ObjectiveList.Clear();
    }

    /// <summary>
    /// Iterator method: nothing is checked until the caller enumerates it, and each rule runs
    /// independently, so one call can yield zero to three results. Example: RESEARCHOBJECTIVEID
    /// null, ProjectID 7 and no loaded objective yields one result, naming RESEARCHOBJECTIVEID.
    /// </summary>
    public override IEnumerable<ValidationResult> Validate( ValidationContext validationContext ) {
      // The explicit null test matters: the lifted comparison null <= 0 is false, so without it a
      // null ID would pass this check.
      if( this.RESEARCHOBJECTIVEID == null || this.RESEARCHOBJECTIVEID <= 0 ) {
        yield return new ValidationResult(
            "Designation of the containing Objective is required.",
            new[] { "RESEARCHOBJECTIVEID" } );
      }
      // ProjectID is a support property, not a primary model field, yet it is required here the
      // same way: null, 0 or -3 all fail.
      if( this.ProjectID == null || this.ProjectID <= 0 ) {
        yield return new ValidationResult(
            "Designation of the containing Project is required.",
            new[] { "ProjectID" } );
      }
      // Fires only when the objective is loaded, it is hidden, and this task is not. A hidden task
      // under a visible objective is allowed, as is any task when ResearchObjective is null.
      if( this.ResearchObjective != null && this.ResearchObjective.HIDDEN && this.HIDDEN == false ) {
        yield return new ValidationResult(
          "This task must be hidden since the objective it relates to is hidden.",
          new[] { "HIDDEN" } );
      }
    }

    /// <summary>
    /// Copies values through the target's tracked setters. Strings and other references are shared,
    /// not cloned. URL, CustomDocColumns, Source, ResultInfoRecs and the plain auto-properties are
    /// not among the copied members, so the target keeps its own values for those.
    /// </summary>
    public void CopyTo( RESEARCHTASKVM target ) {
      target.TASKID = this.TASKID;
      target.ALTERNATEID = this.ALTERNATEID;
      target.TITLE = this.TITLE;
      target.TASKTYPE = this.TASKTYPE;
      target.RESEARCHOBJECTIVEID = this.RESEARCHOBJECTIVEID;
      target.SOURCEID = this.SOURCEID;
      target.REPOSITORYID = this.REPOSITORYID;
      target.RESEARCHERID = this.RESEARCHERID;
      target.STARTDATE = this.STARTDATE;
      target.COMPLETIONDATE = this.COMPLETIONDATE;
      target.DESCRIPTION = this.DESCRIPTION;
      target.SEARCHPARAMETERS = this.SEARCHPARAMETERS;
      target.RESULTS = this.RESULTS;
      target.PRIORITYRATING = this.PRIORITYRATING;
      target.COMMENTS = this.COMMENTS;
      target.STATUSNOTE = this.STATUSNOTE;
      target.USERRATING = this.USERRATING;
      target.COMPLETED = this.COMPLETED;
      target.HIDDEN = this.HIDDEN;
      target.CREATEDBYID = this.CREATEDBYID;
      target.CREATEDDATE = this.CREATEDDATE;
      target.UPDATEDBYID = this.UPDATEDBYID;
      target.UPDATEDDATE = this.UPDATEDDATE;
      target.CreatedBy = this.CreatedBy;
      target.CreatedDateStr = this.CreatedDateStr;
      target.UpdatedBy = this.UpdatedBy;
      target.UpdatedDateStr = this.UpdatedDateStr;
      target.ProjectID = this.ProjectID;
      target.StartDateStr = this.StartDateStr;
      target.CompletionDateStr = this.CompletionDateStr;
      target.TaskTypeStr = this.TaskTypeStr;
      target.RepositoryName = this.RepositoryName;
      target.SourceTitle = this.SourceTitle;
      target.SourceName = this.SourceName;
    }

    #region "Primary Model Properties"

    /// <summary>
    /// Each property below follows one pattern: a value getter/setter, an OriginalValue getter and
    /// an IsChanged getter. The IsChanged getter passes the property name as a string literal, so
    /// renaming a property means changing that literal too.
    /// </summary>
    public long TASKID {
      get { return GetValue<long>(); }
      set { SetValue( value ); }
    }
    public long TASKIDOriginalValue {
      get { return GetOriginalValue<long>(); }
    }
    public bool TASKIDIsChanged {
      get { return GetIsChanged( "TASKID" ); }
    }

    public string ALTERNATEID {
      get { return GetValue<string>(); }
      set { SetValue( value ); }
    }
    public string ALTERNATEIDOriginalValue {
      get { return GetOriginalValue<string>(); }
    }
    public bool ALTERNATEIDIsChanged {
      get { return GetIsChanged( "ALTERNATEID" ); }
    }

    public string TITLE {
      get { return GetValue<string>(); }
      set { SetValue( value ); }
    }
    public string TITLEOriginalValue {
      get { return GetOriginalValue<string>(); }
    }
    public bool TITLEIsChanged {
      get { return GetIsChanged( "TITLE" ); }
    }

    public long TASKTYPE {
      get { return GetValue<long>(); }
      set { SetValue( value ); }
    }
    public long TASKTYPEOriginalValue {
      get { return GetOriginalValue<long>(); }
    }
    public bool TASKTYPEIsChanged {
      get { return GetIsChanged( "TASKTYPE" ); }
    }

    /// <summary>
    /// Nullable so an unassigned task can be represented; Validate treats null and any value of 0
    /// or less as not set.
    /// </summary>
    public long? RESEARCHOBJECTIVEID {
      get { return GetValue<long?>(); }
      set { SetValue( value ); }
    }
    public long? RESEARCHOBJECTIVEIDOriginalValue {
      get { return GetOriginalValue<long?>(); }
    }
    public bool RESEARCHOBJECTIVEIDIsChanged {
      get { return GetIsChanged( "RESEARCHOBJECTIVEID" ); }
    }

    public long? SOURCEID {
      get { return GetValue<long?>(); }
      set { SetValue( value ); }
    }
    public long? SOURCEIDOriginalValue {
      get { return GetOriginalValue<long?>(); }
    }
    public bool SOURCEIDIsChanged {
      get { return GetIsChanged( "SOURCEID" ); }
    }

    public long? REPOSITORYID {
      get { return GetValue<long?>(); }
      set { SetValue( value ); }
    }
    public long? REPOSITORYIDOriginalValue {
      get { return GetOriginalValue<long?>(); }
    }
    public bool REPOSITORYIDIsChanged {
      get { return GetIsChanged( "REPOSITORYID" ); }
    }

    public long? RESEARCHERID {
      get { return GetValue<long?>(); }
      set { SetValue( value ); }
    }
    public long? RESEARCHERIDOriginalValue {
      get { return GetOriginalValue<long?>(); }
    }
    public bool RESEARCHERIDIsChanged {
      get { return GetIsChanged( "RESEARCHERID" ); }
    }

    /// <summary>
    /// Held as a long?, not a DateTime; StartDateStr is tracked separately and nothing here keeps
    /// the two in step, so setting one leaves the other unchanged.
    /// </summary>
    public long? STARTDATE {
      get { return GetValue<long?>(); }
      set { SetValue( value ); }
    }
    public long? STARTDATEOriginalValue {
      get { return GetOriginalValue<long?>(); }
    }
    public bool STARTDATEIsChanged {
      get { return GetIsChanged( "STARTDATE" ); }
    }

    /// <summary>
    /// Same storage type and arrangement as STARTDATE; CompletionDateStr is its separately tracked
    /// text form.
    /// </summary>
    public long? COMPLETIONDATE {
      get { return GetValue<long?>(); }
      set { SetValue( value ); }
    }
    public long? COMPLETIONDATEOriginalValue {
      get { return GetOriginalValue<long?>(); }
    }
    public bool COMPLETIONDATEIsChanged {
      get { return GetIsChanged( "COMPLETIONDATE" ); }
    }

    public string DESCRIPTION {
      get { return GetValue<string>(); }
      set { SetValue( value ); }
    }
    public string DESCRIPTIONOriginalValue {
      get { return GetOriginalValue<string>(); }
    }
    public bool DESCRIPTIONIsChanged {
      get { return GetIsChanged( "DESCRIPTION" ); }
    }

    public string SEARCHPARAMETERS {
      get { return GetValue<string>(); }
      set { SetValue( value ); }
    }
    public string SEARCHPARAMETERSOriginalValue {
      get { return GetOriginalValue<string>(); }
    }
    public bool SEARCHPARAMETERSIsChanged {
      get { return GetIsChanged( "SEARCHPARAMETERS" ); }
    }

    public string RESULTS {
      get { return GetValue<string>(); }
      set { SetValue( value ); }
    }
    public string RESULTSOriginalValue {
      get { return GetOriginalValue<string>(); }
    }
    public bool RESULTSIsChanged {
      get { return GetIsChanged( "RESULTS" ); }
    }

    /// <summary>
    /// Non-nullable, so an unset rating reads as the default 0 rather than null, unlike USERRATING.
    /// </summary>
    public long PRIORITYRATING {
      get { return GetValue<long>(); }
      set { SetValue( value ); }
    }
    public long PRIORITYRATINGOriginalValue {
      get { return GetOriginalValue<long>(); }
    }
    public bool PRIORITYRATINGIsChanged {
      get { return GetIsChanged( "PRIORITYRATING" ); }
    }

    public string COMMENTS {
      get { return GetValue<string>(); }
      set { SetValue( value ); }
    }
    public string COMMENTSOriginalValue {
      get { return GetOriginalValue<string>(); }
    }
    public bool COMMENTSIsChanged {
      get { return GetIsChanged( "COMMENTS" ); }
    }
    public string STATUSNOTE {
      get { return GetValue<string>(); }
      set { SetValue( value ); }
    }
    public string STATUSNOTEOriginalValue {
      get { return GetOriginalValue<string>(); }
    }
    public bool STATUSNOTEIsChanged {
      get { return GetIsChanged( "STATUSNOTE" ); }
    }

    public long? USERRATING {
      get { return GetValue<long?>(); }
      set { SetValue( value ); }
    }
    public long? USERRATINGOriginalValue {
      get { return GetOriginalValue<long?>(); }
    }
    public bool USERRATINGIsChanged {
      get { return GetIsChanged( "USERRATING" ); }
    }

    public bool COMPLETED {
      get { return GetValue<bool>(); }
      set { SetValue( value ); }
    }
    public bool COMPLETEDOriginalValue {
      get { return GetOriginalValue<bool>(); }
    }
    public bool COMPLETEDIsChanged {
      get { return GetIsChanged( "COMPLETED" ); }
    }

    /// <summary>
    /// Compared by Validate against the loaded objective's HIDDEN flag; setting it false under a
    /// hidden objective produces a validation result keyed to HIDDEN.
    /// </summary>
    public bool HIDDEN {
      get { return GetValue<bool>(); }
      set { SetValue( value ); }
    }
    public bool HIDDENOriginalValue {
      get { return GetOriginalValue<bool>(); }
    }
    public bool HIDDENIsChanged {
      get { return GetIsChanged( "HIDDEN" ); }
    }

    /// <summary>
    /// Tracked like the other fields but not copied by CopyTo.
    /// </summary>
    public string URL {
      get { return GetValue<string>(); }
      set { SetValue( value ); }
    }
    public string URLOriginalValue {
      get { return GetOriginalValue<string>(); }
    }
    public bool URLIsChanged {
      get { return GetIsChanged( "URL" ); }
    }

    public long? CREATEDBYID {
      get { return GetValue<long?>(); }
      set { SetValue( value ); }
    }
    public long? CREATEDBYIDOriginalValue {
      get { return GetOriginalValue<long?>(); }
    }
    public bool CREATEDBYIDIsChanged {
      get { return GetIsChanged( "CREATEDBYID" ); }
    }

    /// <summary>
    /// Audit timestamps use DateTime?, while the task's own start and completion dates use long?;
    /// CreatedDateStr and UpdatedDateStr are separate tracked strings.
    /// </summary>
    public DateTime? CREATEDDATE {
      get { return GetValue<DateTime?>(); }
      set { SetValue( value ); }
    }
    public DateTime? CREATEDDATEOriginalValue {
      get { return GetOriginalValue<DateTime?>(); }
    }
    public bool CREATEDDATEIsChanged {
      get { return GetIsChanged( "CREATEDDATE" ); }
    }

    public long? UPDATEDBYID {
      get { return GetValue<long?>(); }
      set { SetValue( value ); }
    }
    public long? UPDATEDBYIDOriginalValue {
      get { return GetOriginalValue<long?>(); }
    }
    public bool UPDATEDBYIDIsChanged {
      get { return GetIsChanged( "UPDATEDBYID" ); }
    }

    public DateTime? UPDATEDDATE {
      get { return GetValue<DateTime?>(); }
      set { SetValue( value ); }
    }
    public DateTime? UPDATEDDATEOriginalValue {
      get { return GetOriginalValue<DateTime?>(); }
    }
    public bool UPDATEDDATEIsChanged {
      get { return GetIsChanged( "UPDATEDDATE" ); }
    }

    #endregion "Primary Model Properties"


    #region "Model Support Properties"

    /// <summary>
    /// These support values use the same tracked storage as the primary fields, so they also report
    /// OriginalValue and IsChanged, and edits to them count as changes.
    /// </summary>
    public string CreatedBy {
      get { return this.GetValue<string>(); }
      set { SetValue( value ); }
    }
    public string CreatedByOriginalValue {
      get { return this.GetOriginalValue<string>(); }
    }
    public bool CreatedByIsChanged {
      get { return GetIsChanged( "CreatedBy" ); }
    }

    public string CreatedDateStr {
      get { return this.GetValue<string>(); }
      set { SetValue( value ); }
    }
    public string CreatedDateStrOriginalValue {
      get { return this.GetOriginalValue<string>(); }
    }
    public bool CreatedDateStrIsChanged {
      get { return GetIsChanged( "CreatedDateStr" ); }
    }

    public string UpdatedBy {
      get { return this.GetValue<string>(); }
      set { SetValue( value ); }
    }
    public string UpdatedByOriginalValue {
      get { return this.GetOriginalValue<string>(); }
    }
    public bool UpdatedByIsChanged {
      get { return GetIsChanged( "UpdatedBy" ); }
    }

    public string UpdatedDateStr {
      get { return this.GetValue<string>(); }
      set { SetValue( value ); }
    }
    public string UpdatedDateStrOriginalValue {
      get { return this.GetOriginalValue<string>(); }
    }
    public bool UpdatedDateStrIsChanged {
      get { return GetIsChanged( "UpdatedDateStr" ); }
    }

    /// <summary>
    /// Required by Validate even though it is not one of the primary model properties; CopyTo
    /// copies it along with the other support values.
    /// </summary>
    public long? ProjectID {
      get { return this.GetValue<long?>(); }
      set { SetValue( value ); }
    }
    public long? ProjectIDOriginalValue {
      get { return this.GetOriginalValue<long?>(); }
    }
    public bool ProjectIDIsChanged {
      get { return GetIsChanged( "ProjectID" ); }
    }

    public string StartDateStr {
      get { return this.GetValue<string>(); }
      set { SetValue( value ); }
    }
    public string StartDateStrOriginalValue {
      get { return this.GetOriginalValue<string>(); }
    }
    public bool StartDateStrIsChanged {
      get { return GetIsChanged( "StartDateStr" ); }
    }

    public string CompletionDateStr {
      get { return this.GetValue<string>(); }
      set { SetValue( value ); }
    }
    public string CompletionDateStrOriginalValue {
      get { return this.GetOriginalValue<string>(); }
    }
    public bool CompletionDateStrIsChanged {
      get { return GetIsChanged( "CompletionDateStr" ); }
    }

    public string TaskTypeStr {
      get { return this.GetValue<string>(); }
      set { SetValue( value ); }
    }
    public string TaskTypeStrOriginalValue {
      get { return this.GetOriginalValue<string>(); }
    }
    public bool TaskTypeStrIsChanged {
      get { return GetIsChanged( "TaskTypeStr" ); }
    }

    public string RepositoryName {
      get { return this.GetValue<string>(); }
      set { SetValue( value ); }
    }
    public string RepositoryNameOriginalValue {
      get { return this.GetOriginalValue<string>(); }
    }
    public bool RepositoryNameIsChanged {
      get { return GetIsChanged( "RepositoryName" ); }
    }

    public string SourceTitle {
      get { return this.GetValue<string>(); }
      set { SetValue( value ); }
    }
    public string SourceTitleOriginalValue {
      get { return this.GetOriginalValue<string>(); }
    }
    public bool SourceTitleIsChanged {
      get { return GetIsChanged( "SourceTitle" ); }
    }

    public string SourceName {
      get { return this.GetValue<string>(); }
      set { SetValue( value ); }
    }
    public string SourceNameOriginalValue {
      get { return this.GetOriginalValue<string>(); }
    }
    public bool SourceNameIsChanged {
      get { return GetIsChanged( "SourceName" ); }
    }

    /// <summary>
    /// Tracked, but not copied by CopyTo.
    /// </summary>
    public string CustomDocColumns {
      get { return this.GetValue<string>(); }
      set { SetValue( value ); }
    }
    public string CustomDocColumnsOriginalValue {
      get { return this.GetOriginalValue<string>(); }
    }
    public bool CustomDocColumnsIsChanged {
      get { return GetIsChanged( "CustomDocColumns" ); }
    }

    #endregion // Model Support Properties

    #region "Navigational Properties"

    /// <summary>
    /// Assigned by InitializeComplexProperties from the model's Source. Clear does not reset it.
    /// </summary>
    public SOURCEVM Source { get; set; }
    /// <summary>
    /// Built by InitializeCollectionProperties; Clear empties it and then sets it to null.
    /// </summary>
    public ChangeTrackingCollection<SEARCHRESULTLINKVM> ResultInfoRecs { get; set; }
    #endregion // "Navigational Properties"

    #region "Complex Properties"

    /// <summary>
    /// An ArgumentException is thrown when the model carries no Source, so a RESEARCHTASK must have
    /// its Source loaded before it is wrapped. The SOURCEVM is then registered as a complex
    /// property with the base, under the SOURCE model type.
    /// </summary>
    protected override void InitializeComplexProperties( RESEARCHTASK model ) {
      if( model.Source == null ) throw new ArgumentException( "Source cannot be null" );
      this.Source = new SOURCEVM( model.Source );
      RegisterComplex<SOURCE>( this.Source );
    }
    #endregion

    #region "Collection Properties"

    /// <summary>
    /// A null ResultInfoRecs throws, but an empty one is accepted and gives an empty collection.
    /// Each model record is wrapped in its own SEARCHRESULTLINKVM, and both the wrapper collection
    /// and the model collection are passed to RegisterCollection, pairing the two.
    /// </summary>
    protected override void InitializeCollectionProperties( RESEARCHTASK model ) {
      if( model.ResultInfoRecs == null ) throw new ArgumentException( "ResultInfoRecs cannot be null" );
      this.ResultInfoRecs = new ChangeTrackingCollection<SEARCHRESULTLINKVM>(
          model.ResultInfoRecs.Select( e => new SEARCHRESULTLINKVM( e ) ) );
      RegisterCollection( this.ResultInfoRecs, model.ResultInfoRecs );
    }

    #endregion // "Collection Properties"
  }
}
