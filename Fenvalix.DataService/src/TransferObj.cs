using System;
using System.Collections.Generic;


namespace Fenvalix.DataService
{
    
    /// <summary>
    /// Per-record transfer state shared between the link scan and the transfer itself. CurrentID -1
    /// means there is no counterpart record yet.
    /// </summary>
    public class TransferObj
    {   
        public long CurrentID { get; set; }
        public bool IsNew { get; set; }                // Has no corresponding record in the ext file (so it must be imported)
        public bool IsSelected { get; set; }           // Is selected for transfer
        public bool NeedsUpdate { get; set; }          // Has a corresponding record in the ext file but needs updating on playback
        public string SourceName { get; set; } = ""; // Description or class name corresponding to the transfer object (including citation number and page templates as applicable for Sources)
        public bool WasVerified { get; set; }          // Flag indicating whether or not this item has been verified as new or changed
        public bool WasSaved { get; set; }             // Flag indicating whether or not this item has been saved to the ext file (import)
        public string UniqueID { get; set; } = ""; 
        public List<TLinkModel> Links { get; set; } = new List<TLinkModel>();
        /// <summary>
        /// UIDList and FSFTID have no default, so they are null unless set; the constructor fills
        /// them with empty strings instead of null.
        /// </summary>
        public string UIDList { get; set; }            // Holds full UID strings (subjects) 
        public string FSFTID { get; set; }             // Contains a comma-delimeted string of FSFTIDs if exporting to FamilySearch
        public long AdditionalID { get; set; }         // Additional ID can store id of another entity in Fenvalix - currently used to store the Repos ID of a selected source
        public string SubjectFSFTID { get; set; } = string.Empty;  // Subject FSFTID field value for an Event or subject transferobj
        public string SubjectUIDList { get; set; } = string.Empty; // Subject UID List value for an Event or subject transferobj
        /// <summary>
        /// Null when the sync row had no update date. New entries created in AddObject get the
        /// current UTC time.
        /// </summary>
        public DateTime? DateSyncLastUpdated { get; set; }

        /// <summary>
        /// Linear search that returns the first link with a matching LinkID, or null if there is
        /// none.
        /// </summary>
        public TLinkModel FindLink(long id)
        {
            foreach (TLinkModel link in Links)
            {
                if (link.LinkID == id)
                {
                    return link;
                }
            }
            return null;
        }
    }

    public class TLinkModel
    {
        public long LinkID { get; set; }
        public string TargetDetail { get; set; }
    }

    public class ExtSourceModel
    {
        public long SourceID { get; set; }
        public string SourceName { get; set; }
        public long ReposID { get; set; }
        public string SourceDetail { get; set; }
    }
}
