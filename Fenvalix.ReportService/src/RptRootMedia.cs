/*
 * Holds one media item for a report: its file, type, title, tags, thumbnail bytes and size, view
 * settings, audit dates and user names, plus the records that reference it. It has no loading
 * logic; callers set the properties and fill Links.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace Fenvalix.ReportService
{
    public class RptRootMedia
    {
        public long MEDIAID { get; set; }
        public string FILEPATH { get; set; }
        public int MEDIATYPE { get; set; }
        public string TITLE { get; set; }
        public string TAGS { get; set; }
        public string MADEBY { get; set; }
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

        [Description("List of records this media item is referenced by.")]
        [DisplayName("Record Links")]
        public IEnumerable<RptLinkedMedia> Links { get; set; }

        /// <summary>
        /// Links starts as an empty List, so a media item with no references reports an empty
        /// collection rather than null. The property is typed IEnumerable, so adding items needs
        /// the concrete list or a replacement collection.
        /// </summary>
        public RptRootMedia()
        {
            Links = new List<RptLinkedMedia>();
        }
    }
}
