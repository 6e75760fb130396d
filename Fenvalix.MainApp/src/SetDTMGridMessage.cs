/*
 * Carries a root sync record type and a file interface type. It also holds SaveColumns and
 * ResetGrids flags, which default to false.
 */
using Fenvalix.Common;

namespace Fenvalix.MainApp
{
    public class SetDTMGridMessage
    {
        public ESyncType RootRecordType { get; set; }
        public EFileInterfaceType FileType { get; set; }
        public bool SaveColumns { get; set; }
        public bool ResetGrids { get; set; }
    }
}
