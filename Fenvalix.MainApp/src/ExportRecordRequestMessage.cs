/*
 * Identifies a record to export by class, optional type, record ID and subject ID. It also holds
 * nullable last-update and last-export times, which are null when unassigned.
 */
namespace Fenvalix.MainApp
{
    using Fenvalix.Common;
    using System;

    public class ExportRecordRequestMessage
    {
        public EOverlayScreenType RecordClass { get; set; }
        public long? RecordType { get; set; }
        public long? RecordID { get; set; }
        public long? SubjectID { get; set; }

        public DateTime? LastUpdate { get; set; }
        public DateTime? LastExport { get; set; }

    }

}
