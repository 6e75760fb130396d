/*
 * Builds report settings and Excel worksheets for document records. ConfigureReportSettings picks
 * a data-source setup from the report data type, then sets landscape and wires report events.
 * AddAdditionalParameters turns boolean filter definitions into report parameters.
 * BuildCommonWorksheet and BuildDetailsWorksheet share one layout: a bold merged title row, then
 * label/value pairs for visible fields, with column widths taken from the widest field. Both read
 * values from the first record of a dynamic data set, keyed by each field's INFODESCCODE.
 */
using System;
using DevExpress.XtraPrinting;
using DevExpress.XtraReports.UI;
using DevExpress.DataAccess.ObjectBinding;
using DevExpress.Spreadsheet;
using System.Collections.Generic;
using System.Linq;
using Fenvalix.DataService;
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using DevExpress.XtraReports.Parameters;
using Parameter = DevExpress.XtraReports.Parameters.Parameter;
using CellValue = DevExpress.Spreadsheet.CellValue;

namespace Fenvalix.ReportService
{
    public partial class ReportService : IReportService
    {
        /// <summary>
        /// Prepares a report for one data type: shared parameter setup, a single data source
        /// configured by the matching case, then landscape orientation and event wiring.
        /// </summary>
        private void ConfigureReportSettings(XtraReport report,
                                             EReportDataSourceTypes reportDataType)
        {
            // This runs before the report's parameters are cleared, so the case-specific setup
            // below starts from an empty parameter collection.
            SetupParameters(reportDataType);

            report.Parameters.Clear();

            // Reset so a data source from an earlier report does not carry over to this one.
            CurrentDataSource = null;

            // One ObjectDataSource is created here and handed to whichever setup method the switch
            // selects.
            ObjectDataSource objDataSource = new ObjectDataSource();
            bool RegistersOnly = false;
            // A data type with no case here leaves the data source unconfigured, but the report
            // still becomes landscape and gets its events below.
            switch (reportDataType)
            {
                case EReportDataSourceTypes.Subject:
                    SetupSubjectReportParameters(report, objDataSource);
                    break;

                case EReportDataSourceTypes.Subjects:
                    // The list types share SetupListReportParameters and differ only in the data
                    // source name passed in.
                    SetupListReportParameters( report, objDataSource, "SubjectsDS");
                    break;

                case EReportDataSourceTypes.Source:
                    SetupSourceReportParameters(report, objDataSource);
                    break;

                case EReportDataSourceTypes.Sources:
                    SetupListReportParameters(report, objDataSource, "SourcesDS");
                    break;

                case EReportDataSourceTypes.InfoRecord:
                    SetupInfoRecReportParameters(report, objDataSource, RegistersOnly);
                    break;

                case EReportDataSourceTypes.InfoRecords:
                    SetupListReportParameters(report, objDataSource, "InformationRecordsDS");
                    break;

                case EReportDataSourceTypes.Repository:
                    SetupRepositoryReportParameters(report, objDataSource);
                    break;

                case EReportDataSourceTypes.Repositories:
                    SetupListReportParameters(report, objDataSource, "RepositoryRecordsDS");
                    break;

                case EReportDataSourceTypes.Project:
                    SetupProjectReportParameters(report, objDataSource);
                    break;

                case EReportDataSourceTypes.Projects:
                    SetupListReportParameters(report, objDataSource, "ProjectsDS");
                    break;

                case EReportDataSourceTypes.Objective:
                    SetupResearchObjReportParameters(report, objDataSource);
                    break;

                case EReportDataSourceTypes.Objectives:
                    SetupListReportParameters(report, objDataSource, "ObjectivesDS");
                    break;

                case EReportDataSourceTypes.Task:
                    SetupResearchTaskReportParameters(report, objDataSource);
                    break;

                case EReportDataSourceTypes.Tasks:
                    SetupListReportParameters(report, objDataSource, "ResearchTasksDS");
                    break;

                case EReportDataSourceTypes.MediaItem:
                    SetupMediaItemReportParameters(report, objDataSource);
                    break;
                case EReportDataSourceTypes.MediaList:
                    // The media list is configured inline rather than through a setup helper.
                    objDataSource.Name = "MediaItemsDS";
                    objDataSource.DataSource = typeof(MediaItemsListDataSource);
                    objDataSource.DataMember = "GetRecordsList";
                    // An empty ObjectConstructorInfo lets the data source build
                    // MediaItemsListDataSource with its parameterless constructor before
                    // GetRecordsList is called.
                    objDataSource.Constructor = new ObjectConstructorInfo();
                    // Fill loads the records now, before the source is bound to the report.
                    objDataSource.Fill();

                    report.DataSource = objDataSource;
                    // Turned off so the viewer does not prompt for parameter values before showing
                    // this list.
                    report.RequestParameters = false;
                    break;

                case EReportDataSourceTypes.ExternalFile:
                    SetupExternalFileReportParameters( report, objDataSource);
                    break;

                case EReportDataSourceTypes.ExternalFiles:
                    SetupListReportParameters(report, objDataSource, "ExternalFilesDS");
                    break;
            }

            // Set after the switch, so every data type, including unmatched ones, prints in
            // landscape.
            report.Landscape = true;

            
            // Events are wired last, once the data source and parameters are in place.
            InitializeReportEvents(report);
        }

        /// <summary>
        /// Only FilterParam definitions (the generic true/false options) become report
        /// parameters. Other kinds in ParamDefList are skipped.
        /// </summary>
        private void AddAdditionalParameters(XtraReport report)
        {
            foreach (var prm in ParamDefList)
            {
                if(prm.ClzParamType == ClzParamType.FilterParam)
                {
                    // Each filter becomes a non-null, single-value bool parameter whose initial
                    // value is the definition's Use flag.
                    Parameter SubjsPRM = new Parameter
                    {
                        Name = prm.Name,
                        Description = prm.Description,
                        AllowNull = false,
                        Type = typeof(bool),
                        MultiValue = false,
                        Visible = prm.Visible,
                        Enabled = prm.Enabled.GetValueOrDefault(),
                        Value = prm.Use
                    };
                    report.Parameters.Add(SubjsPRM);
                }
            }
        }


        private void BuildCommonWorksheet(
        Workbook workbook,
        DocumentDataModelVM infoRec,
        TEMPLATEVM template,
        FieldSetModelVM CommonFieldSet)
        {
            // (A) Обработка листа "Common Fields" (General Information)
            // Получаем данные полей из infoRec.CommonContent (DynamicDataSet)
            DynDataSet commonData = infoRec.CommonContent;

            // Добавляем или используем первый лист
            Worksheet commonSheet;

            // An empty workbook gets a new sheet; otherwise sheet 0 is reused and renamed.
            if (workbook.Worksheets.Count == 0)
            {
                // Если книга пуста, добавляем первый лист
                commonSheet = workbook.Worksheets.Add();
            }
            else
            {
                // Если листы уже есть (может быть, книга создается с 1 листом),
                // используем первый
                commonSheet = workbook.Worksheets[0];
            }
            commonSheet.Name = "General Information";

            // The rows follow the field list of the current common layout from the data service.
            var Fields_List = _dataService.GetCurrentCommonLayout().Fields;

            // Both widths start at 200, so no column is narrower than that. For example, label
            // widths 150 and 320 give 320.
            double ControlWidth = 200.0;
            double LabelWidth = 200.0;

            foreach (var item in Fields_List)
            {
                ControlWidth = Math.Max(item.CONTROLWIDTH, ControlWidth);
                LabelWidth = Math.Max(item.LABELWIDTH, LabelWidth);
            }

            // Заголовок "Title  -  PlaceSummary"
            string TitlePlaceSummary = $"{template.TITLE}  -  {infoRec.PLACESUMMARY}";

            // Layout widths are divided by 100. For example, a widest label of 320 sets column A
            // to 3.2.
            commonSheet.Columns[0].ColumnWidth = LabelWidth / 100.0;
            commonSheet.Columns[1].ColumnWidth = ControlWidth / 100.0;

            // Объединяем A1:B1
            commonSheet.MergeCells(commonSheet.Range.FromLTRB(0, 0, 1, 0));
            commonSheet.Cells[0, 0].Value = TitlePlaceSummary;
            commonSheet.Rows[0].RowHeight = 0.40;

            // Форматируем заголовок
            var titleCell = commonSheet.Cells[0, 0];
            // Formatting changes are collected between BeginUpdateFormatting and
            // EndUpdateFormatting and are applied together by the End call.
            Formatting titleFormat = titleCell.BeginUpdateFormatting();
            titleFormat.Alignment.Vertical = SpreadsheetVerticalAlignment.Center;
            titleFormat.Font.Size = 14;
            titleFormat.Font.Bold = true;
            titleCell.EndUpdateFormatting(titleFormat);


            // Starting at 1 and incrementing before each write puts the first visible field on row
            // index 2. This leaves row index 1 blank under the title. With fields visible, hidden,
            // visible, rows 2 and 3 are filled.
            int RowNumIdx = 1;
            for (int i = 0; i < Fields_List.Count; i++)
            {
                FieldModelVM f = Fields_List[i];

                // Hidden fields take no row, so the spreadsheet rows stay contiguous.
                if (f.ISVISIBLE)
                {
                    RowNumIdx++;

                    // Записываем в столбец A название поля (f.LABEL)
                    commonSheet.Cells[RowNumIdx, 0].Value = f.LABEL;

                    // Значение из БД
                    string propName = f.INFODESCCODE.ToString();
                    // Записываем в столбец B значение этого поля
                    commonSheet.Cells[RowNumIdx, 1].Value = (CellValue)((dynamic)commonData.Records[0])[propName].ToString();
                }
            }
        }

        // (B) Обработка листа "Details" (Research Details)
        private void BuildDetailsWorksheet(
            Workbook workbook,
            DocumentDataModelVM infoRec,
            DynDataSet detailsData,
            TEMPLATEVM template,
            FieldPagesSetModelVM detailsFieldSet)
        {
            // The details sheet is chosen before any content is written, so whether it reuses a
            // sheet depends on the sheets present when this is called.
            Worksheet detailsSheet;

            // When the workbook already has a sheet, this reuses sheet 0 unless it is the
            // General Information sheet that BuildCommonWorksheet fills; then a new sheet is added.
            if (workbook.Worksheets.Count == 0 || workbook.Worksheets[0].Name == "General Information")
            {
                // Если книга пуста, добавляем первый лист
                detailsSheet = workbook.Worksheets.Add();
            }
            else
            {
                // Если листы уже есть (может быть, книга создается с 1 листом),
                // используем первый
                detailsSheet = workbook.Worksheets[0];
            }

            // The rows come from the first page of detailsFieldSet, as the form workbook lays out
            // the details; their values are looked up in detailsData.
            var Fields_List = detailsFieldSet.Pages[0].Fields;

            // The same 200 floor and divide-by-100 rule as the common sheet set the two column
            // widths.
            double ControlWidth = 200.0;
            double LabelWidth = 200.0;

            foreach (var item in Fields_List)
            {
                ControlWidth = Math.Max(item.CONTROLWIDTH, ControlWidth);
                LabelWidth = Math.Max(item.LABELWIDTH, LabelWidth);
            }

            // Заголовок "Title  -  PlaceSummary"
            string TitlePlaceSummary = $"{template.TITLE}  -  {infoRec.PLACESUMMARY}";

            // Column A holds labels and column B values, matching the common sheet's layout.
            detailsSheet.Columns[0].ColumnWidth = LabelWidth / 100.0;
            detailsSheet.Columns[1].ColumnWidth = ControlWidth / 100.0;

            // Объединяем A1:B1
            detailsSheet.MergeCells(detailsSheet.Range.FromLTRB(0, 0, 1, 0));
            detailsSheet.Cells[0, 0].Value = TitlePlaceSummary;
            // The title row gets the same height and formatting as on the common sheet.
            detailsSheet.Rows[0].RowHeight = 0.40;

            // Форматируем заголовок
            var titleCell = detailsSheet.Cells[0, 0];
            Formatting titleFormat = titleCell.BeginUpdateFormatting();
            titleFormat.Alignment.Vertical = SpreadsheetVerticalAlignment.Center;
            titleFormat.Font.Size = 14;
            titleFormat.Font.Bold = true;
            titleCell.EndUpdateFormatting(titleFormat);


            // Row numbering also starts with the first visible field at index 2, under the merged
            // title.
            int RowNumIdx = 1;
            for (int i = 0; i < Fields_List.Count; i++)
            {
                FieldModelVM f = Fields_List[i];

                if (f.ISVISIBLE)
                {
                    RowNumIdx++;

                    // Записываем в столбец A название поля (f.LABEL)
                    detailsSheet.Cells[RowNumIdx, 0].Value = f.LABEL;

                    // Значение из БД
                    string propName = f.INFODESCCODE.ToString();
                    // Записываем в столбец B значение этого поля
                    detailsSheet.Cells[RowNumIdx, 1].Value = (CellValue)((dynamic)detailsData.Records[0])[propName].ToString();
                }
            }
        }
    }
}
