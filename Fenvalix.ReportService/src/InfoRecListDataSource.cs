/*
 * Serves as an object data source for reports and yields information records, or their per-subject
 * detail rows. The constructor copies the filter state from ReportService.Instance.ReportDataSpec
 * and registers itself as ReportService's current data source. Both getters are iterators that
 * read the same instance fields: the selection set, the filter flags and the last filterMode. From
 * these they choose one of three outputs: only selected records (DisplayLevel 0), only filter
 * matches (DisplayLevel 1), or all rows (DisplayLevel equal to filterMode). Because they are
 * iterators, fetching runs only when a report enumerates them.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Collections.ObjectModel;
using DevExpress.DataAccess.ObjectBinding;
using Fenvalix.Common;

namespace Fenvalix.ReportService {
    [DisplayName("Information Record List Datasource")]
    [HighlightedClass]
    public class InfoRecListDataSource : BaseFenvalixDataSource {

        /// <summary>
        /// A templateGroup equal to this constant counts as "all groups", just like 0. A group code
        /// of 0 is replaced by this constant whenever a full document list is built.
        /// </summary>
        private const long SubjectOccurrenceGroupCode = 82927114939883488;

        #region Gotta Have All These
        ObservableCollection<DocListItemModel> InfoRecordList = new ObservableCollection<DocListItemModel>();
        ObservableCollection<InfoSubjListModel> InfoRecSubjDetailsList = new ObservableCollection<InfoSubjListModel>();

        /// <summary>
        /// _FilterWasApplied records whether the data spec had a filter when this object was built.
        /// Each getter call recomputes _ApplyFiltering and _UseFullList from it. Without a spec the
        /// defaults mean no filter and the full list.
        /// </summary>
        private bool _FilterWasApplied = false;
        private bool _ApplyFiltering = false;
        private int _filterMode = 0;
        private long[] _Selections = null;
        private bool _UseFullList = true;

        public InfoRecListDataSource() : base() {
            TemplateGroupCode = Constants.INFOREC_LIST_REPORTS_GROUP; // For Filtering  IR List
            ReportDataSourceType = EReportDataSourceTypes.InfoRecords;

            if (ReportService.Instance.ReportDataSpec != null) {
                this._FilterWasApplied = ReportService.Instance.ReportDataSpec.ApplyFilter;
                this._ApplyFiltering = this._FilterWasApplied;
                this._UseFullList = ReportService.Instance.ReportDataSpec.ForceAllRecords;
            }

            this.InfoRecordList = new ObservableCollection<DocListItemModel>();
            this.InfoRecSubjDetailsList = new ObservableCollection<InfoSubjListModel>();

            // Makes this instance the one ReportService holds as its current data source.
            ReportService.Instance.CurrentDataSource = this;
        }
        #endregion Gotta have all these

        [DisplayName("Information Records List")]
        [HighlightedMember]
        public IEnumerable<DocListItemModel> GetRecordsList(int filterMode, long templateGroup) {

            if (_DataService != null) {

                this._filterMode = filterMode;

                // Selections are fetched only while none are held, so a non-empty set picked up
                // once is kept for later calls of either getter.
                if (_Selections == null || _Selections.Length == 0) {
                    _Selections = ReportService.Instance.SelectedRecords;
                }

                // Mode 0 gives selections priority over any filter. Mode 1 uses the filter if one
                // was applied and the full list otherwise. Mode 2 and any other value give the
                // full list unfiltered. For example, mode 0 with selections {5, 9} clears both
                // flags, so only records with ID 5 or 9 are yielded.
                switch (filterMode) {

                case 0:
                    if (_Selections != null && _Selections.Length > 0) {
                        _UseFullList = false;
                        _ApplyFiltering = false;
                    } else {
                        this._ApplyFiltering = this._FilterWasApplied;
                        this._UseFullList = _FilterWasApplied ? false : true;
                    }
                    break;

                case 1:
                    _ApplyFiltering = _FilterWasApplied;
                    _UseFullList = this._FilterWasApplied ? false : true;
                    break;

                case 2:
                    _ApplyFiltering = false;
                    _UseFullList = true;
                    break;

                default:
                    _ApplyFiltering = false;
                    _UseFullList = true;
                    break;
                }

                bool isForOneGroup = false;
                if ((templateGroup > 0) && (templateGroup != SubjectOccurrenceGroupCode)) {
                    isForOneGroup = true;
                }

                // The grid's current items are used only when a reduced list is wanted and no
                // single group was asked for.
                if (!_UseFullList && !isForOneGroup) {
                    InfoRecordList = _DataService.GetGridListItems();
                }

                // Falls back to building the document list when the full list is wanted or the
                // grid gave nothing.
                if (_UseFullList || InfoRecordList == null || InfoRecordList.Count == 0) {
                    if (templateGroup == 0)
                        templateGroup = SubjectOccurrenceGroupCode;
                    InfoRecordList = _DataService.BuildDocumentsList(EListControlTypes.Report, templateGroup, 0);
                }
            }

            // If there is no data service, the list and flags left from the object's previous
            // state are still walked.
            if (this.InfoRecordList != null) {
                
                foreach (DocListItemModel infoRec in InfoRecordList) {
                    if (this._ApplyFiltering == false && this._UseFullList == false) {
                        // Records are matched against the selections by their ID.
                        if (_Selections.Contains(infoRec.ID)) {
                            infoRec.DisplayLevel = 0;
                            yield return infoRec;
                        }
                    }
                    else if (_ApplyFiltering) {

                        if (infoRec.IsFilterMatch) {
                            infoRec.DisplayLevel = 1;
                            yield return infoRec;
                        }
                    } else {
                        // Full-list output tags each record with the requested mode, e.g. 2 for
                        // mode 2.
                        infoRec.DisplayLevel = this._filterMode;
                        yield return infoRec;
                    }
                }
            }
       }

        [DisplayName("Info Rec - Subj Details List")]
        [HighlightedMember]
        public IEnumerable<InfoSubjListModel> GetDetailedRecordsList(int filterMode, long templateGroup) {

            // Maps each grid item's DOCUMENTID to its filter-match flag; it is filled only on the
            // filtering path. A repeated DOCUMENTID makes Dictionary.Add throw an
            // ArgumentException, and the catch-less iterator passes that to the caller.
            Dictionary<long, bool> matchDict = new Dictionary<long, bool>();

            if (_DataService != null) {
                _filterMode = filterMode;

                if (_Selections == null || _Selections.Length == 0) {
                    _Selections = ReportService.Instance.SelectedRecords;
                }

                switch (filterMode) {                    
                    case 0:
                        if (_Selections != null && _Selections.Length > 0) {
                           _UseFullList = false;
                            _ApplyFiltering = false;
                        } else {
                            this._ApplyFiltering = this._FilterWasApplied;
                            this._UseFullList = _FilterWasApplied? false : true ;
                        }
                        break;
                    case 1:
                        _ApplyFiltering = _FilterWasApplied;
                        _UseFullList = this._FilterWasApplied? false : true;
                        break;
                    case 2:
                        _ApplyFiltering = false;
                        _UseFullList = true;
                        break;

                    default:
                        _ApplyFiltering = false;
                        _UseFullList = true;
                        break;
                }

                bool isForOneGroup = false;
                if ((templateGroup > 0) && (templateGroup != SubjectOccurrenceGroupCode)) {
                    isForOneGroup = true;
                }

                // Every subject detail row is fetched first, and the rows are narrowed below only
                // when filtering applies.
                var infoDetailsList = _DataService.GetInfoSubjListModels();

                // The switch sets _ApplyFiltering only where _UseFullList is false, so this test
                // amounts to "filtering is on".
                if (this._ApplyFiltering && !this._UseFullList) {
                    InfoRecordList = _DataService.GetGridListItems();

                    foreach (var dditem in InfoRecordList ?? Enumerable.Empty<DocListItemModel>()) {
                        matchDict.Add(dditem.DOCUMENTID, dditem.IsFilterMatch);
                    }

                    // For a single group, an empty grid list is replaced by that group's document
                    // list.
                    if (isForOneGroup) {

                        if (InfoRecordList == null || InfoRecordList.Count == 0) {
                            if (templateGroup == 0)
                                templateGroup = SubjectOccurrenceGroupCode;
                            InfoRecordList = _DataService.BuildDocumentsList(EListControlTypes.Report, templateGroup, 0);
                        }

                    }

                    List<InfoSubjListModel> filteredList = null;
                    if (InfoRecordList != null) {
                        // Keeps the subject rows whose DocumentID matches a listed document
                        // flagged IsFilterMatch. For example, documents 7 (match) and 8 (no match)
                        // keep only the rows of document 7.
                        filteredList = infoDetailsList.Where<InfoSubjListModel>(fl => InfoRecordList.Any<DocListItemModel>(dl => dl.DOCUMENTID == fl.DocumentID && dl.IsFilterMatch == true)).ToList();
                    }

                    if (filteredList != null) {
                        this.InfoRecSubjDetailsList = new ObservableCollection<InfoSubjListModel>(filteredList);
                    }
                    else {
                        // When no record list exists, every detail row passes through unfiltered.
                        this.InfoRecSubjDetailsList = new ObservableCollection<InfoSubjListModel>(infoDetailsList);
                    }

                } else {
                    // no filtering needed
                    if (infoDetailsList != null) {
                        this.InfoRecSubjDetailsList = new ObservableCollection<InfoSubjListModel>(infoDetailsList);
                    }
                }
            }

            if (this.InfoRecSubjDetailsList != null) {

                foreach (InfoSubjListModel subjitem in InfoRecSubjDetailsList) {
                    if (this._ApplyFiltering == false && this._UseFullList == false) {
                        // Detail rows are matched against the selections by DocumentID.
                        if (_Selections.Contains(subjitem.DocumentID)) {
                            subjitem.DisplayLevel = 0;
                            yield return subjitem;
                        }
                    }
                    else {
                        if (_ApplyFiltering) {
                            // The flag comes from the dictionary built from the grid list, so a
                            // DocumentID missing from it throws KeyNotFoundException.
                            if (matchDict[subjitem.DocumentID]) {
                                subjitem.DisplayLevel = 1;
                                yield return subjitem;
                            }
                        } else {
                            subjitem.DisplayLevel = this._filterMode;
                            yield return subjitem;
                        }
                    }
                }
            }
       }
    }
}
