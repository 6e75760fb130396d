using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Windows;
using DevExpress.Pdf;
using DevExpress.Utils;
using DevExpress.XtraPrinting;
using DevExpress.XtraPrinting.Export.Pdf;
using DevExpress.XtraPrinting.Caching;
using DevExpress.XtraReports.UI;
using Fenvalix.Common;
using Fenvalix.DataService;


namespace Fenvalix.ReportService
{
    public partial class ReportService : IReportService
    {
        private Dictionary<ReportParameterTypes, ReportParameterDef> ParamDefDict;

        private IFenvalixDialogService _dialogService;      
        private IConfigService _configService;
        private IMediaService _mediaService;
        private IDataService _dataService;
        private ISourceService _sourceService;
        private CachedReportSource _cachedRptSrc;
        private bool _cancelCachedReport;
        internal PdfDocumentProcessor _PdfDocumentProcessor;
        internal List<PdfDocumentProcessor> _PdfInfoRecWorksheets;
        internal Font _TitleFont;
        internal Font _TextFont;
        internal Font _LabelFont;
        internal SolidBrush _TitleBrush;
        internal SolidBrush _TextBrush;
        internal SolidBrush _LabelBrush;

        #region Regular-Report

        /// <summary>
        /// Runs before each row's subreport prints, so a new subreport bound to that row is built
        /// and attached every time. Its sender must be an XRSubreport placed in an XtraReport, or
        /// the cast result is null and the next line throws.
        /// </summary>
        private void DetailSubReport_BeforePrint(object sender, CancelEventArgs e)
        {
            XRSubreport subreport = sender as XRSubreport;
            XtraReport report = subreport.Report as XtraReport;
            RptRootInformationRecord current_row = (RptRootInformationRecord)report.GetCurrentRow();
            subreport.ReportSource = CreateSubReport(report);
        }

        /// <summary>
        /// Builds a one-column subreport from the parent's current row. It has a static
        /// "ActualName" header cell, and below it a detail cell bound to [ActualName] for each item
        /// in that row's "InfoRecSubjects" member.
        /// </summary>
        private XtraReport CreateSubReport(XtraReport report)
        {
            // BeginInit here and EndInit at the end of the method bracket all row, cell and
            // location changes on both tables.
            XRTable table = new XRTable();
            table.BeginInit();

            //initialize new rows
            XRTableRow row1 = new XRTableRow();
            table.Rows.Add(row1);
            XRTableCell c1 = new XRTableCell();
            row1.Cells.Add(c1);
            //initial value of columns for row 1
            c1.WidthF = 150;
            c1.Text = "ActualName";

            //initial value for table style and size
            table.LocationF = new System.Drawing.PointF(0F, 0F);

            XRTable dTable = new XRTable();
            dTable.BeginInit();

            //initialize new row 
            XRTableRow row2 = new XRTableRow();
            dTable.Rows.Add(row2);
            // Y = 20 places the detail table directly under the header table, which starts at Y =
            // 0. The detail row height is also 20, so the rows stack without overlap.
            dTable.LocationF = new System.Drawing.PointF(0F, 20F);

            XRTableCell c2 = new XRTableCell();
            row2.Cells.Add(c2);

            //initial value of columns for row 2
            row2.HeightF = 20;
            c2.WidthF = 150;

            //binding row1 to rows variable in view
            c2.ExpressionBindings.Add(new ExpressionBinding("BeforePrint", "Text", "[ActualName]"));
            report.GetCurrentRow();

            //adding new subRpt
            XtraReport subRpt = new XtraReport();
            // Both tables sit in the same detail band, so the header is repeated for every record
            // that band prints.
            subRpt.Bands.Add(new DetailBand { Controls = { table, dTable } });
            subRpt.Landscape = true;
            // The data source is the parent's row object itself, so DataMember must name a
            // collection property on that row type.
            subRpt.DataSource = report.GetCurrentRow();
            subRpt.DataMember = "InfoRecSubjects";

            // The handler is attached before EndInit, so it is in place before the subreport is
            // first printed.
            dTable.BeforePrint += DetailsTable_BeforePrint;

            table.EndInit();
            dTable.EndInit();

            return subRpt;
        }

        void DetailsTable_BeforePrint(object sender, CancelEventArgs e)
        {
            XRTable table = (XRTable)sender;
            XtraReportBase report = table.Report;
            report.Report.GetCurrentRow();
        }

        /// <summary>
        /// Adds an empty header table and detail table to the panel. Their position and width are
        /// set only at print time by the BeforePrint handlers, so any later change to page size or
        /// margins is picked up.
        /// </summary>
        private void CreateDetailsTable(XRContentPanel detailContentPanel)
        {
            XRTable detailTable = new XRTable();
            XRTable headerTable = new XRTable();

            detailTable.Borders = BorderSide.None;
            headerTable.Borders = BorderSide.None;

            // Both tables stay in init mode until the handlers are wired and their sizes adjusted.
            // EndInit runs in reverse order, header first.
            detailTable.BeginInit();
            headerTable.BeginInit();

            EReportDataSourceTypes dataSourceType = CurrentDataSource.GetDataSourceType();

            detailTable.BeforePrint += new BeforePrintEventHandler(table_BeforePrint);
            headerTable.BeforePrint += new BeforePrintEventHandler(header_BeforePrint);

            detailTable.AdjustSize();
            headerTable.AdjustSize();

            headerTable.EndInit();
            detailTable.EndInit();

            // The header is added before the detail table. Both handlers reset each table to
            // location (0,0) at print time.
            detailContentPanel.Controls.Add(headerTable);
            detailContentPanel.Controls.Add(detailTable);
        }

        /// <summary>
        /// Stretches the table across the printable page width at print time. For example,
        /// PageWidth 850 with margins 100 and 100 gives a width of 650. The sender must be an
        /// XRTable, or the cast throws.
        /// </summary>
        private void table_BeforePrint(object sender, System.ComponentModel.CancelEventArgs e)
        {
            XRControl table = (XRTable)sender;
            table.LocationF = new PointFloat(0,0);
            table.WidthF = CurrentReport.PageWidth - CurrentReport.Margins.Left - CurrentReport.Margins.Right;
        }

        /// <summary>
        /// Same sizing rule as the detail table, so the header and detail columns span the same
        /// printable width.
        /// </summary>
        private void header_BeforePrint(object sender, System.ComponentModel.CancelEventArgs e)
        {
            XRControl table = (XRTable)sender;
            table.LocationF = new PointFloat(0, 0);
            table.WidthF = CurrentReport.PageWidth - CurrentReport.Margins.Left - CurrentReport.Margins.Right;
        }


        #endregion

        #region Parameters

        /// <summary>
        /// Holds only the definitions chosen by SetupDefaultsPerSourceType, in call order. Entries
        /// are the same objects stored in ParamDefDict, so changing one changes the other.
        /// </summary>
        public List<ReportParameterDef> ParamDefList { get; set; }

        /// <summary>
        /// Rebuilds both collections from scratch. This clears any list built by an earlier setup
        /// call, so it must run before SetupDefaultsPerSourceType.
        /// </summary>
        private void InitializeParameterDictionary()
        {
            ParamDefDict = new Dictionary<ReportParameterTypes, ReportParameterDef>();
            ParamDefList = new List<ReportParameterDef>();

            // Every enum value except None gets exactly one entry. A case that ends in "continue"
            // keeps its own definition. A case that ends in "break" falls through to the generic
            // Filter definition below.
            foreach (ReportParameterTypes type in Enum.GetValues(typeof(ReportParameterTypes)))
            {
                switch (type)
                {
                    // None is never added. Any later lookup of None through the dictionary indexer
                    // throws KeyNotFoundException.
                    case ReportParameterTypes.None: //0
                        continue;                   //n/a
                    case ReportParameterTypes.SelectedRecords: //16
                        ParamDefDict.Add(type, new ReportParameterDef()
                        {
                            Name = "SelectedRecords",
                            Description = "Selected Records"
                            , Type = string.Empty
                            , Filter = string.Empty
                            , Visible = false
                            , Enabled = false
                            , Use = false
                            , ClzParamType = ClzParamType.None
                        });
                        continue;
                    case ReportParameterTypes.ShowCompletedItems: //17
                        // Break, not continue: this value gets the generic Filter definition added
                        // after the switch.
                        break;
                    case ReportParameterTypes.ShowArchivedHiddenItems: //18
                        break;
                    case ReportParameterTypes.ImageSize: //19
                        ParamDefDict.Add(type, new ReportParameterDef()
                        {
                            Name = "ImageSize"
                            , Description = "Largest thumbnail side (px):"
                            , Type = string.Empty
                            , Filter = string.Empty
                            , Visible = false
                            , Enabled = false
                            , Use = false
                            , ClzParamType = ClzParamType.Custom
                        });
                        continue;
                    case ReportParameterTypes.SubjectDetailFormat: //20
                        ParamDefDict.Add(type, new ReportParameterDef()
                        {
                            Name = "SubjectDetailFormat"
                            , Description = "subject-detail format:"
                            , Type = string.Empty
                            , Filter = string.Empty
                            , Visible = false
                            , Enabled = false
                            , Use = false
                            , ClzParamType = ClzParamType.Custom
                        });
                        continue;
                    case ReportParameterTypes.UserField1Name: //26
                        ParamDefDict.Add(type, new ReportParameterDef()
                        {
                            Name = "UserField1Name"
                            ,
                            Description = "User Field 1 label:"
                            , Type = string.Empty
                            , Filter = string.Empty
                            , Visible = false
                            , Enabled = false
                            , Use = false
                            , ClzParamType = ClzParamType.None
                        });
                        continue;
                    case ReportParameterTypes.UserField2Name: //27
                        ParamDefDict.Add(type, new ReportParameterDef()
                        {
                            Name = "UserField2Name"
                            ,
                            Description = "User Field 2 label:"
                            , Type = string.Empty
                            , Filter = string.Empty
                            , Visible = false
                            , Enabled = false
                            , Use = false
                            , ClzParamType = ClzParamType.None
                        });
                        continue;
                    // Break, not continue: UseCache is also given the generic Filter definition.
                    case ReportParameterTypes.UseCache: //28
                        break;
                    case ReportParameterTypes.ShowPFID: //29
                        ParamDefDict.Add(type, new ReportParameterDef()
                        {
                            Name = "ShowPFID"
                            ,
                            Description = "Show Personal File ID (Info. Recs):"
                            , Type = string.Empty
                            , Filter = string.Empty
                            , Visible = false
                            , Enabled = false
                            , Use = false
                            , ClzParamType = ClzParamType.None
                        });
                        continue;
                    default:
                        break;
                }

                // Generic definitions have no Description, which is set later by
                // SetDefaultSettings. Enabled is null rather than false, which sets them apart
                // from the custom entries above, whose Enabled is false.
                ParamDefDict.Add(type, new ReportParameterDef()
                {
                    Name = type.ToString()
                    , Type = string.Empty
                    , Filter = string.Empty
                    , Visible = false
                    , Enabled = null
                    , Use = false
                    , ClzParamType = ClzParamType.Filter
                });
            }
        }

        /// <summary>
        /// Replaces the stored definition object by reference. ParamDefList keeps any older object
        /// it already holds for that type.
        /// </summary>
        public void SetParamDef(ReportParameterTypes paramType, ReportParameterDef paramDef)
        {
            if (ParamDefDict.ContainsKey(paramType))
            {
                ParamDefDict[paramType] = paramDef;
            }
            else
            {
                ParamDefDict.Add(paramType, paramDef);
            }
        }

        /// <summary>
        /// An unknown type returns a new blank definition that is not stored, so changes made to it
        /// are lost. Enabled is false here, not null.
        /// </summary>
        public ReportParameterDef GetParamDef(ReportParameterTypes paramType)
        {
            if (ParamDefDict.ContainsKey(paramType))
            {
                return (ReportParameterDef)ParamDefDict[paramType];
            }
            else
            {
                return new ReportParameterDef
                {
                    Name = string.Empty
                    , Type = string.Empty
                    , Visible = false
                    , Enabled = false
                    , Use = false
                    , ClzParamType = ClzParamType.None
                    , Filter = string.Empty
                };
            }
        }

        /// <summary>
        /// Overwrites the description and flags on the shared dictionary entry and appends it to
        /// ParamDefList. The key must already exist, so it cannot be None. Calling it twice for a
        /// type without reinitializing puts duplicate entries in the list.
        /// </summary>
        private void SetDefaultSettings(ReportParameterTypes paramType, string desc, bool use, bool vis, bool enabled)
        {
            ParamDefDict[paramType].Description = desc;
            ParamDefDict[paramType].Use = use;
            ParamDefDict[paramType].Visible = vis;
            ParamDefDict[paramType].Enabled = enabled;
            ParamDefList.Add(ParamDefDict[paramType]);
        }

        /// <summary>
        /// Chooses which options apply to a record kind. The order of calls sets the order of
        /// ParamDefList. A source type without a case adds nothing, leaving the list as it was.
        /// </summary>
        public void SetupDefaultsPerSourceType(EReportDataSourceTypes dataSourceType)
        {
            // The descriptions given here replace the ones set during initialization for every
            // parameter that is set up.
            Dictionary<ReportParameterTypes, string> desciptionDict = new Dictionary<ReportParameterTypes, string>
            {
                { ReportParameterTypes.None, "None" }//0
                , { ReportParameterTypes.SubjectDetails, "Subject Details" }//1
                , { ReportParameterTypes.InfoRecsPerson1, "Information Records" }//2
                , { ReportParameterTypes.EventsPerson1, "Events" }//3
                , { ReportParameterTypes.EventPersonsPerson1, "Event Participants" }//4
                , { ReportParameterTypes.FamiliesPerson1, "Families" }//5
                , { ReportParameterTypes.FamilyMembersPerson1, "Family Members" }//6
                , { ReportParameterTypes.MediaLinks, "Media Links" }//7
                , { ReportParameterTypes.LinkedRecordPerson1, "Linked Records" }//8
                , { ReportParameterTypes.Source, "Sources" }//9
                , { ReportParameterTypes.Repository, "Repositories" }//10
                , { ReportParameterTypes.Project, "Projects" }//11
                , { ReportParameterTypes.ResearchObjective, "Research Objectives" }//12
                , { ReportParameterTypes.TargetedSubjectsPerson1, "Targeted Subjects" }//13
                , { ReportParameterTypes.ResearchTask, "Research Tasks" }//14
                , { ReportParameterTypes.ExternalFileLink, "External File Links" }//15
                , { ReportParameterTypes.SelectedRecords, "Selected Records" }//16
                , { ReportParameterTypes.ShowCompletedItems, "Show Completed Items" }//17
                , { ReportParameterTypes.ShowArchivedHiddenItems, "Show Archived/Hidden Items" }//18
                , { ReportParameterTypes.ImageSize, "Thumbnail Size (largest side)" }//19
                , { ReportParameterTypes.SubjectDetailFormat, "Subject Details Format" }//20
                , { ReportParameterTypes.IncludeBlankDetailFields, "Include blank detail fields" }//21
                , { ReportParameterTypes.CombinePlaceFieldsDetailsOnly, "Combine place fields (details)" }//22
                , { ReportParameterTypes.ShowInputsPerGroup, "Input records only from this templategroup" }//23
                , { ReportParameterTypes.DataInputOptions, "Data input options (0-Selected, 1-Filtered, 2-All)" }//24
                , { ReportParameterTypes.PrimaryInputPerson1OnlyInputsListed, "Only events and information records where person was Primary" }//25
                , { ReportParameterTypes.UserField1Name, "Name user specified for UserField1" }//26
                , { ReportParameterTypes.UserField2Name, "Name user specified for UserField2" }//27
                , { ReportParameterTypes.UseCache, "Use cached storage" }//28
                , { ReportParameterTypes.ShowPFID, "Show Personal File IDs" }//29
            };

            switch (dataSourceType)
            {
                // Arguments after the description are use, visible, enabled. Here only the
                // information-record option is on by default.
                case EReportDataSourceTypes.clzPerson:
                    SetDefaultSettings(ReportParameterTypes.SelectedRecords, desciptionDict[ReportParameterTypes.SelectedRecords], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.InfoRecsPerson1, desciptionDict[ReportParameterTypes.InfoRecsPerson1], true, true, true);
                    SetDefaultSettings(ReportParameterTypes.PrimaryInputPerson1OnlyInputsListed, desciptionDict[ReportParameterTypes.PrimaryInputPerson1OnlyInputsListed], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.EventsPerson1, desciptionDict[ReportParameterTypes.EventsPerson1], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.EventPersonsPerson1, desciptionDict[ReportParameterTypes.EventPersonsPerson1], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.FamiliesPerson1, desciptionDict[ReportParameterTypes.FamiliesPerson1], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.FamilyMembersPerson1, desciptionDict[ReportParameterTypes.FamilyMembersPerson1], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.MediaLinks, desciptionDict[ReportParameterTypes.MediaLinks], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.ResearchObjective, desciptionDict[ReportParameterTypes.ResearchObjective], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.ExternalFileLink, desciptionDict[ReportParameterTypes.ExternalFileLink], false, true, true);
                    // Label and cache options are enabled but hidden, so they take part in the
                    // report without being shown as choices.
                    SetDefaultSettings(ReportParameterTypes.UserField1Name, desciptionDict[ReportParameterTypes.UserField1Name], false, false, true);
                    SetDefaultSettings(ReportParameterTypes.UserField2Name, desciptionDict[ReportParameterTypes.UserField2Name], false, false, true);
                    SetDefaultSettings(ReportParameterTypes.UseCache, desciptionDict[ReportParameterTypes.UseCache], false, false, true);
                    SetDefaultSettings(ReportParameterTypes.ShowPFID, desciptionDict[ReportParameterTypes.ShowPFID], false, true, true);
                    break;
                case EReportDataSourceTypes.clzEvent:
                    SetDefaultSettings(ReportParameterTypes.SelectedRecords, desciptionDict[ReportParameterTypes.SelectedRecords], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.ImageSize, desciptionDict[ReportParameterTypes.ImageSize], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.SubjectDetailFormat, desciptionDict[ReportParameterTypes.SubjectDetailFormat], false, true, true);
                    // Subject details, blank detail fields and combined place fields start
                    // switched on for events.
                    SetDefaultSettings(ReportParameterTypes.SubjectDetails, desciptionDict[ReportParameterTypes.SubjectDetails], true, true, true);
                    SetDefaultSettings(ReportParameterTypes.MediaLinks, desciptionDict[ReportParameterTypes.MediaLinks], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.EventsPerson1, desciptionDict[ReportParameterTypes.EventsPerson1], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.EventPersonsPerson1, desciptionDict[ReportParameterTypes.EventPersonsPerson1], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.FamiliesPerson1, desciptionDict[ReportParameterTypes.FamiliesPerson1], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.FamilyMembersPerson1, desciptionDict[ReportParameterTypes.FamilyMembersPerson1], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.ExternalFileLink, desciptionDict[ReportParameterTypes.ExternalFileLink], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.ResearchTask, desciptionDict[ReportParameterTypes.ResearchTask], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.IncludeBlankDetailFields, desciptionDict[ReportParameterTypes.IncludeBlankDetailFields], true, true, true);
                    SetDefaultSettings(ReportParameterTypes.CombinePlaceFieldsDetailsOnly, desciptionDict[ReportParameterTypes.CombinePlaceFieldsDetailsOnly], true, true, true);
                    SetDefaultSettings(ReportParameterTypes.UseCache, desciptionDict[ReportParameterTypes.UseCache], false, false, true);
                    break;
                case EReportDataSourceTypes.clzDocument:
                    SetDefaultSettings(ReportParameterTypes.SelectedRecords, desciptionDict[ReportParameterTypes.SelectedRecords], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.InfoRecsPerson1, desciptionDict[ReportParameterTypes.InfoRecsPerson1], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.MediaLinks, desciptionDict[ReportParameterTypes.MediaLinks], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.ExternalFileLink, desciptionDict[ReportParameterTypes.ExternalFileLink], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.ResearchTask, desciptionDict[ReportParameterTypes.ResearchTask], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.IncludeBlankDetailFields, desciptionDict[ReportParameterTypes.IncludeBlankDetailFields], true, true, true);
                    SetDefaultSettings(ReportParameterTypes.ShowPFID, desciptionDict[ReportParameterTypes.ShowPFID], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.UseCache, desciptionDict[ReportParameterTypes.UseCache], false, false, true);
                    break;
                case EReportDataSourceTypes.clzMedia:
                    SetDefaultSettings(ReportParameterTypes.SelectedRecords, desciptionDict[ReportParameterTypes.SelectedRecords], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.MediaLinks, desciptionDict[ReportParameterTypes.MediaLinks], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.Source, desciptionDict[ReportParameterTypes.Source], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.ResearchTask, desciptionDict[ReportParameterTypes.ResearchTask], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.ExternalFileLink, desciptionDict[ReportParameterTypes.ExternalFileLink], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.IncludeBlankDetailFields, desciptionDict[ReportParameterTypes.IncludeBlankDetailFields], true, true, true);
                    SetDefaultSettings(ReportParameterTypes.UseCache, desciptionDict[ReportParameterTypes.UseCache], false, false, true);
                    break;
                case EReportDataSourceTypes.clzSource:
                    SetDefaultSettings(ReportParameterTypes.SelectedRecords, desciptionDict[ReportParameterTypes.SelectedRecords], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.ResearchObjective, desciptionDict[ReportParameterTypes.ResearchObjective], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.ResearchTask, desciptionDict[ReportParameterTypes.ResearchTask], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.IncludeBlankDetailFields, desciptionDict[ReportParameterTypes.IncludeBlankDetailFields], true, true, true);
                    SetDefaultSettings(ReportParameterTypes.UseCache, desciptionDict[ReportParameterTypes.UseCache], false, false, true);
                    break;
                case EReportDataSourceTypes.clzProject:
                    SetDefaultSettings(ReportParameterTypes.SelectedRecords, desciptionDict[ReportParameterTypes.SelectedRecords], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.ResearchTask, desciptionDict[ReportParameterTypes.ResearchTask], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.TargetedSubjectsPerson1, desciptionDict[ReportParameterTypes.TargetedSubjectsPerson1], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.IncludeBlankDetailFields, desciptionDict[ReportParameterTypes.IncludeBlankDetailFields], true, true, true);
                    SetDefaultSettings(ReportParameterTypes.UseCache, desciptionDict[ReportParameterTypes.UseCache], false, false, true);
                    break;
                case EReportDataSourceTypes.clzTemplate:
                    SetDefaultSettings(ReportParameterTypes.SelectedRecords, desciptionDict[ReportParameterTypes.SelectedRecords], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.InfoRecsPerson1, desciptionDict[ReportParameterTypes.InfoRecsPerson1], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.IncludeBlankDetailFields, desciptionDict[ReportParameterTypes.IncludeBlankDetailFields], true, true, true);
                    SetDefaultSettings(ReportParameterTypes.ShowPFID, desciptionDict[ReportParameterTypes.ShowPFID], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.UseCache, desciptionDict[ReportParameterTypes.UseCache], false, false, true);
                    break;
                case EReportDataSourceTypes.FileFolderExternalPath:
                    SetDefaultSettings(ReportParameterTypes.SelectedRecords, desciptionDict[ReportParameterTypes.SelectedRecords], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.LinkedRecordPerson1, desciptionDict[ReportParameterTypes.LinkedRecordPerson1], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.SubjectDetails, desciptionDict[ReportParameterTypes.SubjectDetails], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.UseCache, desciptionDict[ReportParameterTypes.UseCache], false, false, true);
                    break;
                // Only two options apply. UseCache is not set up, so it keeps its generic
                // definition and stays out of ParamDefList.
                case EReportDataSourceTypes.clzExternalFile:
                    SetDefaultSettings(ReportParameterTypes.SelectedRecords, desciptionDict[ReportParameterTypes.SelectedRecords], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.ExternalFileLink, desciptionDict[ReportParameterTypes.ExternalFileLink], false, true, true);
                    break;
                case EReportDataSourceTypes.ExportToXRTable:
                    // For table exports the record selection is hidden. Only the data-input choice
                    // (0 = Selected, 1 = Filtered, 2 = All) is shown.
                    SetDefaultSettings(ReportParameterTypes.SelectedRecords, desciptionDict[ReportParameterTypes.SelectedRecords], false, false, true);
                    SetDefaultSettings(ReportParameterTypes.ShowInputsPerGroup, desciptionDict[ReportParameterTypes.ShowInputsPerGroup], false, false, true);
                    SetDefaultSettings(ReportParameterTypes.DataInputOptions, desciptionDict[ReportParameterTypes.DataInputOptions], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.UserField1Name, desciptionDict[ReportParameterTypes.UserField1Name], false, false, true);
                    SetDefaultSettings(ReportParameterTypes.UserField2Name, desciptionDict[ReportParameterTypes.UserField2Name], false, false, true);
                    SetDefaultSettings(ReportParameterTypes.UseCache, desciptionDict[ReportParameterTypes.UseCache], false, false, true);
                    break;
                // All these export kinds share one option set. It is the same as ExportToXRTable
                // without the two user-field labels.
                case EReportDataSourceTypes.ExportEventToXRTable:
                case EReportDataSourceTypes.ExportDocumentToXRTable:
                case EReportDataSourceTypes.ExportMediaToXRTable:
                case EReportDataSourceTypes.ExportSourceToXRTable:
                case EReportDataSourceTypes.ExportProjectToXRTable:
                case EReportDataSourceTypes.ExportTemplateToXRTable:
                case EReportDataSourceTypes.ExportFileFolderToXRTable:
                case EReportDataSourceTypes.ExportExternalFileToXRTable:
                    SetDefaultSettings(ReportParameterTypes.SelectedRecords, desciptionDict[ReportParameterTypes.SelectedRecords], false, false, true);
                    SetDefaultSettings(ReportParameterTypes.ShowInputsPerGroup, desciptionDict[ReportParameterTypes.ShowInputsPerGroup], false, false, true);
                    SetDefaultSettings(ReportParameterTypes.DataInputOptions, desciptionDict[ReportParameterTypes.DataInputOptions], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.UseCache, desciptionDict[ReportParameterTypes.UseCache], false, false, true);
                    break;
                default:
                    break;
            }
        }
        #endregion //Parameters

        #region Store-Report

        /// <summary>
        /// An empty or null path writes nothing, and the path is still returned unchanged. The
        /// serialize flag chooses the XML layout format over the default one.
        /// </summary>
        private string StoreReportToFile(XtraReport report, string path, bool serialize)
        {
            if (!string.IsNullOrEmpty(path))
            {
                if (serialize)
                {
                    report.SaveLayoutToXml(path);
                }
                else
                {
                    report.SaveLayout(path);
                }
            }
            return path;
        }

        /// <summary>
        /// The caller owns the returned stream. After saving, its position is at the end, so it
        /// must be rewound before it is read or loaded.
        /// </summary>
        private MemoryStream StoreReportToStream(XtraReport report, bool serialize)
        {
            MemoryStream oStream = new MemoryStream();
            if (serialize)
            {
                report.SaveLayoutToXml(oStream);
            }
            else
            {
                report.SaveLayout(oStream);
            }
            return oStream;
        }

        /// <summary>
        /// Never returns null. A missing file shows an error dialog with no owner window, and a
        /// blank report is returned in its place. The deserialize flag must match the format the
        /// layout was saved in.
        /// </summary>
        private XtraReport LoadReportFromFile(string filePath, bool deserialize)
        {
            XtraReport report = new XtraReport();
            if (System.IO.File.Exists(filePath))
            {
                if (deserialize)
                {
                    report.LoadLayoutFromXml(filePath);
                }
                else
                {
                    report.LoadLayout(filePath);
                }
            }
            else
            {
                _dialogService.ShowErrorMessage("The report file does not exist.", "File Not Found", (Window)null);
            }
            return report;
        }

        /// <summary>
        /// Reads from the stream's current position. The flag must match how the layout was stored,
        /// XML or default.
        /// </summary>
        private void LoadReportFromStream(XtraReport report, MemoryStream stream, bool deserialize)
        {
            if (deserialize)
                report.LoadLayoutFromXml(stream, false);
            else
                report.LoadLayout(stream);
        }

        /// <summary>
        /// Unlike LoadReportFromFile, this creates the report from the file without checking that
        /// the file exists first.
        /// </summary>
        private XtraReport CreateReportFromFile(string filePath)
        {
            return XtraReport.FromFile(filePath, true);
        }

        private XtraReport CreateReportFromStream(MemoryStream stream)
        {
            return XtraReport.FromStream(stream, true);
        }
        #endregion //Store-Report

    }
}
