using Fenvalix.Common;
using Fenvalix.DataService;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using DevExpress.DataAccess.ObjectBinding;
using System.Collections.ObjectModel;

namespace Fenvalix.ReportService
{
    /// <summary>
    /// Report data source for source records; the constructor registers itself as the report
    /// service's current data source, so the most recently constructed instance wins.
    /// </summary>
    [DisplayName("Source List Datasource")]
    [HighlightedClass]
    public class SourcesListDataSource : BaseFenvalixDataSource
    {
        ObservableCollection<SourceListItemModel> SourceList = new ObservableCollection<SourceListItemModel>();
        private bool _UseFullList = true;
        private bool _ApplyFiltering;
        private bool _FilterWasApplied;
        private int _filterMode;

        private long[] _Selections;


        public SourcesListDataSource()
        {
            TemplateGroupCode = Constants.SOURCE_LIST_REPORTS_GROUP;
            ReportDataSourceType = EReportDataSourceTypes.Sources;
            // Without a data spec the defaults stand: full list, no filtering.
            if (ReportService.Instance.ReportDataSpec != null)
            {
                // The filter state at construction is kept apart so later mode switches can
                // restore it after overriding _ApplyFiltering.
                _FilterWasApplied = ReportService.Instance.ReportDataSpec.ApplyFilter;
                _ApplyFiltering = ReportService.Instance.ReportDataSpec.ApplyFilter;
                _UseFullList = ReportService.Instance.ReportDataSpec.ForceAllRecords;
            }
            SourceList = new ObservableCollection<SourceListItemModel>();
            ReportService.Instance.CurrentDataSource = this;
        }

        /// <summary>
        /// Method allows users to access list of selected source records or all source records in Fenvalix DB.
        /// </summary>
        /// <param name="filterMode"></param>
        /// <param name="templateGroup"></param>
        /// <returns></returns>
        [DisplayName("Sources List")]
        [DevExpress.DataAccess.ObjectBinding.HighlightedMember]
        public IEnumerable<SourceListItemModel> GetRecordsList(int filterMode, long templateGroup)
        {
            _filterMode = filterMode;
            // Selections are fetched only while none are held, so once a non-empty set is captured
            // later calls reuse it.
            if (_Selections == null || _Selections.Length == 0)
            {// Get current selections from parent process
                _Selections = ReportService.Instance.SelectedRecords;
            }

            // Modes always rule, when list is full, records are only selected when a selection has been made
            // Complicated, but a formula can't be used because Mode won't be finalized because
            // Report may be opened prior to this time
            switch (filterMode)
            {
                // Selections mode falls back to filter or full list when nothing is selected, so
                // an empty selection never yields an empty report.
                case 0: // Mode = Selections
                    if (_Selections != null && _Selections.Length > 0)
                    {
                        _UseFullList = false;
                        _ApplyFiltering = false;
                    }
                    else
                    {
                        _ApplyFiltering = _FilterWasApplied;
                        _UseFullList = !_FilterWasApplied;
                    }
                    break;
                case 1: // Mode = Filter
                    _ApplyFiltering = _FilterWasApplied;
                    _UseFullList = !_FilterWasApplied;
                    break;
                case 2: // Mode = Full List
                    _ApplyFiltering = false;
                    _UseFullList = true;
                    break;
                default: // Mode = Filter (Not used)
                    _ApplyFiltering = false;
                    _UseFullList = true;
                    break;
            }

            bool useSources = false;
            // Any positive template group other than this one bypasses the grid list and loads by
            // template group instead.
            if (templateGroup > 0 && templateGroup != Constants.ALL_SOURCES) 
            {
                useSources = true;
            }

            if (_DataService != null)
            {
                // The grid list is used only for selection or filter output and only for the
                // default group; a full list is loaded below, otherwise SourceList keeps its
                // previous contents.
                if (!_UseFullList && !useSources )
                {
                    SourceList = _DataService.GetSourceGridList();   // Use the Sources in the current grid vm
                }

                // A full list or an empty or missing grid list falls through to a database query; a
                // zero group is mapped to the default group before querying.
                if ((_UseFullList || SourceList == null || SourceList.Count == 0))
                {
                    if (templateGroup == 0)
                    {
                        templateGroup = Constants.ALL_SOURCES;
                    }
                    SourceList = _DataService.GetReportSourceListItems(templateGroup, true);  // Use sourcelist when no grid vm
                }
            }

            if (SourceList != null)
            {
                foreach (SourceListItemModel ds in SourceList)
                {
                    // Reaching this branch means case 0 found selections, so _Selections is
                    // non-null here.
                    if (!_ApplyFiltering && !_UseFullList)
                    {// Selections only
                        if (_Selections.Contains(ds.ID))
                        {
                            ds.DisplayLevel = (int)EReportFilterModes.AllSelected;
                            yield return ds;
                        }
                    }
                    else if (_ApplyFiltering)
                    {
                        if (ds.IsFilterMatch)
                        {
                            ds.DisplayLevel = (int)EReportFilterModes.FilterOnly;
                            yield return ds;
                        }
                    }
                    else
                    {
                        // Full list marks every item FullList, unlike the subject list which
                        // stores the raw filter mode.
                        ds.DisplayLevel = (int)EReportFilterModes.FullList;
                        yield return ds;
                    }
                }
            }
        }
    }
}
