/*
 * Data contract that maps the snake_case keys of a JSON payload onto properties of a
 * UserBase-derived object. Timestamps are stored as raw strings, which are what get serialized.
 * The DateTime properties have no DataMember attribute and are worked out from those strings each
 * time they are read.
 */
using System;
using System.Runtime.Serialization;
using BRIRENEX.Cloud.Base;
using BRIRENEX.Common;
using System.Runtime.Serialization.Json;
using System.Xml.Serialization;

namespace BRIRENEX.Cloud.OneDrive
{
    #region FileObject
    [Serializable]
    [DataContract]
    public class FileObject : UserBase
    {
        [DataMember(Name = "share_url")]
        public string ShareUrl { get; set; }
        [DataMember(Name = "source")]
        public string Source { get; set; }
        [DataMember(Name = "size")]
        public int Size { get; set; }
        [DataMember(Name = "upload_location")]
        public string UploadLocation { get; set; }
        [DataMember(Name = "files")]
        public string Files { get; set; }
        [DataMember(Name = "permissions")]
        public FileProperty PermissionProperties { get; set; }
        [DataMember(Name = "tags")]
        public string Tags { get; set; }

        /// <summary>
        /// The getter passes CreatedTimeString through Iso8601ToDateTime on every read. The setter
        /// body is empty, so assigning a value has no effect, and the result always follows
        /// CreatedTimeString.
        /// </summary>
        public DateTime CreatedTime
        {
            get
            {
                return CreatedTimeString.Iso8601ToDateTime();
            }
            set
            {

            }
        }

        [DataMember(Name = "created_time")]
        public string CreatedTimeString { get; set; }

        /// <summary>
        /// Follows the same pattern as CreatedTime: it is derived from UpdatedTimeString on every
        /// read, and writes are discarded.
        /// </summary>
        public DateTime UpdatedTime
        {
            get
            {
                return UpdatedTimeString.Iso8601ToDateTime();

            }
            set
            {

            }
        }

        [DataMember(Name = "updated_time")]
        public string UpdatedTimeString { get; set; }

        /// <summary>
        /// Nullable, so a payload without "is_embeddable" leaves null instead of false.
        /// </summary>
        [DataMember(Name = "is_embeddable")]
        public bool? IsEmbeddable { get; set; }

        [DataMember(Name = "count")]
        public int Count { get; set; }
        [DataMember(Name = "type")]
        public string Type { get; set; }
    }
    #endregion
}
