/*
 * Loads stored report definitions, prepares their parameters and shows them in a print preview,
 * and moves report definitions and Excel workbooks between the report library and files the user
 * picks. The constructor keeps the injected services, publishes the instance as the static
 * Instance and builds the storage manager that every load, create and import here goes through.
 * InitReportForDisplay resets the per-report state, loads a report by ID and fills its
 * SelectedRecords, UseCachedStorage and SpecialTemplateCode parameters from the spec;
 * DisplayReport then shows the result. The two setup methods add report parameters and bind an
 * ObjectDataSource whose arguments are pulled from those parameters by name.
 */
namespace Fenvalix.ReportService
{
    using System;
    using System.CodeDom.Compiler;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.IO;
    using System.Linq;
    using System.Windows;
    using System.Windows.Controls;
    using DevExpress.XtraReports.Parameters;
    using DevExpress.XtraReports.UI;
    using Fenvalix;
    using DevExpress.Data.Filtering;
    using Microsoft.Win32;
    using Fenvalix.Common;
    using Fenvalix.DataService;
    using System.ComponentModel.Design;
    using System.Drawing;
    using DevExpress.DataAccess.ObjectBinding;
    using System.Xml.Serialization;
    using DevExpress.Utils;
    using DevExpress.Xpf.Grid;
    using System.Windows.Data;
    using Binding = System.Windows.Data.Binding;
    using Fenvalix.Models;
    using TextAlignment = DevExpress.XtraPrinting.TextAlignment;
    using System.Resources;
    using System.Reflection;
    using Image = System.Windows.Controls.Image;

    public partial class ReportService : IReportService
    {
        public float Dpi { get; set; } = 96;


        //  Customization parameters
        internal float _HorizontalSpacing = 10f;
        internal float _VerticalSpacing = 16f;
        private Dictionary<EEditorContext, RecordOutputOptions> WorkbookOutputOptions = new Dictionary<EEditorContext, RecordOutputOptions>();

        /// <summary>
        /// Stays null until GetSvgCollection first loads it, unless a caller assigns it directly.
        /// </summary>
        public DevExpress.Utils.SvgImageCollection SvgCollection { get; set; }
        public RecordOutputOptions RecordOutputOptions { get; set; }
        public ReportDataSpecModel ReportDataSpec { get; set; }
        public FenvalixReportStorage ReportStorageManager { get; set; }
        public DevExpress.XtraReports.UI.XtraReport CurrentReport { get; set; }
        /// <summary>
        /// Reset to false by InitReportForDisplay and then taken from the report's UseCachedStorage
        /// parameter when the report has one.
        /// </summary>
        public bool UsingCachedMode { get; set; }
        public bool ReportInProgress { get; set; }
        public IFenvalixDataSource CurrentDataSource { get; set; }
        public Fenvalix.Common.EReportDataSourceTypes CurrentDataSourceType { get; set; }

        /// <summary>
        /// The current ReportService instance, accessible as a singleton.
        /// Set in the constructor and updated on each new instantiation.
        /// </summary>
        public static ReportService Instance { get; set; }

        /// <summary>
        /// Copied from the spec's RecordSelections by InitReportForDisplay, whether or not the
        /// loaded report has a SelectedRecords parameter.
        /// </summary>
        public long[] SelectedRecords { get; set; }


        /// <summary>
        /// Starts with no current report, no cached report source and both status flags false,
        /// which is the same state InitReportForDisplay restores before each load.
        /// </summary>
        public ReportService(IFenvalixDialogService dialogService, IConfigService configService, IMediaService mediaService, IDataService dataService, ISourceService sourceService)
        {
            _dialogService = dialogService;
            _configService = configService;
            _mediaService = mediaService;
            _dataService = dataService;
            _sourceService = sourceService;

            ReportService.Instance = this;

            this.ReportDataSpec = new ReportDataSpecModel();

            // The storage manager gets the same data, dialog and config services, so loads,
            // creates and imports all use one data connection and one dialog service.
            this.ReportStorageManager = new FenvalixReportStorage(dataService, dialogService, configService);
            _sourceService = sourceService;
            this.CurrentReport = null;
            this._cachedRptSrc = null;
            UsingCachedMode = false;
            ReportInProgress = false;
        }

        public FenvalixReportStorage GetReportStorage() { return ReportStorageManager; }

        /// <summary>
        /// Loads the images from the embedded resources under "Fenvalix.ReportService.Resources" in
        /// this assembly on the first call and returns the same collection on every later call.
        /// </summary>
        public DevExpress.Utils.SvgImageCollection GetSvgCollection()
        {
            if (SvgCollection is null)
            {
                this.SvgCollection = DevExpress.Utils.SvgImageCollection.FromResources(
                    "Fenvalix.ReportService.Resources",
                    typeof(Fenvalix.ReportService.ReportService).Assembly);
            }
            return SvgCollection;
        }
        public float GetDpi() => Dpi;
        public IDataService GetDataService() => _dataService;
        public IMediaService GetMediaService() => _mediaService;
        public ISourceService GetSourceService() => _sourceService;
        public IFenvalixDialogService GetDialogService() => this._dialogService;
        public IConfigService GetConfigService() => _configService;
        public RecordOutputOptions GetRecordOutputOptions() => RecordOutputOptions;

        /// <summary>
        /// Prepares a subject report. It adds a multi-value SelectedRecords parameter with a lookup
        /// list and two hidden parameters that hold the user field headers. It points objDS at
        /// SubjectDataSource.GetDetailRecords with the chosen IDs. It also builds the source object
        /// with nine boolean flags, which are read by name from report parameters this method does
        /// not create.
        /// </summary>
        private void SetupSubjectReportParameters(DevExpress.XtraReports.UI.XtraReport report, DevExpress.DataAccess.ObjectBinding.ObjectDataSource objDS)
        {

            // Typed long with MultiValue set, so the parameter's value is a list of IDs, which the
            // "?SelectedRecords" expression below hands over as long[].
            DevExpress.XtraReports.Parameters.Parameter selectedRecordsParam = new DevExpress.XtraReports.Parameters.Parameter
            {
                Name = "SelectedRecords",
                Description = "Subjects:",
                AllowNull = false,
                Type = typeof(long),
                MultiValue = true,
                Visible = true,
                Enabled = true,
                Value = null
            };
            // A separate source that calls SubjectDataSource.GetLookupList through a parameterless
            // constructor and only feeds the parameter editor's choice list.
            DevExpress.DataAccess.ObjectBinding.ObjectDataSource additionalDataSource = new ObjectDataSource
            {
                Name = "SubjectLookupList",
                DataSource = typeof(SubjectDataSource),
                DataMember = "GetLookupList",
                Constructor = new ObjectConstructorInfo(),
            };
            // The editor stores SUBJECTID for each checked entry and shows DISPLAYNAME to the
            // user.
            selectedRecordsParam.ValueSourceSettings = new DynamicListLookUpSettings
            {
                DataSource = additionalDataSource,
                ValueMember = "SUBJECTID",
                DisplayMember = "DISPLAYNAME"
            };

            // The header text is read from the options once, at setup, so the report shows
            // whatever labels were configured at that moment.
            DevExpress.XtraReports.Parameters.Parameter userField1NameParam = new DevExpress.XtraReports.Parameters.Parameter
            {
                Name = "UserField1Name",
                Description = "Label for UserField1",
                AllowNull = false,
                Type = typeof(string),
                MultiValue = false,
                Visible = false,
                Enabled = true,
                Value = this._configService.GetOptions().UserField1Header
            };
            DevExpress.XtraReports.Parameters.Parameter userField2NameParam = new DevExpress.XtraReports.Parameters.Parameter
            {
                Name = "UserField2Name",
                Description = "Label for UserField2",
                AllowNull = false,
                Type = typeof(string),
                MultiValue = false,
                Visible = false,
                Enabled = true,
                Value = this._configService.GetOptions().UserField2Header
            };


            // BeginUpdate and EndUpdate bracket the changes so the name, member, method parameter
            // and constructor are applied to objDS together.
            objDS.BeginUpdate();


            // Adding them in this order puts SelectedRecords at index 0 and the two hidden labels
            // at 1 and 2, which the panel layout below relies on.
            report.Parameters.Add(selectedRecordsParam);
            report.Parameters.Add(userField1NameParam);
            report.Parameters.Add(userField2NameParam);
            // 
            // objDS
            // 
            objDS.Name = "SubjectDS";
            objDS.DataSource = typeof(SubjectDataSource);
            objDS.DataMember = "GetDetailRecords";
            // A method argument of GetDetailRecords, filled by evaluating the expression against
            // the report's SelectedRecords parameter.
            DevExpress.DataAccess.ObjectBinding.Parameter parameter = new DevExpress.DataAccess.ObjectBinding.Parameter("selectedRecords", typeof(DevExpress.DataAccess.Expression),
                new DevExpress.DataAccess.Expression("?SelectedRecords", typeof(long[])));
            objDS.Parameters.Add(parameter);
            // These nine are constructor arguments rather than method arguments, and each "?Name"
            // expression reads the report parameter with that name.
            DevExpress.DataAccess.ObjectBinding.Parameter parameter1 = new DevExpress.DataAccess.ObjectBinding.Parameter("primaryPersonOnly", typeof(DevExpress.DataAccess.Expression),
                new DevExpress.DataAccess.Expression("?PrimaryPersonOnly", typeof(bool)));
            DevExpress.DataAccess.ObjectBinding.Parameter parameter2 = new DevExpress.DataAccess.ObjectBinding.Parameter("showInfoRecs", typeof(DevExpress.DataAccess.Expression),
                new DevExpress.DataAccess.Expression("?InfoRecs", typeof(bool)));
            DevExpress.DataAccess.ObjectBinding.Parameter parameter3 = new DevExpress.DataAccess.ObjectBinding.Parameter("showEvents", typeof(DevExpress.DataAccess.Expression),
                new DevExpress.DataAccess.Expression("?Events", typeof(bool)));
            DevExpress.DataAccess.ObjectBinding.Parameter parameter4 = new DevExpress.DataAccess.ObjectBinding.Parameter("showParticipants", typeof(DevExpress.DataAccess.Expression),
                new DevExpress.DataAccess.Expression("?Participants", typeof(bool)));
            DevExpress.DataAccess.ObjectBinding.Parameter parameter5 = new DevExpress.DataAccess.ObjectBinding.Parameter("showFamilies", typeof(DevExpress.DataAccess.Expression),
                new DevExpress.DataAccess.Expression("?Families", typeof(bool)));
            DevExpress.DataAccess.ObjectBinding.Parameter parameter6 = new DevExpress.DataAccess.ObjectBinding.Parameter("showMembers", typeof(DevExpress.DataAccess.Expression),
                new DevExpress.DataAccess.Expression("?Members", typeof(bool)));
            DevExpress.DataAccess.ObjectBinding.Parameter parameter7 = new DevExpress.DataAccess.ObjectBinding.Parameter("showMedia", typeof(DevExpress.DataAccess.Expression),
                new DevExpress.DataAccess.Expression("?Media", typeof(bool)));
            DevExpress.DataAccess.ObjectBinding.Parameter parameter8 = new DevExpress.DataAccess.ObjectBinding.Parameter("showObjectives", typeof(DevExpress.DataAccess.Expression),
                new DevExpress.DataAccess.Expression("?Objectives", typeof(bool)));
            DevExpress.DataAccess.ObjectBinding.Parameter parameter9 = new DevExpress.DataAccess.ObjectBinding.Parameter("showExtFileLinks", typeof(DevExpress.DataAccess.Expression),
                new DevExpress.DataAccess.Expression("?ExtLinks", typeof(bool)));
            // The argument order given here has to line up with a SubjectDataSource constructor
            // that takes nine booleans, or the source object cannot be built.
            objDS.Constructor = new DevExpress.DataAccess.ObjectBinding.ObjectConstructorInfo(parameter1, parameter2, parameter3, parameter4, parameter5, parameter6, parameter7, parameter8, parameter9);
            objDS.EndUpdate();
            // Filled once at setup, before the user has chosen any records in the parameter panel.
            objDS.Fill();
            report.DataSource = objDS;
            // Filling the lookup source loads the entries the SelectedRecords editor offers.
            additionalDataSource.Fill();
            // Makes the viewer show the parameter panel before it generates the document.
            report.RequestParameters = true;
            // The panel below uses indexes 3 to 11 in its second group. These skip the two hidden
            // user field parameters and assume whatever this call adds is appended after them.
            AddAdditionalParameters(report);
            // Setup parameter panel layout & appearance.
            ParameterPanelFluentBuilder
                .Begin(report)
                    .AddGroupItem(g0 => g0
                        .WithTitle("Select Records to Include")
                        .AddParameterItem(report.Parameters[0], p0 => p0
                            .WithLabelOrientation(DevExpress.XtraReports.Parameters.Orientation.Vertical)
                            )
                        )
                    .AddGroupItem(g1 => g1
                        .WithTitle("Select Additional Details")
                        .AddParameterItem(report.Parameters[3], null)
                        .AddParameterItem(report.Parameters[4], null)
                        .AddParameterItem(report.Parameters[5], null)
                        .AddParameterItem(report.Parameters[6], null)
                        .AddParameterItem(report.Parameters[7], null)
                        .AddParameterItem(report.Parameters[8], null)
                        .AddParameterItem(report.Parameters[9], null)
                        .AddParameterItem(report.Parameters[10], null)
                        .AddParameterItem(report.Parameters[11], null)
                    )
                .End();
        }
        /// <summary>
        /// The media item counterpart of the subject setup. It adds one SelectedRecords parameter
        /// that stores MEDIAID and shows FILENAME, binds objDS to
        /// MediaItemDataSource.GetDetailRecords and builds the source from the Links and
        /// InfoRecSubjects parameters. The panel layout places index 0 in the first group and
        /// indexes 1 and 2 in the second.
        /// </summary>
        private void SetupMediaItemReportParameters(DevExpress.XtraReports.UI.XtraReport report, DevExpress.DataAccess.ObjectBinding.ObjectDataSource objDS)
        {

            DevExpress.XtraReports.Parameters.Parameter selectedRecordsParam = new DevExpress.XtraReports.Parameters.Parameter
            {
                Name = "SelectedRecords",
                Description = "Media Items:",
                AllowNull = false,
                Type = typeof(long),
                MultiValue = true,
                Visible = true,
                Enabled = true,
                Value = null
            };
            DevExpress.DataAccess.ObjectBinding.ObjectDataSource additionalDataSource = new ObjectDataSource
            {
                Name = "MediaItemsLookupList",
                DataSource = typeof(MediaItemDataSource),
                DataMember = "GetLookupList",
                Constructor = new ObjectConstructorInfo(),
            };
            selectedRecordsParam.ValueSourceSettings = new DynamicListLookUpSettings
            {
                DataSource = additionalDataSource,
                ValueMember = "MEDIAID",
                DisplayMember = "FILENAME"
            };


            objDS.BeginUpdate();


            // This is the only parameter the method adds itself, so on a report with no earlier
            // parameters it lands at index 0.
            report.Parameters.Add(selectedRecordsParam);
            // 
            // objDS
            // 
            objDS.Name = "MediaItemDS";
            objDS.DataSource = typeof(MediaItemDataSource);
            objDS.DataMember = "GetDetailRecords";
            DevExpress.DataAccess.ObjectBinding.Parameter parameter = new DevExpress.DataAccess.ObjectBinding.Parameter("selectedRecords", typeof(DevExpress.DataAccess.Expression),
                new DevExpress.DataAccess.Expression("?SelectedRecords", typeof(long[])));
            objDS.Parameters.Add(parameter);
            // Constructor arguments, taken by name from the report's Links and InfoRecSubjects
            // parameters.
            DevExpress.DataAccess.ObjectBinding.Parameter parameter1 = new DevExpress.DataAccess.ObjectBinding.Parameter("showMediaLinks", typeof(DevExpress.DataAccess.Expression),
                new DevExpress.DataAccess.Expression("?Links", typeof(bool)));
            DevExpress.DataAccess.ObjectBinding.Parameter parameter2 = new DevExpress.DataAccess.ObjectBinding.Parameter("showSubjects", typeof(DevExpress.DataAccess.Expression),
                new DevExpress.DataAccess.Expression("?InfoRecSubjects", typeof(bool)));

            objDS.Constructor = new DevExpress.DataAccess.ObjectBinding.ObjectConstructorInfo(parameter1, parameter2);
            objDS.EndUpdate();
            objDS.Fill();
            report.DataSource = objDS;
            additionalDataSource.Fill();
            report.RequestParameters = true;
            // The second panel group uses report.Parameters[1] and [2], so this call has to append
            // at least two parameters directly after SelectedRecords.
            AddAdditionalParameters(report);
            // Setup parameter panel layout & appearance.
            ParameterPanelFluentBuilder
                .Begin(report)
                    .AddGroupItem(g0 => g0
                        .WithTitle("Select Records to Include")
                        .AddParameterItem(report.Parameters[0], p0 => p0
                            .WithLabelOrientation(DevExpress.XtraReports.Parameters.Orientation.Vertical)
                            )
                        )
                    .AddGroupItem(g1 => g1
                        .WithTitle("Select Additional Details")
                        .AddParameterItem(report.Parameters[1], null)
                        .AddParameterItem(report.Parameters[2], null)
                    )
                .End();
        }

        //  Save the workbook to an Excel file chosen by the user.
        private void ExportExcel(DevExpress.Spreadsheet.Workbook workbook, bool displayFile)
        {
            // An IOException gets a non-critical message, while any other exception is logged with
            // context and shown as a full error message.
            try
            {
                // The last folder used for an Excel export takes precedence, and the Excel
                // starting folder from the options is used only when nothing is remembered.
                string startingFolderPath = _dataService.GetDataAccess().GetExcelExportPath();

                if (String.IsNullOrEmpty(startingFolderPath))
                {
                    startingFolderPath = _configService.GetOptions().StartingExcelExportFolderPath;
                }

                // Fallback for a missing folder: if it is the Excel option folder, start with no
                // folder; otherwise try the general export folder from the options, then drop to
                // empty if that is missing too. Example: a remembered D:\Old that was deleted
                // skips the Excel option and tries StartingExportFolderPath.
                try
                {
                    //  Just in case this folder location no longer exists.
                    if (!string.IsNullOrEmpty(startingFolderPath) && !System.IO.Directory.Exists(startingFolderPath))
                    {
                        if (string.Compare(startingFolderPath, this._configService.GetOptions().StartingExcelExportFolderPath, ignoreCase: true) == 0)
                        {
                            startingFolderPath = "";
                        }
                        else
                        {
                            //  try the starting Starting folder for export in options before reducing it to an empty string
                            startingFolderPath = this._configService.GetOptions().StartingExportFolderPath;
                        }
                    }

                    // This second check covers the general export folder picked in the previous
                    // step.
                    if (!string.IsNullOrEmpty(startingFolderPath) && !System.IO.Directory.Exists(startingFolderPath))
                    {
                        startingFolderPath = "";
                    }
                }
                catch (Exception)
                {
                    // Any exception while checking the folders ends the same way: the user is
                    // warned and the dialog opens with no starting folder.
                    _dialogService.ShowWarningMessage("The starting folder location in your Fenvalix options (or last path used) for Excel exports is invalid or could not be found.",
                        "Invalid Starting Folder Option");

                    //clear the bad one out of the last export memory so we don't catch it again later.
                    _dataService.GetDataAccess().SetExcelExportPath(String.Empty);

                    startingFolderPath = "";
                }

                SaveFileDialog dlg = new SaveFileDialog()
                {
                    Filter = "Microsoft Excel Worksheet (*.xlsx)|*.xlsx",
                    Title = "Enter location and file name for where to output the Excel file.",
                    AddExtension = true,
                    CheckPathExists = true,
                    OverwritePrompt = true
                };

                // An empty InitialDirectory leaves the choice of starting folder to the dialog.
                dlg.InitialDirectory = startingFolderPath;

                if (dlg.ShowDialog() == true)
                {
                    var outFileName = dlg.FileName;
                    // dlg.FileName is a full path, and Path.Combine returns a rooted second
                    // argument unchanged, so the workbook is saved exactly where the user chose.
                    workbook.SaveDocument(Path.Combine(this._configService.GetOptions().StartingExcelExportFolderPath, outFileName), DevExpress.Spreadsheet.DocumentFormat.Xlsx);
                    if (displayFile)
                    {
                        // Only when the caller asks for it, the saved file is opened right after
                        // writing.
                        System.Diagnostics.Process.Start(Path.Combine(this._configService.GetOptions().StartingExcelExportFolderPath, outFileName));
                    }
                    // Remembers the chosen file's folder, and the next export reads it back as its
                    // starting folder.
                    if (!string.IsNullOrEmpty(outFileName))
                    {
                        string folderPath = Path.GetDirectoryName(outFileName);
                        this._dataService.GetDataAccess().SetExcelExportPath(folderPath);
                    }
                }
            }
            catch (IOException iox)
            {
                LogUtil.LogException(iox);
                _dialogService.ShowNonCriticalExceptionMessage("An error occurred with the Excel file you selected.", "Check your selection and try again.", iox.Message);
            }
            catch (Exception x)
            {
                LogUtil.Log("Error while exporting an Excel file");
                LogUtil.LogException(x);
                _dialogService.ShowExceptionMessage("An error occurred while saving the Excel file.", "Contact Fenvalix support if you need assistance.", x, true);
            }
        }


        public void SaveReport(DevExpress.XtraReports.UI.XtraReport report)
        {
        }

        /// <summary>
        /// Prefers DisplayName, then Name, and returns an empty string when there is no current
        /// report or both are empty.
        /// </summary>
        public string GetReportName()
        {
            if (CurrentReport != null && !string.IsNullOrEmpty(CurrentReport.DisplayName))
            {
                return CurrentReport.DisplayName;
            }
            else if (CurrentReport != null && !string.IsNullOrEmpty(CurrentReport.Name))
            {
                return CurrentReport.Name;
            }
            return string.Empty;
        }

        /// <summary>
        /// Searches the parameters in order, ignoring case, and returns the first match, so
        /// "selectedrecords" finds "SelectedRecords". Returns -1 for an empty name, a null report
        /// or no match.
        /// </summary>
        public int GetParameterIndex(string paramName, DevExpress.XtraReports.UI.XtraReport report)
        {
            if (!string.IsNullOrEmpty(paramName) && report != null && report.Parameters != null)
            {
                for (int ix = 0; ix < report.Parameters.Count; ix++)
                {
                    if (string.Compare(report.Parameters[ix].Name, paramName, true) == 0)
                    {
                        return ix;
                    }
                }
            }
            return -1;
        }

        /// <summary>
        /// Clears the current report and cache state first, so a spec that is null or has an ID of
        /// zero or less returns null with no current report while the earlier ReportDataSpec stays
        /// in place.
        /// </summary>
        public DevExpress.XtraReports.UI.XtraReport InitReportForDisplay(ReportDataSpecModel reportDataSpec)
        {
            CurrentReport = null;
            _cachedRptSrc = null;
            UsingCachedMode = false;

            if (reportDataSpec != null && reportDataSpec.ReportID > 0)
            {
                ReportDataSpec = reportDataSpec;
            }
            else
            {
                return null;
            }

            // If storage returns null, the method returns null and changes no parameters.
            CurrentReport = this.LoadExistingReport(ReportDataSpec.ReportID);

            if (CurrentReport != null)
            {
                //  set special parameters in the report based on the current report data spec

                var selectedRecordsParamIndex = GetParameterIndex("SelectedRecords", CurrentReport);
                var specialTemplateCodeParamIndex = GetParameterIndex("SpecialTemplateCode", CurrentReport);
                var filterMode = GetParameterIndex("FilterMode", CurrentReport);
                var useCachedParamIndex = GetParameterIndex("UseCachedStorage", CurrentReport);

                SelectedRecords = reportDataSpec.RecordSelections;

                if (useCachedParamIndex > -1)
                {
                    // Cast straight to bool from the value stored in the report definition.
                    UsingCachedMode = (bool)CurrentReport.Parameters[useCachedParamIndex].Value;
                }
                if (selectedRecordsParamIndex > -1)
                {
                    // Records were passed in, so they are written into the parameter, its Enabled
                    // flag follows the spec's EnableSelections, and the panel is skipped.
                    if (reportDataSpec.RecordSelections != null && reportDataSpec.RecordSelections.Count() > 0)
                    {
                        CurrentReport.Parameters[selectedRecordsParamIndex].Value = reportDataSpec.RecordSelections;
                        CurrentReport.Parameters[selectedRecordsParamIndex].Enabled = reportDataSpec.EnableSelections;
                        CurrentReport.RequestParameters = false;
                    }
                    else
                    {
                        // no record selections and not a range type report in which we don't need
                        // any records, we should ask for the selections!
                        if (reportDataSpec.ReportType == EReportTypes.RANGE)
                        {
                            // A RANGE report needs no record list, so the panel stays hidden; any
                            // other type asks the user to pick records.
                            CurrentReport.RequestParameters = false;
                        }
                        else
                        {
                            CurrentReport.RequestParameters = true;
                        }
                    }
                }
                else
                {
                    // The same rule applies when the report has no SelectedRecords parameter at
                    // all.
                    if (reportDataSpec.ReportType == EReportTypes.RANGE)
                    {
                        CurrentReport.RequestParameters = false;
                    }
                    else
                    {
                        CurrentReport.RequestParameters = true;
                    }
                }

                if (specialTemplateCodeParamIndex > -1)
                {
                    // A null value is turned into 0L before the cast, and the spec's template
                    // group is used only when the stored code is 0. Example: stored null and spec
                    // group 7 gives 7, while a stored 4 is kept.
                    if ((long)(CurrentReport.Parameters[specialTemplateCodeParamIndex].Value ?? 0L) == 0)
                    {
                        CurrentReport.Parameters[specialTemplateCodeParamIndex].Value = reportDataSpec.SpecialTamplateGroup;
                    }
                }
            }
            return CurrentReport;
        }

        /// <summary>
        /// Shows a modal preview owned by the main window, or nothing if InitReportForDisplay
        /// produced no report.
        /// </summary>
        public void DisplayReport(ReportDataSpecModel reportDataSpec)
        {

            InitReportForDisplay(reportDataSpec);

            if (CurrentReport != null)
            {
                DevExpress.Xpf.Printing.PrintHelper.ShowPrintPreviewDialog(System.Windows.Application.Current.MainWindow, CurrentReport);
            }
        }

        /// <summary>
        /// The numeric ID is turned into the string key that the storage manager's Load expects.
        /// </summary>
        public DevExpress.XtraReports.UI.XtraReport LoadExistingReport(long reportID)
        {
            return ReportStorageManager.Load(reportID.ToString(), null);
        }

        public DevExpress.XtraReports.UI.XtraReport CreateNewReport(long reportCode)
        {
            return ReportStorageManager.CreateNew(reportCode);
        }

        //  An imported report here is an existing report stored in the library.
        public void ImportReport(string filePath, long reportID)
        {
            // Each file has its own try, so a failure is logged and shown and the caller's loop
            // goes on with the next file.
            try
            {
                // The file name without its extension is the name used to look up a library record
                // when reportID is 0.
                string reportName = Path.GetFileNameWithoutExtension(filePath);

                var report = this.LoadReportFromFile(filePath, true);

                // Stays true when reportID is negative; in that case no record is looked up and
                // the Tag is left unset.
                bool setIdOverride = true;

                // A positive ID means replacing a known report, so its stored record travels in
                // the Tag and the override flag is cleared.
                if (reportID > 0)
                {
                    // update existing report
                    var existingReport = _dataService.GetReport(reportID, 0);

                    report.Tag = existingReport;

                    setIdOverride = false;

                }
                else if (reportID == 0)
                {
                    // Looks the record up by file name; the override flag is set only when the
                    // returned record has an ID of 0.
                    var repRec = _dataService.GetReport(reportName);

                    report.Tag = repRec;

                    setIdOverride = repRec.ID == 0;

                    // The warning does not stop the import; the definition is still stored.
                    if (repRec.TEMPLATEGROUPCODE == 0)
                    {
                        _dialogService.ShowAlertMessage($"File {reportName} does not designate a template group.",
                            "Further Edits Required");
                    }
                }

                // Passes the caller's reportID unchanged, including 0 or -1, together with the Tag
                // and the override flag.
                ReportStorageManager.SetData(reportID, string.Empty, report, setIdOverride);
            }
            catch (Exception x)
            {
                LogUtil.LogException(x);
                _dialogService.ShowExceptionMessage("An error occurred while attempting to import the report definition file.",
                    "Contact Fenvalix support", x, true);
            }
        }

        /// <summary>
        /// Defaults to -1. An ID of 0 starts the dialog in the program data Reports folder,
        /// creating it if needed, while any other ID leaves the starting folder empty. Multiple
        /// files can be picked only when the ID is zero or less, so replacing one specific report
        /// imports a single file. Every chosen file goes through the file overload with the same
        /// ID.
        /// </summary>
        public void ImportReport(long reportID = -1)
        {
            var filePath = string.Empty;

            if (reportID == 0)
            {
                filePath = Path.Combine(SystemInfo.FenvalixProgDataPath(true), "Reports");

                if (!Directory.Exists(filePath))
                {
                    Directory.CreateDirectory(filePath);
                }
            }

            OpenFileDialog dlg = new OpenFileDialog()
            {
                Filter = "Fenvalix 5 report definitions (*.repx)|*.repx",
                Title = "Select the report definition files to import.",
                CheckFileExists = true,
                DefaultExt = "repx",
                InitialDirectory = filePath,
                Multiselect = reportID <= 0

            };


            if (dlg.ShowDialog() == true)
            {
                foreach (var file in dlg.FileNames)
                {
                    ImportReport(file, reportID);
                }
            }

        }


        /// <summary>
        /// filePath works both ways: it comes in as the suggested file name and goes out as the
        /// chosen path, or "" on cancel. Returns true only when a file was written.
        /// </summary>
        public bool ExportReports(ReportsListItemModel reportModel, ref string filePath, string startingfolderPath = "")
        {
            bool result = false;

            SaveFileDialog dlg = new SaveFileDialog()
            {
                Filter = "Fenvalix 5 report definitions (*.repx)|*.repx",
                Title = "Enter a name for the report definition file.",
                InitialDirectory = startingfolderPath,
                AddExtension = true,
                CheckPathExists = true,
                OverwritePrompt = true
            };

            if (!string.IsNullOrEmpty(filePath))
            {
                dlg.FileName = Path.GetFileName(filePath);
                // The overwrite prompt appears only when the local file is newer than the report's
                // UPDATEDDATE, and a missing date counts as now. Example: a file from 10:00 and a
                // report updated at 09:00 prompt; a file from 08:00 is replaced without asking.
                if (File.Exists(filePath))
                {
                    var localWriteDate = File.GetLastWriteTime(filePath);
                    var modelWriteDate = reportModel.UPDATEDDATE ?? DateTime.Now;
                    dlg.OverwritePrompt = localWriteDate > modelWriteDate;
                }
            }

            if (dlg.ShowDialog() == true)
            {
                filePath = dlg.FileName;
                // The report is reloaded from storage by the model's ID, not taken from any report
                // already open.
                var rpt = LoadExistingReport(reportModel.ID);
                StoreReportToFile(rpt, filePath, true);

                result = true;
            }
            else
            {
                filePath = "";
            }

            dlg = null;
            return result;
        }

        /// <summary>
        /// Exports each report in turn, suggesting "&lt;ReportID&gt;.repx" in the current folder. A
        /// cancel stops the rest, and after each save the folder of the chosen file becomes the
        /// starting folder for the next report.
        /// </summary>
        public void ExportReports(ObservableCollection<object> reports, string startingfolderPath = "")
        {
            var filePath = String.Empty;
            foreach (ReportsListItemModel report in reports)
            {
                if (!string.IsNullOrEmpty(startingfolderPath))
                {
                    // Runs only when a folder is known; otherwise the previous path is kept, which
                    // is empty for the first report.
                    filePath = Path.Combine(startingfolderPath, report.ReportID + ".repx");
                }
                if (!this.ExportReports(report, ref filePath, startingfolderPath))
                {
                    break;
                }
                if (filePath != String.Empty)
                {
                    startingfolderPath = Path.GetDirectoryName(filePath);
                }

            }
        }
        public void LinkExistingReport(string rptFilePath, bool isStd = false)
        {
            isStd = isStd && _configService.AuthorizationLevel() == 10;
        }
        /// <summary>
        /// A code of zero or less maps to Unspecified without calling GetDataSourceType.
        /// </summary>
        public EReportDataSourceTypes GetReportDataSourceTypes(long templateGroupCode)
        {
            if (templateGroupCode <= 0)
            {
                return EReportDataSourceTypes.Unspecified;
            }

            return GetDataSourceType(templateGroupCode);
        }
    }
}
