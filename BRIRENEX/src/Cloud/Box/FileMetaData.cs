/*
 * Extends the shared file and folder metadata with the sha1, version_number, comment_count and
 * lock JSON fields, all kept as raw strings with no parsing.
 */
using System;
using BRIRENEX.Common;

namespace BRIRENEX.Cloud.Box
{
    [Serializable, System.Runtime.Serialization.DataContract]
    public class FileMetaData : FileMetaDataBase
    {
        [System.Runtime.Serialization.DataMember(Name = "sha1")]
        public string SHA1 { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "version_number")]
        public string VersionNumber { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "comment_count")]
        public string CommentCount { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "lock")]
        public string Lock { get; set; }
    }
}
