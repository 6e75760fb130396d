/*
 * Read-only view of object key/value pairs; the base class wraps the given list without copying
 * it, so later changes to that list show through.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace BRIRENEX.Cloud.MyCloudData.LookupData
{
    public class LookupDataCollection : ReadOnlyCollection<KeyValuePair<object, object>>
    {
        public LookupDataCollection(IList<KeyValuePair<object, object>> list) : base(list)
        {
        }
    }
}
