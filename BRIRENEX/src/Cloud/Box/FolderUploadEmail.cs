/*
 * Holds a folder's upload email address and its access setting; Access converts the raw access
 * string to and from SharedLinkAccess.
 */
using System;
using BRIRENEX.Cloud.Base;

namespace BRIRENEX.Cloud.Box
{
    [Serializable, System.Runtime.Serialization.DataContract]
    public class FolderUploadEmail : BoxItembase
    {
        public SharedLinkAccess Access
        {
            get
            {
                SharedLinkAccess access = SharedLinkAccess.None;

                // A missing or empty string returns None directly. A non-empty string that matches
                // no member yields the enum's zero value, because TryParse resets its out argument
                // on failure.
                if (string.IsNullOrEmpty(AccessString))
                {
                    return access;
                }

                Enum.TryParse(AccessString, true, out access);

                return access;
            }
            set
            {
                AccessString = value.ToString().ToLower();
            }
        }

        [System.Runtime.Serialization.DataMember(Name = "access")]
        public string AccessString { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "email")]
        public string Email { get; set; }
    }
}
