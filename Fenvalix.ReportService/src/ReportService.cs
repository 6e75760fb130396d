/*
 * Builds parts of DevExpress report layouts while the report prints, keeps one parameter
 * definition per report parameter type, and saves or loads report layouts to and from files and
 * memory streams. The parameter definitions go through a fixed order:
 * InitializeParameterDictionary fills ParamDefDict with a default entry for every enum value
 * except None. SetupDefaultsPerSourceType then changes the entries that apply to one data source
 * type and appends them to ParamDefList. Both collections hold the same ReportParameterDef
 * objects, so a change through one shows in the other. The print-time handlers build a subreport
 * for each detail row, and they stretch tables to the printable width of CurrentReport.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Windows;
using DevExpress.Pdf;
using DevExpress.Utils;
using DevExpress.XtraPrinting;
using DevExpress.XtraPrinting.Caching;
using DevExpress.XtraReports.UI;
using Fenvalix.Common;
using Fenvalix.DataService;


namespace Fenvalix.ReportService
{
    public partial class ReportService : IReportService
    {
        /// <summary>
        /// Keyed by parameter type, with at most one definition per key. It stays null until
        /// InitializeParameterDictionary runs, so SetParamDef, GetParamDef and
        /// SetupDefaultsPerSourceType all need that call to have happened first. The values are
        /// class instances that ParamDefList shares.
        /// </summary>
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
        /// Runs each time the subreport control is about to print. It replaces ReportSource with a
        /// report built fresh from the parent report's current row, so the nested rows always match
        /// the record that is printing at that moment.
        /// </summary>
        private void DetailSubReport_BeforePrint(object sender, CancelEventArgs e)
        {
            XRSubreport subreport = sender as XRSubreport;
            XtraReport report = subreport.Report as XtraReport;
            RptRootInformationRecord current_row = (RptRootInformationRecord)report.GetCurrentRow();
            subreport.ReportSource = CreateSubReport(report);
        }

        /// <summary>
        /// Builds a two-table subreport. The first table sits at y=0 and has one 150-wide cell
        /// holding the fixed caption "ActualName". The second table sits at y=20 and has one
        /// 20-high, 150-wide cell. That cell's Text is bound to the [ActualName] field and is
        /// evaluated in BeforePrint. The tables are placed on a single DetailBand, so they repeat
        /// once for each item of the data member.
        /// </summary>
        private XtraReport CreateSubReport(XtraReport report)
        {
            XRTable table = new XRTable();
            // BeginInit and EndInit bracket the building of the table, so the table's layout is
            // settled only once, at EndInit, after all rows and cells are added. Both tables are
            // ended only after they are fully built and placed in the band.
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
            subRpt.Bands.Add(new DetailBand { Controls = { table, dTable } });
            subRpt.Landscape = true;
            // The data source is the parent report's current row, and DataMember picks its
            // InfoRecSubjects member. The detail band therefore prints once per subject of that
            // row. If the member has no items, nothing prints under the caption.
            subRpt.DataSource = report.GetCurrentRow();
            subRpt.DataMember = "InfoRecSubjects";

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
        /// Adds a header table and a detail table to the panel, in that order. Neither table gets
        /// rows here. Their position and width are set only at print time by the two BeforePrint
        /// handlers hooked up below. This lets the width follow CurrentReport's page size and
        /// margins as they are when the report prints, not as they are when the layout is built.
        /// </summary>
        private void CreateDetailsTable(XRContentPanel detailContentPanel)
        {
            XRTable detailTable = new XRTable();
            XRTable headerTable = new XRTable();

            detailTable.Borders = BorderSide.None;
            headerTable.Borders = BorderSide.None;

            detailTable.BeginInit();
            headerTable.BeginInit();

            EReportDataSourceTypes dataSourceType = CurrentDataSource.GetDataSourceType();

            detailTable.BeforePrint += new BeforePrintEventHandler(table_BeforePrint);
            headerTable.BeforePrint += new BeforePrintEventHandler(header_BeforePrint);

            detailTable.AdjustSize();
            headerTable.AdjustSize();

            headerTable.EndInit();
            detailTable.EndInit();

            detailContentPanel.Controls.Add(headerTable);
            detailContentPanel.Controls.Add(detailTable);
        }

        /// <summary>
        /// Moves the table to the panel's top-left corner and sets its width to the printable page
        /// width. For example, with a page width of 1100 and left and right margins of 100 each,
        /// the width becomes 1100 - 100 - 100 = 900.
        /// </summary>
        private void table_BeforePrint(object sender, System.ComponentModel.CancelEventArgs e)
        {
            XRControl table = (XRTable)sender;
            table.LocationF = new PointFloat(0,0);
            table.WidthF = CurrentReport.PageWidth - CurrentReport.Margins.Left - CurrentReport.Margins.Right;
        }

        /// <summary>
        /// Uses the same placement rule as table_BeforePrint, applied to the header table: it goes
        /// to position (0,0) and gets the page width minus both side margins. Both tables therefore
        /// start at the same origin and have equal widths.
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
        /// Filled only by SetDefaultSettings, in the order SetupDefaultsPerSourceType calls it, and
        /// its entries are the same objects held in ParamDefDict. Only
        /// InitializeParameterDictionary replaces it with an empty list. Calling
        /// SetupDefaultsPerSourceType again without that call appends a second set of entries.
        /// </summary>
        public List<ReportParameterDef> ParamDefList { get; set; }

        /// <summary>
        /// Recreates both collections and adds one definition for each value that Enum.GetValues
        /// returns, except None. A `continue` skips the generic entry after a case has added its
        /// own definition. A `break` falls through to the generic entry. Dictionary.Add throws if a
        /// key is already present, so each enum value must reach exactly one Add.
        /// </summary>
        private void InitializeParameterDictionary()
        {
            ParamDefDict = new Dictionary<ReportParameterTypes, ReportParameterDef>();
            ParamDefList = new List<ReportParameterDef>();

            foreach (ReportParameterTypes type in Enum.GetValues(typeof(ReportParameterTypes)))
            {
                switch (type)
                {
                    // None gets no definition at all. SetDefaultSettings or an indexer lookup on
                    // it would throw KeyNotFoundException, while GetParamDef returns a blank
                    // definition for it.
                    case ReportParameterTypes.None: //0
                        continue;                   //n/a
                    case ReportParameterTypes.SelectedRecords: //16
                        // These definitions carry their own Description and ClzParamType: Other
                        // for this one, OptionParam for ImageSize and SubjectDetailFormat. They
                        // also start with Enabled=false instead of the generic null.
                        // SetupDefaultsPerSourceType may later replace the Description; for
                        // example, ImageSize's "Largest thumbnail side (px):" becomes "Thumbnail
                        // Size (largest side)".
                        ParamDefDict.Add(type, new ReportParameterDef()
                        {
                            Name = "SelectedRecords",
                            Description = "Selected Records"
                            , Type = string.Empty
                            , Filter = string.Empty
                            , Visible = false
                            , Enabled = false
                            , Use = false
                            , ClzParamType = ClzParamType.Other
                        });
                        continue;
                    case ReportParameterTypes.Completed: //17
                        // Completed, Hidden and UseCachedStorage have no special definition.
                        // `break` sends them to the generic FilterParam entry below, just like the
                        // default case.
                        break;
                    case ReportParameterTypes.Hidden: //18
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
                            , ClzParamType = ClzParamType.OptionParam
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
                            , ClzParamType = ClzParamType.OptionParam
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
                            , ClzParamType = ClzParamType.Other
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
                            , ClzParamType = ClzParamType.Other
                        });
                        continue;
                    case ReportParameterTypes.UseCachedStorage: //28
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
                            , ClzParamType = ClzParamType.Other
                        });
                        continue;
                    default:
                        break;
                }

                // The generic entry takes its Name from the enum member's name and leaves
                // Description unset. For example, Events gets Name "Events", ClzParamType
                // FilterParam and Enabled null. It keeps those values until SetDefaultSettings
                // fills in a description and flags.
                ParamDefDict.Add(type, new ReportParameterDef()
                {
                    Name = type.ToString()
                    , Type = string.Empty
                    , Filter = string.Empty
                    , Visible = false
                    , Enabled = null
                    , Use = false
                    , ClzParamType = ClzParamType.FilterParam
                });
            }
        }

        /// <summary>
        /// Inserts or replaces the entry. Replacing the entry does not update ParamDefList, which
        /// still holds the previous object if SetDefaultSettings had already added it there.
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
        /// Returns the stored instance itself, so a caller that changes its properties also changes
        /// the dictionary entry and any matching ParamDefList entry. A missing key gives a new
        /// blank definition (empty Name, Other, all flags false) that is not stored, so changes to
        /// it are lost.
        /// </summary>
        public ReportParameterDef GetParamDef(ReportParameterTypes paramType)
        {
            if (ParamDefDict.ContainsKey(paramType))
            {
                return ParamDefDict[paramType];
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
                    , ClzParamType = ClzParamType.Other
                    , Filter = string.Empty
                };
            }
        }

        /// <summary>
        /// Changes the stored definition in place and appends that same object to ParamDefList. The
        /// list order therefore follows the order of the calls. The key must already exist;
        /// otherwise the indexer throws KeyNotFoundException before anything is changed or added.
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
        /// Picks which parameters apply to one data source type and sets their descriptions, Use,
        /// Visible and Enabled flags. Every call made here passes enabled=true, so the generic
        /// entries' null Enabled becomes true once a parameter is chosen. Types that no case
        /// matches add nothing to the list.
        /// </summary>
        public void SetupDefaultsPerSourceType(EReportDataSourceTypes dataSourceType)
        {
            // A lookup of display text, rebuilt on every call. Only the keys passed to
            // SetDefaultSettings below are ever read from it, so entries such as None are never
            // used.
            Dictionary<ReportParameterTypes, string> desciptionDict = new Dictionary<ReportParameterTypes, string>
            {
                { ReportParameterTypes.None, "None" }//0
                , { ReportParameterTypes.InfoRecSubjects, "Subject Details" }//1
                , { ReportParameterTypes.InfoRecs, "Information Records" }//2
                , { ReportParameterTypes.Events, "Events" }//3
                , { ReportParameterTypes.Participants, "Event Participants" }//4
                , { ReportParameterTypes.Families, "Families" }//5
                , { ReportParameterTypes.Members, "Family Members" }//6
                , { ReportParameterTypes.Media, "Media Links" }//7
                , { ReportParameterTypes.Links, "Linked Records" }//8
                , { ReportParameterTypes.Sources, "Sources" }//9
                , { ReportParameterTypes.Respositories, "Repositories" }//10
                , { ReportParameterTypes.Projects, "Projects" }//11
                , { ReportParameterTypes.Objectives, "Research Objectives" }//12
                , { ReportParameterTypes.Targets, "Targeted Subjects" }//13
                , { ReportParameterTypes.Tasks, "Research Tasks" }//14
                , { ReportParameterTypes.ExtLinks, "External File Links" }//15
                , { ReportParameterTypes.SelectedRecords, "Selected Records" }//16
                , { ReportParameterTypes.Completed, "Show Completed Items" }//17
                , { ReportParameterTypes.Hidden, "Show Archived/Hidden Items" }//18
                , { ReportParameterTypes.ImageSize, "Thumbnail Size (largest side)" }//19
                , { ReportParameterTypes.SubjectDetailFormat, "Subject Details Format" }//20
                , { ReportParameterTypes.IncludeBlankFields, "Include blank detail fields" }//21
                , { ReportParameterTypes.CombinePlaceFields, "Combine place fields (details)" }//22
                , { ReportParameterTypes.SpecialTemplateCode, "Input records only from this templategroup" }//23
                , { ReportParameterTypes.FilterMode, "Data input options (0-Selected, 1-Filtered, 2-All)" }//24
                , { ReportParameterTypes.PrimaryPersonOnly, "Only events and information records where person was Primary" }//25
                , { ReportParameterTypes.UserField1Name, "Name user specified for UserField1" }//26
                , { ReportParameterTypes.UserField2Name, "Name user specified for UserField2" }//27
                , { ReportParameterTypes.UseCachedStorage, "Use cached storage" }//28
                , { ReportParameterTypes.ShowPFID, "Show Personal File IDs" }//29
            };

            // The arguments after the description are, in order, use, visible and enabled.
            // UseCachedStorage always has visible=false wherever it appears. UserField1Name and
            // UserField2Name are also passed visible=false, and so is SelectedRecords for the
            // list-type sources.
            switch (dataSourceType)
            {
                // For a single Subject, ParamDefList ends up with 14 entries in this order,
                // starting with SelectedRecords, InfoRecs and PrimaryPersonOnly. InfoRecs is the
                // only one with use=true.
                case EReportDataSourceTypes.Subject:
                    SetDefaultSettings(ReportParameterTypes.SelectedRecords, desciptionDict[ReportParameterTypes.SelectedRecords], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.InfoRecs, desciptionDict[ReportParameterTypes.InfoRecs], true, true, true);
                    SetDefaultSettings(ReportParameterTypes.PrimaryPersonOnly, desciptionDict[ReportParameterTypes.PrimaryPersonOnly], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.Events, desciptionDict[ReportParameterTypes.Events], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.Participants, desciptionDict[ReportParameterTypes.Participants], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.Families, desciptionDict[ReportParameterTypes.Families], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.Members, desciptionDict[ReportParameterTypes.Members], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.Media, desciptionDict[ReportParameterTypes.Media], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.Objectives, desciptionDict[ReportParameterTypes.Objectives], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.ExtLinks, desciptionDict[ReportParameterTypes.ExtLinks], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.UserField1Name, desciptionDict[ReportParameterTypes.UserField1Name], false, false, true);
                    SetDefaultSettings(ReportParameterTypes.UserField2Name, desciptionDict[ReportParameterTypes.UserField2Name], false, false, true);
                    SetDefaultSettings(ReportParameterTypes.UseCachedStorage, desciptionDict[ReportParameterTypes.UseCachedStorage], false, false, true);
                    SetDefaultSettings(ReportParameterTypes.ShowPFID, desciptionDict[ReportParameterTypes.ShowPFID], false, true, true);
                    break;
                // InfoRecSubjects, IncludeBlankFields and CombinePlaceFields default to use=true
                // here. ImageSize and SubjectDetailFormat show the OptionParam definitions from
                // InitializeParameterDictionary.
                case EReportDataSourceTypes.InfoRecord:
                    SetDefaultSettings(ReportParameterTypes.SelectedRecords, desciptionDict[ReportParameterTypes.SelectedRecords], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.ImageSize, desciptionDict[ReportParameterTypes.ImageSize], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.SubjectDetailFormat, desciptionDict[ReportParameterTypes.SubjectDetailFormat], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.InfoRecSubjects, desciptionDict[ReportParameterTypes.InfoRecSubjects], true, true, true);
                    SetDefaultSettings(ReportParameterTypes.Media, desciptionDict[ReportParameterTypes.Media], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.Events, desciptionDict[ReportParameterTypes.Events], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.Participants, desciptionDict[ReportParameterTypes.Participants], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.Families, desciptionDict[ReportParameterTypes.Families], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.Members, desciptionDict[ReportParameterTypes.Members], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.ExtLinks, desciptionDict[ReportParameterTypes.ExtLinks], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.Tasks, desciptionDict[ReportParameterTypes.Tasks], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.IncludeBlankFields, desciptionDict[ReportParameterTypes.IncludeBlankFields], true, true, true);
                    SetDefaultSettings(ReportParameterTypes.CombinePlaceFields, desciptionDict[ReportParameterTypes.CombinePlaceFields], true, true, true);
                    SetDefaultSettings(ReportParameterTypes.UseCachedStorage, desciptionDict[ReportParameterTypes.UseCachedStorage], false, false, true);
                    break;
                case EReportDataSourceTypes.Source:
                    SetDefaultSettings(ReportParameterTypes.SelectedRecords, desciptionDict[ReportParameterTypes.SelectedRecords], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.InfoRecs, desciptionDict[ReportParameterTypes.InfoRecs], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.Media, desciptionDict[ReportParameterTypes.Media], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.ExtLinks, desciptionDict[ReportParameterTypes.ExtLinks], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.Tasks, desciptionDict[ReportParameterTypes.Tasks], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.IncludeBlankFields, desciptionDict[ReportParameterTypes.IncludeBlankFields], true, true, true);
                    SetDefaultSettings(ReportParameterTypes.ShowPFID, desciptionDict[ReportParameterTypes.ShowPFID], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.UseCachedStorage, desciptionDict[ReportParameterTypes.UseCachedStorage], false, false, true);
                    break;
                case EReportDataSourceTypes.Repository:
                    SetDefaultSettings(ReportParameterTypes.SelectedRecords, desciptionDict[ReportParameterTypes.SelectedRecords], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.Media, desciptionDict[ReportParameterTypes.Media], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.Sources, desciptionDict[ReportParameterTypes.Sources], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.Tasks, desciptionDict[ReportParameterTypes.Tasks], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.ExtLinks, desciptionDict[ReportParameterTypes.ExtLinks], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.IncludeBlankFields, desciptionDict[ReportParameterTypes.IncludeBlankFields], true, true, true);
                    SetDefaultSettings(ReportParameterTypes.UseCachedStorage, desciptionDict[ReportParameterTypes.UseCachedStorage], false, false, true);
                    break;
                case EReportDataSourceTypes.Project:
                    SetDefaultSettings(ReportParameterTypes.SelectedRecords, desciptionDict[ReportParameterTypes.SelectedRecords], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.Objectives, desciptionDict[ReportParameterTypes.Objectives], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.Tasks, desciptionDict[ReportParameterTypes.Tasks], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.IncludeBlankFields, desciptionDict[ReportParameterTypes.IncludeBlankFields], true, true, true);
                    SetDefaultSettings(ReportParameterTypes.UseCachedStorage, desciptionDict[ReportParameterTypes.UseCachedStorage], false, false, true);
                    break;
                case EReportDataSourceTypes.Objective:
                    SetDefaultSettings(ReportParameterTypes.SelectedRecords, desciptionDict[ReportParameterTypes.SelectedRecords], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.Tasks, desciptionDict[ReportParameterTypes.Tasks], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.Targets, desciptionDict[ReportParameterTypes.Targets], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.IncludeBlankFields, desciptionDict[ReportParameterTypes.IncludeBlankFields], true, true, true);
                    SetDefaultSettings(ReportParameterTypes.UseCachedStorage, desciptionDict[ReportParameterTypes.UseCachedStorage], false, false, true);
                    break;
                case EReportDataSourceTypes.Task:
                    SetDefaultSettings(ReportParameterTypes.SelectedRecords, desciptionDict[ReportParameterTypes.SelectedRecords], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.InfoRecs, desciptionDict[ReportParameterTypes.InfoRecs], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.IncludeBlankFields, desciptionDict[ReportParameterTypes.IncludeBlankFields], true, true, true);
                    SetDefaultSettings(ReportParameterTypes.ShowPFID, desciptionDict[ReportParameterTypes.ShowPFID], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.UseCachedStorage, desciptionDict[ReportParameterTypes.UseCachedStorage], false, false, true);
                    break;
                case EReportDataSourceTypes.MediaItem:
                    SetDefaultSettings(ReportParameterTypes.SelectedRecords, desciptionDict[ReportParameterTypes.SelectedRecords], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.Links, desciptionDict[ReportParameterTypes.Links], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.InfoRecSubjects, desciptionDict[ReportParameterTypes.InfoRecSubjects], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.UseCachedStorage, desciptionDict[ReportParameterTypes.UseCachedStorage], false, false, true);
                    break;
                // External files get only the selection and ExtLinks parameters. No
                // UseCachedStorage entry is added for this type.
                case EReportDataSourceTypes.ExternalFile:
                    SetDefaultSettings(ReportParameterTypes.SelectedRecords, desciptionDict[ReportParameterTypes.SelectedRecords], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.ExtLinks, desciptionDict[ReportParameterTypes.ExtLinks], false, true, true);
                    break;
                // Subjects adds the UserField entries to the selection, template-group and
                // filter-mode parameters. Of these, only FilterMode is visible.
                case EReportDataSourceTypes.Subjects:
                    SetDefaultSettings(ReportParameterTypes.SelectedRecords, desciptionDict[ReportParameterTypes.SelectedRecords], false, false, true);
                    SetDefaultSettings(ReportParameterTypes.SpecialTemplateCode, desciptionDict[ReportParameterTypes.SpecialTemplateCode], false, false, true);
                    SetDefaultSettings(ReportParameterTypes.FilterMode, desciptionDict[ReportParameterTypes.FilterMode], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.UserField1Name, desciptionDict[ReportParameterTypes.UserField1Name], false, false, true);
                    SetDefaultSettings(ReportParameterTypes.UserField2Name, desciptionDict[ReportParameterTypes.UserField2Name], false, false, true);
                    SetDefaultSettings(ReportParameterTypes.UseCachedStorage, desciptionDict[ReportParameterTypes.UseCachedStorage], false, false, true);
                    break;
                // These list sources share one set: a hidden SelectedRecords, a hidden
                // SpecialTemplateCode, a visible FilterMode and a hidden UseCachedStorage. The set
                // is the same as Subjects but without the UserField entries.
                case EReportDataSourceTypes.InfoRecords:
                case EReportDataSourceTypes.Sources:
                case EReportDataSourceTypes.Repositories:
                case EReportDataSourceTypes.Projects:
                case EReportDataSourceTypes.Objectives:
                case EReportDataSourceTypes.Tasks:
                case EReportDataSourceTypes.MediaList:
                case EReportDataSourceTypes.ExternalFiles:
                    SetDefaultSettings(ReportParameterTypes.SelectedRecords, desciptionDict[ReportParameterTypes.SelectedRecords], false, false, true);
                    SetDefaultSettings(ReportParameterTypes.SpecialTemplateCode, desciptionDict[ReportParameterTypes.SpecialTemplateCode], false, false, true);
                    SetDefaultSettings(ReportParameterTypes.FilterMode, desciptionDict[ReportParameterTypes.FilterMode], false, true, true);
                    SetDefaultSettings(ReportParameterTypes.UseCachedStorage, desciptionDict[ReportParameterTypes.UseCachedStorage], false, false, true);
                    break;
                default:
                    break;
            }
        }
        #endregion //Parameters

        #region Store-Report

        /// <summary>
        /// A null or empty path skips writing and is returned unchanged. Otherwise the layout is
        /// written with the XML serializer when serialize is true, or with the standard layout
        /// writer when it is false. The same path is returned either way.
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
        /// Writes the layout into a new MemoryStream and returns it without rewinding it here. A
        /// caller that reads it back should check Position first. The caller owns the stream and
        /// must dispose of it.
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
        /// Always returns a report and never null. If the file is missing, it shows an error dialog
        /// and returns an empty new XtraReport. The deserialize flag must match the serialize flag
        /// used to write the file, since XML and standard layouts are read by different loaders.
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
                _dialogService.ShowErrorMessage("The report file does not exist.", "File Not Found", null);
            }
            return report;
        }

        /// <summary>
        /// Loads the layout into the report passed in, replacing its layout, and does not create a
        /// new one. The stream is read from its current position, so a stream just returned by
        /// StoreReportToStream needs to be rewound first.
        /// </summary>
        private void LoadReportFromStream(XtraReport report, MemoryStream stream, bool deserialize)
        {
            if (deserialize)
                report.LoadLayoutFromXml(stream, false);
            else
                report.LoadLayout(stream);
        }

        /// <summary>
        /// Unlike LoadReportFromFile, this builds a new report instance straight from the layout
        /// file and does not check that the file exists first. A missing file is left to
        /// XtraReport.FromFile to handle.
        /// </summary>
        private XtraReport CreateReportFromFile(string filePath)
        {
            return XtraReport.FromFile(filePath, true);
        }

        /// <summary>
        /// Creates a new report from the stream's layout and reads from the stream's current
        /// position, in the same way as LoadReportFromStream.
        /// </summary>
        private XtraReport CreateReportFromStream(MemoryStream stream)
        {
            return XtraReport.FromStream(stream, true);
        }
        #endregion //Store-Report

    }
}
