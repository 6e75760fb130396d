/*
 * List-row data for one report, adding to BaseListItemModel the report's identity, type, data
 * source, template groups, page layout and audit fields.
 */
using System;
using Newtonsoft.Json;

namespace Fenvalix.Common
{
    public class ReportsListItemModel: BaseListItemModel
    {
    
        #region Public

        /// <summary>
        /// ReportID is a string, while ReportCode is a long.
        /// </summary>
        public string ReportID {get;set;}
        public string ReportName {get;set;}
        public long ReportCode {get;set;}
        public EReportTypes ReportType { get; set; }
        public string ReportTypeStr { get; set; }
        public EReportDataSourceTypes DataSourceType { get; set; }
        public string ReportDataType { get; set; }
        public bool Standard {get;set;}
        public bool Default {get;set;}

        public Int64 TEMPLATEGROUPCODE { get; set; }

        public Int64 SpecialTemplateGroup { get; set; }

        public String Orientation { get; set; }

        public String PaperKind { get; set; }
        public string CreatedBy { get; set; }
        public string CreatedDateStr { get; set; }
        public string UpdatedBy { get; set; }
        public string UpdatedDateStr { get; set; }

        /// <summary>
        /// The nullable dates sit next to the text fields CreatedDateStr and UpdatedDateStr, and
        /// nothing here keeps the two forms in step.
        /// </summary>
        public Nullable<System.DateTime> CREATEDDATE { get; set; }


        public Nullable<System.DateTime> UPDATEDDATE { get; set; }



 
        #endregion


    }
}
