namespace Fenvalix.Common
{
    /// <summary>
    /// Reports whether a template code belongs to the fixed set treated as early census.
    /// </summary>
    public static class CensusHelpers
    {
        public static bool IsEarlyCensus(long templateCode)
        {
            // Exact matches only; every other code gives false.
            if (templateCode == 50922030587953652 ||
                templateCode == 50922030588121483 ||
                templateCode == 50922030588626241 ||
                templateCode == 50922030588873096 ||
                templateCode == 50922030588941674 ||
                templateCode == 50922030589299932 ||
                templateCode == 50922030589503614 ||
                templateCode == 50922030589503851 ||
                templateCode == 50922030589523941 ||
                templateCode == 50922030589548530 ||
                templateCode == 50922030589615851 ||
                templateCode == 50922030590033899 ||
                templateCode == 64506852105617868 ||
                templateCode == 74919061280166030 ||
                templateCode == 75414069352256020 ||
                templateCode == 76383665865855795 ||
                templateCode == 98480318249237878)
            {
                return true;
            }
            else
            {
                return false;
            }
        }
    }
}
