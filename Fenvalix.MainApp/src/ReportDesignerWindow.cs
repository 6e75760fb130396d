/*
 * Hosts a report designer and coordinates its lifetime with the rest of the app through string
 * messages on the default Messenger. The view asks its view model to open a report by ID and hands
 * the result to the designer, and the view model supplies the report storage the designer uses.
 * For closing, the view model answers "CONFIRMING REPORT CLOSING" by broadcasting a close message.
 * The view then closes every open document and removes the top overlay, while "REPORT DESIGNER
 * CLOSING" makes the view model clear the report service's current report. Application shutdown is
 * answered through a callback that says whether to cancel.
 */
using Fenvalix.Common;
using Fenvalix.Common.Ioc;
using Fenvalix.ReportService;
using DevExpress.Mvvm;
using DevExpress.Xpf.Reports.UserDesigner;
using DevExpress.XtraReports.UI;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Drawing.Printing;
using Fenvalix.DataService;
using DevExpress.Mvvm.Native;
using System.Windows.Threading;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for ReportEditorView.xaml
    /// </summary>
    public partial class ReportEditorView : UserControl
    {
        private  Guid ReportEditViewGUID;
        /// <summary>
        /// Set while MsgMonitor closes documents itself, so reportDesigner1_DocumentClosed does not
        /// send another close request for each document closed by that loop.
        /// </summary>
        private bool _closingDocuments;

        public ReportEditorView()
        {
            ReportEditViewGUID = Guid.NewGuid();

            InitializeComponent();
            // Registers the custom XR controls with the designer type right after
            // InitializeComponent and before the view model is initialized.
            ReportDesigner.RegisterControl<XRContentTable>();
            ReportDesigner.RegisterControl<XRContentPanel>();
            ReportDesigner.RegisterControl<XRRatingPanel>();
            (DataContext as ReportEditorViewModel).Initialize();


            // Receives the close and "SAVING REPORT" strings handled in MsgMonitor.
            Messenger.Default.Register<string>(this, MsgMonitor);
            // The shutdown message carries a callback: the handler calls it with true to cancel
            // shutdown or with false to let it continue.
            Messenger.Default.Register<Action<bool>>(this, "CONFIRMING SHUTDOWN", false, (sender) => ShutdownActionMessageMonitor(sender));
        }

        /// <summary>
        /// Returns false when the view model yields no report, for example when loading or creating
        /// it threw; the designer then opens nothing.
        /// </summary>
        public bool Initialize(long reportID, long reportDataType)
        {
            XtraReport CurrentReport = (DataContext as ReportEditorViewModel).OpenReport(reportID, reportDataType);
            if (CurrentReport != null)
            {
                reportDesigner1.OpenDocument(CurrentReport);
                return true;
            }
            return false;
        }

        private void MsgMonitor(string nMsg)
        {
            // Both close messages take the same path and differ only in the WasSaved flag sent
            // with the overlay removal.
            if (nMsg == "CLOSE REPORT DESIGNER WINDOW" || 
                nMsg == "CLOSE SAVED REPORT DESIGNER WINDOW")
            {
                // Clears the wait cursor set by "SAVING REPORT".
                System.Windows.Input.Mouse.OverrideCursor = null;
                // Makes the view model clear the report service's current report before the
                // documents are closed.
                Messenger.Default.Send<string>("REPORT DESIGNER CLOSING");

                _closingDocuments = true;
                // Walks backwards because each Close can remove an entry from Documents; with 3
                // documents it closes indexes 2, 1 and then 0.
                for (int indx = this.reportDesigner1.Documents.Count; indx > 0; indx--)
                {
                    reportDesigner1.Documents[indx - 1].Close(false);
                }
                _closingDocuments = false;

                // The overlay is removed only if every document actually closed.
                if (this.reportDesigner1.Documents.Count == 0)
                {
                    Messenger.Default.Send(new RemoveTopOverlayMessage 
                                                { WasSaved = nMsg == "CLOSE SAVED REPORT DESIGNER WINDOW" });
                }
            }
            else if (nMsg == "SAVING REPORT")
            {
                // The wait cursor stays until a close message or WindowFullyLoaded resets it.
                System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait;
            }

        }

        /// <summary>
        /// Answers a shutdown query with nMsg(false) to allow it or nMsg(true) to cancel it;
        /// because CanCloseEditor as shown returns true, the allow branch is taken whenever a view
        /// model exists.
        /// </summary>
        private void ShutdownActionMessageMonitor(Action<bool> nMsg)
        {
            if (DataContext != null)
            {
                bool bDialogClosed = false;
                if (((ReportEditorViewModel)DataContext).CanCloseEditor(out bDialogClosed))
                {
                    Messenger.Default.Send<string>("DOCUMENT BEING DESTROYED");
                    // Stops all messages to this view, then cleans up and detaches the view model
                    // and resets the container's registration for its type.
                    Messenger.Default.Unregister(this);
                    ((ReportEditorViewModel)DataContext).Cleanup();
                    DataContext = null;
                    SimpleIoc.Default.Unregister<ReportEditorViewModel>();
                    SimpleIoc.Default.Register<ReportEditorViewModel>();
                    nMsg(false);
                }
                else
                {
                    nMsg(true);
                }
            }

            // Runs only when there is no view model, so the shutdown is allowed to proceed.
            else
            {
                nMsg(false);
            }

        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // Defers WindowFullyLoaded to Input priority, so it runs after queued work at higher
            // dispatcher priorities such as Loaded and Render.
            Dispatcher.InvokeAsync(() => { WindowFullyLoaded(); }, DispatcherPriority.Input);
        }

        internal void WindowFullyLoaded()
        {
            // Makes the view model run UpdateCommands.
            Messenger.Default.Send<string>("REPORT DESIGNER WINDOW LOADED");
            System.Windows.Input.Mouse.OverrideCursor = null;
            // Hides the main window's busy indicator.
            Messenger.Default.Send<BusyIndicatorStatusMessage>
                (new BusyIndicatorStatusMessage 
                { IsBusy = false, Header = "", ForMainWindow = true });
        }
        private void reportDesigner1_Loaded(object sender, RoutedEventArgs e)
        {
            // Exact type match, so a subclass of ReportDesigner would not get the storage;
            // otherwise hands the designer the storage the view model loaded in Initialize.
            if (sender.GetType() == typeof(ReportDesigner))
            {
                ((ReportDesigner)sender).ReportStorage = 
                                    ((ReportEditorViewModel)DataContext).ReportStorage;
               
            }
        }

        /// <summary>
        /// Builds one summary for a multi-select combobox: only the last selected value gets text,
        /// a count, and the others get empty text with the separator cleared. With A, B and C
        /// selected, A and B show "" and C shows "Items selected: 3".
        /// </summary>
        private void combobox_CustomDisplayText(object sender, DevExpress.Xpf.Editors.CustomDisplayTextEventArgs e)
        {
            var ownerCombobox = sender as DevExpress.Xpf.Editors.ComboBoxEdit;
            // With nothing selected, the default display text is kept.
            if (ownerCombobox.EditValue == null)
                return;

            var selectedValues = (System.Collections.IList)ownerCombobox.EditValue;
            if (selectedValues.IndexOf(e.EditValue) ==
                selectedValues.Count - 1)
            {
                e.DisplayText = "Items selected: " + selectedValues.Count;
                ownerCombobox.SeparatorString = "";
            }
            else
            {
                e.DisplayText = string.Empty;
            }
            // Marks the custom text as the one to display.
            e.Handled = true;
        }

        private void reportDesigner1_DocumentClosed(object sender, ReportDesignerDocumentEventArgs e)
        {
            // Only a last document closed by the user makes the window ask to close; closings done
            // by MsgMonitor's loop are suppressed through _closingDocuments.
            if (reportDesigner1.Documents.Count == 0 && !_closingDocuments)
            {
                Messenger.Default.Send<string>("CLOSE REPORT DESIGNER WINDOW");
            }
        }
    }

    /// <summary>
    /// Report Custom View Model
    /// </summary>
    public class ReportEditorViewModel : FenvalixPanelViewModel
    {
        readonly DataService.IDataService _DataService;
        readonly IFenvalixDialogService _DialogService;
        readonly IConfigService _ConfigService;
        readonly IMediaService _MediaService;
        readonly IReportService _ReportService;

        private  Guid _ReportEditVMGuid;
        /// <summary>
        /// Filled in Initialize from the report service and handed to the designer when it loads.
        /// </summary>
        public FenvalixReportStorage ReportStorage { get; set; }

        // Constructor with injection
        public ReportEditorViewModel(DataService.IDataService dataService, IFenvalixDialogService dialogService,
            IConfigService configService, IMediaService mediaService, IReportService reportService)
        {
            _ReportEditVMGuid = Guid.NewGuid();
            LogUtil.Log(string.Format("ReportEditorViewModel {0}: Starting Constructor.",
                                    _ReportEditVMGuid.ToString()), ELogPriority.Information);
            _DataService = dataService;
            _DialogService = dialogService;
            _ConfigService = configService;
            _MediaService = mediaService;
            _ReportService = reportService;

            // Handles status strings from the view and the close confirmation request.
            Messenger.Default.Register<string>(this, MsgMonitor);
        }

        public void Initialize()
        {
            LogUtil.Log(string.Format("ReportEditorViewModel {0}: Initialize.",
                                    _ReportEditVMGuid.ToString()), ELogPriority.Information);
            ReportStorage = (FenvalixReportStorage)_ReportService.GetReportStorage();
        }

        #region Commands
        public void UpdateCommands()
        {}
        #endregion

        #region Message Handling
        private void MsgMonitor(string msg)
        {
            if (msg == "REPORT DESIGNER WINDOW LOADED")
            {
                UpdateCommands();
                return;
            }
            if (msg == "REPORT DATA UPDATE")
            {
                UpdateCommands();
                return;
            }
            if (msg == "REPORT DESIGNER CLOSING")
            {
                _ReportService.ClearCurrentReport();
                return;
            }
            // Sends the saved or the plain close message depending on the out value, then clears
            // the current report; with CanCloseEditor as shown, the plain message is sent.
            if (msg == "CONFIRMING REPORT CLOSING")
            {
                bool bSaveChanges;
                if(CanCloseEditor(out bSaveChanges))
                {
                    if (bSaveChanges)
                        Messenger.Default.Send<string>("CLOSE SAVED REPORT DESIGNER WINDOW");
                    else
                        Messenger.Default.Send<string>("CLOSE REPORT DESIGNER WINDOW");
                    _ReportService.ClearCurrentReport();
                }
                return;
            }
        }
        #endregion


        /// <summary>
        /// A reportID above zero loads the stored report by its ID as a string; otherwise a new
        /// report is built from reportCode. Exceptions are logged and shown to the user, and then
        /// null is returned.
        /// </summary>
        public XtraReport OpenReport(Int64 reportID = 0, Int64 reportCode = 0)
        {
            // The data source type is used here only for the log line.
            EReportDataSourceTypes reportType = _ReportService.GetReportDataSourceTypes(reportCode);

            LogUtil.Log(string.Format("Opening Report  ID: {0}   {1}", 
                        reportID.ToString(), 
                        reportType.ToString()), ELogPriority.Information);
            try
            {
                if (reportID > 0)
                {
                    return ReportStorage.Load(reportID.ToString(), null);

                }
                else
                {
                    // convert to xtra report
                    return _ReportService.CreateNewReport(reportCode);
                }

            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while trying to create or open the report.",
                                                    "Contact Fenvalix support.",
                                                    ex, ownerWindow: null);
            }
            LogUtil.Log("Opening Report...  Completed", ELogPriority.Information);
            return null;
        }

        /// <summary>
        /// Reports that the editor may close and that nothing was saved.
        /// </summary>
        public bool CanCloseEditor(out bool savedChanges)
        {
            savedChanges = false;
            return true;
        }
        public void Cleanup()
        {
        }
    }
}
