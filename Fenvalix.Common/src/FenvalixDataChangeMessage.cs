
/*
 * Wraps a single sync type value describing which kind of data changed.
 */
namespace Fenvalix.Common
{
    public class FenvalixDataChangeMessage
    {
        public ESyncType SyncType { get; set; }
    }
}
