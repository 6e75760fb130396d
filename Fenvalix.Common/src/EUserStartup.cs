/*
 * User startup choices, written by Json.NET as member names, so renaming one changes the
 * serialized text.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace Fenvalix.Common
{
    [JsonConverter(typeof(StringEnumConverter))]
    public enum EUserStartup
    {
        [EnumLabel("Continue using previous user")]
        Previous,
        [EnumLabel("Ask each time for user")]
        Ask,
        [EnumLabel("Use Windows user name")]
        WinUser
    }
}
