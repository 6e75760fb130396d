using System;
using System.Collections.Generic;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Broadcast when the active source or subject link changes.
    /// </summary>
    public class ChangeSubjDocMessage
    {
        // Set active Source or Subject for List and Editors  

        public object CurrentSubjDocLink { get; set; }
        /// <summary>
        /// Lets receivers tell link changes made during cleanup apart from ones the user makes.
        /// </summary>
        public bool CleanupInProgress { get; set; }

        // If True, then dont wait to close editor when new link selected
        public bool IsClosing { get; set; }
        /// <summary>
        /// Optional; null means no page is targeted.
        /// </summary>
        public Guid? PageGuid { get; set; }
    }
}
