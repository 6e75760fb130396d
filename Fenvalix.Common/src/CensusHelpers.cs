/*
 * Compares one template code against a fixed list of template constants and reports whether it
 * exactly equals any of them.
 */
namespace Fenvalix.Common
{
    /// <summary>
    /// Reports whether a template code belongs to the fixed set treated as early census.
    /// </summary>
    public static class CensusHelpers
    {
        /// <summary>
        /// Reads no fields and changes nothing, so the result depends only on the argument and the
        /// values of the listed constants.
        /// </summary>
        public static bool IsEarlyCensus(long templateCode)
        {
            // Exact matches only; every other code gives false.
            if (templateCode == Constants.Generic_HeadHousehold_Template ||
                templateCode == Constants.US_1790_Census_Template ||
                templateCode == Constants.US_1810_Census_Template ||
                templateCode == Constants.US_1800_Census_Template ||
                templateCode == Constants.US_1820_Census_Template ||
                templateCode == Constants.US_1840_Census_Template ||
                templateCode == Constants.CanadaNS_1851_Census_Template ||
                templateCode == Constants.US_1830_Census_Template ||
                templateCode == Constants.CanadaNS_1861_Census_Template ||
                templateCode == Constants.CanadaFr_1831_Census_Template ||
                templateCode == Constants.CanadaFr_1825_Census_Template ||
                templateCode == Constants.CanadaFr_1842_Census_Template ||
                templateCode == Constants.CanadaE_1825_Census_Template ||
                templateCode == Constants.CanadaE_1842_Census_Template ||
                templateCode == Constants.CanadaE_1831_Census_Template ||
                templateCode == Constants.CanadaPEI_1861_Census_Template ||
                templateCode == Constants.CanadaWEng_1842_Census_Template)
            {
                // Reached when the code equals any one of the seventeen listed constants; their
                // order does not matter.
                return true;
            }
            else
            {
                // Zero and negative codes get no special handling and land here unless one of the
                // listed constants has that same value.
                return false;
            }
        }
    }
}
