/*
 * Maps report template group codes to data-source kinds and report layouts, and manages the life
 * of the current DevExpress report: building it with default styles, hooking its print events,
 * saving and restoring its parameters, and disposing of it. GetTemplateGroupCode derives a group
 * code from report definition text plus a report type, and GetDataSourceType and GetReportType
 * translate such a code onward. The print handlers share CurrentReport, ReportInProgress,
 * UsingCachedMode and _cancelCachedReport. BeforePrint claims the in-progress flag and may cancel,
 * or mark a cached build for cancellation. DataSourceDemanded shows a wait cursor, and AfterPrint
 * releases the flag, stops a flagged cached build and clears busy indicators. Parameter values
 * travel through the data service as one delimited string, written by SaveReportParameters (which
 * ClearCurrentReport calls before disposal) and read back by LoadReportParameters.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using DevExpress.Mvvm;
using DevExpress.XtraPrinting;
using DevExpress.XtraPrinting.Caching;
using DevExpress.XtraReports.Parameters;
using DevExpress.XtraReports.UI;
using System;
using System.Drawing;
using System.Linq;
using System.Text;
using System.Threading;
using System.Windows;
using System.Windows.Input;
using FontStyle = System.Drawing.FontStyle;

namespace Fenvalix.ReportService
{
    public partial class ReportService : IReportService
    {
        /// <summary>
        /// Translates a record or list template group code into the data-source kind a report binds
        /// to. Each entity has a pair of codes: a REC code maps to the single-record kind and a
        /// LIST code maps to the plural kind. A code not listed in the switch falls to Unspecified,
        /// including the general entity group codes that GetTemplateGroupCode can return for
        /// Special reports.
        /// </summary>
        public EReportDataSourceTypes GetDataSourceType(long templateGroupCode)
        {
            switch (templateGroupCode)
            {
                case Constants.SUBJECT_REC_REPORTS_GROUP:
                    return EReportDataSourceTypes.Subject;
                case Constants.SUBJECT_LIST_REPORTS_GROUP:
                    return EReportDataSourceTypes.Subjects;
                case Constants.INFOREC_REC_REPORTS_GROUP:
                    return EReportDataSourceTypes.InfoRecord;
                case Constants.INFOREC_LIST_REPORTS_GROUP:
                    return EReportDataSourceTypes.InfoRecords;
                case Constants.SOURCE_REC_REPORTS_GROUP:
                    return EReportDataSourceTypes.Source;
                case Constants.SOURCE_LIST_REPORTS_GROUP:
                    return EReportDataSourceTypes.Sources;
                case Constants.REPOS_REC_REPORTS_GROUP:
                    return EReportDataSourceTypes.Repository;
                case Constants.REPOS_LIST_REPORTS_GROUP:
                    return EReportDataSourceTypes.Repositories;
                case Constants.PROJECT_REC_REPORTS_GROUP:
                    return EReportDataSourceTypes.Project;
                case Constants.PROJECT_LIST_REPORTS_GROUP:
                    return EReportDataSourceTypes.Projects;
                case Constants.OBJECTIVE_REC_REPORTS_GROUP:
                    return EReportDataSourceTypes.Objective;
                case Constants.OBJECTIVE_LIST_REPORTS_GROUP:
                    return EReportDataSourceTypes.Objectives;
                case Constants.TASK_REC_REPORTS_GROUP:
                    return EReportDataSourceTypes.Task;
                case Constants.TASK_LIST_REPORTS_GROUP:
                    return EReportDataSourceTypes.Tasks;
                case Constants.EXTFILES_REC_REPORTS_GROUP:
                    return EReportDataSourceTypes.ExternalFile;
                case Constants.EXTFILES_LIST_REPORTS_GROUP:
                    return EReportDataSourceTypes.ExternalFiles;
                case Constants.MEDIA_REC_REPORTS_GROUP:
                    return EReportDataSourceTypes.MediaItem;
                case Constants.MEDIA_LIST_REPORTS_GROUP:
                    return EReportDataSourceTypes.MediaList;
                // For example, Constants.OTHER_REPORTS_GROUP is not a case here, so it yields
                // Unspecified unless its value equals one of the listed constants.
                default:
                    return EReportDataSourceTypes.Unspecified;
            }
        }

        /// <summary>
        /// Picks a template group code by searching the report definition text for data-source
        /// names, then choosing within that entity by report type. The checks run in a fixed order
        /// and the first match returns, so text that names two entities is filed under the earlier
        /// one. repx must not be null, because Contains is called on it directly. Contains is
        /// ordinal and case-sensitive, so "sourcesds" matches nothing.
        /// </summary>
        public long GetTemplateGroupCode(string repx, long reportType)
        {

            // Example: repx holding "InformationRecordsDS" with reportType
            // (long)EReportTypes.Table returns INFOREC_LIST_REPORTS_GROUP. The same text with an
            // unrecognised reportType falls back to INFOREC_REPORTS_GROUP.
            if (repx.Contains("InformationRecordDS") || repx.Contains("InformationRecordsDS"))
            {
                switch (reportType)
                {
                    case (long)EReportTypes.Special: return Constants.INFOREC_REPORTS_GROUP;
                    case (long)EReportTypes.Record: return Constants.INFOREC_REC_REPORTS_GROUP;
                    case (long)EReportTypes.Table: return Constants.INFOREC_LIST_REPORTS_GROUP;
                    // Any reportType that is not Special, Record or Table gets the entity's
                    // general group, the same code as Special.
                    default: return Constants.INFOREC_REPORTS_GROUP;
                }
            }

            if (repx.Contains("SubjectDS") || repx.Contains("SubjectsDS"))
            {
                switch (reportType)
                {
                    case (long)EReportTypes.Special: return Constants.SUBJECT_REPORTS_GROUP;
                    case (long)EReportTypes.Record: return Constants.SUBJECT_REC_REPORTS_GROUP;
                    case (long)EReportTypes.Table: return Constants.SUBJECT_LIST_REPORTS_GROUP;
                    default: return Constants.SUBJECT_REPORTS_GROUP;
                }
            }

            if (repx.Contains("SourceDS") || repx.Contains("SourcesDS"))
            {
                switch (reportType)
                {
                    case (long)EReportTypes.Special: return Constants.SOURCE_REPORTS_GROUP;
                    case (long)EReportTypes.Record: return Constants.SOURCE_REC_REPORTS_GROUP;
                    case (long)EReportTypes.Table: return Constants.SOURCE_LIST_REPORTS_GROUP;
                    default: return Constants.SOURCE_REPORTS_GROUP;
                }
            }

            // The plural form searched for repositories is "RepositoryRecordsDS", not a simple
            // plural like the other entities.
            if (repx.Contains("RepositoryDS") || repx.Contains("RepositoryRecordsDS"))
            {
                switch (reportType)
                {
                    case (long)EReportTypes.Special: return Constants.REPOS_REPORTS_GROUP;
                    case (long)EReportTypes.Record: return Constants.REPOS_REC_REPORTS_GROUP;
                    case (long)EReportTypes.Table: return Constants.REPOS_LIST_REPORTS_GROUP;
                    default: return Constants.REPOS_REPORTS_GROUP;
                }
            }

            if (repx.Contains("ResearchTaskDS") || repx.Contains("ResearchTasksDS"))
            {
                switch (reportType)
                {
                    case (long)EReportTypes.Special: return Constants.TASK_REPORTS_GROUP;
                    case (long)EReportTypes.Record: return Constants.TASK_REC_REPORTS_GROUP;
                    case (long)EReportTypes.Table: return Constants.TASK_LIST_REPORTS_GROUP;
                    default: return Constants.TASK_REPORTS_GROUP;
                }
            }

            // The plural form searched for objectives is "ObjectivesDS", without the "Research"
            // prefix used by the singular.
            if (repx.Contains("ResearchObjectiveDS") || repx.Contains("ObjectivesDS"))
            {
                switch (reportType)
                {
                    case (long)EReportTypes.Special: return Constants.OBJECTIVE_REPORTS_GROUP;
                    case (long)EReportTypes.Record: return Constants.OBJECTIVE_REC_REPORTS_GROUP;
                    case (long)EReportTypes.Table: return Constants.OBJECTIVE_LIST_REPORTS_GROUP;
                    default: return Constants.OBJECTIVE_REPORTS_GROUP;
                }
            }

            if (repx.Contains("ProjectDS") || repx.Contains("ProjectsDS"))
            {
                switch (reportType)
                {
                    case (long)EReportTypes.Special: return Constants.PROJECT_REPORTS_GROUP;
                    case (long)EReportTypes.Record: return Constants.PROJECT_REC_REPORTS_GROUP;
                    case (long)EReportTypes.Table: return Constants.PROJECT_LIST_REPORTS_GROUP;
                    default: return Constants.PROJECT_REPORTS_GROUP;
                }
            }

            if (repx.Contains("MediaItemDS") || repx.Contains("MediaItemsDS"))
            {
                switch (reportType)
                {
                    case (long)EReportTypes.Special: return Constants.MEDIA_REPORTS_GROUP;
                    case (long)EReportTypes.Record: return Constants.MEDIA_REC_REPORTS_GROUP;
                    case (long)EReportTypes.Table: return Constants.MEDIA_LIST_REPORTS_GROUP;
                    default: return Constants.MEDIA_REPORTS_GROUP;
                }
            }

            if (repx.Contains("ExternalFileDS") || repx.Contains("ExternalFilesDS"))
            {
                switch (reportType)
                {
                    case (long)EReportTypes.Special: return Constants.EXTFILES_REPORTS_GROUP;
                    case (long)EReportTypes.Record: return Constants.EXTFILES_REC_REPORTS_GROUP;
                    case (long)EReportTypes.Table: return Constants.EXTFILES_LIST_REPORTS_GROUP;
                    default: return Constants.EXTFILES_REPORTS_GROUP;
                }
            }

            // Reached when no known data-source name occurs in the text, whatever reportType is.
            return Constants.OTHER_REPORTS_GROUP;
        }

        /// <summary>
        /// Derives the layout of a template group, Record or Table, by first converting the code
        /// with GetDataSourceType. Single-item kinds give Record and plural kinds give Table.
        /// </summary>
        public EReportTypes GetReportType(long templateGroupCode)
        {
            // Zero and negative codes are rejected before the lookup and return Unspecified.
            if (templateGroupCode <= 0)
                return EReportTypes.Unspecified;

            switch (GetDataSourceType(templateGroupCode))
            {
                case EReportDataSourceTypes.Unspecified:
                    return EReportTypes.Unspecified;
                case EReportDataSourceTypes.Subject:
                case EReportDataSourceTypes.InfoRecord:
                case EReportDataSourceTypes.Source:
                case EReportDataSourceTypes.Repository:
                case EReportDataSourceTypes.Project:
                case EReportDataSourceTypes.Objective:
                case EReportDataSourceTypes.Task:
                case EReportDataSourceTypes.MediaItem:
                    return EReportTypes.Record;
                case EReportDataSourceTypes.Subjects:
                case EReportDataSourceTypes.InfoRecords:
                case EReportDataSourceTypes.Sources:
                case EReportDataSourceTypes.Repositories:
                case EReportDataSourceTypes.Projects:
                case EReportDataSourceTypes.Objectives:
                case EReportDataSourceTypes.Tasks:
                case EReportDataSourceTypes.MediaList:
                // MediaItemBasic and ExternalFileBasic are listed as DetailPaged; GetDataSourceType
                // never returns the two Basic kinds.
                case EReportDataSourceTypes.MediaItemBasic:
                case EReportDataSourceTypes.ExternalFileBasic:
                    return EReportTypes.Table;
                // ExternalFile and ExternalFiles sit outside the groups above but give the same
                // results as the other single and plural kinds.
                case EReportDataSourceTypes.ExternalFile:
                    return EReportTypes.Record;
                case EReportDataSourceTypes.ExternalFiles:
                    return EReportTypes.Table;
                default:
                    return EReportTypes.Unspecified;
            }            
        }

        /// <summary>
        /// Makes report the current report and subscribes the three print handlers.
        /// ClearCurrentReport removes exactly these three, so the two calls must be paired for each
        /// report.
        /// </summary>
        public void InitializeReportEvents(XtraReport report)
        {
            CurrentReport = report;
            CurrentReport.BeforePrint += Report_BeforePrint;
            CurrentReport.AfterPrint += Report_AfterPrint;
            CurrentReport.DataSourceDemanded+= Report_DataSourceDemanded;
        }

        private void CurrentReport_ParametersRequestBeforeShow(object sender, ParametersRequestEventArgs e)
        {
            var name = e.ParametersInformation[2].Parameter.Name;
        }

        private void CurrentReport_ParametersRequestValueChanged(object sender, ParametersRequestValueChangedEventArgs e)
        {

        }

        /// <summary>
        /// Ends a print run. It clears ReportInProgress so the next BeforePrint is not cancelled by
        /// the in-progress guard, and it undoes the wait cursor and busy indicators.
        /// </summary>
        private void Report_AfterPrint(object sender, EventArgs e)
        {
            ReportInProgress = false;
            if (UsingCachedMode)
            {
                // _cancelCachedReport is set by BeforePrint when a cached build has nothing
                // selected. Stopping page building and clearing the pages leaves the cached source
                // empty instead of cancelling the event.
                if (_cancelCachedReport)
                {
                    _cachedRptSrc.StopPageBuilding();
                    _cachedRptSrc.Pages.Clear();
                }
            }

            // Mouse.OverrideCursor and the messenger recipients belong to the WPF UI thread. On
            // that thread the work runs directly; otherwise Dispatcher.Invoke runs it there and
            // blocks until it finishes.
            if (Thread.CurrentThread == Application.Current.Dispatcher.Thread)
            {
                Mouse.OverrideCursor = null;
                // Two messages are sent, one with ForMainWindow false and one with true, so both
                // busy indicator targets are switched off.
                Messenger.Default.Send(new BusyIndicatorStatusMessage { IsBusy = false, Header = "", ForMainWindow = false });
                Messenger.Default.Send(new BusyIndicatorStatusMessage { IsBusy = false, Header = "", ForMainWindow = true });
                return;
            }
            else
            {
                Application.Current.Dispatcher.Invoke(() =>
                {
                    Mouse.OverrideCursor = null;
                    Messenger.Default.Send(new BusyIndicatorStatusMessage { IsBusy = false, Header = "", ForMainWindow = false });
                    Messenger.Default.Send(new BusyIndicatorStatusMessage { IsBusy = false, Header = "", ForMainWindow = true });
                    return;
                });
            }
        }

        /// <summary>
        /// Runs when the report asks for its data. Before loading, it forces a full garbage
        /// collection, waits for pending finalizers, and collects again so that objects released by
        /// those finalizers are reclaimed too.
        /// </summary>
        private void Report_DataSourceDemanded(object sender, EventArgs e)
        {
            GC.Collect();
            GC.WaitForPendingFinalizers();
            GC.Collect();
            // In cached mode the handler returns here, before the wait cursor is set.
            if (UsingCachedMode)
            {
                if (CurrentReport.Parameters.Count > 0)
                {
                    int selectedRecordsParmIndex = GetParameterIndex("SelectedRecords", CurrentReport);
                    if (selectedRecordsParmIndex > -1)
                    {
                        var selRecs = (long[])CurrentReport.Parameters[selectedRecordsParmIndex].Value;
                        var selRecCount = selRecs.Count();
                    }
                }
                return;
            }
            // In direct mode a wait cursor is shown, set on the dispatcher thread. It stays until
            // AfterPrint, or the cancel path of BeforePrint, sets OverrideCursor back to null.
            if (Thread.CurrentThread == Application.Current.Dispatcher.Thread)
            {
                Mouse.OverrideCursor = Cursors.Wait;
            }
            else
            {
                Application.Current.Dispatcher.Invoke(() =>
                {
                    Mouse.OverrideCursor = Cursors.Wait;
                    return;
                });
            }
        }

        /// <summary>
        /// Runs before a report is generated and decides whether it may run. A print already in
        /// progress cancels the new one. Otherwise the handler loads the shared style sheet, fills
        /// the user field header parameters, and cancels when the report would have nothing to
        /// show.
        /// </summary>
        private void Report_BeforePrint(object sender, System.ComponentModel.CancelEventArgs e)
        {
            var selRecCount = 0;
            // Re-entrancy guard: ReportInProgress stays true from here until AfterPrint,
            // ClearCurrentReport or the cancel path below resets it.
            if (ReportInProgress)
            {
                e.Cancel = true;
                return;
            }
            ReportInProgress = true;
            // The cached-cancel flag is cleared on each new run so that a cancellation from the
            // previous run does not carry over.
            _cancelCachedReport = false;
            if (sender is XtraReport)
            {
                var currRpt = sender as XtraReport;


                int selectedRecordsParmIndex = GetParameterIndex("SelectedRecords", currRpt);
                var filterParmIndex = GetParameterIndex("FilterMode", currRpt);
                var userField1HeaderIndex = GetParameterIndex("UserField1Name", currRpt);
                var userField2HeaderIndex = GetParameterIndex("UserField2Name", currRpt);
                // The style sheet path is rebuilt from the application folder on every print, and
                // "ReportStyles1.repss" under its Styles folder is loaded into the report.
                string stylePath = SystemInfo.ApplicationFolder() + @"\Styles\";
                string defStyle = "ReportStyles1.repss";
                currRpt.StyleSheetPath = stylePath + defStyle;
                currRpt.StyleSheet.LoadFromFile(currRpt.StyleSheetPath);
                // GetParameterIndex returns -1 when a parameter is absent, so each lookup below is
                // guarded with > -1.
                if (currRpt.Parameters.Count > 0)
                {
                    if (userField1HeaderIndex > -1)
                        currRpt.Parameters[userField1HeaderIndex].Value = _configService.GetOptions().UserField1Header;
                    if (userField2HeaderIndex > -1)
                        currRpt.Parameters[userField2HeaderIndex].Value = _configService.GetOptions().UserField2Header;
                    if (filterParmIndex > -1)
                    {
                        int filterValue = 0;
                        // FilterMode may hold a boxed int or a boxed long, and both are narrowed
                        // to int. A value of any other type leaves filterValue at 0.
                        if (currRpt.Parameters[filterParmIndex].Value.GetType() == typeof(int))
                        {
                            filterValue = (int)currRpt.Parameters[filterParmIndex].Value;
                        }
                        else if (currRpt.Parameters[filterParmIndex].Value.GetType() == typeof(long))
                        {
                            filterValue = (int)(long)currRpt.Parameters[filterParmIndex].Value;
                        }
                        // The empty check uses the service's SelectedRecords property, not the
                        // report parameter. For example, FilterMode 0L with SelectedRecords = new
                        // long[0] cancels, while a null SelectedRecords or FilterMode 1 lets the
                        // report run.
                        if (filterValue == 0 && SelectedRecords != null && SelectedRecords.Length == 0)
                        {
                            // A cached report is not cancelled through the event. The flag is set
                            // instead, and AfterPrint acts on it by stopping page building and
                            // clearing the pages.
                            if (UsingCachedMode)
                            {
                                _cancelCachedReport = true;
                            }
                            else
                            {
                                e.Cancel = true;
                            }
                        }
                            
                    }
                    else if (selectedRecordsParmIndex > -1)
                    {
                        selRecCount = ((long[])currRpt.Parameters[selectedRecordsParmIndex].Value).Count();
                        if (selRecCount == 0)
                        {
                            if (UsingCachedMode)
                            {
                                _cancelCachedReport = true;
                            }
                            else
                            {
                                e.Cancel = true;
                            }
                        }
                    }
                }
            }
            // Cancelling in direct mode resets the same state AfterPrint resets: the in-progress
            // flag, the cursor and both busy indicators. The reset is done on the dispatcher
            // thread, in the same way as AfterPrint.
            if (e.Cancel)
            {
                if (Thread.CurrentThread == Application.Current.Dispatcher.Thread)
                {
                    ReportInProgress = false;
                    Mouse.OverrideCursor = null;
                    Messenger.Default.Send(new BusyIndicatorStatusMessage { IsBusy = false, Header = "", ForMainWindow = false });
                    Messenger.Default.Send(new BusyIndicatorStatusMessage { IsBusy = false, Header = "", ForMainWindow = true });
                    return;
                }
                else
                {
                    Application.Current.Dispatcher.Invoke(() =>
                    {
                        ReportInProgress = false;
                        Mouse.OverrideCursor = null;
                        Messenger.Default.Send(new BusyIndicatorStatusMessage { IsBusy = false, Header = "", ForMainWindow = false });
                        Messenger.Default.Send(new BusyIndicatorStatusMessage { IsBusy = false, Header = "", ForMainWindow = true });
                        return;
                    });
                }
            }
            else if (UsingCachedMode)
            {
                if (Thread.CurrentThread == Application.Current.Dispatcher.Thread)
                    Mouse.OverrideCursor = null;
                else
                {
                    Application.Current.Dispatcher.Invoke(() => Mouse.OverrideCursor = null);
                }
            }
        }

        /// <summary>
        /// Passing null turns cached mode off, and a non-null source turns it on. The source is
        /// kept so that AfterPrint can stop its page building.
        /// </summary>
        public void DesignateCachedSource(CachedReportSource cachedRptSrc)
        {
            _cachedRptSrc = cachedRptSrc;
            UsingCachedMode = cachedRptSrc != null;
        }

        /// <summary>
        /// Disposes of the current report, and does nothing if there is none. SaveReportParameters
        /// must run first, because it only writes settings while CurrentDataSource is still
        /// non-null and the report still has its Tag.
        /// </summary>
        public void ClearCurrentReport()
        {
            if (CurrentReport != null)
            {
                SaveReportParameters(CurrentReport);
                // The handlers are removed before disposal to match the subscriptions made in
                // InitializeReportEvents.
                CurrentReport.BeforePrint -= Report_BeforePrint;
                CurrentReport.AfterPrint -= Report_AfterPrint;
                CurrentReport.DataSourceDemanded -= Report_DataSourceDemanded;
                // Each parameter is disposed, walking the collection from the last index down to
                // 0.
                for (int i = CurrentReport.Parameters.Count - 1; i >= 0; i--)
                {
                    CurrentReport.Parameters[i].Dispose();
                }
                ReportInProgress = false;
                CurrentReport.DataSource = null;
                CurrentDataSource = null;                
                CurrentReport.Dispose();
                CurrentReport = null;
            }
        }

        /// <summary>
        /// Restores saved parameter values and page settings onto report from the stored settings
        /// of the report whose ReportModelVM sits in report.Tag. The stored string is a list of
        /// entries separated by "&lt;||&gt;", each entry a name and a value separated by
        /// "&lt;|&gt;". This is the same format SaveReportParameters writes, for example
        /// "ReportTitle&lt;|&gt;Sales&lt;||&gt;LANDSCAPE&lt;|&gt;False&lt;||&gt;MARGINS&lt;|&gt;75,75,100,75".
        /// </summary>
        public void LoadReportParameters(XtraReport report)
        {
            // CurrentDataSource is cleared here even when report.Tag is null.
            CurrentDataSource = null;
            if (report.Tag != null)
            {
                var rtm = (ReportModelVM)report.Tag;
                // The data-source type comes from the template group code of the model, not from
                // its report code.
                CurrentDataSourceType = GetDataSourceType(rtm.TEMPLATEGROUPCODE);
                rtm.PARAMETERVALUES = _dataService.GetReportSettings(rtm.REPORTCODE);
                if (!string.IsNullOrEmpty(rtm.PARAMETERVALUES))
                {
                    foreach (var rp in rtm.PARAMETERVALUES.Split(new[] { "<||>" }, StringSplitOptions.None))
                    {
                        // Every entry is expected to hold a name and a value, because splitVal[1]
                        // is read without a length check.
                        var splitVal = rp.Split(new[] { "<|>" }, StringSplitOptions.None);
                        var pname = splitVal[0];
                        var ptxt = splitVal[1];
                        foreach (var p in report.Parameters)
                        {
                            bool process = true;
                            // ReportTitle and ReportSubTitle are restored only when the matching
                            // UsePreviousReportTitle or UsePreviousReportSubTitle option is on.
                            // This name check is case-sensitive, while the match against the
                            // stored name below ignores case.
                            if (string.Compare(p.Name, "ReportTitle", false) == 0)
                                process = _configService.GetOptions().UsePreviousReportTitle;
                            else if (string.Compare(p.Name, "ReportSubTitle", false) == 0)
                                process = _configService.GetOptions().UsePreviousReportSubTitle;
                            if (process && string.Compare(p.Name, pname, true) == 0)
                            {
                                // Int parameters are parsed, and text that does not parse leaves
                                // the current value unchanged. Every other parameter type is
                                // assigned the raw stored string.
                                if (p.Type == typeof(int))
                                {
                                    int pVal;
                                    if (int.TryParse(ptxt, out pVal))
                                        p.Value = pVal;
                                }
                                else
                                    p.Value = ptxt;
                            }
                        }
                        {
                            // This block runs once for each entry, whether or not a report
                            // parameter matched it, and handles the three page-setting names that
                            // SaveReportParameters appends.
                            if (string.Compare("PAPERKIND", pname, true) == 0)
                            {
                                int pkindVal;
                                if (int.TryParse(ptxt, out pkindVal))
                                    report.PaperKind = (DevExpress.Drawing.Printing.DXPaperKind)pkindVal;
                            }
                            if (string.Compare("LANDSCAPE", pname, true) == 0)
                            {
                                // Only "false", in any letter case, selects portrait. Any other
                                // text, including an empty value, makes the report landscape.
                                if (string.Compare(ptxt, "false", true) == 0)
                                    report.Landscape = false;
                                else
                                    report.Landscape = true;
                            }
                            if (string.Compare("MARGINS", pname, true) == 0)
                            {
                                // Margins are stored in the order left, right, top, bottom. Four
                                // comma-separated parts are expected, and a part that does not
                                // parse keeps the report's current margin on that side.
                                var mSplit = ptxt.Split(new[] { "," }, StringSplitOptions.None);
                                float mqLeft = report.Margins.Left;
                                float mqRight = report.Margins.Right;
                                float mqTop = report.Margins.Top;
                                float mqBottom = report.Margins.Bottom;
                                float mresult;
                                if (float.TryParse(mSplit[0], out mresult))
                                    mqLeft = mresult;
                                if (float.TryParse(mSplit[1], out mresult))
                                    mqRight = mresult;
                                if (float.TryParse(mSplit[2], out mresult))
                                    mqTop = mresult;
                                if (float.TryParse(mSplit[3], out mresult))
                                    mqBottom = mresult;
                                report.Margins = new DevExpress.Drawing.DXMargins(mqLeft, mqRight, mqTop, mqBottom);
                            }
                        }                        
                    }
                }
            }
        }

        /// <summary>
        /// Writes the report's parameters and page settings to the data service as one delimited
        /// string, and saves the model first if it has changed. Nothing is written unless
        /// report.Tag is set and CurrentDataSource is non-null.
        /// </summary>
        public void SaveReportParameters(XtraReport report)
        {
            StringBuilder sb = new StringBuilder();
            if (report.Tag != null && CurrentDataSource != null)
            {
                var rtm = (ReportModelVM)report.Tag;
                foreach (var p in report.Parameters)
                {
                    // Only single-value parameters of type string, int or bool are stored.
                    // Multi-value parameters, such as arrays of selected ids, are skipped.
                    if (!p.MultiValue)
                    {
                        if (p.Type == typeof(string) || p.Type == typeof(int) || p.Type == typeof(bool))
                        {
                            if (sb.Length > 0)
                                sb.Append("<||>");
                            var qName = p.Name;
                            // A null value is written as an empty string, so the entry still
                            // appears as "Name<|>".
                            var qValue = p.Value == null ? string.Empty : p.Value.ToString();
                            sb.Append(qName + "<|>" + qValue);
                        }
                    }
                }
                // The page settings always follow the parameters, with a separator added only when
                // parameters came before them. For example, a report with no eligible parameters
                // stores "PAPERKIND<|>n<||>LANDSCAPE<|>True<||>MARGINS<|>l,r,t,b".
                if (sb.Length > 0)
                    sb.Append("<||>");
                var mName = "PAPERKIND";
                var mValue = ((int)report.PaperKind).ToString();
                sb.Append(mName + "<|>" + mValue);
                sb.Append("<||>");
                var oName = "LANDSCAPE";
                // bool.ToString gives "True" or "False", which LoadReportParameters compares to
                // "false" without regard to case.
                var oValue = report.Landscape.ToString();
                sb.Append(oName + "<|>" + oValue);
                sb.Append("<||>");
                var mqName = "MARGINS";
                // The margin order left, right, top, bottom matches the order LoadReportParameters
                // reads back.
                var mqValue = report.Margins.Left.ToString() + "," + report.Margins.Right.ToString() + "," + report.Margins.Top.ToString() + "," + report.Margins.Bottom.ToString() ;
                sb.Append(mqName + "<|>" + mqValue);
                if (rtm.IsChanged)
                    _dataService.SaveReport(rtm);
                rtm.PARAMETERVALUES = sb.ToString();
                _dataService.SaveReportSettings(rtm.REPORTCODE, rtm.PARAMETERVALUES);
            }            
        }

        /// <summary>
        /// Builds a new, unbound report with the application's named control styles, landscape
        /// orientation, default margins and reportModelVM as its Tag, then makes it the current
        /// report. Print handlers are not attached here; InitializeReportEvents does that.
        /// </summary>
        public XtraReport CreateReport(ReportModelVM reportModelVM, long reportCode)
        {
            // CurrentDataSourceType is derived by passing reportCode to GetDataSourceType.
            CurrentDataSourceType = Instance.GetDataSourceType(reportCode);
            XtraReport report = new XtraReport();
            report.DataSource = null;
            report.StyleSheet.Add(new XRControlStyle { Name = "Title", Font = new Font("Segoe UI", 14.25F, FontStyle.Bold) });
            report.StyleSheet.Add(new XRControlStyle { Name = "SubTitle", Font = new Font("Segoe UI", 11.25F, FontStyle.Bold) });
            report.StyleSheet.Add(new XRControlStyle { Name = "Header", Font = new Font("Arial", 9.75F, FontStyle.Bold) });
            // The PaddingInfo arguments are left, right, top and bottom, with 96F as the dpi they
            // are measured in.
            report.StyleSheet.Add(new XRControlStyle { Name = "Normal", Font = new Font("Arial", 9.75F), Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 96F) });
            report.StyleSheet.Add(new XRControlStyle { Name = "Label", Font = new Font("Arial", 8.25F, FontStyle.Italic) });
            report.StyleSheet.Add(new XRControlStyle { Name = "Overflow", Font = new Font("Arial", 9F, FontStyle.Italic) });
            report.StyleSheet.Add(new XRControlStyle { Name = "ReportTitle1", Font = new Font("Segoe UI", 24F, FontStyle.Bold) });
            report.StyleSheet.Add(new XRControlStyle { Name = "SectionHeaderTableCells1", Font = new Font("Arial", 9.75F, FontStyle.Bold), Padding = new DevExpress.XtraPrinting.PaddingInfo(4, 2, 0, 0, 96F), ForeColor = Color.Black, BackColor = Color.FromArgb(255, 242, 242, 242) });
            report.StyleSheet.Add(new XRControlStyle { Name = "EvenTableRow", Font = new Font("Arial Narrow", 9.75F) });
            report.StyleSheet.Add(new XRControlStyle { Name = "OddTableRow", Font = new Font("Arial Narrow", 9.75F), BackColor = Color.WhiteSmoke });
            report.StyleSheet.Add(new XRControlStyle { Name = "OddNormal", Font = new Font("Arial", 9.75F), BackColor = Color.WhiteSmoke, Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 96F) });
            // Landscape is set to true just above the margin code, so the landscape values are the
            // ones that apply: Left 75, Top 100, Right 75, Bottom 75. The portrait values are kept
            // only if Landscape is changed before that check.
            report.Landscape = true;
            CurrentReport = report;
            CurrentReport.Margins.Left = 100f;
            CurrentReport.Margins.Top = 75f;
            CurrentReport.Margins.Right = 75f;
            CurrentReport.Margins.Bottom = 75f;
            if (CurrentReport.Landscape)
            {
                CurrentReport.Margins.Left = 75f;
                CurrentReport.Margins.Top = 100f;
                CurrentReport.Margins.Right = 75f;
                CurrentReport.Margins.Bottom = 75f;
            }
            // LoadReportParameters and SaveReportParameters cast this Tag back to ReportModelVM.
            CurrentReport.Tag = reportModelVM;
            Instance.ConfigureReportSettings(CurrentReport, CurrentDataSourceType);
            return CurrentReport;
        }
        /// <summary>
        /// The parameter dictionary is initialised first, and the per-type defaults for
        /// reportDataType are applied after it.
        /// </summary>
        public void SetupParameters(EReportDataSourceTypes reportDataType)
        {
            InitializeParameterDictionary();
            SetupDefaultsPerSourceType(reportDataType);
        }
    }
}
