/*
 * Turns one media item and its attachment link into a flat report row. The constructor copies the
 * media fields as they are and renders the two numeric type codes as enum names. It derives a bare
 * file name from the stored path and replaces the creator and updater IDs with researcher names
 * fetched from the data service. The parameterless constructor leaves every field at its default.
 */
namespace Fenvalix.ReportService
{
    using Fenvalix.Common;
    using Fenvalix.DataService;
    using Fenvalix.DataService.Wrappers;
    using System;
    using System.ComponentModel;
    using System.IO;


    public class RptLinkedMedia 
    {
        public long MEDIAID { get; set; }

        public long AttachedID { get; set; }

        public string AttachRecordType { get; set; }

        public string Description { get; set; }

        public string FileName { get; set; }

        public string FILEPATH { get; set; }

        public string MediaType { get; set; }

        public string TITLE { get; set; }

        public string TAGS { get; set; }

        public string MADEBY { get; set; }

        public string FILINGREF { get; set; }

        /// <summary>
        /// Holds the array reference the media model carried when the row was built, so setting the
        /// model's field to null afterwards, as RptRootRepository does, leaves this copy in place.
        /// </summary>
        public byte[] THUMBNAIL { get; set; }

        public double THUMBHEIGHT { get; set; }

        public double THUMBWIDTH { get; set; }

        public string VIEWSETTINGS { get; set; }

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

        [Description("Information Record this media is attached to.")]
        [DisplayName("Parent Information Record")]
        public RptInformationRecord ParentInfoRec { get; set; }

        [Description("Repository Record this media is attached to.")]
        [DisplayName("Parent Repository Record")]
        public RptRepository ParentRepository { get; set; }

        [Description("Source Record this media is attached to.")]
        [DisplayName("Parent Source Record")]
        public RptSource ParentSource { get; set; }

        public RptLinkedMedia() { }


        public RptLinkedMedia(MediaLinkModelVM link, IDataService dataService)
        {
            MEDIAID = link.Media.MEDIAID;
            // A link with no ATTACHID is reported as 0.
            AttachedID = link.MediaLink.ATTACHID ?? 0;
            // Casting the stored code to the enum and calling ToString gives the member name, or
            // the number as text when the code matches no member.
            AttachRecordType = ((EMediaOwnerType)link.MediaLink.ATTACHTYPE).ToString();
            Description = link.MediaLink.DESCRIPTION ?? string.Empty;

            MediaType = ((EMediaType)link.Media.MEDIATYPE).ToString();
            // Path.GetFileName returns null for null input, so the fallback makes a missing path
            // yield an empty name; for example a path ending in \scans\deed.jpg gives deed.jpg.
            // FILEPATH below is kept raw and may be null.
            FileName = Path.GetFileName(link.Media.FILEPATH ?? string.Empty);
            FILEPATH = link.Media.FILEPATH;
            TITLE = link.Media.TITLE;
            TAGS = link.Media.TAGS;
            MADEBY = link.Media.MADEBY;
            FILINGREF = link.Media.FILINGREF;
            THUMBNAIL = link.Media.THUMBNAIL;
            THUMBHEIGHT = link.Media.THUMBHEIGHT;
            THUMBWIDTH = link.Media.THUMBWIDTH;
            VIEWSETTINGS = link.Media.VIEWSETTINGS;

            // Each name costs one data-service call, and the returned researcher is dereferenced
            // directly, so both IDs must resolve to a record.
            CreatedBy = dataService.GetResearcherByID(link.Media.CREATEDBYID).NAME;
            UpdatedBy = dataService.GetResearcherByID(link.Media.UPDATEDBYID).NAME;
            UpdatedDate = link.Media.UPDATEDDATE;
            CreatedDate = link.Media.CREATEDDATE;
        }
    }
}
