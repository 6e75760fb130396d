/*
 * The permission flags reported for a Box item: download, preview, upload, rename, delete, share,
 * invite collaborator and set share access. Each flag is a nullable bool, so a key missing from
 * the JSON stays null and can be told apart from an explicit false.
 */
using System;
using BRIRENEX.Cloud.Base;

namespace BRIRENEX.Cloud.Box
{
    [Serializable, System.Runtime.Serialization.DataContract]
    public class Permissions : BoxItembase
    {
        [System.Runtime.Serialization.DataMember(Name = "can_download")]
        public bool? CanDownload { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "can_preview")]
        public bool? CanPreview { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "can_upload")]
        public bool? CanUpload { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "can_rename")]
        public bool? CanRename { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "can_delete")]
        public bool? CanDelete { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "can_share")]
        public bool? CanShare { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "can_invite_collaborator")]
        public bool? CanInviteCollaborator { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "can_set_share_access")]
        public bool? CanSetShareAccess { get; set; }
    }
}
