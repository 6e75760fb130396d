/*
 * Backs a report preview panel: it holds either an XtraReport or a CachedReportSource behind one
 * Report property and exposes fixed document-viewer settings for the view to bind. Callers pass
 * the report to Initialize. Initialize picks synchronous or asynchronous page building and
 * compares the report's paper size with the default printer's, changing it silently or after a
 * modal prompt. Only then does it assign Report. Each assignment moves a CreateDocumentException
 * handler from the old report to the new one, and Cleanup disposes whatever is held and clears
 * both fields. Two helpers copy a report layout through XML and clear data adapters through nested
 * subreports.
 */
using Fenvalix.Common;
using Fenvalix.Common.Ioc;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.ReportService;
using DevExpress.Mvvm;
using DevExpress.Mvvm.Native;
using DevExpress.Utils;
using DevExpress.XtraPrinting;
using DevExpress.XtraPrinting.Caching;
using DevExpress.XtraReports;
using DevExpress.XtraReports.UI;
using System;
using System.Collections.Generic;
using System.Drawing.Printing;
using System.IO;
using System.Threading;
using System.Windows;
using System.Windows.Threading;

namespace Fenvalix.MainApp
{
    public class ReportPreviewViewModel : FenvalixPanelViewModel
    {
        readonly DataService.IDataService _DataService;
        readonly IFenvalixDialogService _DialogService;
        readonly IConfigService _ConfigService;
        readonly IMediaService _MediaService;
        readonly IReportService _ReportService;
        /// <summary>
        /// A fresh value per instance, written into the constructor's log line so entries from
        /// separate preview instances can be told apart.
        /// </summary>
        private  Guid _ReportPreviewVMGuid;
        private XtraReport _report;
        private CachedReportSource _reportSource;
        /// <summary>
        /// Starts as False; Initialize overwrites it to True for a cached source and False
        /// otherwise.
        /// </summary>
        private DefaultBoolean _useAsyncCreation = DefaultBoolean.False;
        bool _showNavigationPane;
        bool _IsBusy;
        bool _cancelPageSettingNotifications;
        /// <summary>
        /// Filled by Initialize only when the printer and report paper sizes differ; otherwise they
        /// keep their previous values.
        /// </summary>
        string _systemPageName = string.Empty;
        string _reportPageName = string.Empty;

        string _busyIndicatorHeader;

        /// <summary>
        /// Used by OnCreateDocumentException, which casts it to ReportPreviewView and closes it, so
        /// it must be set to that view type before a report can fail.
        /// </summary>
        public Window HostWindow { get; set; }
        public bool IsBusy {
            get { return _IsBusy; }
            set {
                _IsBusy = value;
                RaisePropertyChanged("IsBusy");
            }
        }

        public virtual object Report {
            get
            {
                // When both fields are set, the XtraReport wins over the cached source.
                if (_report != null) return _report;
                return _reportSource;
            }
            set {
                // The previous value, preferring the cached source, is kept so OnReportChanged can
                // unhook its CreateDocumentException handler.
                IReport oldValue = _report;
                if (_reportSource != null) oldValue = _reportSource;
                // Null clears both fields, so a later Cleanup or OnReportChanged sees no report at
                // all.
                if(value == null)
                {
                    _reportSource = null;
                    _report = null;
                }
                else if (value is XtraReport)
                {
                    _report = value as XtraReport;
                    LogUtil.Log("ReportPreviewViewModel - Report property set.  XtraReport   " + _report.Name, ELogPriority.Information);
                }
                else
                {
                    _reportSource = value as CachedReportSource;
                    // The cached source's inner report is cast to XtraReport only to log its Name.
                    LogUtil.Log("ReportPreviewViewModel - Report property set. CachedReportSource " + ((XtraReport)_reportSource.Report).Name, ELogPriority.Information);
                }
                OnReportChanged(oldValue);
                RaisePropertyChanged("Report");
            }
        }
        /// <summary>
        /// Setting this only stores the field and notifies; unlike the Report setter it does not
        /// run OnReportChanged, so no exception handler is added or removed.
        /// </summary>
        public virtual CachedReportSource ReportSource {
            get { return _reportSource; }
            set {
                _reportSource = value;
                RaisePropertyChanged("ReportSource");
            }
        }
        /// <summary>
        /// These viewer settings are constants: zoom factor 1 in Custom mode, margins shown, one
        /// page in a single column. Being virtual, a derived class can override them.
        /// </summary>
        public virtual double DefaultZoomFactor { get { return 1; } }
        public virtual DevExpress.Xpf.DocumentViewer.ZoomMode DefaultZoomMode { get { return DevExpress.Xpf.DocumentViewer.ZoomMode.Custom; } }
        public virtual bool ShowPageMargins { get { return true; } }
        public virtual bool HighlightEditingFields { get { return false; } }
        public virtual DevExpress.Xpf.DocumentViewer.PageDisplayMode PageDisplayMode { get { return DevExpress.Xpf.DocumentViewer.PageDisplayMode.Single; } }
        public virtual int PageColumnsCount { get { return 1; } }

        public virtual DefaultBoolean UseAsyncDocumentCreation {
            get { return _useAsyncCreation; }
            set {
                _useAsyncCreation = value;
                RaisePropertyChanged("UseAsyncDocumentCreation");
            }
        }

        public virtual bool ShowNavigationPane {
            get { return _showNavigationPane; }
            set {
                _showNavigationPane = value;
                RaisePropertyChanged("ShowNavigationPane");
            }
        }

        /// <summary>
        /// Initialize reads this after the paper-size dialog closes; when true, it switches off the
        /// AskToUpdatePageSettings option.
        /// </summary>
        public bool CancelPageSettingNotifications
        {
            get {
                return _cancelPageSettingNotifications;
            }
            set {
                _cancelPageSettingNotifications = value;
                RaisePropertyChanged("CancelPageSettingNotifications");
            }
        }

        public string SystemPageName
        {
            get
            {
                return _systemPageName;
            }
            set
            {
                _systemPageName = value;
                RaisePropertyChanged("SystemPageName");
            }
        }
        public string ReportPageName
        {
            get
            {
                return _reportPageName;
            }
            set
            {
                _reportPageName = value;
                RaisePropertyChanged("ReportPageName");
            }
        }


        public string BusyIndicatorHeader {
            get { return _busyIndicatorHeader; }
            set {
                _busyIndicatorHeader = value;
                RaisePropertyChanged("BusyIndicatorHeader");
            }
        }

        // Constructor with injection
        public ReportPreviewViewModel(DataService.IDataService dataService, IFenvalixDialogService dialogService,
            IConfigService configService, IMediaService mediaService, IReportService reportService)
        {
            // Generated before anything else so the first log line already carries it.
            _ReportPreviewVMGuid = Guid.NewGuid();

            LogUtil.Log(string.Format("ReportPreviewViewModel {0}: Starting Constructor.",
                                    _ReportPreviewVMGuid.ToString()), ELogPriority.Information);

            _DataService = dataService;
            _DialogService = dialogService;
            _ConfigService = configService;
            _MediaService = mediaService;
            _ReportService = reportService;
        }

        /// <summary>
        /// The report must not be null, because GetType is called on it at once.
        /// </summary>
        public void  Initialize(object report)
        {
            XtraReport reportToTest = null;
            // A cached source builds pages asynchronously; a plain XtraReport builds
            // synchronously. Only an exact XtraReport is tested for paper size.
            if (report.GetType() == typeof(CachedReportSource))
            {
                UseAsyncDocumentCreation = DefaultBoolean.True;
                if (((CachedReportSource)report).Report.GetType() == typeof(XtraReport))
                {
                    reportToTest = (XtraReport)((CachedReportSource)report).Report;
                }
            }
            else
            {
                UseAsyncDocumentCreation = DefaultBoolean.False;
                if (report.GetType() == typeof(XtraReport))
                {
                    reportToTest = (XtraReport)report;
                }
            }

            // Get the default printer for this device/user.
            if (reportToTest != null)
            {
                // A new PrintDocument exposes the default printer's settings, which is why it is
                // used here; it is disposed once the comparison is done.
                using (PrintDocument systemDoc = new PrintDocument())
                {
                    var printerSettings = systemDoc.PrinterSettings;

                    // Example: a default printer set to A4 gives PaperKind 9, and a report set to
                    // Letter gives 1. The values differ, so the branch below runs.
                    PaperKind systemPageKind = printerSettings.DefaultPageSettings.PaperSize.Kind;
                    // Compared as integers because PaperKind and the report's DXPaperKind are
                    // different enums sharing numeric values.
                    if ((int)systemPageKind != (int)reportToTest.PaperKind)
                    {
                        // ask
                        _systemPageName = printerSettings.DefaultPageSettings.PaperSize.PaperName;
                        // Both names are written to the fields directly, so no PropertyChanged is
                        // raised for SystemPageName or ReportPageName here.
                        _reportPageName = reportToTest.PaperKind.ToString();
                        _cancelPageSettingNotifications = false;
                        Boolean HasDataAccessSelections = false;
                        // HasDataAccessSelections is true only when the Tag exists and
                        // PARAMETERVALUES is null or empty; in that case the paper size is
                        // switched without asking.
                        if (reportToTest.Tag != null) 
                            HasDataAccessSelections = string.IsNullOrEmpty(((ReportModelVM)reportToTest.Tag).PARAMETERVALUES);
                        
                        // The user is prompted only when the option is on and the report is not in
                        // the switch-without-asking case; if the option is off and that case does
                        // not apply, the paper size stays unchanged.
                        if (_ConfigService.GetOptions().AskToUpdatePageSettings && !HasDataAccessSelections)
                        {
                            // The busy indicators and cursor belong to the UI thread, so the reset
                            // is marshalled there when called from elsewhere; this runs before the
                            // modal dialog so it is not hidden behind a busy overlay.
                            if (Thread.CurrentThread == System.Windows.Application.Current.Dispatcher.Thread)
                            {
                                System.Windows.Input.Mouse.OverrideCursor = null;
                                Messenger.Default.Send<BusyIndicatorStatusMessage>(
                                    new BusyIndicatorStatusMessage { IsBusy = false,
                                                                    Header = string.Empty,
                                                                    ForMainWindow = false });
                                Messenger.Default.Send<BusyIndicatorStatusMessage>(
                                    new BusyIndicatorStatusMessage {IsBusy = false,
                                                                    Header = string.Empty,
                                                                    ForMainWindow = true });
                            }
                            else
                            {
                                System.Windows.Application.Current.Dispatcher.Invoke(
                                            delegate
                                                {
                                               System.Windows.Input.Mouse.OverrideCursor = null;
                                               Messenger.Default.Send<BusyIndicatorStatusMessage>(
                                                   new BusyIndicatorStatusMessage
                                                   {IsBusy = false,
                                                    Header = string.Empty,
                                                    ForMainWindow = false });
                                               Messenger.Default.Send<BusyIndicatorStatusMessage>(
                                                   new BusyIndicatorStatusMessage
                                                   { IsBusy = false,
                                                     Header = string.Empty,
                                                     ForMainWindow = true });
                                           });
                            }
                            // Invoke blocks the calling thread until the modal dialog closes, so
                            // the paper size is settled before Report is assigned below.
                            var result = System.Windows.Application.Current.Dispatcher.Invoke<bool?>(() =>
                            {
                                UpdatePageView confirmDialog = new UpdatePageView();
                                confirmDialog.Owner = System.Windows.Application.Current.MainWindow;
                                return confirmDialog.ShowDialog();
                            });

                            // The result is cast to bool, which holds because OK sets DialogResult
                            // true and Cancel leaves it false.
                            if ((bool)result)
                            {
                                // The printer's value is converted to DXPaperKind by its number,
                                // mirroring the integer comparison above.
                                reportToTest.PaperKind = (DevExpress.Drawing.Printing.DXPaperKind)systemPageKind;
                            }

                        }
                        else if(HasDataAccessSelections)
                        {
                            reportToTest.PaperKind = (DevExpress.Drawing.Printing.DXPaperKind)systemPageKind;
                        }
                        // Read after the dialog, so a "don't ask again" choice bound to this
                        // property turns off future prompts whatever button was pressed.
                        if (CancelPageSettingNotifications)
                        {
                            _ConfigService.GetOptions().AskToUpdatePageSettings = false;
                        }
                    }
                }

            }
            // Set last so the view receives the report with any paper-size change already applied.
            Report = report;
        }

        /// <summary>
        /// Releases whichever report is held and leaves both fields null with the view notified; it
        /// can be called with nothing held.
        /// </summary>
        public virtual void Cleanup()
        {
            if (_report != null)
            {
                ((XtraReport)Report).Dispose();
                // Going through the setter clears both fields and runs OnReportChanged, which
                // removes the handler from the old value. After this, _reportSource is null, so
                // the cached branch below runs only when no XtraReport was held.
                Report = null;
            }
            if(_reportSource != null)
            {
                // Page building stops before the handler is removed and the source disposed, so no
                // build continues against a disposed source.
                _reportSource.Do(x =>
                {
                    // Stopping page building comes before the handler removal and disposal so no
                    // build continues against a disposed source.
                    x.StopPageBuilding();
                    UnsubscribeReport(x);
                    x.Dispose();
                    x = null;
                });
            }
            // Also cleared here because the cached branch bypasses the Report setter.
            _reportSource = null;
            _report = null;
            // Notifies the view, since the fields were cleared directly rather than through the
            // setter.
            RaisePropertiesChanged("Report");
        }
        protected void OnReportChanged(IReport oldValue)
        {
            // In the designer, handlers are neither added nor removed.
            if (IsInDesignMode) return;
            UnsubscribeReport(oldValue);
            // XtraReport and CachedReportSource are both used as IReport, so either kind of value
            // gets the handler.
            if (Report != null) SubscribeReport(Report as IReport);
        }
        /// <summary>
        /// Saves the layout to XML in memory and loads a new report from it. The stream is rewound
        /// to 0 first so loading reads from the start.
        /// </summary>
        static XtraReport CloneReport(XtraReport report)
        {
            using (MemoryStream stream = new MemoryStream()) {
                report.SaveLayoutToXml(stream);
                stream.Position = 0;
                return XtraReport.FromStream(stream, true);
            }
        }
        /// <summary>
        /// Do runs the action only for a non-null report, so a null old or new value is skipped.
        /// Each call adds one more handler, which is why the Report setter always unsubscribes the
        /// old value first.
        /// </summary>
        void SubscribeReport(IReport report)
        {
            report.Do(x => { x.PrintingSystemBase.CreateDocumentException += OnCreateDocumentException; });
        }
        void UnsubscribeReport(IReport report)
        {
            // Removing a handler that was never added leaves the event unchanged.
            report.Do(x => { x.PrintingSystemBase.CreateDocumentException -= OnCreateDocumentException; });
        }
        /// <summary>
        /// Marks the exception handled, stops page building and closes the host preview window on
        /// its own dispatcher.
        /// </summary>
        void OnCreateDocumentException(object sender, ExceptionEventArgs args)
        {
            args.Handled = true;
            LogUtil.LogException(args.Exception);
            // Logs the runtime type, telling a plain report apart from a cached source.
            LogUtil.Log("Exception occurred with type:  " + Report.GetType().Name, ELogPriority.Error);
            _DialogService.ShowNonCriticalExceptionMessage("An error occurred while generating the report",
                                                "Contact support@vendor.example for assistance",
                                                args.Exception.Message, true, HostWindow);

            // The checks compare exact types, so only an instance whose type is exactly XtraReport
            // or CachedReportSource gets a StopPageBuilding call.
            if (Report.GetType() == typeof(XtraReport))
                ((XtraReport)Report).StopPageBuilding();
            else if (Report.GetType() == typeof(CachedReportSource))
                ((CachedReportSource)Report).StopPageBuilding();

            // Dispatcher.Invoke runs the close synchronously on the window's own thread, whether
            // the event was raised there or on a page-building thread.
            HostWindow.Dispatcher.Invoke(delegate
                {
                    ((ReportPreviewView)HostWindow).Close();
                });
        }

        /// <summary>
        /// Walks nested components and subreports recursively, clearing each data adapter.
        /// </summary>
        void ResetDataAdapters(XtraReportBase report)
        {
            // This also ends the recursion for a subreport whose ReportSource is null.
            if(report == null)
            {
                return;
            }
            // The enumerator starts from a list holding only the given report as its root.
            var enumerator = new DevExpress.XtraReports.Native.NestedComponentEnumerator(
                new List<object>() { report });

            while(enumerator.MoveNext())
            {
                DevExpress.XtraReports.Native.IDataContainer dataContainer = enumerator.Current as DevExpress.XtraReports.Native.IDataContainer;
                if(dataContainer != null)
                {
                    // Any component implementing IDataContainer loses its adapter; its other data
                    // settings are left as they are.
                    dataContainer.DataAdapter = null;
                }
                var subreport = enumerator.Current as XRSubreport;
                if(subreport != null)
                {
                    // A subreport's ReportSource is a separate report, walked by a recursive call
                    // with the same rules.
                    ResetDataAdapters(subreport.ReportSource);
                }
            }
        }
    }

}
