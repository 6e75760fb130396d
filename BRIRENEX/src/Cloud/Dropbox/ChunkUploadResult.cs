/*
 * Result of a chunked upload step as returned in JSON: the upload id, the offset and the expiry,
 * kept as an unparsed string. Offset is a plain long, so a response without it leaves it at zero.
 */
using System;
using BRIRENEX.Cloud.Base;

namespace BRIRENEX.Cloud.Dropbox
{
    [Serializable, System.Runtime.Serialization.DataContract]
    public class ChunkUploadResult : DropboxItemBase
    {
        [System.Runtime.Serialization.DataMember(Name = "upload_id")]
        public string UploadId { get; set; }
        [System.Runtime.Serialization.DataMember(Name = "offset")]
        public long Offset { get; set; }
        [System.Runtime.Serialization.DataMember(Name = "expires")]
        public string Expires { get; set; }
    }
}
