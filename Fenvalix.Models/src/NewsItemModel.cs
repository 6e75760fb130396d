/*
 * Describes one news entry with a tab caption, publish date text, a four-part version number and a
 * file URL, serialized as JSON.
 */
namespace Fenvalix.Models
{
    using System.ComponentModel.DataAnnotations;
    using Newtonsoft.Json;

    [JsonObject(MemberSerialization.OptOut)]
    public class NewsItemModel
    {
        [Key]
        public long ID { get; set; }

        public string TabCaption { get; set; }

        public string PublishDate { get; set; }

        /// <summary>
        /// The version is split into major, minor, release and build integers instead of one
        /// string, so parts can be compared numerically.
        /// </summary>
        public int MajorVersionNo { get; set; }

        public int MinorVersionNo { get; set; }

        public int ReleaseVersionNo { get; set; }

        public int BuildVersionNo { get; set; }

        public string FileURL { get; set; }
    }
}
