/*
 * Declares the report service contract for a DevExpress-based reporting layer. It covers writing
 * workbooks for different record view models, building, loading, clearing and displaying
 * XtraReport instances, and importing and exporting reports. It also loads and saves report
 * parameters. Accessors hand out the data, media, source, dialog and config services, along with
 * the report storage, so callers reach collaborators through one interface.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using DevExpress.Utils;
using DevExpress.Xpf.Grid;
using DevExpress.XtraPrinting.Caching;
using DevExpress.XtraReports.UI;
using System.Collections.ObjectModel;

namespace Fenvalix.ReportService
{
    public interface IReportService
    {
        /// <summary>
        /// Returns the RecordOutputOptions type that the Output*Workbook methods below accept,
        /// chosen per editor context.
        /// </summary>
        RecordOutputOptions GetOutputOptions(EEditorContext context);
        EReportDataSourceTypes GetReportDataSourceTypes(long templateGroupCode);
        void OutputInfoRecWorkbook(DocumentDataModelVM infoRec, DynDataSet detailContent, TEMPLATEVM template, RecordOutputOptions options);
        void OutputProjectWorkbook(PROJECTVM project, DynDataSet objectiveContent, RecordOutputOptions options);
        void OutputObjectiveWorkbook(RESEARCHOBJECTIVEVM objective, DynDataSet taskContent, RecordOutputOptions options);
        void OutputTaskWorkbook(RESEARCHTASKVM task, RecordOutputOptions options);
        void OutputSourceWorkbook(SOURCEVM source, RecordOutputOptions options);
        void OutputRepositoryWorkbook(REPOSITORYVM repository, RecordOutputOptions options);
        void OutputSubjectWorkbook(SubjectDataModelVM subject, DynDataSet sortedDocsContent, RecordOutputOptions options);
        /// <summary>
        /// Exports straight from a grid control rather than a view model; the flags limit it to
        /// selected rows and add thumbnails.
        /// </summary>
        void OutputMainGridWorkbook(GridControl grid, bool selectedOnly, bool inclThumbnails, string sheetTitle);
        SvgImageCollection GetSvgCollection();
        float GetDpi();
        XtraReport CreateReport(ReportModelVM reportModelVM, long reportCode);
        XtraReport LoadExistingReport(long reportID);
        XtraReport CreateNewReport(long templateGroupCode);
        void ClearCurrentReport();
        void DesignateCachedSource(CachedReportSource cachedRptSrc);
        /// <summary>
        /// This overload takes an untyped collection and reports no result; the one below handles a
        /// single report and returns a bool.
        /// </summary>
        void ExportReports(ObservableCollection<object> reports, string startingfolderPath = "");
        /// <summary>
        /// The filePath parameter is passed by ref, so the implementation can hand a different path
        /// back to the caller.
        /// </summary>
        bool ExportReports(ReportsListItemModel reportModel, ref string filePath, string startingfolderPath = "");
        void ImportReport(long reportID = -1);
        void DisplayReport(ReportDataSpecModel reportDataSpec);
        XtraReport InitReportForDisplay(ReportDataSpecModel reportDataSpec);
        string GetReportName();
        FenvalixReportStorage GetReportStorage();
        IDataService GetDataService();
        IMediaService GetMediaService();
        ISourceService GetSourceService();
        IFenvalixDialogService GetDialogService();
        IConfigService GetConfigService();
        RecordOutputOptions GetRecordOutputOptions();
        void LoadReportParameters(XtraReport report);
        void SaveReportParameters(XtraReport report);
        /// <summary>
        /// Looks up a parameter by name within the given report and returns its index as an int.
        /// </summary>
        int GetParameterIndex(string paramName, XtraReport report);
    }
}
