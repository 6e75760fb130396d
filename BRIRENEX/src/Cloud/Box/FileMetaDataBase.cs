/*
 * Data contract for the metadata of a Box file or folder, layered on the id, name, type and etag
 * from MetaDataBase. Timestamps are stored as the raw ISO 8601 strings from the JSON. Read-only
 * DateTime properties convert them through Utility.Iso8601ToDateTime on every read, with no
 * caching. Nested objects such as the creator, owner, shared link, permissions and parent folder
 * deserialize into their own contract types. The sync state string converts to and from an enum
 * through BoxDrive.
 */
using System;
using System.Collections.Generic;
using BRIRENEX.Common;

namespace BRIRENEX.Cloud.Box
{
    [Serializable, System.Runtime.Serialization.DataContract]
    public class FileMetaDataBase : MetaDataBase
    {
        /// <summary>
        /// For created_at only the raw string is kept; unlike modified_at, no DateTime wrapper
        /// exists for it here.
        /// </summary>
        [System.Runtime.Serialization.DataMember(Name = "created_at")]
        public string CreatedAtString { get; set; }

        public DateTime ModifiedAt
        {
            get
            {
                // Parsed afresh from ModifiedAtString on each read, so assigning that string
                // changes this value. BoxItem.LoadFromMetaData copies the result into
                // LastModifiedDateTime.
                return Utility.Iso8601ToDateTime(ModifiedAtString);
            }
        }

        [System.Runtime.Serialization.DataMember(Name = "modified_at")]
        public string ModifiedAtString { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "description")]
        public string Description { get; set; }

        /// <summary>
        /// Nullable, so a size absent from the JSON stays null rather than becoming zero.
        /// </summary>
        [System.Runtime.Serialization.DataMember(Name = "size")]
        public long? Size { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "path_collection")]
        public EntriesCollection<List<MetaDataBase>> PathCollection { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "created_by")]
        public UserBase CreateBy { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "modified_by")]
        public UserBase ModifiedBy { get; set; }

        public DateTime TrashedAt
        {
            get
            {
                return Utility.Iso8601ToDateTime(TrashedAtString);
            }
        }

        [System.Runtime.Serialization.DataMember(Name = "trashed_at")]
        public string TrashedAtString { get; set; }

        public DateTime PurgedAt
        {
            get
            {
                return Utility.Iso8601ToDateTime(PurgedAtString);
            }
        }

        [System.Runtime.Serialization.DataMember(Name = "purged_at")]
        public string PurgedAtString { get; set; }

        public DateTime ContentCreatedAt
        {
            get
            {
                return Utility.Iso8601ToDateTime(ContentCreatedAtString);
            }
        }

        [System.Runtime.Serialization.DataMember(Name = "content_created_at")]
        public string ContentCreatedAtString { get; set; }

        public DateTime ContentModifiedAt
        {
            get
            {
                return Utility.Iso8601ToDateTime(ContentModifiedAtString);
            }
        }

        [System.Runtime.Serialization.DataMember(Name = "content_modified_at")]
        public string ContentModifiedAtString { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "owned_by")]
        public UserBase OwnedBy { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "shared_link")]
        public SharedLink SharedLink { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "folder_upload_email")]
        public FolderUploadEmail FolderUploadEmail { get; set; }

        /// <summary>
        /// Recursive: the parent folder is itself a FileMetaDataBase, so its own parent can
        /// deserialize in turn.
        /// </summary>
        [System.Runtime.Serialization.DataMember(Name = "parent")]
        public FileMetaDataBase ParentFolder { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "item_status")]
        public string ItemStatus { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "item_collection")]
        public EntriesCollection<List<MetaDataBase>> ItemCollection { get; set; }

        /// <summary>
        /// Both directions go through BoxDrive's static converters, so the text stored under
        /// sync_state is whatever SyncStateToString produces.
        /// </summary>
        public SyncState SyncState
        {
            get
            {
                return BoxDrive.StringToSyncState(SyncStateString);
            }
            set
            {
                SyncStateString = BoxDrive.SyncStateToString(value);
            }
        }

        [System.Runtime.Serialization.DataMember(Name = "sync_state")]
        public string SyncStateString { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "has_collaborations")]
        public string HasCollaborations { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "permissions")]
        public Permissions Permissions { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "tags")]
        public StringList Tags { get; set; }
    }
}
