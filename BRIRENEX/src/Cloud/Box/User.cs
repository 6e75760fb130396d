/*
 * Full Box user record on top of UserBase, adding timestamps, role, status, contact details,
 * language, storage figures, policy flags, enterprise and tags. Dates are stored as ISO 8601
 * strings and parsed on each read. Status converts the status string to UserStatus without regard
 * to case. The Folders collection is built in Init, which BoxItembase calls when Parent is set
 * through ICloudComponent, so Folders is null until then.
 */
using System;
using BRIRENEX.Common;

namespace BRIRENEX.Cloud.Box
{
    [Serializable, System.Runtime.Serialization.DataContract]
    public class User : UserBase
    {
        public DateTime CreatedAt
        {
            get
            {
                return Utility.Iso8601ToDateTime(CreatedAtString);
            }
        }

        [System.Runtime.Serialization.DataMember(Name = "created_at")]
        public string CreatedAtString { get; set; }

        public DateTime ModifiedAt
        {
            get
            {
                return Utility.Iso8601ToDateTime(ModifiedAtString);
            }
        }

        [System.Runtime.Serialization.DataMember(Name = "modified_at")]
        public string ModifiedAtString { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "role")]
        public string RoleString { get; set; }

        public UserStatus Status
        {
            get
            {
                UserStatus status = UserStatus.None;

                // An empty or unknown status yields UserStatus's zero value, since TryParse resets
                // its out argument when it fails. The setter writes the lowercased name, so values
                // round-trip.
                Enum.TryParse(StatusString, true, out status);

                return status;
            }
            set
            {
                StatusString = value.ToString().ToLower();
            }
        }

        [System.Runtime.Serialization.DataMember(Name = "status")]
        public string StatusString { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "job_title")]
        public string JobTitle { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "phone")]
        public string Phone { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "address")]
        public string Address { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "avatar_url")]
        public string AvatarUrl { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "language")]
        public string LanguageString { get; set; }

        /// <summary>
        /// The storage figures are nullable longs, so a missing key gives null rather than zero.
        /// </summary>
        [System.Runtime.Serialization.DataMember(Name = "space_amount")]
        public long? SpaceAmount { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "space_used")]
        public long? SpaceUsed { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "max_upload_size")]
        public long? MaxUploadSize { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "can_see_managed_users")]
        public bool? CanSeeManagedUsers { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "is_sync_enabled")]
        public bool? IsSyncEnabled { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "is_exempt_from_device_limits")]
        public bool? IsExemptFromDeviceLimits { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "is_exempt_from_login_verification")]
        public bool? IsExemptFromLoginVerification { get; set; }

        /// <summary>
        /// The enterprise object reuses UserBase, so only its type, id, name and login are read.
        /// </summary>
        [System.Runtime.Serialization.DataMember(Name = "enterprise")]
        public UserBase Enterpriese { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "my_tags")]
        public StringList MyTags { get; set; }

        protected BoxFolderCollection _folders;
        public BoxFolderCollection Folders
        {
            get
            {
                return _folders;
            }
        }

        protected override void Init()
        {
            base.Init();

            // Each Init call replaces the collection, dropping any folders added before. The new
            // collection starts with one entry keyed "0" whose display text is "Default".
            _folders = new BoxFolderCollection(this);

            _folders.Add("0").DisplayText = "Default";
        }
    }
}
