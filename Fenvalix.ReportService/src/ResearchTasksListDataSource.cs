using System;
using System.Collections.Generic;
using System.Linq;
using DevExpress.DataAccess.ObjectBinding;
using Fenvalix.Common;
using System.Collections.ObjectModel;
using System.ComponentModel;

namespace Fenvalix.ReportService
{
  #region --- RESEARCH TASKS LIST DATASOURCE ---

  /// <summary>
  /// Wrapper class for a list of Research Task list items.
  /// </summary>
  [DisplayName("Research Task List Datasource")]
  [HighlightedClass]
  public class ResearchTasksListDataSource : BaseFenvalixDataSource
  {
    /// <summary>
    /// Global Research Task List container used as the record source for this instance of the report.
    /// </summary>
    private ObservableCollection<PlanningListItemModel> TaskList = new ObservableCollection<PlanningListItemModel>();
    /// <summary>
    /// Set from the report spec filter flag in the constructor and reset by filterMode on every
    /// call to GetRecordsList.
    /// </summary>
    private bool _ApplyFiltering;
    private bool _FilterWasApplied;
    /// <summary>
    /// Starts true, so the full list is used when the report service holds no report spec.
    /// </summary>
    private bool _UseFullList = true;
    private int _filterMode = 0;
    /// <summary>
    /// Kept across calls: once a non-empty selection is held, later calls never read the report
    /// service selection again.
    /// </summary>
    private long[] _Selections;

    public ResearchTasksListDataSource ()
    {
      // Set the TEMPLATECODE property on the object for universal reference
      TemplateGroupCode = Constants.TASK_LIST_REPORTS_GROUP;
      ReportDataSourceType = EReportDataSourceTypes.Tasks;

      // If the helper process has set the report spec filter flag ...
      if (ReportService.Instance.ReportDataSpec != null)
      {
        // ... pass the filter flag along to this object instance
        _FilterWasApplied = ReportService.Instance.ReportDataSpec.ApplyFilter;
        // With no report spec these stay false, so modes 0 and 1 fall back to the full list.
        _ApplyFiltering = ReportService.Instance.ReportDataSpec.ApplyFilter;
        _UseFullList = ReportService.Instance.ReportDataSpec.ForceAllRecords;
      }

      TaskList = new ObservableCollection<PlanningListItemModel>();

      // Register current instance of this object as the CurrentDataSource item in the server object
      ReportService.Instance.CurrentDataSource = this;
    }

    #region --- GETTER METHODS ---
    #region - GETR: REPORT RECORD SETS -

    /// <remarks>
    /// Method called from report designer/viewer/helper to retrieve the list of Research Tasks used 
    /// to render the Research Tasks list report or "document".
    /// 
    /// PARAMETERS:
    /// 
    /// filterMode: 
    /// 0 (default) - " Apply to current selections, first; no selections, then 'use' filter."
    /// 1 - "Apply 'use' filter "
    /// 2 - "Report on ALL records" 
    /// </remarks>
    [DisplayName("Research Tasks List")]
    [HighlightedMember]
    public IEnumerable<PlanningListItemModel> GetRecordsList (int filterMode, long templateGroup)
    {
      // Stored but not read by the shown code; the templateGroup parameter is never read here
      // either.
      _filterMode = filterMode;

      // If no selections are held yet, take the current selections from the report service
      if (_Selections == null || _Selections.Length == 0)
      {
        _Selections = ReportService.Instance.SelectedRecords;
      }

      // Modes 1 and 2 ignore any held selection. Mode 0 uses the selection when present, otherwise
      // acts like mode 1. Any other value acts like mode 2.
      switch (filterMode)
      {
        // case 0: Default state for both Wizard and Report Designer/Viewer
        case 0:
          // If there is a selection, use that as the basis for the list
          if (_Selections != null && _Selections.Length != 0)
          {
            _UseFullList = false;
            _ApplyFiltering = false;
          }
          // If there is NO selection, revert to "Use Filter"
          else
          {
            _ApplyFiltering = _FilterWasApplied;
            _UseFullList = !_FilterWasApplied;
          }

          break;
        // case 1: "Apply the Tasks Filter", 
        case 1:
          // Use case 1 (Apply the "use" filter") : included here for clarity
          _ApplyFiltering = _FilterWasApplied;
          // if the filter is NOT supposed to be applied, set to use the full list:
          _UseFullList = !_FilterWasApplied;
          break;
        // case 2: Use all records,
        case 2:
          _ApplyFiltering = false;
          // Ignore any criteria and print the entire list, period: Force the report to use the full list:
          _UseFullList = true;
          break;
        // default is set to alway use full list.
        default:
          _ApplyFiltering = false;
          // By default, get the whole list
          _UseFullList = true;
          break;
      }

      // Use the framework method to obtain a list of plans using the selected filter mode
      if (_DataService != null)
      {
        // Load the current planning list items if the full list is not forced
        if (!_UseFullList)
        {
          // If this returns null or an empty list, the task report list items are loaded below
          // instead.
          TaskList = _DataService.GetPlanningListItems ();
        }
        // If the full list is forced or the temporary ObservableCollection is still empty...
        if (_UseFullList || TaskList == null || TaskList.Count == 0)
        {
          // ... load the report list items before we return it:
          TaskList = _DataService.GetReportPlanningListItems (EListModelType.task);
        }
      }
      // Now check each row to spot check items that are marked as having a filter match
      if (TaskList != null)
      {
        // The body runs lazily on enumeration, so every step above runs when the report enumerates
        // the result, not when the method is called.
        foreach (PlanningListItemModel ds in TaskList)
        {
          // If the list is based on the current selections ...
          if (!_ApplyFiltering && !_UseFullList)
          {
            // ... we only want to spot check against selections. 
            // If the record is selected ...
            if (_Selections.Contains(ds.ID))
            {
              // ... indent the record to 'mark' those records:
              ds.DisplayLevel = 0;
              // The selection branch is only reached when _Selections is non-empty, so Contains is
              // never called on null here.
              yield return ds;
            }
          }
          else
          {
            // DisplayLevel records which rule admitted the row: 0 selection, 1 filter match, 2
            // full list.
            if(_ApplyFiltering)
            {
              // If full list is NOT being forced, and filter IS being applied, match only filtered records.
              if(ds.IsFilterMatch)
              {
                // ... indent the record to 'mark' those records:
                ds.DisplayLevel = 1;
                yield return ds;
              }
            }
            else
            {
              // Default combination: 
              // No filter, no matching
              ds.DisplayLevel = 2;
              // Rows are yielded in the order the data service returns them; nothing is sorted
              // here.
              yield return ds;
            }
          }
        }
      }
    }

    #endregion
    #endregion

  } // End class ResearchTasksListDataSource

  #endregion
}
