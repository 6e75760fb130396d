/*
 * Plain record of one activity entry: its timestamp, record type, action and description, all
 * settable.
 */
using System;

namespace Fenvalix.Common
{
    public class ActivityItemModel
    {
        public DateTime DateTime { get; set; }
        public string? RecordType { get; set; }
        public string? Action { get; set; }
        public string? Description { get; set; }
    }
}
