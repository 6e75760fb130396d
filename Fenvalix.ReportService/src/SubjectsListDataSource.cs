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
    /// Report data source for subject lists; registers itself as the report service's current data
    /// source on construction.
    /// </summary>
    [DisplayName("Subject List Datasource")]
    [HighlightedClass]
    public class SubjectsListDataSource : BaseFenvalixDataSource
    {
        ObservableCollection<SubjListItemModel> SubjectList = new ObservableCollection<SubjListItemModel>();
        ObservableCollection<InfoSubjListModel> InfoRecSubjDetailsList = new ObservableCollection<InfoSubjListModel>();
        private bool _UseFullList = true;
        private bool _FilterWasApplied;
        private bool _ApplyFiltering;

        private int _filterMode;

        private long[] _Selections;

        public SubjectsListDataSource()
        {
            TemplateGroupCode = Constants.SUBJECT_LIST_REPORTS_GROUP;

            ReportDataSourceType = EReportDataSourceTypes.Subjects;
            if (ReportService.Instance.ReportDataSpec != null)
            {
                // Filter state at construction is kept so mode switches can restore
                // _ApplyFiltering later.
                _FilterWasApplied = ReportService.Instance.ReportDataSpec.ApplyFilter;
                _ApplyFiltering = _FilterWasApplied;
                _UseFullList = ReportService.Instance.ReportDataSpec.ForceAllRecords;
            }
            SubjectList = new ObservableCollection<SubjListItemModel>();
            ReportService.Instance.CurrentDataSource = this;
        }


        /// <summary>
        /// Method allows users to access list of selected subject records or all subject records in Fenvalix DB.
        /// </summary>
        /// <param name="filterMode"></param>
        /// <param name="templateGroup"></param>
        /// <returns></returns>
        [DisplayName("Subjects List")]
        [DevExpress.DataAccess.ObjectBinding.HighlightedMember]
        public IEnumerable<SubjListItemModel> GetRecordsList(int filterMode, long templateGroup)
        {

            // With no data service the list from any earlier call is enumerated unchanged.
            if (this._DataService != null)
            {
                _filterMode = filterMode;

                if (_Selections == null || _Selections.Length == 0)
                {// Get current selections from parent process
                    _Selections = ReportService.Instance.SelectedRecords;
                }


                // Modes always rule, when list is full, records are only selected when a selection has been made
                // Complicated, but a formula can't be used because Mode won't be finalized because
                // Report may be opened prior to this time
                switch (filterMode)
                {
                    // Selections mode falls back to filter or full list when nothing is selected.
                    case 0: // Mode = Selections             
                        if (_Selections != null && _Selections.Length > 0)
                        {
                            _UseFullList = false;
                            _ApplyFiltering = false;
                        }
                        else
                        {
                            _ApplyFiltering = _FilterWasApplied;
                            _UseFullList = _FilterWasApplied ? false : true;
                        }
                        break;
                    case 1: // Mode = Filter
                        _ApplyFiltering = _FilterWasApplied;
                        _UseFullList = _FilterWasApplied ? false : true;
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

                // The grid list is fetched for selection and filter output; full list skips it and
                // loads the list below.
                if (!_UseFullList)       // Use the Subjects in the current grid vm
                {
                    SubjectList = this._DataService.GetSubjGridList();
                }

                // BUG FIX v4.0.6 - Report parameter value does not limit to template group.
                if (SubjectList != null && SubjectList.Count > 0 && SubjectList[0].SUBJECTTYPE != templateGroup)
                {
                    SubjectList = null;
                }

                if (_UseFullList || SubjectList == null || SubjectList.Count == 0)
                {
                    // Reached also after the type mismatch above, so the list then comes from the
                    // database by template group.
                    SubjectList = _DataService.GetReportSubjectListItems(templateGroup);  // Use sourcelist when no grid vm (OR used when template group is different that grid result)               
                }
            }


            if (SubjectList != null)
            {
                foreach (SubjListItemModel ds in SubjectList)
                {
                    if (!_ApplyFiltering && !_UseFullList)
                    {// Selections only
                        // Reaching this branch means case 0 found selections, so _Selections is
                        // non-null.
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
                        // In full list the display level is the raw filter mode (2, or any unknown
                        // value), not EReportFilterModes.FullList.
                        ds.DisplayLevel = _filterMode;
                        yield return ds;
                    }
                }
            }
        }

        /// <summary>
        /// Overload method uses the more complete InfoSubjListModel to populate report
        /// </summary>
        /// <param name="filterMode"></param>
        /// <param name="templateGroup"></param>
        /// <returns></returns>
        [DisplayName("Subjects List")]
        [DevExpress.DataAccess.ObjectBinding.HighlightedMember]
        public IEnumerable<InfoSubjListModel> GetDetailedRecordsList(int filterMode, long templateGroup)
        {
            // Maps subject id to its filter match flag from the grid; filled only in the filtering
            // branch.
            Dictionary<long, bool> matchDict = new Dictionary<long, bool>();
            if (this._DataService != null)
            {
                _filterMode = filterMode;

                if (_Selections == null || _Selections.Length == 0)
                {// Get current selections from parent process
                    _Selections = ReportService.Instance.SelectedRecords;
                }

                // Modes always rule, when list is full, records are only selected when a selection has been made
                // Complicated, but a formula can't be used because Mode won't be finalized because
                // Report may be opened prior to this time
                switch (filterMode)
                {
                    case 0: // Mode = Selections
                        if (_Selections != null && _Selections.Length > 0)
                        {
                            _UseFullList = false;
                            _ApplyFiltering = false;
                        }
                        else
                        {
                            _ApplyFiltering = _FilterWasApplied;
                            _UseFullList = _FilterWasApplied ? false : true;
                        }
                        break;
                    case 1: // Mode = Filter
                        _ApplyFiltering = _FilterWasApplied;
                        _UseFullList = _FilterWasApplied ? false : true;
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

                // The full info-subject list is loaded each call and narrowed afterwards.
                List<InfoSubjListModel> infoSubjList = _DataService.GetInfoSubjListModels();
                // If there is a filter (current grid), filter this list too
                if (_ApplyFiltering && !_UseFullList) // Use the Subjects in the current grid vm
                {
                    SubjectList = _DataService.GetSubjGridList();

                    // Duplicate subject ids in the grid list would make Add throw; the dictionary
                    // is filled before the type check, so it reflects the grid even if that list
                    // is then replaced.
                    foreach (SubjListItemModel match in SubjectList ?? Enumerable.Empty<SubjListItemModel>())
                    {
                        matchDict.Add(match.SUBJECTID, match.IsFilterMatch);
                    }

                    // BUG FIX v4.0.6 - Report parameter value does not limit to template group.
                    if (SubjectList != null && SubjectList.Count > 0 && SubjectList[0].SUBJECTTYPE != templateGroup)
                    {
                        SubjectList = null;
                    }

                    if (SubjectList == null || SubjectList.Count == 0)
                    {
                        SubjectList = this._DataService.GetReportSubjectListItems(templateGroup);  // Use sourcelist when no grid vm
                    }

                    List<InfoSubjListModel> fivm = null;
                    if (SubjectList != null)
                    {
                        // Keeps info rows whose subject is in the list and marked as a filter
                        // match.
                        fivm = infoSubjList.Where(fl => SubjectList.Any(sl => sl.SUBJECTID == fl.SubjectID && sl.IsFilterMatch)).ToList();
                    }
                    if (fivm != null)
                    {
                        this.InfoRecSubjDetailsList = new ObservableCollection<InfoSubjListModel>(fivm);
                    }
                    else
                    {
                        this.InfoRecSubjDetailsList = new ObservableCollection<InfoSubjListModel>(infoSubjList);
                    }
                }
                else
                {
                    this.InfoRecSubjDetailsList = new ObservableCollection<InfoSubjListModel>(infoSubjList);
                }
            }

            // Nothing is returned while SubjectList is null, which includes every case where the
            // data service is missing.
            if (SubjectList != null)
            {
                foreach (InfoSubjListModel ds in InfoRecSubjDetailsList)
                {
                    if (!_ApplyFiltering && !_UseFullList)
                    {// Selections only
                        if (_Selections.Contains(ds.SubjectID))
                        {
                            ds.DisplayLevel = (int)EReportFilterModes.AllSelected;
                            yield return ds;
                        }
                    }
                    else if (_ApplyFiltering)
                    {
                        // The indexer throws KeyNotFoundException for a subject not present in the
                        // grid list.
                        if (matchDict[ds.SubjectID])
                        {
                            ds.DisplayLevel = (int)EReportFilterModes.FilterOnly;
                            yield return ds;
                        }
                    }
                    else
                    {
                        ds.DisplayLevel = _filterMode;
                        yield return ds;
                    }
                }
            }
        }
    }
}
