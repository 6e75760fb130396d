using Fenvalix.Common;

namespace Fenvalix.DataService
{
    /// <summary>
    /// Lets the importers write value.IsDBNull() for TextUtils.IsDBNull(value).
    /// </summary>
    internal static class DBNullExtensions
    {
        public static bool IsDBNull(this object value)
        {
            return TextUtils.IsDBNull(value);
        }
    }
}
