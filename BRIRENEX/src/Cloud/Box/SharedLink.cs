/*
 * Data contract for a shared link on a Box item: its URLs, password flag, download and preview
 * counts, access string and permissions. Counts and the flag are nullable, so absent keys stay
 * null.
 */
using System;
using BRIRENEX.Common;

namespace BRIRENEX.Cloud.Box
{
    [Serializable, System.Runtime.Serialization.DataContract]
    public class SharedLink : BoxItembase
    {
        [System.Runtime.Serialization.DataMember(Name = "url")]
        public string Url { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "download_url")]
        public string DownloadUrl { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "vanity_url")]
        public string VenityUrl { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "is_password_enabled")]
        public bool? IsPasswordEnabled { get; set; }

        /// <summary>
        /// Backed by the unshared_at JSON key through UntrashedAtString. The getter parses that
        /// string as ISO 8601 on each read, and the setter formats through Utility.DateTimeToIso.
        /// </summary>
        public DateTime UntrashedAt
        {
            get
            {
                return Utility.Iso8601ToDateTime(UntrashedAtString);
            }
            set
            {
                UntrashedAtString = Utility.DateTimeToIso(value);
            }
        }

        [System.Runtime.Serialization.DataMember(Name = "unshared_at")]
        public string UntrashedAtString { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "download_count")]
        public long? DownloadCount { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "preview_count")]
        public long? PreviewCount { get; set; }

        /// <summary>
        /// Stays a raw string here, whereas FolderUploadEmail parses its access into
        /// SharedLinkAccess.
        /// </summary>
        [System.Runtime.Serialization.DataMember(Name = "access")]
        public string Access { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "permissions")]
        public Permissions Permissions { get; set; }
    }
}
