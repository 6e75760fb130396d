/*
 * Connects the report designer to the report store: it loads a saved layout by its ID, lets the
 * user pick a report from a selector dialog, and writes the designer's report back through the
 * data service. Load parses the string ID, fetches the record, loads its REPX XML into an
 * XtraReport and puts the ReportModelVM record on report.Tag. Save works out an ID and a "new"
 * flag from the ID string, that Tag and the saveAs flag, then calls SetData. SetData serializes
 * the layout into the tagged record, shows a properties dialog, and saves only if the user
 * confirms it. The Tag is the state shared between loading and saving, and a report with no
 * ReportModelVM tag can only be saved as new.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows;
using DevExpress.Xpf.Reports.UserDesigner;
using DevExpress.XtraPrinting;
using DevExpress.XtraReports.UI;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;

namespace Fenvalix.ReportService {
    public class FenvalixReportStorage : IReportStorage {

        private IFenvalixDialogService _fenvalixDialogService;
        private IDataService _dataService;
        private IConfigService _configService;
        private List<ReportModelVM> CurrentReportModels { get; set; }
        private List<DevExpress.XtraReports.UI.XtraReport> CurrentReports { get; set; }

        public FenvalixReportStorage(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService) {
            this._dataService = dataService;
            this._fenvalixDialogService = dialogService;
            this._configService = configService;
            // Registers this assembly and the assemblies holding the two data source types with
            // DeserializationSettings, so LoadLayoutFromXml in Load can rebuild layouts that refer
            // to those types.
            DevExpress.Utils.DeserializationSettings.RegisterTrustedAssembly("Fenvalix.ReportService");
            DevExpress.Utils.DeserializationSettings.RegisterTrustedAssembly(typeof(InformationRecordDataSource).Assembly);
            DevExpress.Utils.DeserializationSettings.RegisterTrustedAssembly(typeof(InfoRecListDataSource).Assembly);
        }

        int _lastNewReportID = 0;

        #region IReportStorage Members

        /// <summary>
        /// This returns false whatever the state; new reports are built through CreateNew(long)
        /// instead.
        /// </summary>
        public bool CanCreateNew() {
            return false;
        }

        public bool CanOpen() {
            return this._configService.CanEditReports(false);
        }

        public DevExpress.XtraReports.UI.XtraReport CreateNew() {
            XtraReport rpt = new XtraReport();
            rpt.Tag = null;
            return rpt;
        }

        public DevExpress.XtraReports.UI.XtraReport CreateNewSubreport() {
            XtraReport rpt = new XtraReport();
            rpt.Tag = null;
            return rpt;
        }

        /// <summary>
        /// Builds an unsaved record (ID -1) for the group code and has ReportService create the
        /// report from it; the same code is passed to CreateReport as well.
        /// </summary>
        public DevExpress.XtraReports.UI.XtraReport CreateNew(long reportCode) {
            ReportModelVM rpMod = GetNewReportModelVM(reportCode);
            return ReportService.Instance.CreateReport(rpMod, reportCode);
        }

        public string GetErrorMessage(Exception exception) {
            return DevExpress.Xpf.Reports.UserDesigner.Native.ExceptionHelper.GetInnerErrorMessage(exception);
        }

        /// <summary>
        /// Report Loading from the Storage
        /// </summary>
        public DevExpress.XtraReports.UI.XtraReport Load(string reportID, IReportSerializer designerReportSerializer) {
            // An empty or non-numeric reportID leaves this at 0, and 0 is still passed to
            // GetReport.
            long reportIdVal = 0;
            XtraReport rpt = new XtraReport();

            if (!string.IsNullOrEmpty(reportID)) {
                long reportIdtmp = 0;
                if (long.TryParse(reportID, out reportIdtmp)) {
                    reportIdVal = reportIdtmp;
                }
            }
            ReportModelVM reportInfo = _dataService.GetReport(reportIdVal, 0);
            // A layout is loaded only for a record with a positive ID. A found record with an
            // empty REPX returns the blank report untagged, without any parameter or event setup.
            if (reportInfo != null && reportInfo.ID > 0) {
                if (string.IsNullOrEmpty(reportInfo.REPX)) {
                    return rpt;
                } else {
                    // The layout is encoded as UTF-8, so non-ASCII characters in the stored text
                    // are kept before parsing.
                    MemoryStream stream = new MemoryStream(Encoding.UTF8.GetBytes(reportInfo.REPX));
                    rpt.LoadLayoutFromXml(stream, false);
                    // SetData reads this Tag later, so saving a loaded report updates this record
                    // instead of creating a new one.
                    rpt.Tag = reportInfo;
                }
            }
            // When no record was found, the blank report is returned.
            if (reportInfo == null) {
                return rpt;
            }
            // Reached for any non-null record, including one with ID <= 0, which gets a blank,
            // untagged report. Parameters for the group's data source type are set up before
            // events are attached and report parameters are loaded.
            ReportService.Instance.SetupParameters(ReportService.Instance.GetDataSourceType(reportInfo.TEMPLATEGROUPCODE));
            rpt.DisplayName = reportInfo.REPORTNAME;
            ReportService.Instance.InitializeReportEvents(rpt);
            ReportService.Instance.LoadReportParameters(rpt);
            return rpt;
        }

        /// <summary>
        /// Display's the Report
        /// </summary>
        public string Open(IReportDesignerUI designer) {
            // The selector is modal and owned by the designer's window. The selected row's ID is
            // returned as text, and an empty string is returned when nothing was selected.
            ReportSelectorView frmReportSelect = CreateForm();
            frmReportSelect.Owner = System.Windows.Window.GetWindow(designer as System.Windows.DependencyObject);            
            frmReportSelect.ShowDialog();
            if (frmReportSelect.SelectedRow != null) {
                return ((ReportsListItemModel)frmReportSelect.SelectedRow).ID.ToString();
            }
            return string.Empty;
        }

        public ReportSelectorView CreateForm() {
            ReportSelectorView result = new ReportSelectorView();
            // Lists every report, with the type passed as Unspecified.
            result.LoadReportList(_dataService.ListAllReports(EReportTypes.Unspecified, 0));
            return result;
        }

        /// <summary>
        /// Resolves the target ID as follows. With an empty ID string, saveAs or a missing Tag
        /// gives -1 and forces a new save. With an empty ID string and a Tag, the tag's ID is used,
        /// e.g. Tag ID 42 gives 42 and an update, while ID 0 gives a new save. A non-empty string
        /// without saveAs is parsed, or left at -1 if it is not numeric.
        /// </summary>
        public string Save(string reportIDstr, IReportProvider reportProvider, bool saveAs, string reportTitle, IReportDesignerUI designer) {
            XtraReport report = reportProvider.GetReport();
            long reportIDLong = -1;

            if (string.IsNullOrEmpty(reportIDstr)) {
                if (saveAs || report.Tag == null) {
                    reportIDLong = -1;
                    saveAs = true;
                }
                else if (report.Tag != null) {
                    long tmpResult = 0;
                    if (long.TryParse(reportIDstr, out tmpResult)) {
                        reportIDLong = tmpResult;
                    }
                    var reportModelVM = report.Tag as ReportModelVM;
                    saveAs = reportModelVM.ID <= 0;
                    reportIDLong = reportModelVM.ID;
                }
            } else if (!saveAs) {
                long tmpResult = 0;
                if (long.TryParse(reportIDstr, out tmpResult)) {
                    reportIDLong = tmpResult;
                }
            }

            // saveAs becomes SetData's isNew flag. The returned string is the ID resolved here, so
            // a new report returns "-1".
            SetData(reportIDLong, reportTitle, report, saveAs);

            return reportIDLong.ToString();
        }

        public ReportModelVM GetNewReportModelVM(long groupCode = 0) {
            
            // ID -1 marks the record as not yet stored, and a fresh REPORTCODE is drawn. The
            // current researcher is set as both creator and updater, with UTC timestamps. The
            // report type is derived from groupCode, which defaults to 0.
            return new ReportModelVM(
                new Models.ReportModel() {
                    ID = -1,
                    REPORTCODE = UniqueID.NewID(),
                    REPORTID = string.Empty,
                    CREATEDBYID = _dataService.GetCurrentResearcher().RESEARCHERID,
                    UPDATEDBYID = _dataService.GetCurrentResearcher().RESEARCHERID,
                    CREATEDDATE = DateTime.Now.ToUniversalTime(),
                    UPDATEDDATE = DateTime.Now.ToUniversalTime(),
                    TEMPLATEGROUPCODE = groupCode,
                    REPORTTYPE = (long)(ReportService.Instance.GetReportType(groupCode)),
                    STANDARD = false,
                    DEFAULT = false,
                    SHOW = true,
                    SORTORDER = 0,
                    REPORTNAME = string.Empty,
                    DESCRIPTION = string.Empty
                });
        }

        /// <summary>
        /// Save to the Disks
        /// </summary>
        public void SetData(long reportID, string reportTitle, XtraReport report, bool isNew) {

            // Every exception is logged and shown to the user, not rethrown, so Save still returns
            // its ID string after a failure.
            try {
                // Only a new report with ID -1 gets a fresh record, with group code 0. A missing
                // tag in any other case falls through to the warning branch.
                if ((report.Tag == null || string.IsNullOrEmpty(report.Tag.ToString())) && isNew && reportID == -1) {
                    report.Tag = GetNewReportModelVM();
                }
                // This is an exact type match, so a tag of a type derived from ReportModelVM also
                // takes the warning branch.
                if (report.Tag != null && report.Tag.GetType() == typeof(ReportModelVM)) {
                    ReportModelVM rpmod = (ReportModelVM)report.Tag;
                    // The stream is rewound after writing so ReadToEnd starts at the beginning.
                    // REPX and REPORTNAME change on the in-memory record before the dialog opens,
                    // so they stay changed even if the user cancels.
                    MemoryStream stream = new MemoryStream();
                    report.SaveLayoutToXml(stream);
                    stream.Seek(0, SeekOrigin.Begin);
                    rpmod.REPX = new StreamReader(stream).ReadToEnd();
                    // The designer's title is used only when the record has no name yet.
                    if (string.IsNullOrEmpty(rpmod.REPORTNAME)) {
                        rpmod.REPORTNAME = reportTitle;
                    }                    
                    // Saving as new resets the ID and issues a new REPORTCODE even for a record
                    // that was loaded, so the stored original is not overwritten. Orientation and
                    // paper kind are captured only here.
                    if (isNew) {
                        rpmod.ID = -1;
                        rpmod.REPORTCODE = UniqueID.NewID();
                        rpmod.LANDSCAPE = report.Landscape;
                        rpmod.PAPERKIND = (long)report.PaperKind;
                        rpmod.USECACHE = false;
                    }

                    // This one result controls both what the dialog allows and whether the record
                    // is saved under owner -1.
                    bool canEditReports = _configService.CanEditReports(true);
                    var dialog = new ReportRecordView(rpmod.REPORTNAME,
                                                      rpmod.DESCRIPTION,
                                                      rpmod.REPORTTYPE,
                                                      rpmod.TEMPLATEGROUPCODE,                                                     
                                                      rpmod.NAVIGATIONCLASS,
                                                      rpmod.USECACHE,
                                                      canEditReports,
                                                      rpmod.STANDARD,
                                                      rpmod.REPORTID,
                                                      rpmod.SORTORDER
                                                     );

                    dialog.Owner = Application.Current.MainWindow;
                    // ShowDialog returns bool?, so only an explicit true saves; false or null
                    // leaves storage untouched.
                    if (dialog.ShowDialog() == true) {
                        rpmod.REPORTNAME = dialog.ReportTitle;
                        rpmod.DESCRIPTION = dialog.Description;
                        rpmod.REPORTTYPE = dialog.ReportType;
                        rpmod.NAVIGATIONCLASS = dialog.NavigationGroup;                        
                        rpmod.STANDARD = dialog.Standard;
                        rpmod.REPORTID = dialog.ReportID;
                        rpmod.USECACHE = dialog.UseCache;
                        rpmod.SORTORDER = dialog.SORTORDER;

                        // A group code of 0, as on a record built by GetNewReportModelVM(), is
                        // derived from the layout XML and the chosen report type.
                        if(rpmod.TEMPLATEGROUPCODE == 0) {
                            rpmod.TEMPLATEGROUPCODE = ReportService.Instance.GetTemplateGroupCode(rpmod.REPX, rpmod.REPORTTYPE);
                        }

                        if (canEditReports) {
                            // update or create for the current "Global Researcher"
                            rpmod.UPDATEDBYID = -1;
                            rpmod.CREATEDBYID = -1;
                        }

                        _dataService.SaveReport(rpmod);
                    }
                    // By this point the modal dialog has already returned, so this only releases
                    // the window.
                    dialog.Close();
                } else {
                    LogUtil.Log("FenvalixReportStorage.SetData:  Report not saved due to missing ReportModel (report.Tag)", ELogPriority.Warning);
                    _fenvalixDialogService.ShowWarningMessage("Report could not be saved.  Missing data type designation.", "Report Not Saved");
                }
            } catch (Exception ex) {
                LogUtil.Log(string.Format("Report SetData: ID:{0}   {1} ", reportID, reportTitle), ELogPriority.Error);
                LogUtil.LogException(ex);
                _fenvalixDialogService.ShowExceptionMessage("An error occured while saving the report layout data.", "Contact Fenvalix Support", ex);
            }
        }
        #endregion
    }
}
