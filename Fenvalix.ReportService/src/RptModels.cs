/*
 * Turns data-service records into flat report models whose display names and descriptions show in
 * the report designer. RptExternalFile copies a linked file's path, name and type label from one
 * of two source models. RptListInfoRecSubject takes a document ID and fetches one list item from
 * the data service. It copies that item's date, event, place, rating and template fields onto its
 * own and inherited properties. It also builds a country-first place summary from the separate
 * admin-level values.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Text;

namespace Fenvalix.ReportService
{
    // ============================================================================================================================
    #region External File 
    // ============================================================================================================================
    public class RptExternalFile
    {
        /// <summary>
        /// Date this external file record was first created in Fenvalix.
        /// </summary>
        [DisplayName("Record Creation Date")]
        [Description("The date this source record was created in Fenvalix.")]
        public DateTime? CreatedDate { get; set; }

        /// <summary>
        /// Null when the object comes from the default constructor or the sync-file constructor,
        /// because only the list-item constructor sets it.
        /// </summary>
        [DisplayName("Date of Last Update")]
        [Description("The date this source record was last updated in Fenvalix.")]
        public DateTime? UpdatedDate { get; set; }

        /// <summary>
        /// Only the list-item constructor sets this; otherwise it stays null.
        /// </summary>
        [DisplayName("Created By")]
        [Description("Name of the user who entered the record into Fenvalix.")]
        public string CreatedBy { get; set; }

        [DisplayName("Updated By")]
        [Description("Name of the user last updating the record in Fenvalix.")]
        public string UpdatedBy { get; set; }

        /// <summary>
        /// Name of the external file linked to the current information record.
        /// </summary>
        [DisplayName("External File Name")]
        [Description("Name of the external file linked to.")]
        public string ExternalFilename { get; set; } = string.Empty;
        /// <summary>
        /// Full file path of the external file linked to the current information record.
        /// </summary>
        [DisplayName("External File Path")]
        [Description("Full file path of the external file linked to.")]
        public string ExternalFilePath { get; set; } = string.Empty;

        /// <summary>
        /// String name of the file type  of the external file linked to the current information record.
        /// </summary>
        [DisplayName("External File Type")]
        [Description("The type of external file linked to.")]
        public string ExternalFileType { get; set; } = string.Empty;

        /// <summary>
        /// Leaves the three file strings empty and the dates and user names null.
        /// </summary>
        public RptExternalFile()
        {
        }

        /// <summary>
        /// Contructor for list member to report model.
        /// </summary>
        /// <param name="extFile"></param>
        public RptExternalFile(ExtFileListItemModel extFile, IDataService dsvc)
        {
            // The name is taken from the path only when one exists. For example, a path
            // "C:\docs\a.pdf" gives "a.pdf". A null or empty path gives an empty name.
            ExternalFilename = !string.IsNullOrEmpty(extFile.SYNCFILEPATH) ? Path.GetFileName(extFile.SYNCFILEPATH) : string.Empty;
            // The path is copied as is, so a null source path stays null here even though the name
            // above becomes empty.
            ExternalFilePath = extFile.SYNCFILEPATH;
            // The stored type code is read as an EFileInterfaceType, and its GetLabel text becomes
            // the type shown in the report.
            ExternalFileType = ((EFileInterfaceType)extFile.SYNCFILETYPE).GetLabel();
            UpdatedDate = extFile.UPDATEDDATE;
            CreatedDate = extFile.CREATEDDATE;

            // Creator and updater names come from the list item, so this constructor is the only
            // one that fills the audit fields.
            CreatedBy = extFile.CreatedBy;
            UpdatedBy = extFile.UpdatedBy;

        }

        /// <summary>
        /// Contructor for subject detail dataset model.
        /// </summary>
        /// <param name="extFile"></param>
        /// <param name="dsvc"></param>
        public RptExternalFile(EXTERNALSYNCFILEVM extFile, IDataService dsvc)
        {
            // Same name rule as the list-item constructor: an empty or null path gives an empty
            // name.
            ExternalFilename = !string.IsNullOrEmpty(extFile.SYNCFILEPATH) ? Path.GetFileName(extFile.SYNCFILEPATH) : string.Empty;
            ExternalFilePath = extFile.SYNCFILEPATH;
            // The same numeric field is read as an ESyncExportType here, not as an
            // EFileInterfaceType. The label therefore depends on which source model built the
            // object. Dates and user names are not set and remain null.
            ExternalFileType = ((ESyncExportType)extFile.SYNCFILETYPE).GetLabel();
        }
    }
    #endregion

    // ============================================================================================================================
    #region List InfoRec Subject
    // ============================================================================================================================

    /// <summary>
    /// Model supports list construction for InfoRecs
    /// </summary>
    public class RptListInfoRecSubject : RptInfoRecSubject
    {
        // BORROWS from SubjRecordPrintSheet View
        [DisplayName("Personal File ID")]
        [Description("Alternate identifier assigned by the user.")]
        public string PersonalFileID { get; set; }

        [DisplayName("Year")]
        [Description("Year portion of the document date this record describes.")]
        public string Year { get; set; }

        [DisplayName("Month")]
        [Description("Month portion of the document date this record describes.")]
        public string Month { get; set; }

        [DisplayName("Day")]
        [Description("Day portion of the document date this record describes.")]
        public string Day { get; set; }

        [DisplayName("Document Date")]
        [Description("A fully assembled date for the document or record.")]
        public string DocumentDate { get; set; }

        [DisplayName("Sort Date (for internal use)")]
        [Description("Internally used for sorting dates.")]
        public int SortDate { get; set; }


        [DisplayName("EventType")]
        [Description("The main type of event this information record describes.")]
        public string EventType { get; set; }

        [DisplayName("SubEventType")]
        [Description("More specific type of event (applies to communications).")]
        public string SubEventType { get; set; }



        [DisplayName("Place Summary")]
        [Description("Text generated to show full location (all admin levels, Country last).")]
        public string PlaceSummary { get; set; }

        [DisplayName("Place Summary (Reversed)")]
        [Description("Text generated to show full location (all admin levels, Country first).")]
        public string PlaceSummaryRev { get; set; }

        [DisplayName("User Rating")]
        [Description("An arbitrary rating assigned by the user.")]
        public long UserRating { get; set; }


        [DisplayName("Template Type")]
        [Description("The name of this record's template type.")]
        public string TemplateType { get; set; }
        [DisplayName("Template Type (short)")]
        [Description("Short version of the name of this record's template type.")]
        public string TemplateTypeShort { get; set; }
        [DisplayName("Template Group")]
        [Description("Template group containing the template type of this record.")]
        public string TemplateGroup { get; set; }
        [DisplayName("Template SubGroup")]
        [Description("Template sub-group containing the template type of this record.")]
        public string TemplateSubGroup { get; set; }
        [DisplayName("Template Groups Extended")]
        [Description("Complete extension of the template's parent groups.")]
        public string TemplateGroupFullName { get; set; }



        [DisplayName("InfoRec Title")]
        [Description("Title text generated for this information record.")]
        public string InfoRecTitle { get; set; }
        [DisplayName("URL")]
        [Description("URL associated with the Information Record.")]
        public string URL { get; set; }


        /// <summary>
        /// Special constructor for InfoSubjectsList Dataset
        /// </summary>
        public RptListInfoRecSubject(long docID, IDataService dataService)
        {
            // In the custom report it is easier to manage properties if they are string.
            DocListItemModel infoRec = dataService.GetDocListItem(docID);

            // Every value comes from the one DocListItemModel fetched by docID.
            // InformationRecordID, the ADM place fields and Role are inherited members that this
            // constructor fills.
            InformationRecordID = infoRec.DOCUMENTID;
            PersonalFileID = infoRec.ALTERNATEID;
            Year = infoRec.YEAR;
            DocumentDate = infoRec.DocumentDate;
            // Month and Day are not assigned here and keep their default null.
            SortDate = 0; // This field is for internal sorting


            // Null event texts become empty strings so the report shows a blank instead of null.
            EventType = infoRec.EventType != null ? infoRec.EventType : string.Empty;
            SubEventType = infoRec.SubEventType != null ? infoRec.SubEventType : string.Empty;

            // Country is copied without the null-to-empty step used for the admin levels. The loop
            // below still skips it when it is null.
            ADM0PLACE = infoRec.Country;
            ADM1PLACE = infoRec.AdminDiv1 != null ? infoRec.AdminDiv1 : string.Empty;
            ADM2PLACE = infoRec.AdminDiv2 != null ? infoRec.AdminDiv2 : string.Empty;
            ADM3PLACE = infoRec.AdminDiv3 != null ? infoRec.AdminDiv3 : string.Empty;
            ADM4PLACE = infoRec.AdminDiv4 != null ? infoRec.AdminDiv4 : string.Empty;
            ADM5PLACE = infoRec.AdminDiv5 != null ? infoRec.AdminDiv5 : string.Empty;
            PlaceSummary = infoRec.PLACESUMMARY;

            // The order of additions sets the order of the reversed summary: country first, then
            // Admin1 to Admin5.
            List<string> placeList = new List<string>();
            placeList.Add(ADM0PLACE);   // Country
            placeList.Add(ADM1PLACE);   // Admin1
            placeList.Add(ADM2PLACE);   // Admin2
            placeList.Add(ADM3PLACE);   // Admin3
            placeList.Add(ADM4PLACE);   // Admin4
            placeList.Add(ADM5PLACE);   // Admin5
            StringBuilder buildPlaceRev = new StringBuilder("");
            // Builds the reversed summary from country to smallest division, skipping empty
            // levels; e.g. country "A", Admin1 "B", Admin2 "C" gives "A, B, C".
            for (int i = 0; i < placeList.Count; i++)
            {
                // IsNullOrEmpty drops missing levels, so a gap such as an empty Admin2 leaves no
                // doubled separator.
                if (!string.IsNullOrEmpty(placeList[i]))
                {
                    buildPlaceRev.Append(placeList[i]);
                    buildPlaceRev.Append(", ");
                }

            }
            // After the loop, every kept level is followed by ", ". For example, "A" and "B" give
            // "A, B, ".
            string revVal = buildPlaceRev.ToString();
            // And remove separator at end
            if (revVal.EndsWith(", "))
            {
                // Removing the last two characters turns "A, B, " (length 6) into "A, B". When
                // every level is empty the string is "", does not end with the separator, and
                // stays empty.
                revVal = revVal.Remove(revVal.Length - 2, 2);
            }
            PlaceSummaryRev = revVal;

            // A missing rating is reported as 0.
            UserRating = infoRec.USERRATING.HasValue ? infoRec.USERRATING.Value : 0;

            TemplateType = infoRec.TEMPLATETITLE;
            TemplateTypeShort = ""; // infoRec.TemplateTypeShort is not currently set
            URL = infoRec.URL;

            // TemplateGroupFullName is set empty. TemplateGroup and TemplateSubGroup are not
            // assigned and stay null.
            TemplateGroupFullName = "";

            // Role is a base-class member taken from the item's role description.
            this.Role = infoRec.ROLEDESC;
        }
    }
    #endregion
}
