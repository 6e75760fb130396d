using System.Collections.Generic;
using System.Collections.ObjectModel;
using DevExpress.DataAccess.ObjectBinding;
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using System.ComponentModel;

namespace Fenvalix.ReportService
{
  #region --- RESEARCH OBJECTIVE RECORD DATASOURCE ---
  /// <summary>
  /// Data source for the "single record" report document, Research Objective Record.
  /// </summary>
  [DisplayName("Research Objective Record Datasource")]
  [HighlightedClass]
  public class ResearchObjectiveDataSource : BaseFenvalixDataSource
  {
    /// <summary>
    /// Defaults apply only to the parameterless constructor, which does not register itself as
    /// CurrentDataSource.
    /// </summary>
    private bool includeBlankFields = true;
    private bool    showTasks;
    private bool    showTargets;

    public ResearchObjectiveDataSource ()
    {
      // Set the TEMPLATECODE property on the object for universal reference
      TemplateGroupCode = Constants.OBJECTIVE_REC_REPORTS_GROUP;
      ReportDataSourceType = EReportDataSourceTypes.Objective;
    }

    public ResearchObjectiveDataSource (bool showTasks, bool showTargets, bool includeBlankFields)
    {
      // Set the TEMPLATECODE property on the object for universal reference
      TemplateGroupCode = Constants.OBJECTIVE_REC_REPORTS_GROUP;
      ReportDataSourceType = EReportDataSourceTypes.Objective;
      this.includeBlankFields = includeBlankFields;
      this.showTasks = showTasks;
      this.showTargets = showTargets;

      // Register current instance of this object as the CurrentDataSource item in the server object
      ReportService.Instance.CurrentDataSource = this;
    }

    #region --- GETTER METHODS ---
    #region - GETR: REPORT RECORD SETS -
    /// <summary>
    /// Records are built one at a time as the report enumerates; a null or empty array yields
    /// nothing, and ids that build to null are skipped.
    /// </summary>
    [DisplayName("Research Objectives")]
    [HighlightedMember]
    public IEnumerable<RptRootResearchObjective> GetDetailRecords (long[] selectedRecords)
    {
      if (selectedRecords != null)
      {
        foreach (long objID in selectedRecords)
        {
          RptRootResearchObjective obj = BuildObjectiveModel (objID);
          if (obj != null)
          {
            yield return obj;
          }
        }
      }
    }

    #endregion

    #region - GETR: LOOKUP DETAIL SOURCE -

    /// <remarks>
    /// Method used to populate the report selection drilldown grid. Returns the current research objective
    /// if there is one, otherwise the full list of research objectives.
    /// </remarks>
    [DisplayName("Research Objective Lookup Listt")]
    [HighlightedMember]
    public IEnumerable<PlanningListItemModel> GetLookupList ()
    {
      ObservableCollection<PlanningListItemModel> masterList = new ObservableCollection<PlanningListItemModel> ();

      // If the data service is missing or the database is not ready, an empty list is returned
      // rather than null.
      if (_DataService != null && _DataService.FenvalixDBReady ())
      {
        RESEARCHOBJECTIVEVM vm = _DataService.GetCurrentResearchObjective ();

        if (vm != null)
        {
          // Only the current objective is offered when one is open, so the lookup holds exactly
          // one row in that case.
          masterList.Add (new PlanningListItemModel ()
          {
            RESEARCHOBJECTIVEID = vm.RESEARCHOBJECTIVEID,
            ProjectTitle = vm.Project.TITLE,
            ObjectiveTitle = vm.TITLE,
            PROJECTID = vm.PROJECTID.GetValueOrDefault (),
            COMPLETED = vm.COMPLETED,
            HIDDEN = vm.HIDDEN,
            ALTERNATEID = vm.ALTERNATEID,
            USERRATING = vm.USERRATING,
            DISPLAYNAME = string.Format ("{0} - {1}", vm.RESEARCHOBJECTIVEID, (vm.TITLE ?? "").ToString ()),
          });
        }
        else
        {
          masterList = _DataService.GetReportPlanningListItems (EListModelType.researchobj);
        }
      }

      return masterList;
    }

    #endregion
    #endregion

    #region --- POPULATING TO MODELS ---

    #region - BUILDER: RESEARCH OBJECTIVE MODEL -
    /// <summary>
    /// Builds the report model for a single research objective record.
    /// </summary>
    /// <param name="objectiveID">RESEARCHOBJECTIVEID</param>
    public RptRootResearchObjective BuildObjectiveModel (long objectiveID)
    {
      // An objective that is already current is reused for every id, so objectiveID is only used
      // when nothing is current.
      RESEARCHOBJECTIVEVM viewmodel = _DataService.GetCurrentResearchObjective ();
      TEMPLATEVM template = _DataService.GetCurrentTemplate ();

      // MODEL: Load the research objective record if there is no current one:
      bool wasSet = false;

      // wasSet marks that this method made the record current, so it must also clear it
      // afterwards.
      if (viewmodel == null)
      {
        wasSet = true;
        viewmodel = _DataService.LoadCurrentResearchObjective (0, objectiveID);
      }

      if (viewmodel != null)
      {
        // Flag whether the record was loaded just for this report
        viewmodel.ForReportUse = wasSet;

        // The template's code and field set are overwritten here, so the current template is
        // changed even when it was not loaded by this method.
        template.TEMPLATECODE = 130148875943155461; // Research Objective
        template.FieldSetModelVM = _DataService.GetCurrentResearchLayout (ETemplateLevelType.Objective);

        _DataService.SetupObjectiveContent (template.FieldSetModelVM.Fields, viewmodel);
      }

      // A record that could not be loaded yields no report model.
      if (viewmodel == null)
      {
        if (wasSet == true)
        {
          _DataService.ClearCurrentObjective ();
          _DataService.ClearCurrentTemplate ();
        }

        return null;
      }

      RptResearchProject projectModel = new RptResearchProject (viewmodel.Project, _DataService);

      RptRootResearchObjective objective = new RptRootResearchObjective (
                                           viewmodel, template, projectModel, showTargets, showTasks,
                                           _DataService, includeBlankFields, true);

      if (wasSet == true)
      {
        // Clears only state this method set, leaving an objective the user already had open in
        // place; both the objective and template are cleared.
        _DataService.ClearCurrentObjective ();
        _DataService.ClearCurrentTemplate ();
      }

      return objective;
    }

    #endregion
    #endregion
  }

  #endregion
}
