using System.Collections.Generic;
using System.Collections.ObjectModel;
using DevExpress.DataAccess.ObjectBinding;
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using System.ComponentModel;

namespace Fenvalix.ReportService
{
  #region --- RESEARCH TASK RECORD DATASOURCE ---
  /// <summary>
  /// Data source for the "single record" report document, Research Task Record.
  /// </summary>
  [DisplayName("Research Task Record Datasource")]
  [HighlightedClass]
  public class ResearchTaskDataSource : BaseFenvalixDataSource
  {
    /// <summary>
    /// Defaults apply only to the parameterless constructor, which does not register itself as
    /// CurrentDataSource.
    /// </summary>
    private bool includeBlankFields = true;
    private bool showInfoRecs;

    public ResearchTaskDataSource ()
    {
      // Set the TEMPLATECODE property on the object for universal reference
      TemplateGroupCode = Constants.TASK_REC_REPORTS_GROUP;
      ReportDataSourceType = EReportDataSourceTypes.Task;
    }

    public ResearchTaskDataSource (bool showInfoRecs, bool includeBlankFields)
    {
      // Set the TEMPLATECODE property on the object for universal reference
      TemplateGroupCode = Constants.TASK_REC_REPORTS_GROUP;
      ReportDataSourceType = EReportDataSourceTypes.Task;
      this.includeBlankFields = includeBlankFields;
      this.showInfoRecs = showInfoRecs;

      // Register current instance of this object as the CurrentDataSource item in the server object
      ReportService.Instance.CurrentDataSource = this;
    }

    #region --- GETTER METHODS ---
    #region - GETR: REPORT RECORD SETS -
    /// <summary>
    /// Records are built one at a time as the report enumerates; a null or empty array yields
    /// nothing, and ids that build to null are skipped.
    /// </summary>
    [DisplayName("Research Tasks")]
    [HighlightedMember]
    public IEnumerable<RptRootResearchTask> GetDetailRecords (long[] selectedRecords)
    {
      if (selectedRecords != null)
      {
        foreach (long objID in selectedRecords)
        {
          RptRootResearchTask obj = BuildTaskModel (objID);

          if (obj != null)
          {
            yield return obj;
          }
        }
      }
    }

    #endregion

    #region - GETR: LOOKUP DETAIL SOURCE -

    [DisplayName("Research Task Lookup Listt")]
    [HighlightedMember]
    public IEnumerable<PlanningListItemModel> GetLookupList ()
    {
      ObservableCollection<PlanningListItemModel> masterList = new ObservableCollection<PlanningListItemModel> ();

      // If the data service is missing or the database is not ready, an empty list is returned
      // rather than null.
      if (_DataService != null && _DataService.FenvalixDBReady ())
      {
        RESEARCHTASKVM vm = _DataService.GetCurrentResearchTask ();

        if (vm != null)
        {
          // Only the current task is offered when one is open, so the lookup holds exactly one row
          // in that case.
          masterList.Add (new PlanningListItemModel ()
          {
            TASKID = vm.TASKID,
            ProjectTitle = vm.ProjectTitle,
            ObjectiveTitle = vm.ResearchObjective?.TITLE,
            TaskTitle = vm.TITLE,
            COMPLETIONDATE = vm.COMPLETIONDATE,
            STARTDATE = vm.STARTDATE,
            TaskTypeStr = vm.TaskTypeStr,
            SOURCEID = vm.SOURCEID.GetValueOrDefault (),
            SourceName = vm.SourceName,
            REPOSITORYID = vm.REPOSITORYID,
            RepositoryName = vm.RepositoryName,
            COMPLETED = vm.COMPLETED,
            HIDDEN = vm.HIDDEN,
            ALTERNATEID = vm.ALTERNATEID,
            USERRATING = vm.USERRATING,
            DISPLAYNAME = string.Format ("{0} - {1}", vm.TASKID, (vm.TITLE ?? "").ToString ()),
          });
        }
        else
        {
          masterList = _DataService.GetReportPlanningListItems (EListModelType.task);
        }
      }

      return masterList;
    }

    #endregion
    #endregion

    #region --- POPULATING TO MODELS ---

    #region - BUILDER: RESEARCH TASK MODEL -
    /// <summary>
    /// Builds the report model for a single research task record.
    /// </summary>
    /// <param name="taskID">TASKID</param>
    public RptRootResearchTask BuildTaskModel (long taskID)
    {
      // A task that is already current is reused for every id, so taskID is only used when nothing
      // is current.
      RESEARCHTASKVM viewmodel = _DataService.GetCurrentResearchTask ();
      TEMPLATEVM template = _DataService.GetCurrentTemplate ();

      // MODEL: Load the research task record if there is no current one:
      bool wasSet = false;

      // wasSet marks that this method made the record current, so it must also clear it
      // afterwards.
      if (viewmodel == null)
      {
        wasSet = true;
        viewmodel = _DataService.LoadCurrentResearchTask (0, 0, taskID);
      }

      if (viewmodel != null)
      {
        // Flag whether the record was loaded just for this report
        viewmodel.ForReportUse = wasSet;

        // The template's code and field set are overwritten here, so the current template is
        // changed even when it was not loaded by this method.
        template.TEMPLATECODE = Constants.RESEARCH_TASK_TEMPLATE; // Research Task
        template.FieldSetModelVM = _DataService.GetCurrentResearchLayout (ETemplateLevelType.Task);

        _DataService.SetupTaskContent (template.FieldSetModelVM.Fields, viewmodel);
      }

      // Runs whether or not the load above succeeded, so viewmodel may be null here.
      RptRootResearchTask task = new RptRootResearchTask (viewmodel, template, showInfoRecs, _DataService, includeBlankFields);

      if (wasSet == true)
      {
        // Clears only state this method set, leaving a task the user already had open in place.
        _DataService.ClearCurrentTask ();
        _DataService.ClearCurrentTemplate ();
      }

      return task;
    }

    #endregion
    #endregion
  } // END class ResearchTaskDataSource

  #endregion
}
