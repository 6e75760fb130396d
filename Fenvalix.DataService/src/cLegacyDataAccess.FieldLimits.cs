/*
 * Adds to the cLegacyDataAccess partial class a static lookup table that maps integer codes to
 * integer limits.
 */
using Fenvalix.DataAccess;
using Fenvalix.AccessSupport;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace Fenvalix.DataService
{
    public partial class cLegacyDataAccess : cBaseDataAccess, IExtDataAccess
    {
        /// <summary>
        /// The wrapper blocks adding, removing and changing entries. Looking up a key that is not
        /// in the table with the indexer throws KeyNotFoundException, so callers that may pass
        /// other codes should use TryGetValue. Key 12 maps to 0.
        /// </summary>
        public static IReadOnlyDictionary<int, int> FieldLimits = new ReadOnlyDictionary<int, int>(new Dictionary<int, int>() {
            {12, 0},
            {13, 100},
            {14, 255},
            {15, 100},
            {16, 255},
            {17, 50},
            {21, 100},
            {22, 100},
            {18, 20},
            {101, 100},
            {104, 255},
            {102, 255},
            {213, 255},
            {220, 255},
            {222, 50},
            {901, 120},
            {902, 120},
            {903, 120},
            {904, 120},
            {961, 255},
            {963, 50},
            {301, 255},
            {303, 255},
            {306, 50},
            {401, 255},
            {402, 50},
            {403, 50},
            {404, 50},
            {405, 50},
            {406, 50},
            {407, 50},
            {408, 50},
            {409, 50},
            {410, 255},
            {411, 255},
            {501, 50},
            {502, 50}
        });
    }
}
