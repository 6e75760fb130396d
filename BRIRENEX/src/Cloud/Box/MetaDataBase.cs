/*
 * Common JSON fields of every Box item reference: id, etag, name, sequence id and type. ItemType
 * parses the type string case-insensitively, so "folder" gives ItemType.Folder, and the setter
 * writes the lowercased enum name so the value round-trips.
 */
using System;
using BRIRENEX.Cloud.Base;
using BRIRENEX.Common;

namespace BRIRENEX.Cloud.Box
{
    [Serializable, System.Runtime.Serialization.DataContract]
    public class MetaDataBase : BoxItembase
    {
        public ItemType ItemType
        {
            get
            {
                ItemType type = ItemType.File;

                // An empty or unrecognised string yields ItemType's zero value, since TryParse
                // writes its out argument even when it fails.
                Enum.TryParse(TypeString, true, out type);

                return type;
            }
            set
            {
                TypeString = value.ToString().ToLower();
            }
        }

        [System.Runtime.Serialization.DataMember(Name = "type")]
        public string TypeString { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "id")]
        public string Id { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "etag")]
        public string ETag { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "name")]
        public string Name { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "sequence_id")]
        public string SequenceId { get; set; }
    }
}
