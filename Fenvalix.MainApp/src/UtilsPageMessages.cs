using System.Collections.Generic;
using DevExpress.Mvvm;
using Fenvalix.Common;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Message to return map of RTF row column mapping.
    /// </summary>
    public class SubjectGridRowMapping
    {
        /// <summary>
        /// Null until the sender assigns a dictionary; keys are int rows, values long.
        /// </summary>
        public Dictionary<int, long> RowMapping { get; set; }
    }

    /// <summary>
    /// Message with Source detail override values.
    /// </summary>
    public class ApplySourceDetailOverrideMessage
    {
        /// <summary>
        /// Defaults to 0; DetailText stays null unless set.
        /// </summary>
        public int DetailType { get; set; } = 0;
        public string DetailText { get; set; }
    }
}
