using System;
using System.IO;
using System.Linq;
using System.Reflection;
using ClosedXML.Excel;
using DevExpress.DataAccess.ObjectBinding;
using DevExpress.Spreadsheet;
using DevExpress.XtraReports.UI;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.MainApp;
using Fenvalix.ReportService;
using Xunit;

namespace Fenvalix.Tests
{
    /// <summary>
    /// Report jobs as the report designer, the report selector and a record's workbook output run them, with the
    /// services the program registers, on a new file. Steps that open a WPF window (the report details dialog, the
    /// file dialogs) cannot run under Mono: the calls beneath them are driven in the handler's order.
    /// </summary>
    [Collection("DataAccess")]
    public class ReportJobTests : NewFileTests
    {
        // The repositories list report's template group (ReportService.GetDataSourceType).
        const long RepositoriesGroup = Constants.REPOS_LIST_REPORTS_GROUP;

        readonly ReportService.ReportService reports;

        public ReportJobTests() : base("fenvalix-reportjob-", "reports.clz")
        {
            reports = new ReportService.ReportService(dialogs, config, media, service, new SourceService(dialogs, config, media, service));
        }

        long AddRepository(string name, string address = null, string email = null) =>
            service.GetDataAccess().InsertRecord(new Fenvalix.DataAccess.REPOSITORY { REPOSITORYNAME = name, ADDRESS1 = address, EMAIL = email });

        ReportEditorViewModel OpenDesigner()
        {
            var designer = new ReportEditorViewModel(service, dialogs, config, media, reports);
            designer.Initialize();
            return designer;
        }

        static object Call(object target, string method, params object[] args) =>
            target.GetType().GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(target, args);

        /// <summary>
        /// FenvalixReportStorage.SetData's steps, less its details dialog (a WPF window): the layout goes into the report
        /// model, which is saved as a new report.
        /// </summary>
        ReportModelVM SaveNewReport(XtraReport report, string title)
        {
            var model = (ReportModelVM)report.Tag;
            var stream = new MemoryStream();
            report.SaveLayoutToXml(stream);
            stream.Seek(0, SeekOrigin.Begin);
            model.REPX = new StreamReader(stream).ReadToEnd();
            model.REPORTNAME = title;
            model.ID = -1;
            model.REPORTCODE = UniqueID.NewID();
            model.LANDSCAPE = report.Landscape;
            model.PAPERKIND = (long)report.PaperKind;
            service.SaveReport(model);
            return model;
        }

        static void AssertBoundAsTheRepositoriesList(XtraReport report)
        {
            var source = Assert.IsType<ObjectDataSource>(report.DataSource);
            Assert.Equal("RepositoryRecordsDS", source.Name);
            Assert.Equal(typeof(RepositoriesListDataSource), source.DataSource);
            Assert.Equal("GetRecordsList", source.DataMember);
            Assert.Equal(new[] { "filterMode:?FilterMode", "templateGroup:?SpecialTemplateCode" },
                source.Parameters.Select(p => p.Name + ":" + ((DevExpress.DataAccess.Expression)p.Value).ExpressionString));
            Assert.Equal(new[] { "FilterMode", "SpecialTemplateCode" }, report.Parameters.Select(p => p.Name));
            Assert.Equal(0, report.Parameters["FilterMode"].Value);
        }

        [Fact]
        public void NewRepositoriesListReportIsBoundToItsDataSourceAndListsBothRepositories()
        {
            AddRepository("County Archive");
            AddRepository("State Library");

            XtraReport report = OpenDesigner().OpenReport(0, RepositoriesGroup);

            AssertBoundAsTheRepositoriesList(report);
            var rows = ((ObjectDataSource)report.DataSource).Cast<ReposListItemModel>().Select(r => r.REPOSITORYNAME).OrderBy(n => n);
            Assert.Equal(new[] { "County Archive", "State Library" }, rows);
        }

        [Fact]
        public void ListReportRowsFollowTheFilterModeParameter()
        {
            long first = AddRepository("County Archive");
            AddRepository("State Library");
            reports.SelectedRecords = new[] { first };

            XtraReport report = OpenDesigner().OpenReport(0, RepositoriesGroup);
            var source = (ObjectDataSource)report.DataSource;
            // FilterMode 0: the selected records; 2: all records.
            Assert.Equal(new[] { "County Archive" }, source.Cast<ReposListItemModel>().Select(r => r.REPOSITORYNAME));
            report.Parameters["FilterMode"].Value = 2;
            source.Fill();
            Assert.Equal(2, source.Cast<ReposListItemModel>().Count());
        }

        [Fact]
        public void SavedReportLoadsAndExportedReportImportsBoundToTheSameDataSource()
        {
            var designer = OpenDesigner();
            XtraReport report = designer.OpenReport(0, RepositoriesGroup);
            ReportModelVM saved = SaveNewReport(report, "Repositories");

            XtraReport loaded = designer.OpenReport(saved.ID, RepositoriesGroup);
            Assert.Equal("Repositories", loaded.DisplayName);
            Assert.Equal(saved.ID, ((ReportModelVM)loaded.Tag).ID);
            AssertBoundAsTheRepositoriesList(loaded);
            Assert.Equal(RepositoriesGroup, reports.GetTemplateGroupCode(saved.REPX, (long)EReportTypes.Table));

            // ExportReports and ImportReport, past their file dialogs: the stored report to a .repx file and back.
            string file = Path.Combine(dir, "Repositories.repx");
            Call(reports, "StoreReportToFile", reports.LoadExistingReport(saved.ID), file, true);
            var imported = (XtraReport)Call(reports, "LoadReportFromFile", file, true);
            AssertBoundAsTheRepositoriesList(imported);
        }

        [Fact]
        public void FilteredInformationRecordSubjectDetailsReportRunsBeforeAnyDocumentsListIsBuilt()
        {
            // A new information records list report whose data member the designer switches to the
            // "Info Rec - Subj Details List" member, saved.
            XtraReport designed = OpenDesigner().OpenReport(0, Constants.INFOREC_LIST_REPORTS_GROUP);
            ((ObjectDataSource)designed.DataSource).DataMember = "GetDetailedRecordsList";
            ReportModelVM saved = SaveNewReport(designed, "Record subjects");

            // Run with the filter on (RunReportMessage.ApplyFilter), while the data service holds no
            // documents grid list: no record matches the filter.
            XtraReport report = reports.InitReportForDisplay(
                new ReportDataSpecModel(saved.ID, false, EReportTypes.Table, Constants.INFOREC_LIST_REPORTS_GROUP, true, 0));
            report.Parameters["FilterMode"].Value = 1;
            Assert.Empty(((ObjectDataSource)report.DataSource).Cast<InfoSubjListModel>());
        }

        [Fact]
        public void SubjectDetailsPanelInADetailBandOfAnInformationRecordReportPrintsWithNoRecordSelected()
        {
            // A new information record report; the designer's toolbox puts a content panel for the
            // subject details, in form style, into a detail report band. No record is selected.
            XtraReport report = OpenDesigner().OpenReport(0, Constants.INFOREC_REC_REPORTS_GROUP);
            var panel = new XRContentPanel { ContentSetType = EReportContentSetTypes.InformationRecordDetails, SubjectDetailFormat = EReportSubjDetailFormat.FormStyle };
            var band = new DetailReportBand();
            band.Controls.Add(panel);
            report.Bands.Add(band);

            // Printing the band runs the panel's BeforePrint.
            Call(panel, "OnBeforePrint", new System.ComponentModel.CancelEventArgs());
            Assert.Empty(panel.Controls);
        }

        [Fact]
        public void ReportSelectorOffersTheSavedReportsOfTheDataType()
        {
            ReportModelVM saved = SaveNewReport(OpenDesigner().OpenReport(0, RepositoriesGroup), "Repositories");

            var selector = new ReportSelectorViewModel(service, dialogs, config, reports);
            selector.Initialize(RepositoriesGroup, 0, EReportTypes.Table);

            // Beside the master's standard report of the type.
            var offered = Assert.Single(selector.ReportItemsSet, r => !r.Standard);
            Assert.Equal(saved.ID, offered.ID);
            Assert.Equal("Repositories", offered.ReportName);
        }

        [Fact]
        public void ReportSelectorOffersSavedExternalFileRecordAndListReportsAsTheirTypes()
        {
            ReportModelVM record = SaveNewReport(OpenDesigner().OpenReport(0, Constants.EXTFILES_REC_REPORTS_GROUP), "File record");
            ReportModelVM list = SaveNewReport(OpenDesigner().OpenReport(0, Constants.EXTFILES_LIST_REPORTS_GROUP), "File list");

            // Each beside the master's standard report of the type.
            var selector = new ReportSelectorViewModel(service, dialogs, config, reports);
            selector.Initialize(Constants.EXTFILES_REC_REPORTS_GROUP, 0, EReportTypes.Record);
            Assert.Equal(record.ID, Assert.Single(selector.ReportItemsSet, r => !r.Standard).ID);
            Assert.Single(selector.ReportItemsSet, r => r.Standard);
            selector.Initialize(Constants.EXTFILES_LIST_REPORTS_GROUP, 0, EReportTypes.Table);
            Assert.Equal(list.ID, Assert.Single(selector.ReportItemsSet, r => !r.Standard).ID);
            Assert.Single(selector.ReportItemsSet, r => r.Standard);
        }

        [Fact]
        public void RepositoryWorkbookSavedToXlsxHoldsTheRepositoryNameAndFields()
        {
            long id = AddRepository("County Archive", "12 Court Street", "archive@example.org");
            // The repository editor's OpenRepository loads the record as the current repository; MainViewModel.PrintRecord
            // hands it to OutputRepositoryWorkbook, whose ExportExcel asks for the file in a WPF SaveFileDialog. Its steps:
            REPOSITORYVM repository = service.LoadCurrentRepository(id);
            RecordOutputOptions options = reports.GetOutputOptions(EEditorContext.Repository);
            options.ExportToExcel = true;
            string file = Path.Combine(dir, "repository.xlsx");

            var workbook = new Workbook();
            workbook.BeginUpdate();
            workbook.Unit = DevExpress.Office.DocumentUnit.Inch;
            Call(reports, "BuildRepositoryWorksheet", workbook, repository);
            reports.BuildSyncLinksWorksheet(workbook, repository.REPOSITORYID, ESyncType.Repository);
            workbook.Worksheets.ActiveWorksheet = workbook.Worksheets[0];
            workbook.EndUpdate();
            workbook.Calculate();
            workbook.SaveDocument(file, DevExpress.Spreadsheet.DocumentFormat.Xlsx);
            // No printer is installed here and none is asked for: the page set-up must let the output go on.
            Call(reports, "SetupWorkbookPrintingSettings", workbook, options);

            using (var saved = new XLWorkbook(file))
            {
                var sheet = saved.Worksheet("Repository");
                Assert.Equal("Repository:  County Archive", sheet.Cell("A1").GetString());
                Assert.True(sheet.Cell("A1").IsMerged());
                var fields = sheet.RangeUsed().Rows().Where(r => !r.Cell(1).IsEmpty() && r.RowNumber() > 1)
                    .ToDictionary(r => r.Cell(1).GetString(), r => r.Cell(2).GetString());
                Assert.Equal(id.ToString(), fields["Repository ID"]);
                Assert.Equal("12 Court Street", fields["Address"]);
                Assert.Equal("archive@example.org", fields["EMail"]);
                Assert.Equal("No external links for this Repository.", saved.Worksheet("External Links").Cell("A1").GetString());
            }
        }
    }
}
