/*
 * Builds a report root for one external sync file, deriving its display name from the stored path
 * and its type label from the numeric file type. Both constructors create ExtLinks as an empty
 * list, so report code can enumerate it without a null check.
 */
namespace Fenvalix.ReportService
{
    using Fenvalix.Common;
    using Fenvalix.DataService;
    using Fenvalix.DataService.Wrappers;
    using Fenvalix.Models;
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.IO;

    #region ========== CLASS RptRootExternalFile ========== 

    public class RptRootExternalFile 
    {
        #region ===== PROPERTIES ==============

        [Description("The date this source record was created in Fenvalix.")]
        [DisplayName("Record Creation Date")]
        public DateTime? CreatedDate { get; set; }


        [Description("The date this source record was last updated in Fenvalix.")]
        [DisplayName("Date of Last Update")]
        public DateTime? UpdatedDate { get; set; }


        [Description("Name of the user who entered the record into Fenvalix.")]
        [DisplayName("Created By")]
        public string CreatedBy { get; set; }


        [Description("Name of the user last updating the record in Fenvalix.")]
        [DisplayName("Updated By")]
        public string UpdatedBy { get; set; }


        [Description("Name of the external file linked to.")]
        [DisplayName("External File Name")]
        public string ExternalFilename { get; set; } = string.Empty;


        [Description("Full file path of the external file linked to.")]
        [DisplayName("External File Path")]
        public string ExternalFilePath { get; set; } = string.Empty;


        [Description("The type of external file linked to.")]
        [DisplayName("External File Type")]
        public string ExternalFileType { get; set; } = string.Empty;


        /// <summary>
        /// Declared as IEnumerable but initialised with a List by both constructors.
        /// </summary>
        [Description("List of Fenvalix records linked to this external file.")]
        [DisplayName("External File Links")]
        public IEnumerable<RptExternalFileLink> ExtLinks { get; set; }
        #endregion

        #region ===== CONSTRUCTORS =========

        public RptRootExternalFile()
        {
            ExtLinks = new List<RptExternalFileLink>();
        }


        public RptRootExternalFile(EXTERNALSYNCFILEVM extFile, bool showLinks, IDataService dsvc)
        {
            ExtLinks = new List<RptExternalFileLink>();

            // Path.GetFileName is called only for a non-empty path; for example a path ending in
            // \exports\tree.ged gives tree.ged, while a null or empty path gives an empty name.
            ExternalFilename = !string.IsNullOrEmpty(extFile.SYNCFILEPATH) ? Path.GetFileName(extFile.SYNCFILEPATH) : string.Empty;
            // Copied raw, so a null path replaces the empty-string initialiser with null.
            ExternalFilePath = extFile.SYNCFILEPATH;
            // The numeric code is cast to ESyncExportType and shown through GetLabel rather than
            // as the enum member name.
            ExternalFileType = ((ESyncExportType)extFile.SYNCFILETYPE).GetLabel();
        }


        #endregion
    }




    #endregion
}
