using System;

namespace BRIRENEX.Common
{
    public static class Tools
    {
        /// <summary>
        /// Percent-encodes a value for use in a URL query or path segment.
        /// </summary>
        public static string UrlEncode(string value)
        {
            return Uri.EscapeDataString(value ?? "");
        }
    }
}
