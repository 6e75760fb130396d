/*
 * Request body types for a shared link: ShareRequest wraps a ShareRequestBody under shared_link,
 * which carries the access level, an unshared_at time and the download and preview permissions.
 * Nested objects are created on first read, so a caller can set
 * request.SharedLink.Permissions.CanDownload on a fresh ShareRequest without building each level.
 */
using System;
using BRIRENEX.Common;

namespace BRIRENEX.Cloud.Box
{
    [Serializable, System.Runtime.Serialization.DataContract]
    internal sealed class ShareRequestPermission
    {
        [System.Runtime.Serialization.DataMember(Name = "can_download")]
        public bool? CanDownload { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "can_preview")]
        public bool? CanPreview { get; set; }
    }

    [Serializable, System.Runtime.Serialization.DataContract]
    internal sealed class ShareRequestBody
    {
        [System.Runtime.Serialization.DataMember(Name = "access")]
        public string Access { get; set; }

        /// <summary>
        /// Kept as a raw string with no date conversion, so the caller supplies text that is
        /// already formatted.
        /// </summary>
        [System.Runtime.Serialization.DataMember(Name = "unshared_at")]
        public string UnsharedAt { get; set; }

        private ShareRequestPermission _permissions;

        [System.Runtime.Serialization.DataMember(Name = "permissions")]
        public ShareRequestPermission Permissions
        {
            get
            {
                // Never returns null: a missing object is created and stored, so later reads
                // return that same instance.
                _permissions = _permissions ?? new ShareRequestPermission();

                return _permissions;
            }
            set
            {
                _permissions = value;
            }
        }
    }

    [Serializable, System.Runtime.Serialization.DataContract]
    internal sealed class ShareRequest
    {
        private ShareRequestBody _sharedLink;

        [System.Runtime.Serialization.DataMember(Name = "shared_link")]
        public ShareRequestBody SharedLink
        {
            get
            {
                _sharedLink = _sharedLink ?? new ShareRequestBody();

                return _sharedLink;
            }
            set
            {
                _sharedLink = value;
            }
        }
    }
}
