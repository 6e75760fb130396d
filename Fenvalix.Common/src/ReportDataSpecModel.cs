/*
 * Says which report to run and over which records. The constructor fills the report id, type,
 * template groups and flags, LoadSelections stores the chosen record ids, and Clear resets part of
 * that state.
 */
using System.Collections.Generic;
using System.Linq;

using Newtonsoft.Json;

namespace Fenvalix.Common
{
    public class ReportDataSpecModel
    {
        #region Constructor

        public ReportDataSpecModel()
        {
        }

        /// <summary>
        /// The NavClass argument is stored in SpecialTamplateGroup. RecordSelections stays null
        /// until LoadSelections is called.
        /// </summary>
        public ReportDataSpecModel(long reportID, bool forceAllRecords, EReportTypes reportType, long templateGroup, bool applyFilter, long NavClass)
        {
            this.ReportID = reportID;
            this.ForceAllRecords = forceAllRecords;

            this.ApplyFilter = applyFilter;

            this.ReportType = reportType;
            this.ReportTemplateGroup = templateGroup;
            this.SpecialTamplateGroup = NavClass;
        }

        #endregion

        #region Properties
        public long ReportID { get; set; }
        public bool ForceAllRecords { get; set; }
        public long[] RecordSelections { get; set; }
        public bool ApplyFilter{get; set;}
        public EReportTypes ReportType { get; set; }
        public long ReportTemplateGroup { get; set; }

        public long SpecialTamplateGroup { get; set; }
        public bool EnableSelections { get; set; } = true;
        #endregion

        #region Public Methods


        /// <summary>
        /// Only these four fields are reset. ReportType, ReportTemplateGroup, RecordSelections and
        /// EnableSelections keep their current values.
        /// </summary>
        public void Clear()
        {
            this.ReportID = -1;
            this.ForceAllRecords = true;
            this.ApplyFilter = false;
            this.SpecialTamplateGroup = 0;
        }

        public void LoadSelections(IEnumerable<long> recordIDs)
        {
            // ToArray takes a copy, so later changes to the source sequence do not reach
            // RecordSelections. A null argument makes ToArray throw ArgumentNullException.
            this.RecordSelections = recordIDs.ToArray();
        }
 
      
        #endregion
    }
}
