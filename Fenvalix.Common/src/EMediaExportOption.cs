using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace Fenvalix.Common
{
    //  NOTE illogical ordering of the enum is to align with the enum used for the original Fenvalix version,
    //        which are used in the initial export text.
    [JsonConverter(typeof(StringEnumConverter))]
    public enum EMediaExportOption
    {
        /// <summary>
        /// The order follows the values used in export text, so keep it as it is. The JSON
        /// converter writes names, not numbers.
        /// </summary>
        [EnumLabel("Ask for this selection during each export")]
        AskEachExport,
        [EnumLabel("Reference the current file location (no additional copies made)")]
        ByReference,
        [EnumLabel("Copy the file")]
        CopyFile
    }
}
