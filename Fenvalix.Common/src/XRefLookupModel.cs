using System;
using System.Collections.Generic;

namespace Fenvalix.Common
{
    // class to hold lookup for the legacy mapping fields DBA and XR
    public class XRefLookupModel
    {
        public string FieldText { get; set; }
        /// <summary>
        /// Maps an old id to a new id. It starts empty, and adding an existing key throws.
        /// </summary>
        public Dictionary<Int64, Int64> RefDict { get; set; } = new Dictionary<Int64, Int64>();
    }
}
